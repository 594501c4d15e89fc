Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>J5 grab and release, J6 attacks with what is held, J18 keeping hit things from clean-up.</summary>
Public Class GrabTests

    <Fact>
    Public Sub GrabLiftsACarAndASecondPressDropsIt()
        Dim h As Host = Play.Start()
        Dim car As Vehicle = h.AddVehicle("admiral", 0, 1.2)
        ' A lamp pole touched too is left where it stands.
        Dim pole As GTA.Object = h.AddObject("CJ_LAMPPOST_1", -0.3, -0.4)
        h.Press(Keys.E)
        h.Run(300)
        ' After 300 ms the car must be attached and raised above Z 6.
        Assert.NotNull(car.AttachedTo)
        ' Only one thing is grabbed at a time, so the pole touched along with the car stays free.
        Assert.Null(pole.AttachedTo)
        Assert.True(car.Position.Z > 6)
        h.Run(1000)
        Assert.NotNull(car.AttachedTo)
        h.Press(Keys.E)
        h.Run(2000)
        Assert.Null(car.AttachedTo)
        ' After release the car falls back to its resting Z of 5.75, checked to 2 decimal places.
        Assert.Equal(5.75F, car.Position.Z, 2)
    End Sub

    <Fact>
    Public Sub GrabTakesADumpsterALampPoleAndAPed()
        Dim h As Host = Play.Start()
        Dim dumpster As GTA.Object = h.AddObject("BUST_CABINET_4", 0.3, -0.4)
        h.Press(Keys.E)
        h.Run(300)
        Assert.NotNull(dumpster.AttachedTo)
        h.Press(Keys.E)
        h.Run(300)
        Assert.Null(dumpster.AttachedTo)

        Dim pole As GTA.Object = h.AddObject("CJ_LAMPPOST_1", -0.3, -0.4)
        h.Press(Keys.E)
        h.Run(300)
        Assert.NotNull(pole.AttachedTo)
        ' The pole hangs two links deep: it is attached to something that is itself attached.
        Assert.NotNull(pole.AttachedTo.AttachedTo)
        h.Press(Keys.E)
        h.Run(300)

        Dim ped As Ped = h.AddPed(0, 1)
        h.Press(Keys.E)
        h.Run(300)
        ' A held ped is kept within 1 unit of the right hand bone and made invincible until it is
        ' released.
        Assert.True(ped.Position.DistanceTo(h.Player.Character.GetBonePosition(Bone.RightHand)) < 1)
        Assert.True(ped.Invincible)
        h.Press(Keys.E)
        h.Run(300)
        Assert.False(ped.Invincible)
        ' Releasing a ped must stop its euphoria grab task, not just turn invincibility off.
        Assert.Equal("euphoria grab stopped", ped.CurrentTask)
        ' After a ped the player walks again and can lift a car.
        Play.Tap(h, GameKey.MoveForward, 300)
        Dim car As Vehicle = h.AddVehicle("admiral", 0, h.Player.Character.Position.Y + 1.2F)
        h.Press(Keys.E)
        h.Run(300)
        Assert.NotNull(car.AttachedTo)
    End Sub

    <Fact>
    Public Sub GrabWithNothingInReachHoldsNothingAndSkipsDamagedPoles()
        Dim h As Host = Play.Start()
        Dim ped As Ped = h.AddPed(0, 3)
        Dim pole As GTA.Object = h.AddObject("CJ_LAMPPOST_1", 0, 0.5)
        ' Marking the pole damaged makes it ineligible, and the ped 3 units ahead is out of reach,
        ' so the press grabs nothing.
        h.MarkDamaged(pole)
        h.Press(Keys.E)
        h.Run(500)
        Assert.Null(pole.AttachedTo)
        Assert.False(ped.Invincible)
        ' The ped's Z staying at 6.0 shows it was neither lifted nor moved.
        Assert.Equal(6.0F, ped.Position.Z, 2)
    End Sub

    <Fact>
    Public Sub HeldCarIsThrownAlongTheCameraFartherWithMoreRage()
        Dim distances As New List(Of Single)
        ' The charges are Attack hold times in ms; Y is the forward axis here, so a car's Y after
        ' landing measures the throw.
        For Each charge As Integer In {100, 1500}
            Dim h As Host = Play.Start()
            Dim car As Vehicle = h.AddVehicle("admiral", 0, 1.2)
            h.Press(Keys.E)
            h.Run(300)
            Play.Tap(h, GameKey.Attack, charge)
            h.Run(3000)
            Assert.Null(car.AttachedTo)
            distances.Add(car.Position.Y)
        Next
        Assert.True(distances(0) > 5)
        ' The 1500 ms charge must throw more than 5 units farther than the 100 ms one.
        Assert.True(distances(1) > distances(0) + 5)
    End Sub

    <Fact>
    Public Sub HeldCarThatStopsExistingLeavesTheHandsFree()
        Dim h As Host = Play.Start()
        Dim car As Vehicle = h.AddVehicle("admiral", 0, 1.2)
        h.Press(Keys.E)
        h.Run(300)
        ' The car is confirmed to hang from the player before it is deleted.
        Assert.Contains(h.Entities, Function(e) e.AttachedTo Is h.Player.Character)
        h.Delete(car)
        h.Run(100)
        ' Script.Exists skips the deleted car, so this checks that no living entity is still
        ' attached to anything.
        Assert.DoesNotContain(h.Entities, Function(e) Script.Exists(e) AndAlso e.AttachedTo IsNot Nothing)
    End Sub

    <Fact>
    Public Sub GrabbedPedIsSlammedToDeath()
        Dim h As Host = Play.Start()
        Dim ped As Ped = h.AddPed(0, 1)
        h.Press(Keys.E)
        h.Run(300)
        Play.Tap(h, GameKey.Attack)
        h.Run(3000)
        Assert.Equal(0, ped.Health)
        ' The player must be unfrozen once the slam ends; a freeze left in place would keep the
        ' Hulk stuck.
        Assert.False(h.Player.Character.FreezePosition)
    End Sub

    <Fact>
    Public Sub LampPoleSwingsRightLeftAndDownAndKnocksPedsOver()
        Dim h As Host = Play.Start()
        h.AddObject("CJ_LAMPPOST_1", 0, 0.5)
        h.Press(Keys.E)
        h.Run(300)
        Dim ped As Ped = h.AddPed(0, 4)
        Dim first As Integer = h.Events.Count
        Play.Tap(h, GameKey.Attack)
        h.Run(500)
        Assert.True(ped.isRagdoll)
        For i As Integer = 1 To 2
            h.Run(1000)
            Play.Tap(h, GameKey.Attack)
        Next
        ' The search strings include the clip rates 1.2, 1.5 and 1.2, so a clip played at another
        ' rate does not count.
        Dim right As Integer = LogIndex(h, """swing_right"", 1.2", first)
        Dim left As Integer = LogIndex(h, """swing_left"", 1.5", first)
        Dim ground As Integer = LogIndex(h, """swing_ground"", 1.2", first)
        ' The swings must appear in the order right, left, ground, each after the first tap.
        Assert.True(right >= 0 AndAlso right < left AndAlso left < ground)
    End Sub

    <Fact>
    Public Sub LiftedCarsNeighboursAreKeptForTheMissionAWhile()
        Dim h As Host = Play.Start()
        Dim ped As Ped = h.AddPed(5, 0)
        h.AddVehicle("admiral", 0, 1.2)
        h.Press(Keys.E)
        h.Run(100)
        ' A ped 5 units to the side of the lifted car is marked required for the mission within
        ' 100 ms, and that mark is cleared again within another 2000 ms.
        Assert.True(ped.isRequiredForMission)
        h.Run(2000)
        Assert.False(ped.isRequiredForMission)
    End Sub

End Class
