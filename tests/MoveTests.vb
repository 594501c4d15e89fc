Imports GTA
Imports Xunit

''' <summary>J3 HUD, J4 passive tick, J10 big jump, J12 wall climb, J13 aim mode, J16 sprint and footsteps.</summary>
Public Class MoveTests

    <Fact>
    Public Sub HudDrawsRageHealthCrosshairAndMessages()
        Dim h As Host = Play.Start()
        Assert.Contains(h.LastFrame, Function(line) line.EndsWith("Health: " & h.Player.Character.Health))
        ' Drawn lines begin with "line". None show until Aim is held, and then the crosshair is
        ' four of them.
        Assert.DoesNotContain(h.LastFrame, Function(line) line.StartsWith("line"))
        h.Hold(GameKey.Aim)
        h.Run(40)
        Assert.Equal(4, h.LastFrame.Where(Function(line) line.StartsWith("line")).Count())
        h.Release(GameKey.Aim)
        ' The message asks for 3000 ms, and the test checks it is shown after 100 ms and gone by
        ' 5200 ms.
        THulk.msg("Smash", 3000)
        h.Run(100)
        Assert.Contains(h.LastFrame, Function(line) line.Contains("Smash"))
        h.Run(5100)
        Assert.DoesNotContain(h.LastFrame, Function(line) line.Contains("Smash"))
    End Sub

    <Fact>
    Public Sub PassiveTickHealsAndSwimsFasterWithSplashes()
        Dim h As Host = Play.Start()
        Dim p As Ped = h.Player.Character
        Dim health As Integer = p.Health
        ' Three seconds of the passive tick must raise health above its value at the start.
        h.Run(3000)
        Assert.True(p.Health > health)
        ' A ground height of -3 puts the player in water, and a second passes so swimming can
        ' begin before sprint is held.
        h.GroundHeight = -3
        h.Run(1000)
        h.Hold(GameKey.MoveForward)
        h.Hold(GameKey.Sprint)
        h.Run(2000)
        ' A swimmer left alone sprints at 2 m/s.
        Assert.True(p.Velocity.Length() > 3)
        Assert.True(Logged(h, "trigger_PTFX(""break_water_barrel"""))
    End Sub

    <Fact>
    Public Sub RageDecaysWithShoutsDownToTen()
        Dim h As Host = Play.Start()
        ' Holding Q for 1500 ms builds rage past 50 and records a shout time.
        Play.Tap(h, Windows.Forms.Keys.Q, 1500)
        h.Run(1000)
        Assert.True(Field(Of Double)("rageMeter") > 50)
        Assert.True(Field(Of Double)("timeLastShout") > 0)
        ' Fifteen seconds later rage has fallen exactly to 10 and no further, which makes 10 the
        ' floor.
        h.Run(15000)
        Assert.Equal(10.0, Field(Of Double)("rageMeter"))
    End Sub

    <Fact>
    Public Sub AimingLaunchesABigJumpThatLandsWithAShockwave()
        ' The ped two metres away along each axis is close enough for the landing shockwave to
        ' knock it down or hurt it.
        Dim h As Host = Play.Start()
        Dim ped As Ped = h.AddPed(2, 2)
        Play.Tap(h, GameKey.Aim, 200)
        Assert.True(Logged(h, "EXPLOSION_WOOF"))
        ' A short Aim tap must log the launch sound and leave an upward speed above 10 m/s.
        Assert.True(h.Player.Character.Velocity.Z > 10)
        h.Run(6000)
        Assert.True(Logged(h, "general_explosions_main_exp_3_r"))
        Assert.True(ped.isRagdoll OrElse ped.Health < 200)
    End Sub

    <Fact>
    Public Sub JumpKeyClingsToAWallCrouchClimbsAndAttackLeaps()
        Dim h As Host = Play.Start()
        h.AddBuilding(-10, 1, 10, 20, 36)
        Dim p As Ped = h.Player.Character
        ' The big jump and 2300 ms in the air bring the player against the building before Jump is
        ' held.
        Play.Tap(h, GameKey.Aim, 200)
        h.Run(2300)
        h.Hold(GameKey.Jump)
        h.Run(1000)
        ' Holding Jump stops the climb animation halfway through, at phase 0.50, which is the
        ' cling.
        Assert.Equal("climb_std/ladder_climb at 0.50", p.Animation.ToString())
        Dim z As Single = p.Position.Z
        ' Each Crouch tap climbs more than a metre in 900 ms, and an Attack tap leaps more than
        ' five.
        Play.Tap(h, GameKey.Crouch)
        h.Run(900)
        Assert.True(p.Position.Z > z + 1)
        z = p.Position.Z
        Play.Tap(h, GameKey.Attack)
        h.Run(900)
        Assert.True(p.Position.Z > z + 5)
        ' The leap off the top lands on the roof.
        h.Run(3000)
        ' A precision of 2 compares the height after rounding to two decimals.
        Assert.Equal(37.0F, p.Position.Z, 2)
    End Sub

    <Fact>
    Public Sub AimModeUsesTheScriptCameraAndKeepsNearPedsUntargeted()
        Dim h As Host = Play.Start()
        ' The near ped stands about 14 m away and the far one 40 m, and only the near one gets the
        ' never-targetted call while aiming.
        Dim nearPed As Ped = h.AddPed(10, 10)
        Dim farPed As Ped = h.AddPed(0, 40)
        h.Hold(GameKey.Aim)
        h.Run(40)
        Assert.True(Game.CurrentCamera.isActive)
        Assert.True(Logged(h, "SET_CHAR_NEVER_TARGETTED(" & nearPed.ToString()))
        Assert.False(Logged(h, "SET_CHAR_NEVER_TARGETTED(" & farPed.ToString()))
        h.Release(GameKey.Aim)
        ' The script camera eases back to the default one before it goes off.
        Dim distance As Single = Game.CurrentCamera.Position.DistanceTo(Game.DefaultCamera.Position)
        h.Run(100)
        Assert.True(Game.CurrentCamera.isActive)
        Assert.True(Game.CurrentCamera.Position.DistanceTo(Game.DefaultCamera.Position) < distance - 0.3)
        h.Run(8000)
        Assert.False(Game.CurrentCamera.isActive)
    End Sub

    <Fact>
    Public Sub SprintRunsFasterAndStepsSoundOnlyWhileMoving()
        Dim h As Host = Play.Start()
        Dim p As Ped = h.Player.Character
        h.Hold(GameKey.MoveForward)
        h.Hold(GameKey.Sprint)
        h.Run(2000)
        ' The game alone sprints at 5 m/s.
        Assert.True(p.Velocity.Length() > 7)
        ' The private step flag is read because the host cannot observe sounds.
        Assert.True(Field(Of Boolean)("bPlayStepSound"))
        h.Release(GameKey.Sprint)
        h.Release(GameKey.MoveForward)
        h.Run(2000)
        Assert.False(Field(Of Boolean)("bPlayStepSound"))
    End Sub

End Class
