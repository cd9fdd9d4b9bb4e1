
''' <summary>
''' Covers the settings file and the on/off switches: loading writes every default key to
''' TelekinesisPowers.ini, a user's own value survives, the console command TK toggles all powers,
''' and Tab flips and saves the float mode. Run deletes the file before each session unless settings
''' are passed, so a test that needs saved state feeds the file back in.
''' </summary>
Public Class LoadAndSwitchTests
    <Fact>
    Public Sub LoadWritesEveryDefaultAndKeepsTheUsersKey()
        Run("wait 100")
        Dim written = File.ReadAllLines(SettingsPath)
        Assert.Equal({"[Hotkeys]", "Skill_ThrowAuto=D1", "Skill_FloatThings=D2", "Skill_ThrowFloatingThings=D3",
                      "Skill_WarpToVehicle=D4", "Skill_WarpToAnywhere=D5", "Skill_WarpToWaypoint=D6", "SlowMotion=LMenu",
                      "Aim=RButton", "Nitro=LShiftKey", "Nitro_boat_bike=MButton", "SuperHidraulics=LControlKey", "ShowHelp=F1",
                      "[General]", "Max_floating_peds=20", "Max_floating_vehicles=20", "AutoHeal=1", "FloatThings_follow_player=1",
                      "Safe_Warp_to_Vehicle=0", "getTargeted_Vehicle_around=1", "getTargeted_Ped_around=1",
                      "getTargeted_Object_around=1", "getTargeted_Helicopter_around=3", "Hidraulics_Force=7"}, written)

        ' With ShowHelp rebound to F2, F1 pressed at 0 must draw nothing and F2 at 100 must draw
        ' the help, while the keys the user left out are still written with their defaults.
        Dim output = Run("down F1" & vbLf & "wait 100" & vbLf & "down F2" & vbLf & "wait 100", "[Hotkeys]" & vbLf & "ShowHelp=F2")
        Assert.Contains("ShowHelp=F2", File.ReadAllLines(SettingsPath))
        Assert.Contains("Skill_ThrowAuto=D1", File.ReadAllLines(SettingsPath))
        Assert.DoesNotContain("[0] drawn:", output)
        Assert.Contains("[100] drawn:", output)
        Assert.Contains("Skill Key 1: Throw targeted ped/vehicle automatically", output)
    End Sub

    <Fact>
    Public Sub ConsoleTkSwitchesThePowersOffAndOn()
        ' Health stays at 50 through a second here, unlike the rise PlayerTests sees, so healing
        ' stops along with the powers; F1 is pressed again after TK turns them back on, giving
        ' exactly one help drawing, at 1000.
        Dim output = Run("player 0 0 0 health 50" & vbLf & "console TK" & vbLf & "down F1" & vbLf & "wait 1000" & vbLf & "show" & vbLf &
                         "console TK" & vbLf & "up F1" & vbLf & "down F1" & vbLf & "wait 100")
        Assert.Contains("[0] message: Telekinesis powers OFF", output)
        Assert.Contains("player at (0.0, 0.0, 0.0) health 50 armor 0", output)
        Assert.Contains("[1000] message: Telekinesis powers ON", output)
        Assert.Contains("[1000] drawn:", output)
        Assert.Equal(1, Regex.Matches(output, "drawn:").Count)
    End Sub

    <Fact>
    Public Sub TabSwitchesTheFloatModeAndSavesIt()
        Dim output = Run("down Tab" & vbLf & "wait 100")
        Assert.Contains("[0] message: FloatThings dont follow player...", output)
        Assert.Contains("FloatThings_follow_player=0", File.ReadAllLines(SettingsPath))
        ' The saved file is passed back in, so this Tab starts from follow=0 and flips it to 1.
        output = Run("down Tab" & vbLf & "wait 100", File.ReadAllText(SettingsPath))
        Assert.Contains("[0] message: FloatThings will follow player...", output)
        Assert.Contains("FloatThings_follow_player=1", File.ReadAllLines(SettingsPath))
    End Sub
End Class
