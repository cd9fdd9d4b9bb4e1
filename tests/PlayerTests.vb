''' <summary>
''' Checks the player-wide effects: slow motion while LMenu is held, health and armor regeneration,
''' and F1 toggling the help.
''' </summary>
Public Class PlayerTests
    <Fact>
    Public Sub LMenuSlowsTimeWhileHeld()
        Dim output = Run("down LMenu
wait 200
show
up LMenu
wait 200
show")
        Assert.Contains("[0] message: Hey, slow down...", output)
        Assert.Contains("[200] state" & vbLf & "  time scale 0.3", output)
        Assert.Contains("[400] state" & vbLf & "  time scale 1", output)
    End Sub

    <Fact>
    Public Sub HealthAndArmorRiseByOneATickUpTo100()
        Dim output = Run("player 0 0 0 health 50 armor 95
wait 1000
show")
        ' One second lifts health from 50 to 60, but armor stops at 100 instead of reaching 105.
        Assert.Contains("player at (0.0, 0.0, 0.0) health 60 armor 100", output)
    End Sub

    <Fact>
    Public Sub F1ShowsTheHelpAndF1AgainHidesIt()
        Dim output = Run("down F1
up F1
wait 200
down F1
up F1
wait 200")
        Assert.Contains("[0] drawn:" & vbLf & "  Hold Aim key and press the skill key...", output)
        Assert.Contains("To switch the float mode press Tab", output)
        Assert.Contains("[200] drawn: nothing", output)
    End Sub
End Class
