' Drives the built script through the host, as a user does, and reads what the host printed.

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Play
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly SettingsPath As String = Path.Combine(Folder, "TelekinesisPowers.ini")

    ''' <summary>Plays the input with a fresh settings file (or the one given); returns the output.</summary>
    Public Function Run(input As String, Optional settings As String = Nothing) As String
        File.Delete(SettingsPath)
        If settings IsNot Nothing Then File.WriteAllText(SettingsPath, settings)
        Dim output As New StringWriter()
        Host.Run(Path.Combine(Folder, "App.dll"), New StringReader(input), output)
        Assert.DoesNotContain("error in", output.ToString())
        Return output.ToString()
    End Function

    ''' <summary>The last line of the output that starts with the text, leading spaces aside.</summary>
    Public Function Last(output As String, start As String) As String
        Dim found = output.Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.Trim().StartsWith(start)).LastOrDefault()
        Assert.True(found IsNot Nothing, "no line starts with " & start & " in" & vbLf & output)
        Return found.Trim()
    End Function

    ''' <summary>The n-th (x, y, z) of the line: 0 is the position, 1 the velocity.</summary>
    Public Function Vec(line As String, Optional n As Integer = 0) As Double()
        Dim m = Regex.Matches(line, "\((-?[\d.]+), (-?[\d.]+), (-?[\d.]+)\)")(n)
        Return {CDbl(m.Groups(1).Value), CDbl(m.Groups(2).Value), CDbl(m.Groups(3).Value)}
    End Function
End Module
