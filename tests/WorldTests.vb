Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>J14 rockets, J15 police response, J17 controller input.</summary>
Public Class WorldTests

    <Fact>
    Public Sub CaughtRocketIsThrownBackAtTheAimedPed()
        Dim h As Host = Play.Start()
        ' Both peds stand about 20 m from the origin, and the second one lies 30° off the forward
        ' axis (20·sin30 = 10, 20·cos30 ≈ 17.3).
        h.AddPed(0, 20)
        h.AddPed(-10, 17.3F)
        ' Caught again, a rocket leaves the hand and goes for the newly aimed ped, here one below the line of sight.
        For Each aim As String() In {New String() {"0", "0", "(0, 19."}, New String() {"30", "3", "(-9."}}
            h.Turn(CSng(aim(0)), CSng(aim(1)))
            h.Hold(Keys.E)
            ' The rocket spawns 8 m ahead at 6.5 m up and flies back toward the player at 20 m/s
            ' while E is held.
            h.AddObject("cj_rpg_rocket", 0, 8, 6.5F, New Vector3(0, -20, 0))
            h.Run(600)
            h.Release(Keys.E)
            ' Single fails unless exactly one rocket is attached, and that rocket must hang on the
            ' player, who stays on his feet.
            Assert.Equal(h.Player.Character, CType(h.Entities.Single(Function(e) e.Model.Name = "cj_rpg_rocket" AndAlso e.AttachedTo IsNot Nothing).AttachedTo, Ped))
            Assert.False(h.Player.Character.isRagdoll)
            Play.Tap(h, GameKey.Aim)
            h.Run(1500)
            ' Last is used because the first pass's explosion is still in the log.
            Dim explosion As String = h.Events.Last(Function(line) line.Contains("explosion Rocket"))
            Assert.Contains(aim(2), explosion)
        Next
    End Sub

    <Fact>
    Public Sub RocketNotCaughtKnocksThePlayerDownAndAThrowWithNoHitTimesOut()
        Dim h As Host = Play.Start()
        ' With E not held, the rocket reaches the player and its hit is logged with radius 0.35.
        h.AddObject("cj_rpg_rocket", 0, 8, 6.5F, New Vector3(0, -20, 0))
        h.Run(600)
        Assert.True(Logged(h, "radius 0.35"))
        h.Run(2000)
        ' After 2000 ms to get back up, the player turns to the second value of 60 before catching
        ' and throwing.
        h.Turn(0, 60)
        h.Hold(Keys.E)
        h.AddObject("cj_rpg_rocket", 0, 8, 6.5F, New Vector3(0, -20, 0))
        h.Run(600)
        h.Release(Keys.E)
        Play.Tap(h, GameKey.Aim)
        h.Run(5000)
        Dim explosion As String = h.Events.Last(Function(line) line.Contains("explosion Rocket"))
        ' Thrown up into the sky, it hits nothing and goes off at its time-out.
        Assert.Matches("explosion Rocket at \([-0-9.]+, [0-9.]+, [0-9]{3}\.", explosion)
    End Sub

    <Fact>
    Public Sub PoliceRespondToTheRampage()
        ' Turning on only after the peds and the helicopter exist lets the test see how they
        ' respond to the change.
        Dim h As Host = Play.Start(turnOn:=False)
        Dim cop As Ped = h.AddPed(5, 5, cop:=True)
        Dim civilian As Ped = h.AddPed(-5, 5)
        h.AddVehicle("annihilator", 0, -40, 6)
        h.Press(Keys.H)
        h.Run(3000)
        Assert.Equal("flee from ped 1", civilian.CurrentTask)
        Assert.Equal(2, h.WantedLevel)
        Assert.True(Logged(h, "FIRE_SINGLE_BULLET"))
        ' Raising the wanted level to 4 makes the existing cop switch to a rocket launcher within
        ' 2500 ms.
        h.WantedLevel = 4
        h.Run(2500)
        Assert.Equal(Weapon.Heavy_RocketLauncher, cop.Weapons.Current)
        ' The second rocket goes to a cop who comes later, and each ped is listed once.
        Dim second As Ped = h.AddPed(-30, 0, cop:=True)
        h.Run(2500)
        Assert.Equal(Weapon.Heavy_RocketLauncher, second.Weapons.Current)
        ' The script's private list must not repeat any ped, even after a later cop has been
        ' added.
        Dim normalGuns As List(Of Ped) = Field(Of List(Of Ped))("copsWithNormalGuns")
        Assert.Equal(normalGuns.Distinct().Count(), normalGuns.Count)
    End Sub

    <Fact>
    Public Sub WantedLevelNeverStaysAtOneAndRisesAfterMoreThanFiveHits()
        Dim h As Host = Play.Start()
        ' A wanted level of 1 is lifted to 2 within a second.
        h.WantedLevel = 1
        h.Run(1000)
        Assert.Equal(2, h.WantedLevel)
        For i As Integer = 1 To 5
            h.AddPed(0, 6 + i)
        Next
        Play.Tap(h, Keys.Q, 300)
        h.Run(1000)
        Assert.Equal(2, h.WantedLevel)
        ' A sixth ped takes the next tap's hits past five, and the level rises to 3.
        h.AddPed(0, 7)
        Play.Tap(h, Keys.Q, 300)
        h.Run(1000)
        Assert.Equal(3, h.WantedLevel)
    End Sub

    <Fact>
    Public Sub ControllerButtonsAndSticksAreReadOnlyWithAController()
        Dim h As Host = Play.Start(turnOn:=False)
        Dim pad As New XControls()
        h.PadButtons.Add(pad.BUTTON_A)
        ' The button is in the host's pressed set, yet it reads up until PadConnected is true.
        Assert.False(pad.isButtonDown(pad.BUTTON_A))
        h.PadConnected = True
        h.PadSticks(0) = 100
        h.PadSticks(3) = -50
        Assert.True(pad.isButtonDown(pad.BUTTON_A))
        Assert.False(pad.isButtonDown(pad.BUTTON_B))
        ' Stick values are only read by this update call. Host stick slots 0 and 3 come back as
        ' the left stick's X and the right stick's Y.
        pad.UpdateAnalogueSticksData()
        Assert.Equal(100, pad.leftStick_x.Value)
        Assert.Equal(-50, pad.rightStick_y.Value)
    End Sub

End Class
