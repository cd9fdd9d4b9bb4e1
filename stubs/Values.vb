' Stand-in for the small value types of ScriptHookDotNet's GTA namespace (vectors, models, the
' camera, the checkpoint, the waypoint blip and the enums), written from the script's calls.

Namespace GTA

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As New Vector3(0, 0, 0)
        Public Shared ReadOnly Property RelativeTop As New Vector3(0, 0, 1)
        Public Shared ReadOnly Property RelativeBottom As New Vector3(0, 0, -1)

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator

        Public Shared Operator /(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X / s, a.Y / s, a.Z / s)
        End Operator

        Public Function DistanceTo(other As Vector3) As Single
            Return (other - Me).Length
        End Function

        Public Function DistanceTo2D(other As Vector3) As Single
            Return New Vector3(other.X - X, other.Y - Y, 0).Length
        End Function

        ''' <summary>The point of the ground right under (or over) this one.</summary>
        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, World.Ground)
        End Function

        Friend ReadOnly Property Length As Single
            Get
                Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
            End Get
        End Property

        Friend Function Dot(other As Vector3) As Single
            Return X * other.X + Y * other.Y + Z * other.Z
        End Function

        ''' <summary>This direction with length 1; a zero vector stays zero.</summary>
        Friend Function Unit() As Vector3
            Return If(Length = 0, Me, Me / Length)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.0}, {1:0.0}, {2:0.0})", X, Y, Z)
        End Function
    End Structure

    ''' <summary>A model: its hash and, for vehicles, its kind (car, bike, boat or heli).</summary>
    Public Structure Model
        Friend Hash As Integer
        Friend Kind As String

        Friend Sub New(hash As Integer, kind As String)
            Me.Hash = hash
            Me.Kind = kind
        End Sub

        Public Shared Widening Operator CType(hash As Integer) As Model
            Return New Model(hash, Nothing)
        End Operator

        Public ReadOnly Property isHelicopter As Boolean
            Get
                Return Kind = "heli"
            End Get
        End Property

        Public ReadOnly Property isBike As Boolean
            Get
                Return Kind = "bike"
            End Get
        End Property

        Public ReadOnly Property isBoat As Boolean
            Get
                Return Kind = "boat"
            End Get
        End Property
    End Structure

    ''' <summary>The game camera: it sits at the player and looks where the player aims.</summary>
    Public Class Camera
        Public ReadOnly Property Position As Vector3
            Get
                Return Game.LocalPlayer.Character.Position
            End Get
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                If Game.AimAt.HasValue AndAlso Game.AimAt.Value.DistanceTo(Position) > 0 Then
                    Return (Game.AimAt.Value - Position).Unit()
                End If
                Return Game.LocalPlayer.Character.Direction
            End Get
        End Property
    End Class

    ''' <summary>A marker the script places in the world; the host shows it while visible.</summary>
    Public Class Checkpoint
        Public Property Visible As Boolean = True
        Public Property Color As System.Drawing.Color
        Public Property Position As Vector3
        Public Property Diameter As Single = 1

        Public Sub New()
            World.Checkpoints.Add(Me)
        End Sub
    End Class

    ''' <summary>A blip on the map; the waypoint is one.</summary>
    Public Class Blip
        Public Property Position As Vector3
    End Class

    ''' <summary>An animation dictionary; nothing is drawn here, so animations only take its name.</summary>
    Public Class AnimationSet
        Public Sub New(name As String)
        End Sub
    End Class

    Public Enum AnimationFlags
        None = 0
    End Enum

    Public Enum VehicleSeat
        Driver = -1
    End Enum

    ''' <summary>The game's ped types, numbered as its natives number them.</summary>
    Public Enum PedType
        Player1 = 0
        CivMale = 4
    End Enum

    ''' <summary>Which surface a ground search takes; the stand-in's ground is one flat plane.</summary>
    Public Enum GroundType
        [Default] = 0
    End Enum

    Public Enum GameEpisode
        GTAIV = 0
    End Enum

End Namespace
