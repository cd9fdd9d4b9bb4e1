' Stand-in for ScriptHookDotNet's Script base class, its event arguments and the script's settings
' file, written from the script's calls. The host (Host.vb) creates each script and raises its events.

Namespace GTA

    Public MustInherit Class Script
        Public Property Interval As Integer
        Public ReadOnly Property Settings As SettingsFile

        Public Event Tick As EventHandler
        Public Event KeyDown(sender As Object, e As KeyEventArgs)
        Public Event KeyUp(sender As Object, e As KeyEventArgs)
        Public Event ConsoleCommand(sender As Object, e As ConsoleEventArgs)
        Public Event PerFrameDrawing(sender As Object, e As GraphicsEventArgs)

        ''' <summary>The settings file is named after the script, beside the script's assembly.</summary>
        Protected Sub New()
            Settings = New SettingsFile(Path.Combine(Path.GetDirectoryName(New Uri(Me.GetType().Assembly.CodeBase).LocalPath), Me.GetType().Name & ".ini"))
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        ''' <summary>Lets ms of game time pass while the script waits.</summary>
        Public Shared Sub Wait(ms As Integer)
            Host.PassTime(ms)
        End Sub

        Public Function Exists(thing As Entity) As Boolean
            Return thing IsNot Nothing AndAlso Not thing.Gone
        End Function

        Public Function Exists(blip As Blip) As Boolean
            ' Only the current waypoint blip counts as existing here, so any other Blip gives
            ' False, while the library asks the game whether that blip is still there.
            Return blip IsNot Nothing AndAlso blip Is Game.Waypoint
        End Function

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseKey(down As Boolean, e As KeyEventArgs)
            If down Then RaiseEvent KeyDown(Me, e) Else RaiseEvent KeyUp(Me, e)
        End Sub

        Friend Sub RaiseConsoleCommand(e As ConsoleEventArgs)
            RaiseEvent ConsoleCommand(Me, e)
        End Sub

        Friend Sub RaisePerFrameDrawing(e As GraphicsEventArgs)
            RaiseEvent PerFrameDrawing(Me, e)
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs

        Public ReadOnly Property Key As Keys
        Public ReadOnly Property KeyWithModifiers As Keys

        Friend Sub New(key As Keys, keyWithModifiers As Keys)
            Me.Key = key
            Me.KeyWithModifiers = keyWithModifiers
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs

        Public ReadOnly Property Command As String

        Friend Sub New(command As String)
            Me.Command = command
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs

        Public ReadOnly Property Graphics As New Graphics()
    End Class

    ''' <summary>What a script draws in one frame, kept as lines of text.</summary>
    Public Class Graphics
        Friend ReadOnly Texts As New List(Of String)()

        ''' <summary>
        ''' The x and y arguments are ignored and only the text is kept, whereas the library draws
        ''' the text at that position on the screen.
        ''' </summary>
        Public Sub DrawText(text As String, x As Single, y As Single)
            Texts.Add(text)
        End Sub
    End Class

    ''' <summary>An INI file: name=value lines under [category] headers.</summary>
    Public Class SettingsFile
        Private ReadOnly file As String
        Private ReadOnly categories As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(file As String)
            Me.file = file
        End Sub

        Public Sub Load()
            categories.Clear()
            If Not System.IO.File.Exists(file) Then Return
            Dim category As String = ""
            For Each line In System.IO.File.ReadAllLines(file)
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2).Trim()
                ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    Dim parts() As String = line.Split({"="c}, 2)
                    SetValue(parts(0).Trim(), category, parts(1).Trim())
                End If
            Next
        End Sub

        Public Sub Save()
            Dim lines As New List(Of String)()
            For Each category In categories
                lines.Add("[" & category.Key & "]")
                For Each entry In category.Value
                    lines.Add(entry.Key & "=" & entry.Value)
                Next
            Next
            System.IO.File.WriteAllLines(file, lines)
        End Sub

        ''' <summary>The stored value as a key, by name or number, or the default when missing.</summary>
        Public Function GetValueKey(name As String, category As String, defaultValue As Keys) As Keys
            Dim entries As Dictionary(Of String, String) = Nothing
            Dim value As String = Nothing
            Dim key As Keys
            If categories.TryGetValue(category, entries) AndAlso entries.TryGetValue(name, value) AndAlso [Enum].TryParse(value, True, key) Then
                Return key
            End If
            Return defaultValue
        End Function

        Public Sub SetValue(name As String, category As String, value As Object)
            If Not categories.ContainsKey(category) Then
                categories(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            End If
            categories(category)(name) = value.ToString()
        End Sub
    End Class

End Namespace
