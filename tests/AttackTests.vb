Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>J7 punch combo, J8 ground punch, J9 thunder clap, J11 targeted leap.</summary>
Public Class AttackTests

    ''' <summary>
    ''' Keeps only events logged from index from onward that contain ", 0.001)", splits each on
    ''' double quotes and takes piece 3, the text of the second quoted string: a line shaped a "x" b
    ''' "y", 0.001) yields y. Lines with fewer than two quoted strings would throw. The clips are
    ''' joined with spaces in log order, so the assertions check sequence as well as membership.
    ''' </summary>
    Private Shared Function ClipsPlayed(ByVal h As Host, ByVal from As Integer) As String
        Return String.Join(" ", h.Events.Skip(from).Where(Function(line) line.Contains(", 0.001)")).
            Select(Function(line) line.Split(""""c)(3)))
    End Function

    <Fact>
    Public Sub PunchesHookRightHookLeftThenSlamHittingPedsAndCars()
        Dim h As Host = Play.Start()
        Dim ped As Ped = h.AddPed(0, 1.5)
        Dim car As Vehicle = h.AddVehicle("admiral", 1.5, 1.5)
        ' Taking the count before the first tap keeps the setup's events out of ClipsPlayed.
        Dim first As Integer = h.Events.Count
        Play.Tap(h, GameKey.Attack)
        h.Run(400)
        ' A single punch should both take the ped down to 100 health and ragdoll it.
        Assert.Equal(100, ped.Health)
        Assert.True(ped.isRagdoll)
        Assert.True(Logged(h, "break_car_door(" & car.ToString() & ", 0"))
        ' The car must end up more than 2 units from its spawn point, so the punch has to move it
        ' and not just log a door break.
        Assert.True(car.Position.DistanceTo(New Vector3(1.5F, 1.5F, 5.75F)) > 2)
        Play.Tap(h, GameKey.Attack)
        h.Run(400)
        Play.Tap(h, GameKey.Attack)
        h.Run(400)
        ' Three taps 400 ms apart give the full combo: right hook, left hook, then the slam clip.
        Assert.Equal("hook_r_long hook_l_long pickuprubbish", ClipsPlayed(h, first))
    End Sub

    <Fact>
    Public Sub PunchNearADownedPedIsAGroundAttackAndTheSlamBecomesAHookAtSpeed()
        Dim h As Host = Play.Start()
        Dim ped As Ped = h.AddPed(0, 1)
        ped.Die()
        Play.Tap(h, GameKey.Attack)
        h.Run(400)
        Assert.True(Logged(h, "explosion Default at (0, 1, 5) radius 0.5"))
        ' A key held into a hit chains one attack: a body ahead makes it one ground attack, not one a tick.
        h = Play.Start()
        h.Hold(GameKey.Attack, 400)
        h.Run(10)
        ped = h.AddPed(0, h.Player.Character.Position.Y + 1.5F)
        ped.Die()
        h.Run(1000)
        ' The count is exactly 1, so this fails if the held key fires a ground attack on every
        ' tick for the next 1000 ms.
        Assert.Equal(1, h.Events.Where(Function(line) line.Contains("radius 0.5")).Count())
        h = Play.Start()
        Dim first As Integer = h.Events.Count
        Play.Tap(h, GameKey.Attack)
        h.Run(200)
        Play.Tap(h, GameKey.Attack)
        h.Run(200)
        h.Hold(GameKey.MoveForward)
        h.Hold(GameKey.Sprint)
        h.Run(100)
        ' No h.Run follows this tap, so the third clip must already be logged when Play.Tap
        ' returns; sprinting is what turns the slam into a third hook.
        Play.Tap(h, GameKey.Attack)
        Assert.Equal("hook_r_long hook_l_long hook_r_long", ClipsPlayed(h, first))
    End Sub

    <Fact>
    Public Sub GroundPunchChargesRageJumpsAndSendsAShockwave()
        Dim h As Host = Play.Start()
        Dim ped As Ped = h.AddPed(0, 6)
        Dim car As Vehicle = h.AddVehicle("admiral", 3, 8)
        Play.Tap(h, Keys.Q, 500)
        h.Run(100)
        ' Field reads the script's rageMeter directly; a 500 ms Q charge must take it past 30.
        Assert.True(Field(Of Double)("rageMeter") > 30)
        Assert.True(Logged(h, "SET_CAM_SHAKE"))
        Assert.Equal(100, ped.Health)
        Assert.Equal(500, car.EngineHealth)
        ' The ground punch's shockwave has to send the ped upward faster than 5.
        Assert.True(ped.Velocity.Z > 5)
    End Sub

    <Fact>
    Public Sub ThunderClapThrowsWhatIsInFrontAndSparesWhatIsBehind()
        Dim h As Host = Play.Start()
        Dim front As Ped = h.AddPed(0, 5)
        Dim behind As Ped = h.AddPed(0, -5)
        Dim car As Vehicle = h.AddVehicle("admiral", 3, 8)
        h.Press(Keys.T)
        h.Run(100)
        Assert.True(Logged(h, "trigger_close_vfx_thunder"))
        Assert.True(front.isRagdoll)
        Assert.Equal(100, front.Health)
        Assert.True(front.Velocity.Y > 5)
        ' The ped 5 units behind keeps 200 health, while the one 5 units in front drops to 100 and
        ' is thrown along +Y.
        Assert.Equal(200, behind.Health)
        Assert.Equal(800, car.EngineHealth)
    End Sub

    <Fact>
    Public Sub LeapAttackFliesAtTheAimedCarAndHitsIt()
        Dim h As Host = Play.Start()
        h.Turn(0, -3)
        ' A second leap in the same session goes for its own aimed car too.
        For leap As Integer = 1 To 2
            Dim car As Vehicle = h.AddVehicle("admiral", 0, h.Player.Character.Position.Y + 20)
            h.Hold(GameKey.Aim, 100)
            ' 4 has no name in GameKey, so the raw value is cast and passed as is.
            h.Hold(CType(4, GameKey), 100)
            h.Run(100)
            Assert.True(Logged(h, "general_explosions_molotov_woof_near1_2"))
            ' A petrol tank health of -1 shows the leap blew up the car and did not just reach it.
            Assert.Equal(-1, car.PetrolTankHealth)
            Assert.True(h.Player.Character.Position.DistanceTo(car.Position) < 3)
            Assert.True(Logged(h, "native SET_CAM_SHAKE(script camera, 0, 300)"))
            ' Running 2000 ms lets the first leap settle before the second car is placed 20 units
            ' ahead of the player's new position.
            h.Run(2000)
        Next
        ' A ped that moves once the Hulk takes off is hit where it is now.
        Dim ped As Ped = h.AddPed(h.Player.Character.Position.X, h.Player.Character.Position.Y + 15)
        Dim movedTo As Vector3 = ped.Position + New Vector3(6, 0, 0)
        ' The handler moves the ped the moment the launch sound is recorded, so the leap passes
        ' only if its target is read again during flight.
        AddHandler h.Recorded, Sub(line) If line.Contains("molotov_woof_near1_2") Then ped.Position = movedTo
        h.Hold(GameKey.Aim, 100)
        h.Hold(CType(4, GameKey), 100)
        h.Run(100)
        Assert.True(h.Player.Character.Position.DistanceTo(movedTo) < 3)
    End Sub

End Class
