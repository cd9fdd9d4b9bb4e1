' Stand-in for the game world and ScriptHookDotNet's World, Game and Native.Function, written from
' the script's calls: flat ground, peds, vehicles and objects that gravity and pushes move as game
' time passes, the keys held, the waypoint, and the natives the script calls.

Namespace GTA

    Public NotInheritable Class World
        Friend Const Gravity As Single = 9.8F
        Friend Const Drag As Single = 1     ' share of its speed a thing loses each second
        Friend Const TopSpeed As Single = 250
        Friend Const RunSpeed As Single = 6
        Friend Const DrawDistance As Single = 200
        Friend Const WaypointReach As Single = 10

        Friend Shared Ground As Single
        Friend Shared Time As Integer
        Friend Shared Out As TextWriter = TextWriter.Null
        Friend Shared ReadOnly Peds As New List(Of Ped)()
        Friend Shared ReadOnly Vehicles As New List(Of Vehicle)()
        Friend Shared ReadOnly Objects As New List(Of GTA.Object)()
        Friend Shared ReadOnly Checkpoints As New List(Of Checkpoint)()
        Friend Shared ReadOnly Fires As New List(Of Vector3)()

        ''' <summary>An empty world at time 0 with the player standing at the origin.</summary>
        Friend Shared Sub Reset(output As TextWriter)
            Out = output
            Ground = 0
            Time = 0
            Peds.Clear()
            Vehicles.Clear()
            Objects.Clear()
            Checkpoints.Clear()
            Fires.Clear()
            Game.Reset(Add(Peds, New Ped() With {.PedType = PedType.Player1}, "player"))
        End Sub

        ''' <summary>Prints what a player sees happen, stamped with the game time.</summary>
        Friend Shared Sub Report(text As String)
            Out.WriteLine("[" & Time & "] " & text)
        End Sub

        Friend Shared Function Add(Of T As Entity)(list As List(Of T), thing As T, name As String) As T
            thing.Name = If(name, thing.GetType().Name.ToLowerInvariant() & (list.Count + 1))
            list.Add(thing)
            Return thing
        End Function

        ''' <summary>Lets ms of game time pass: everything moves; a player near the waypoint
        ''' reaches it.</summary>
        Friend Shared Sub Pass(ms As Integer)
            Dim dt As Single = CSng(ms / 1000 * Game.TimeScale)
            For Each thing As Entity In Peds.Cast(Of Entity)().Concat(Vehicles).Concat(Objects)
                thing.Move(dt)
            Next
            Time += ms
            If Game.Waypoint IsNot Nothing AndAlso Game.Waypoint.Position.DistanceTo2D(Game.LocalPlayer.Character.Position) <= WaypointReach Then
                Game.Waypoint = Nothing
            End If
        End Sub

        ''' <summary>The things of the list within radius of pos, nearest first.</summary>
        Private Shared Function Near(Of T As Entity)(list As List(Of T), pos As Vector3, radius As Single) As T()
            Return list.Where(Function(x) x.Position.DistanceTo(pos) <= radius).OrderBy(Function(x) x.Position.DistanceTo(pos)).ToArray()
        End Function

        Public Shared Function GetVehicles(pos As Vector3, radius As Single) As Vehicle()
            Return Near(Vehicles, pos, radius)
        End Function

        Public Shared Function GetPeds(pos As Vector3, radius As Single) As Ped()
            Return Near(Peds, pos, radius)
        End Function

        Public Shared Function GetAllObjects() As GTA.Object()
            Return Objects.ToArray()
        End Function

        ''' <summary>The nearest ped but the player within radius, or Nothing.</summary>
        Public Shared Function GetClosestPed(pos As Vector3, radius As Single) As Ped
            Return GetPeds(pos, radius).FirstOrDefault(Function(p) p IsNot Game.LocalPlayer.Character)
        End Function

        Public Shared Function GetGroundPosition(pos As Vector3, Optional type As GroundType = GroundType.[Default]) As Vector3
            Return pos.ToGround()
        End Function

        Public Shared Function GetGroundZ(pos As Vector3) As Single
            Return Ground
        End Function

        Public Shared Function CreatePed(model As Model, pos As Vector3) As Ped
            Return Add(Peds, New Ped() With {.Model = model, .Pos = pos}, Nothing)
        End Function

        Public Shared Function CreateVehicle(pos As Vector3) As Vehicle
            Return Add(Vehicles, New Vehicle() With {.Model = New Model(0, "car"), .Pos = pos}, Nothing)
        End Function

        Public Shared Function CreateObject(model As Model, pos As Vector3) As GTA.Object
            Return Add(Objects, New GTA.Object() With {.Model = model, .Pos = pos}, Nothing)
        End Function

        Public Shared Sub AddExplosion(pos As Vector3, Optional type As Integer = 0, Optional power As Single = 1, Optional playSound As Boolean = True, Optional noVisual As Boolean = False, Optional cameraShake As Single = 1)
            Report("explosion at " & pos.ToString())
        End Sub

        ''' <summary>Lights a fire, unless one already burns within 2 m.</summary>
        Public Shared Sub StartFire(pos As Vector3)
            If Fires.Any(Function(f) f.DistanceTo(pos) <= 2) Then Return
            Fires.Add(pos)
            Report("fire at " & pos.ToString())
        End Sub

        Public Shared Sub ExtinguishFire(pos As Vector3, radius As Single)
            Fires.RemoveAll(Function(f) f.DistanceTo(pos) <= radius)
        End Sub
    End Class

    Public NotInheritable Class Game
        Friend Shared LocalPlayer As Player
        Friend Shared Waypoint As Blip
        Friend Shared AimAt As Vector3?
        Friend Shared ReadOnly Held As New HashSet(Of Keys)()
        Private Shared message As String
        Private Shared messageUntil As Integer

        Friend Shared Sub Reset(character As Ped)
            LocalPlayer = New Player(character)
            Waypoint = Nothing
            AimAt = Nothing
            Held.Clear()
            TimeScale = 1
            message = Nothing
        End Sub

        Public Shared ReadOnly Property CurrentEpisode As GameEpisode = GameEpisode.GTAIV
        Public Shared ReadOnly Property CurrentCamera As New Camera()
        Public Shared Property TimeScale As Single = 1

        Public Shared Function isKeyPressed(key As Keys) As Boolean
            Return Held.Contains(key)
        End Function

        Public Shared Function GetWaypoint() As Blip
            Return Waypoint
        End Function

        ''' <summary>Shows the text on screen for ms; the same text still on screen shows nothing new.</summary>
        Friend Shared Sub ShowMessage(text As String, ms As Integer)
            If text <> message OrElse World.Time >= messageUntil Then World.Report("message: " & text)
            message = text
            messageUntil = World.Time + ms
        End Sub
    End Class

End Namespace

Namespace GTA.Native

    Public NotInheritable Class [Function]
        ''' <summary>Runs the game's native of that name (any case) on the arguments.</summary>
        Public Shared Sub [Call](name As String, ParamArray args() As Object)
            Select Case name.ToUpperInvariant()
                Case "PRINT_STRING_WITH_LITERAL_STRING_NOW"
                    Game.ShowMessage(CStr(args(1)), CInt(args(2)))
                Case "APPLY_FORCE_TO_CAR", "APPLY_FORCE_TO_PED"
                    DirectCast(args(0), Entity).Push(New Vector3(CSng(args(2)), CSng(args(3)), CSng(args(4))))
                Case "SET_PED_FORCE_FLY_THROUGH_WINDSCREEN"
                    DirectCast(args(0), Ped).FlyThroughWindscreen()
                Case "BREAK_CAR_DOOR"
                    DirectCast(args(0), Vehicle).DoorsOff.Add(CInt(args(1)))
                Case Else
                    Throw New NotSupportedException("The stand-in has no native " & name)
            End Select
        End Sub
    End Class

End Namespace
