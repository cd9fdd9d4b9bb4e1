' Stand-in for what ScriptHookDotNet and the game do around a script: the host loads the built
' script assembly, creates each class in it that inherits GTA.Script, and plays the game from a
' plain text input (see README.md): the scene, then the player's keys, console commands and waits.
' Output, stamped with game time: on-screen messages, drawn text when it changes, explosions,
' fires, and the state on "show".

Public Module Host
    ''' <summary>
    ''' Game time moves in fixed 20 ms frames here, so every frame advances the clock by the same
    ''' step, whereas in the game a frame lasts as long as the game takes to render it.
    ''' </summary>
    Private Const Frame As Integer = 20

    Private ReadOnly scripts As New List(Of Script)()
    Private ReadOnly nextTick As New Dictionary(Of Script, Integer)()
    Private ReadOnly events As New Queue(Of Action(Of Script))()
    Private scriptFile As String
    Private input As TextReader
    Private inputAt As Integer
    Private ended As Boolean
    Private drawn As String

    ''' <summary>Thrown out of a script's Wait once the input has ended, to end the run.</summary>
    Private Class InputEnded
        Inherits Exception
    End Class

    Public Function Main(args() As String) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: mono ScriptHookDotNet.exe SCRIPT.dll [INPUT.txt]")
            Return 2
        End If
        Using reader As TextReader = If(args.Length > 1, New StreamReader(args(1)), Console.In)
            Run(args(0), reader, Console.Out)
        End Using
        Return 0
    End Function

    ''' <summary>Plays the input against the script assembly until the input ends.</summary>
    Public Sub Run(scriptAssembly As String, reader As TextReader, output As TextWriter)
        World.Reset(output)
        scriptFile = scriptAssembly
        scripts.Clear()
        nextTick.Clear()
        events.Clear()
        input = reader
        inputAt = 0
        ended = False
        drawn = ""
        Do
            ReadDueInput()
            If ended Then Load()
            While events.Count > 0
                Dim raise As Action(Of Script) = events.Dequeue()
                For Each script In scripts
                    Deliver(script, raise)
                Next
            End While
            If ended Then Exit Do
            For Each script In scripts
                If World.Time >= nextTick(script) Then
                    nextTick(script) = World.Time + script.Interval
                    Deliver(script, Sub(s) s.RaiseTick())
                End If
            Next
            Draw()
            World.Pass(Frame)
        Loop
        World.Out = TextWriter.Null
    End Sub

    ''' <summary>Creates each script class of the assembly, with the scene already there.</summary>
    Private Sub Load()
        If scripts.Count > 0 Then Return
        For Each type In Assembly.LoadFrom(scriptFile).GetTypes()
            If type.IsSubclassOf(GetType(Script)) AndAlso Not type.IsAbstract Then
                Dim script As Script = DirectCast(Activator.CreateInstance(type), Script)
                scripts.Add(script)
                nextTick(script) = World.Time
            End If
        Next
    End Sub

    ''' <summary>Raises an event in the script; until its handler returns, no other event does.</summary>
    Private Sub Deliver(script As Script, raise As Action(Of Script))
        Try
            raise(script)
        Catch ex As InputEnded
        Catch ex As Exception
            World.Report("error in " & script.GetType().Name & ": " & ex.ToString())
        End Try
    End Sub

    ''' <summary>Script.Wait: game time passes and the input goes on, but no event reaches the script.</summary>
    Friend Sub PassTime(ms As Integer)
        Dim until As Integer = World.Time + ms
        Do
            ReadDueInput()
            If ended Then
                World.Out = TextWriter.Null
                Throw New InputEnded()
            End If
            If World.Time >= until Then Exit Do
            World.Pass(Math.Min(Frame, until - World.Time))
        Loop
    End Sub

    Private Sub Draw()
        Dim texts As New List(Of String)()
        For Each script In scripts
            Dim e As New GraphicsEventArgs()
            script.RaisePerFrameDrawing(e)
            texts.AddRange(e.Graphics.Texts)
        Next
        Dim now As String = String.Join(Environment.NewLine & "  ", texts)
        If now <> drawn Then World.Report("drawn:" & If(texts.Count = 0, " nothing", Environment.NewLine & "  " & now))
        drawn = now
    End Sub

    Private Sub ReadDueInput()
        While Not ended AndAlso World.Time >= inputAt
            Dim line As String = input.ReadLine()
            If line Is Nothing Then
                ended = True
            Else
                Perform(line.Split("#"c)(0).Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries))
            End If
        End While
    End Sub

    ''' <summary>One line of input: a part of the scene or an action of the player.</summary>
    Private Sub Perform(words() As String)
        If words.Length = 0 Then Return
        If {"down", "up", "console", "wait", "show"}.Contains(words(0)) Then Load()
        Select Case words(0)
            Case "ground"
                World.Ground = Number(words, 1)
            Case "player"
                Dim player As Ped = Game.LocalPlayer.Character
                If words(1) = "in" Then
                    player.WarpIntoVehicle(Named(World.Vehicles, words(2)), VehicleSeat.Driver)
                Else
                    player.Position = Point(words, 1)
                End If
                If Array.IndexOf(words, "health") > 0 Then player.Health = CInt(Number(words, Array.IndexOf(words, "health") + 1))
                If Array.IndexOf(words, "armor") > 0 Then player.Armor = CInt(Number(words, Array.IndexOf(words, "armor") + 1))
            Case "ped"
                Dim ped As Ped = World.Add(World.Peds, New Ped(), words(1))
                If words(2) = "driver" Then
                    ped.WarpIntoVehicle(Named(World.Vehicles, words(3)), VehicleSeat.Driver)
                Else
                    ped.Position = Point(words, 2)
                End If
            Case "car", "bike", "boat", "heli"
                Dim vehicle As Vehicle = World.Add(World.Vehicles, New Vehicle() With {.Model = New Model(0, words(0))}, words(1))
                vehicle.Position = Point(words, 2)
                If Array.IndexOf(words, "velocity") > 0 Then vehicle.Velocity = Point(words, Array.IndexOf(words, "velocity") + 1)
            Case "waypoint"
                Game.Waypoint = New Blip() With {.Position = Point(words, 1)}
            Case "look"
                Game.AimAt = Point(words, 1)
                Dim ahead As Vector3 = Game.AimAt.Value - Game.LocalPlayer.Character.Position
                ahead.Z = 0
                If ahead.Length > 0 Then Game.LocalPlayer.Character.Heading = ahead.Unit()
            Case "down", "up"
                Dim key As Keys = CType([Enum].Parse(GetType(Keys), words(1), True), Keys)
                If words(0) = "down" Then Game.Held.Add(key) Else Game.Held.Remove(key)
                Dim e As New KeyEventArgs(key, key Or Modifiers())
                events.Enqueue(Sub(s) s.RaiseKey(words(0) = "down", e))
            Case "console"
                Dim e As New ConsoleEventArgs(String.Join(" ", words.Skip(1)))
                events.Enqueue(Sub(s) s.RaiseConsoleCommand(e))
            Case "wait"
                inputAt += CInt(Number(words, 1))
            Case "show"
                Show()
            Case Else
                Throw New FormatException("Unknown input line: " & String.Join(" ", words))
        End Select
    End Sub

    Private Function Modifiers() As Keys
        Dim held As Func(Of Keys, Keys, Boolean) = Function(a, b) Game.isKeyPressed(a) OrElse Game.isKeyPressed(b)
        Return If(held(Keys.LShiftKey, Keys.RShiftKey), Keys.Shift, Keys.None) Or
            If(held(Keys.LControlKey, Keys.RControlKey), Keys.Control, Keys.None) Or
            If(held(Keys.LMenu, Keys.RMenu), Keys.Alt, Keys.None)
    End Function

    Private Function Number(words() As String, index As Integer) As Single
        Return Single.Parse(words(index), CultureInfo.InvariantCulture)
    End Function

    Private Function Point(words() As String, index As Integer) As Vector3
        Return New Vector3(Number(words, index), Number(words, index + 1), Number(words, index + 2))
    End Function

    Private Function Named(Of T As Entity)(list As List(Of T), name As String) As T
        Return list.First(Function(x) x.Name = name)
    End Function

    ''' <summary>Prints the state of the game: time scale, player, peds, vehicles, checkpoint, waypoint.</summary>
    Private Sub Show()
        Dim lines As New List(Of String) From {"state", "time scale " & Game.TimeScale.ToString(CultureInfo.InvariantCulture)}
        Dim player As Ped = Game.LocalPlayer.Character
        lines.Add("player at " & player.Position.ToString() & " health " & player.Health & " armor " & player.Armor &
                  If(player.isInVehicle(), " in " & player.CurrentVehicle.Name, " on foot") & If(player.Invincible, " invincible", ""))
        For Each ped In World.Peds.Where(Function(p) p IsNot player)
            lines.Add("ped " & ped.Name & " at " & ped.Position.ToString() & " velocity " & ped.Velocity.ToString() &
                      If(ped.isAlive, " health " & ped.Health, " dead") & If(ped.isOnFire, " on fire", "") &
                      If(ped.isInVehicle(), " in " & ped.CurrentVehicle.Name, ""))
        Next
        For Each vehicle In World.Vehicles
            lines.Add(vehicle.Model.Kind & " " & vehicle.Name & " at " & vehicle.Position.ToString() & " velocity " & vehicle.Velocity.ToString() &
                      " health " & vehicle.Health & " engine " & vehicle.EngineHealth & " tank " & vehicle.PetrolTankHealth &
                      String.Concat(vehicle.Seats.Select(Function(s) If(s.Key = VehicleSeat.Driver, " driver ", " passenger ") & s.Value.Name)) &
                      If(vehicle.DoorsOff.Count > 0, " doors off " & String.Join(",", vehicle.DoorsOff), ""))
        Next
        For Each checkpoint In World.Checkpoints.Where(Function(c) c.Visible)
            lines.Add("checkpoint at " & checkpoint.Position.ToString() & " diameter " & checkpoint.Diameter.ToString(CultureInfo.InvariantCulture))
        Next
        If Game.Waypoint IsNot Nothing Then lines.Add("waypoint at " & Game.Waypoint.Position.ToString())
        World.Report(String.Join(Environment.NewLine & "  ", lines))
    End Sub
End Module
