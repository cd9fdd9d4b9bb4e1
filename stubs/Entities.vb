' Stand-in for the game's peds, vehicles and objects as ScriptHookDotNet hands them to a script,
' written from the script's calls. They live in the plain world of World.vb, which moves them as
' game time passes.

Namespace GTA

    ''' <summary>A bag of values under any name, read and written late-bound; a name never set
    ''' reads as Nothing.</summary>
    Public Class Metadata
        Inherits DynamicObject

        Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
            values.TryGetValue(binder.Name, result)
            Return True
        End Function

        Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
            values(binder.Name) = value
            Return True
        End Function
    End Class

    ''' <summary>What peds, vehicles and objects share: a place, a motion and a bag of values.</summary>
    Public MustInherit Class Entity
        Friend Name As String
        Friend Pos As Vector3
        Friend Vel As Vector3
        Friend Heading As New Vector3(0, 1, 0)
        Friend Frozen As Boolean
        Friend Gone As Boolean

        Public ReadOnly Property Metadata As Object = New Metadata()

        ''' <summary>Setting it places the thing there, at rest.</summary>
        Public Overridable Property Position As Vector3
            Get
                Return Pos
            End Get
            Set(value As Vector3)
                Pos = value
                Vel = Vector3.Zero
            End Set
        End Property

        Public Overridable Property Velocity As Vector3
            Get
                Return Vel
            End Get
            Set(value As Vector3)
                Vel = value
            End Set
        End Property

        ''' <summary>A frozen thing stops and stays.</summary>
        Public Property FreezePosition As Boolean
            Get
                Return Frozen
            End Get
            Set(value As Boolean)
                Frozen = value
                If value Then Vel = Vector3.Zero
            End Set
        End Property

        Public ReadOnly Property isOnScreen As Boolean
            Get
                Dim offset As Vector3 = Position - Game.CurrentCamera.Position
                Return offset.Dot(Game.CurrentCamera.Direction) >= 0 AndAlso offset.Length <= World.DrawDistance
            End Get
        End Property

        Public Sub ApplyForce(force As Vector3)
            Push(force)
        End Sub

        ''' <summary>A push changes the velocity of what is not frozen.</summary>
        Friend Overridable Sub Push(force As Vector3)
            If Not Frozen Then Vel = Vel + force
        End Sub

        ''' <summary>The game may clean it up later; in this world nothing is cleaned up.</summary>
        Public Sub NoLongerNeeded()
        End Sub

        Friend Overridable ReadOnly Property Flies As Boolean
            Get
                Return False
            End Get
        End Property

        Friend ReadOnly Property OnGround As Boolean
            Get
                Return Pos.Z <= World.Ground + 0.01
            End Get
        End Property

        ''' <summary>Two things are the same only when they are one thing; Nothing equals Nothing.</summary>
        Public Shared Operator =(a As Entity, b As Entity) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As Entity, b As Entity) As Boolean
            Return a IsNot b
        End Operator

        ''' <summary>Gravity pulls what does not fly, the air slows it, and the ground holds it.</summary>
        Friend Overridable Sub Move(dt As Single)
            If Frozen Then Return
            If Not Flies Then Vel.Z -= World.Gravity * dt
            Vel = Vel * (1 - World.Drag * dt)
            If Vel.Length > World.TopSpeed Then Vel = Vel.Unit() * World.TopSpeed
            Pos = Pos + Vel * dt
            If Pos.Z < World.Ground Then
                Pos.Z = World.Ground
                If Vel.Z < 0 Then Vel.Z = 0
            End If
        End Sub
    End Class

    Public Class Ped
        Inherits Entity

        Friend Seat As Vehicle
        Friend Ragdoll As Boolean
        Friend RagdollUntil As Integer
        Friend FleeFrom As Ped

        Public Property Health As Integer = 100
        Public Property Armor As Integer
        Public Property Invincible As Boolean
        Public Property WillFlyThroughWindscreen As Boolean = True
        Public Property isOnFire As Boolean
        Public Property Model As Model
        Public Property PedType As PedType = PedType.CivMale
        Public ReadOnly Property Weapons As New PedWeapons()
        Public ReadOnly Property Animation As New PedAnimation()
        Public ReadOnly Property Task As PedTasks

        Public Sub New()
            Task = New PedTasks(Me)
        End Sub

        ''' <summary>A seated ped is where its vehicle is; placing it elsewhere takes it out.</summary>
        Public Overrides Property Position As Vector3
            Get
                Return If(Seat Is Nothing, Pos, Seat.Pos)
            End Get
            Set(value As Vector3)
                GetOut(Vector3.Zero)
                MyBase.Position = value
            End Set
        End Property

        Public Overrides Property Velocity As Vector3
            Get
                Return If(Seat Is Nothing, Vel, Seat.Vel)
            End Get
            Set(value As Vector3)
                If Seat Is Nothing Then Vel = value
            End Set
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return If(Seat Is Nothing, Heading, Seat.Heading)
            End Get
        End Property

        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                Return Seat
            End Get
        End Property

        Public Function isInVehicle() As Boolean
            Return Seat IsNot Nothing
        End Function

        Public ReadOnly Property isAlive As Boolean
            Get
                Return Health > 0
            End Get
        End Property

        Public Property isRagdoll As Boolean
            Get
                Return Ragdoll OrElse World.Time < RagdollUntil
            End Get
            Set(value As Boolean)
                Ragdoll = value
                If Not value Then RagdollUntil = 0
            End Set
        End Property

        Public Sub ForceRagdoll(ms As Integer, flag As Boolean)
            RagdollUntil = World.Time + ms
        End Sub

        Public Sub Die()
            Health = 0
        End Sub

        Public Sub Delete()
            GetOut(Vector3.Zero)
            Gone = True
            World.Peds.Remove(Me)
        End Sub

        ''' <summary>Gets out on the vehicle's left side.</summary>
        Public Sub LeaveVehicle()
            If Seat IsNot Nothing Then GetOut(New Vector3(-Seat.Heading.Y, Seat.Heading.X, 0) * 2)
        End Sub

        Public Sub WarpIntoVehicle(vehicle As Vehicle, seat As VehicleSeat)
            GetOut(Vector3.Zero)
            Dim occupant As Ped = vehicle.GetPedOnSeat(seat)
            If occupant IsNot Nothing Then occupant.LeaveVehicle()
            vehicle.Seats(seat) = Me
            Me.Seat = vehicle
            Vel = Vector3.Zero
        End Sub

        ''' <summary>Leaves its seat for the spot at that offset from the vehicle.</summary>
        Friend Sub GetOut(offset As Vector3)
            If Seat Is Nothing Then Return
            For Each taken In Seat.Seats
                If taken.Value Is Me Then
                    Seat.Seats.Remove(taken.Key)
                    Exit For
                End If
            Next
            Pos = Seat.Pos + offset
            Vel = Seat.Vel
            Seat = Nothing
        End Sub

        ''' <summary>Thrown out ahead of its vehicle, through the windscreen.</summary>
        Friend Sub FlyThroughWindscreen()
            If Seat Is Nothing Then Return
            Dim ahead As Vector3 = Seat.Heading
            GetOut(ahead * 3 + Vector3.RelativeTop)
            Vel = Vel + ahead * 10 + New Vector3(0, 0, 5)
            ForceRagdoll(2000, True)
        End Sub

        ''' <summary>In its seat the vehicle holds it; a push is for the vehicle.</summary>
        Friend Overrides Sub Push(force As Vector3)
            If Seat Is Nothing Then MyBase.Push(force)
        End Sub

        Friend Overrides Sub Move(dt As Single)
            If Seat IsNot Nothing Then Return
            If FleeFrom IsNot Nothing AndAlso isAlive AndAlso OnGround Then
                Dim away As Vector3 = Pos - FleeFrom.Position
                away.Z = 0
                away = away.Unit() * World.RunSpeed
                Vel = New Vector3(away.X, away.Y, Vel.Z)
            End If
            MyBase.Move(dt)
        End Sub

        Public Sub DropCurrentWeapon()
            Weapons.RemoveAll()
        End Sub
    End Class

    ''' <summary>The stand-in's peds carry no weapons, so there is nothing to take away.</summary>
    Public Class PedWeapons
        Public Sub RemoveAll()
        End Sub
    End Class

    ''' <summary>Animations only change how a ped looks, and nothing is drawn here.</summary>
    Public Class PedAnimation
        Public Sub Play(animSet As AnimationSet, name As String, speed As Single, flags As AnimationFlags)
        End Sub
    End Class

    Public Class PedTasks
        Private ReadOnly ped As Ped

        Friend Sub New(ped As Ped)
            Me.ped = ped
        End Sub

        Public Sub LeaveVehicleImmediately(vehicle As Vehicle)
            If ped.Seat Is vehicle Then ped.LeaveVehicle()
        End Sub

        ''' <summary>The ped runs away from that ped until its tasks are cleared.</summary>
        Public Sub FleeFromChar(other As Ped)
            ped.FleeFrom = other
        End Sub

        Public Sub ClearAllImmediately()
            ped.FleeFrom = Nothing
        End Sub

        Public Sub WarpIntoVehicle(vehicle As Vehicle, seat As VehicleSeat)
            ped.WarpIntoVehicle(vehicle, seat)
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity

        Friend ReadOnly Seats As New SortedDictionary(Of VehicleSeat, Ped)()
        Friend ReadOnly DoorsOff As New SortedSet(Of Integer)()

        Public Property Model As Model
        Public Property Health As Integer = 1000
        Public Property EngineHealth As Single = 1000
        Public Property PetrolTankHealth As Single = 1000
        Public Property CanBeDamaged As Boolean = True

        Public ReadOnly Property Direction As Vector3
            Get
                Return Heading
            End Get
        End Property

        Public ReadOnly Property isAlive As Boolean
            Get
                Return Health > 0
            End Get
        End Property

        Public ReadOnly Property isOnAllWheels As Boolean
            Get
                Return OnGround
            End Get
        End Property

        ''' <summary>A push along the vehicle's own axes: X to its right, Y ahead, Z up.</summary>
        Public Sub ApplyForceRelative(force As Vector3)
            Dim right As New Vector3(Heading.Y, -Heading.X, 0)
            Push(right * force.X + Heading * force.Y + Vector3.RelativeTop * force.Z)
        End Sub

        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Dim ped As Ped = Nothing
            Seats.TryGetValue(seat, ped)
            Return ped
        End Function

        Public Sub PassengersLeaveVehicle(flag As Boolean)
            For Each ped In New List(Of Ped)(Seats.Values)
                If ped IsNot GetPedOnSeat(VehicleSeat.Driver) Then ped.LeaveVehicle()
            Next
        End Sub

        Friend Overrides ReadOnly Property Flies As Boolean
            Get
                Return Model.isHelicopter
            End Get
        End Property

        ''' <summary>A vehicle turns to where it rolls.</summary>
        Friend Overrides Sub Move(dt As Single)
            MyBase.Move(dt)
            Dim rolling As New Vector3(Vel.X, Vel.Y, 0)
            If rolling.Length > 1 Then Heading = rolling.Unit()
        End Sub
    End Class

    Public Class [Object]
        Inherits Entity

        Public Property Model As Model
    End Class

    Public Class Player
        Public ReadOnly Property Character As Ped

        Friend Sub New(character As Ped)
            Me.Character = character
        End Sub

        ''' <summary>True while the aim key is held and the ped stands within 2 m of the aim.</summary>
        Public Function isTargetting(ped As Ped) As Boolean
            Dim camera As Camera = Game.CurrentCamera
            Dim offset As Vector3 = ped.Position - camera.Position
            Dim along As Single = offset.Dot(camera.Direction)
            Return Game.isKeyPressed(System.Windows.Forms.Keys.RButton) AndAlso along > 0 AndAlso (offset - camera.Direction * along).Length <= 2
        End Function
    End Class

End Namespace
