''' <summary>
''' Checks the float and throw-floating skills end to end: each test plays a session through Run and
''' reads back the positions and velocities the host prints. The shared Scene aims with RButton,
''' floats bob and then the taxi with D2, and ends at game time 100 + 100 + 600 + 100 + 3000 = 3900
''' ms, which is why the later messages are stamped [3900]. Scenes with no player line keep the
''' player the stub puts at the origin.
''' </summary>
Public Class FloatTests
    Const Scene As String = "ground 10
player 0 0 10
ped bob 0 20 10
car taxi 0 40 10
look 0 20 10
down RButton
wait 100
down D2
wait 100
up D2
wait 600
look 0 40 10
down D2
wait 100
up D2
wait 3000
show
"

    <Fact>
    Public Sub D2FloatsPedsAndCarsThatFollowThePlayer()
        ' Moving the player 100 m along x after both are afloat is what the x > 30 and x > 70
        ' checks measure: floated things trail the player while staying above the ground at 10.
        Dim output = Run(Scene & "player 100 0 10
wait 5000
show")
        ' D2 is first pressed after the 100 ms RButton wait, so the message is stamped [100].
        Assert.Contains("[100] message: Float my dear", output)
        Dim bob = Vec(Last(output, "ped bob")), taxi = Vec(Last(output, "car taxi"))
        Assert.True(bob(0) > 30 AndAlso bob(2) > 15, Last(output, "ped bob"))
        Assert.True(taxi(0) > 70 AndAlso taxi(2) > 15, Last(output, "car taxi"))
    End Sub

    <Fact>
    Public Sub AfterTabFloatingThingsHoldAboveTheirSpot()
        ' Tab is pressed before the scene and switches the float mode, so here bob must stay
        ' exactly at (0, 20) and the taxi at (0, 40) however far the player goes.
        Dim output = Run("down Tab" & vbLf & Scene & "player 100 0 10
wait 5000
show")
        Dim bob = Vec(Last(output, "ped bob")), taxi = Vec(Last(output, "car taxi"))
        Assert.Equal({0.0, 20.0}, {bob(0), bob(1)})
        Assert.InRange(bob(2), 13.0, 18.0)
        Assert.Equal({0.0, 40.0}, {taxi(0), taxi(1)})
        Assert.True(taxi(2) > 15, Last(output, "car taxi"))
    End Sub

    <Fact>
    Public Sub SlotsWrapAtMaxFloatingPedsAndTheEvictedPedFalls()
        Dim output = Run("ground 10
ped a 0 10 10
ped b 0 20 10
ped c 0 30 10
down RButton
look 0 10 10
down D2
wait 100
up D2
wait 600
look 0 20 10
down D2
wait 100
up D2
wait 600
look 0 30 10
down D2
wait 100
up D2
wait 5000
show", "[General]" & vbLf & "Max_floating_peds=2")
        ' Max_floating_peds=2 leaves room for two, so floating c pushes out a, the first one
        ' floated; a lands back on the ground at 10 while b and c stay up.
        Assert.Equal(10.0, Vec(Last(output, "ped a"))(2))
        Assert.True(Vec(Last(output, "ped b"))(2) > 15, output)
        Assert.True(Vec(Last(output, "ped c"))(2) > 15, output)
    End Sub

    <Fact>
    Public Sub D3ThrowsTheFloatingThingsAtTheTargetedCarOrPed()
        For Each target In {"car", "ped"}
            Dim output = Run(Scene & target & " target -30 30 10
look -30 30 10
down D3
wait 100
show")
            ' D3 is pressed right at the Scene's end, so the message carries its 3900 ms stamp.
            Assert.Contains("[3900] message: Throwing to targeted " & If(target = "car", "vehicle", "ped"), output)
            For Each thing In {"ped bob", "car taxi"}
                Dim velocity = Vec(Last(output, thing), 1)
                ' The target sits at x -30, so a strongly negative x velocity shows each floated
                ' thing was flung toward it.
                Assert.True(velocity(0) < -100 AndAlso velocity(1) > 0, Last(output, thing))
            Next
        Next
    End Sub

    <Fact>
    Public Sub D3WithoutATargetKeepsThemFloatingAndAThrowDropsThemOnRelease()
        Dim output = Run(Scene & "look 50 0 10
down D3
wait 200
up D3
wait 100
look -30 30 10
car target -30 30 10
down D3
wait 300
up D3
car other 30 30 10
look 30 30 10
wait 100
down D3
wait 300
show")
        Assert.Contains("[3900] message: Set the target...", output)
        Assert.Contains("[4200] message: Throwing to targeted vehicle", output)
        ' D3 with no target at 3900, a throw at 4200 and release at 4500; a new press at 4600,
        ' aimed at another car, must then print nothing.
        Assert.DoesNotContain("[4600] message", output)
        Dim bob = Last(output, "ped bob")
        Assert.True(Vec(bob, 1)(0) < 0, bob)
    End Sub
End Class
