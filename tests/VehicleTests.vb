''' <summary>
''' Checks in-car powers: the hydraulics jump, nitro keyed by vehicle kind, and a ground marker when
''' aiming from a helicopter.
''' </summary>
Public Class VehicleTests
    <Fact>
    Public Sub LControlKeyMakesTheCarJumpOnlyFromItsWheels()
        Dim output = Run("car mine 0 0 0
player in mine
down LControlKey
up LControlKey
wait 100
down LControlKey
up LControlKey
wait 200
show")
        Assert.Contains("[0] message: Hidraulics? Yeah", output)
        Dim car = Last(output, "car mine")
        ' The second press at 100 comes while the car is in the air and adds nothing, so at 300 it
        ' is only 1 to 2 m up and still rising at 2 to 4 m/s.
        Assert.InRange(Vec(car)(2), 1.0, 2.0)
        Assert.InRange(Vec(car, 1)(2), 2.0, 4.0)
    End Sub

    <Fact>
    Public Sub NitroSpeedsUpACarAndABikeOnlyWithItsOwnKey()
        Dim output = Run("car mine 0 0 0 velocity 0 20 0
bike moto 50 0 0 velocity 20 0 0
player in mine
down LShiftKey
wait 1000
show
up LShiftKey
player in moto
down LShiftKey
wait 1000
show
down MButton
wait 1000
show")
        Assert.Contains("[0] message: Supernatural Nitro? Yeah", output)
        Dim states = output.Split({"state"}, StringSplitOptions.None)
        Assert.True(Vec(Last(states(1), "car mine"), 1)(1) > 20, states(1))
        ' LShiftKey gives the bike nothing, so its 20 m/s along x falls below 10 under the stub's
        ' drag; MButton then lifts it by more than half again.
        Assert.True(Vec(Last(states(2), "bike moto"), 1)(0) < 10, states(2))
        Assert.Contains("[2000] message: Supernatural Nitro? Yeah", output)
        Assert.True(Vec(Last(states(3), "bike moto"), 1)(0) > Vec(Last(states(2), "bike moto"), 1)(0) * 1.5, states(3))
    End Sub

    <Fact>
    Public Sub AimingFromAHelicopterMarksTheGroundUnderTheAim()
        Dim output = Run("ground 10
heli chopper 0 0 60
player in chopper
look 0 50 10
wait 200
show
down RButton
wait 200
show")
        ' The [200] state, before RButton, has no marker; once aiming, the checkpoint sits on the
        ' ground at 10.
        Assert.DoesNotContain("checkpoint", Last(output, "[200] state"))
        Assert.Contains("checkpoint at (0.0, 74.2, 10.0) diameter 2", output)
    End Sub
End Class
