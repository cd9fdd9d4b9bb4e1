''' <summary>
''' Checks the D1 auto-throw against a ped, a car and a helicopter. PressD1 holds RButton for 100 ms
''' before D1, so each first message is stamped [100].
''' </summary>
Public Class ThrowTests
    Const Scene As String = "ground 10
player 0 0 10
ped bob 0 25 10
look 0 25 10
"
    Const PressD1 As String = "down RButton
wait 100
down D1
up D1
"

    <Fact>
    Public Sub D1AtAPedThrowsTheNearestCarAtIt()
        Dim output = Run(Scene & "car taxi 10 30 10
car far 0 60 10
" & PressD1 & "wait 1400
show")
        Assert.Contains("[100] message: Your ride", output)
        Assert.Contains("[100] explosion at (10.0, 30.0, 10.0)", output)
        Dim taxi = Last(output, "car taxi")
        Assert.Contains("health -1 engine -1 tank -1", taxi)
        ' The taxi at (10, 30) and bob at (0, 25) give a direction of (-10, -5), so x velocity is
        ' held to about twice the negative y bound; car far, 35 m from bob against about 11 m for
        ' the taxi, is not picked and stays put.
        Assert.True(Vec(taxi, 1)(0) < -50 AndAlso Vec(taxi, 1)(1) < -25, taxi)
        Assert.Equal({0.0, 60.0, 10.0}, Vec(Last(output, "car far")))
    End Sub

    <Fact>
    Public Sub D1AtAPedWithNoCarNearDropsAFlamingObjectAndThrowsNothingElse()
        Dim output = Run(Scene & "car far 0 90 10
" & PressD1 & "wait 3000
show")
        Assert.Contains("[100] message: Your ride", output)
        Assert.Contains("fire at (0.0, 25.0, 39.8)", output)
        ' car far is 65 m from bob and is left alone; an object burning high above bob is dropped
        ' instead, and its explosion comes near the ground at 10.
        Assert.Matches("explosion at \(0.0, 25.0, 1[12]\.\d\)", output)
        Assert.EndsWith("dead", Last(output, "ped bob"))
        Assert.DoesNotContain("Rise and burn", output)
        Assert.Equal({0.0, 90.0, 10.0}, Vec(Last(output, "car far")))
    End Sub

    <Fact>
    Public Sub D1AtACarRisesAndBurnsIt()
        Dim output = Run("ground 10
car taxi 0 40 10
ped joe driver taxi
look 0 40 10
" & PressD1 & "wait 1500
show")
        Assert.Contains("[100] message: Rise and burn", output)
        ' With a driver aboard, the car gives two explosions, loses all six doors and ends both
        ' high and still rising.
        Assert.Equal(2, Regex.Matches(output, "explosion at").Count)
        Dim taxi = Last(output, "car taxi")
        Assert.EndsWith("doors off 0,1,2,3,4,5", taxi)
        Assert.Contains("tank -1", taxi)
        Assert.True(Vec(taxi)(2) > 15 AndAlso Vec(taxi, 1)(2) > 10, taxi)
    End Sub

    <Fact>
    Public Sub D1AtAHelicopterSteersACarIntoIt()
        Const Heli As String = "ground 10
player 0 0 10
heli h1 0 80 40
look 0 80 40
" & PressD1 & "wait 1000
show"
        Dim output = Run(Heli.Replace("player 0 0 10", "player 0 0 10" & vbLf & "car c1 20 -10 10"))
        Assert.Contains("[100] message: Heli down?", output)
        ' c1's explosion comes at [800], 700 ms after the press, and the car must then be within
        ' 25 m of the heli at (0, 80, 40).
        Assert.Contains("[800] explosion at (20.0, -10.0, 18.0)", output)
        Assert.Contains("[800] message: They have a Helicopter, i have telekinesis", output)
        Dim car = Vec(Last(output, "car c1"))
        Assert.True(Math.Sqrt(car(0) ^ 2 + (car(1) - 80) ^ 2 + (car(2) - 40) ^ 2) < 25, Last(output, "car c1"))

        output = Run(Heli)
        Assert.Contains("[800] explosion at (0.0, -5.0, 18.0)", output)
        ' With no car in the scene one is created; the heli is the first vehicle added, so the
        ' stub's naming calls the new car vehicle2, and it must pass y 50 toward the heli.
        Assert.True(Vec(Last(output, "car vehicle2"))(1) > 50, output)
    End Sub
End Class
