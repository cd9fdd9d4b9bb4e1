''' <summary>
''' Checks the three warps: D4 into the aimed car's driver seat, D5 to an aimed spot, and D6 to the
''' waypoint. Taxi holds RButton for 100 ms, presses D4 and gives the warp 6 s to finish.
''' </summary>
Public Class WarpTests
    Const Taxi As String = "car taxi 0 40 10
ped joe driver taxi
down RButton
wait 100
down D4
up D4
wait 6000
show"

    <Fact>
    Public Sub D4WarpsThePlayerIntoTheDriversSeatOnFootOrFromAnotherCar()
        ' Starting on foot or seated in another car, both runs must end alike: the player drives
        ' the taxi and joe lies dead past y 45.
        For Each start In {"player 0 0 10" & vbLf & "look 0 40 10", "car mine 0 0 10" & vbLf & "player in mine" & vbLf & "look 0 40 8.5"}
            Dim output = Run("ground 10" & vbLf & start & vbLf & Taxi)
            Assert.Contains("[100] message: ''myWarp'' to vehicle", output)
            Assert.Contains("player at (0.0, 40.0, 10.0) health 100", Last(output, "player at"))
            Assert.EndsWith("in taxi", Last(output, "player at"))
            Assert.EndsWith("driver player", Last(output, "car taxi"))
            Dim joe = Last(output, "ped joe")
            Assert.EndsWith("dead", joe)
            Assert.True(Vec(joe)(1) > 45, joe)
        Next
    End Sub

    <Fact>
    Public Sub AMissWidensTheNextVehicleSearch()
        Dim output = Run("ground 10
car taxi 0 220 10
look 0 220 10
down RButton
wait 100
down D4
wait 100
up D4
wait 100
down D4
wait 100
up D4
wait 6000
show")
        ' StartsWith proves the first D4 at 100, with the taxi 220 m off, printed nothing; the
        ' second press at 300 finds it.
        Assert.StartsWith("[300] message: ''myWarp'' to vehicle", output)
        Assert.EndsWith("in taxi", Last(output, "player at"))
    End Sub

    <Fact>
    Public Sub HoldingD5MarksTheSpotAndReleasingItFliesThere()
        Dim output = Run("ground 10
look 0 30 10
down RButton
wait 100
down D5
wait 500
show
up D5
wait 4000
show")
        ' While D5 is held the marker lies on the ground at y 10.5; release at 600 flies the
        ' player there, and the marker is gone by 4600.
        Assert.Contains("checkpoint at (0.0, 10.5, 10.0) diameter 2", output)
        Assert.Contains("[600] message: ''myWarp'' to anywhere", output)
        Dim player = Vec(Last(output, "player at"))
        Assert.InRange(player(1), 9.5, 11.5)
        Assert.DoesNotContain("checkpoint", Last(output, "[4600] state"))
    End Sub

    <Fact>
    Public Sub D6FliesToTheWaypointAndAsksForOneWhenThereIsNone()
        Dim output = Run("ground 10
waypoint 300 400 10
down D6
wait 300
show
up D6
wait 15000
show
down D6
up D6
wait 100")
        ' While D6 is held the player stands at y 5.3 with armor 3 and invincible; after 15 s they
        ' are within 10 m of (300, 400), where the stub clears the waypoint, so the press at 15300
        ' asks for a new one.
        Assert.Contains("player at (0.0, 5.3, 10.0) health 100 armor 3 on foot invincible", output)
        Assert.Contains("[320] message: Hold tight... you will fly", output)
        Assert.Contains("message: Here we are", output)
        Dim player = Vec(Last(output, "player at"))
        Assert.InRange(player(0), 290, 310)
        Assert.InRange(player(1), 390, 410)
        Assert.DoesNotContain("waypoint at", output.Substring(output.LastIndexOf("state")))
        Assert.Contains("[15300] message: Set the waypoint...", output)
    End Sub
End Class
