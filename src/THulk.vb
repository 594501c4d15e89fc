' A GTA script that turns the player into a transformed character on a hotkey and then drives that
' mode from a per-tick handler. keyDown flips bScriptOn, swaps the player model, applies the
' health limit and damage-proof settings, and on the way back out restores the stored player
' model. While bScriptOn is set, general_tick does the following: keeps health regenerating, moves
' a rage meter up or down, shapes the fall of a big jump, eases the custom camera toward the game
' camera, and pushes the player while sprinting in water. It then calls the other tick routines in
' a fixed order. Most timers are Double fields that are reset to a start value and lowered by
' intervalFix each tick.
Imports GTA
Imports System.Windows.Forms

Partial Public Class THulk
    Inherits Script

    Private testHeli As GTA.Vehicle
    ''' <summary>
    ''' Set only by the activation key in keyDown; keyUp and general_tick do nothing while it is
    ''' False.
    ''' </summary>
    Private bScriptOn As Boolean
    Private OH As ObjectsHandler
    Private TRandom As Random
    Private myXControl As XControls

    '----------------------------
    ' GENERIC
    '----------------------------

    Private health As Double
    Private lastHealth As Double
    ''' <summary>
    ''' Countdown for the one-point health regeneration in general_tick; reset to 200 each time it
    ''' reaches zero or below.
    ''' </summary>
    Private timeHeal As Double
    Private bAimDown As Boolean

    ''' <summary>
    ''' Shared by every instance, so msg can be called without an instance.
    ''' </summary>
    Private Shared DisplayMessage As New TDisplayMsg
    Private aimlockAvoidList As List(Of Ped)
    Private timeCheckAimlockAvoidList As Double
    Private timeClearAimlockAvoidList As Double

    ''' <summary>
    ''' Countdown in general_tick; when it goes below zero the walk style, damage reset and proof
    ''' flags are reapplied and it restarts at 100.
    ''' </summary>
    Private timeRestoreWalkStyle As Double

    Private customCam As GTA.Camera
    Private bAdaptCCPos As Boolean
    Private bAdaptCCDefaultPos As Boolean
    ''' <summary>
    ''' Distance from the custom camera to the game camera on the previous easing step; easing stops
    ''' as soon as the distance grows.
    ''' </summary>
    Private lastCCDist As Double
    ''' <summary>
    ''' Height of the game camera above the player, captured by resetCamAttach, or 0 when there is
    ''' no game camera.
    ''' </summary>
    Private camZAttach As Double
    Private deactivateCustomCam As Boolean

    '----------------------------

    Private animSetJump As AnimationSet
    Private animSetAir As AnimationSet
    Private animSetHit As AnimationSet
    Private animSetClimb As AnimationSet
    Private animSetLiftCars_lift As AnimationSet
    Private animSetLiftCars_loop As AnimationSet
    Private animSetLiftCars_throw As AnimationSet
    Private animSetMelee_1 As AnimationSet
    Private animSetBaseball As AnimationSet
    Private animSetThrow As AnimationSet
    Private animSetPickup As AnimationSet

    Private animSetMovePlayer As AnimationSet

    Private animSetMeleePlayerUnarmed As AnimationSet
    Private animSetMeleePedUnarmed As AnimationSet
    Private animSetMeleePlayerGround As AnimationSet
    Private animSetThunderClap As AnimationSet
    Private animSetThunderClapEnd As AnimationSet

    Private animSetPunchs1 As AnimationSet
    Private animSetPunchGround As AnimationSet

    Private animsetSwimming As AnimationSet

    Private animHitGround_1 As String
    Private animHitGround_2 As String
    Private animAirFalling As String

    Private animLiftCar_Pick As String
    Private animLiftCar_Loop As String
    Private animLiftCar_throw As String
    Private animMelee_1 As String
    Private animBaseballHitLeft As String
    Private animBaseballHitRight As String
    Private animBaseballHitGround As String
    Private animThrowShort As String
    Private animThrowLong As String

    Private timePTFXWater As Double
    ''' <summary>
    ''' Multiplier for the forward force while swimming; starts at 1, grows by 0.005 per tick up to
    ''' about 3, and drops back to 1 when the sprint stops.
    ''' </summary>
    Private pushOnWaterMulti As Double

    '-----------------------------------------------------------------

    Private jumpAnimPercent As Double
    Private jumpAnimPercentModifier As Double

    '------------------------------------------------------------------

    Private rageMeter As Double
    Private rageMeterInc As Double
    Private bIncreaseRage As Boolean

    Private jumpDownTime As Double
    Private jumpDownTimeIncreaseJump As Double
    Private bBigJumpAttack As Boolean
    Private bigJumpSpeedCheckAux As Double
    ''' <summary>
    ''' Once above 200, it triggers the landing effect as soon as the player is ragdolled and no
    ''' longer falling fast.
    ''' </summary>
    Private bigJumpMaxFallSpeed As Double
    Private bGoingUp As Boolean
    Private timeZVelLower As Double
    ''' <summary>
    ''' Vertical velocity written during the falling part of a big jump; lowered by 0.4 each tick.
    ''' </summary>
    Private ZVelFix As Double
    Private timeSinceLastBigJump As Double
    Private timeCheckBigJumpBug As Double

    Private bigJumpAffectedVehs() As GTA.Vehicle
    Private bigJumpAffectedObjects() As GTA.Object

    Private initialVelocity As Vector3

    Private HitObjectAux As Vehicle
    Private HitObjectAuxDimensions As GTA.Vector3

    Private sndSteps As System.Media.SoundPlayer
    Private bPlayStepSound As Boolean

    Private moveSpeed As Double
    Private movePushAux As Double

    Shared width_Coef As Double
    Shared height_Coef As Double

    Private hulkModel As GTA.Model
    Private playerModel As GTA.Model
    Private sHulkModel As String

    '--------------------------------------------------------------------

    'OBJECTS HANDLING

    Private lampPoles As List(Of GTA.Object)
    Private dumpsters As List(Of GTA.Object)

    Private lampPoleAttackCounter As Int16 'Para alternar los puñetazos - vaciado cada 50 segundos aprox. (aprox 1500 entre 30fps).

    Private liftCar_AttachPoint As GTA.Object
    Private liftedCar As GTA.Vehicle 'Used as a visible car and to throw it after lifting
    Private liftedCarCollision As GTA.Vehicle 'Used as a collision box
    Private liftedCarOriginalRotation As GTA.Vector3
    Private liftedCarCollisionOriginalRotation As GTA.Vector3
    Private liftedCarZRotDif As Double
    Private liftedCarDimensions As GTA.Vector3
    Private bThrowLiftedCarRelease As Boolean
    Private bThrowLiftedCarCharge As Boolean
    Private bShouldExistsLiftedCar As Boolean
    Private explodeCar As GTA.Vehicle

    Private grabbedPole As GTA.Object
    Private grabbedPoleOld As GTA.Object

    Private liftedDumpster As GTA.Object
    Private lampPoleAux As GTA.Object
    Private liftedDumpsterMass As Double
    Private liftedDumpsterRestoreMass As List(Of GTA.Object)
    Private liftedDumpsterRestoreTime As Double 'Permite re-equilibrar masas al lanzar una farola o un contenedor.

    Private grabbedPed As GTA.Ped
    Private grabbedPedAux As GTA.Vehicle
    Private bResetGrabbedPed As Boolean
    Private timePedGrabbed As Double

    Private timeScarePeds As Double
    Private timeSearchTargets As Double

    Private targetVeh As GTA.Vehicle
    Private targetPed As GTA.Ped
    Private targetGround As GTA.Vector3
    Private possibleVehTargets As List(Of GTA.Vehicle)
    Private possiblePedTargets As List(Of GTA.Ped)
    Private targetHUDObject As GTA.Object
    Private targetHUDRotation As Double
    Private timeSearchTargetGround As Double

    Private protectedVehicles As List(Of GTA.Vehicle)

    Private redoPunchAttack As Boolean
    Private basicAttackCounter As Int16
    Private timeLastShout As Double
    Private sndShout_1 As System.Media.SoundPlayer
    Private sndShout_2 As System.Media.SoundPlayer

    Private timeSinceLastPunch As Double

    Private wallClimbStep As Int16
    Private wallClimbTime As Double
    Private wallClimbGrabPos As Vector3
    Private timeCheckWallClimb As Double

    Private restoreEntityMissionReq As List(Of TrestoreMissionReq)
    Private tmpRestoreEntityMissionReq As TrestoreMissionReq
    Private tmpShootingHeli As TShootingHeli
    Private shootingHeliList As List(Of TShootingHeli)
    Private timeSearchForHeli As Double

    Private timeCheckWantedLevel As Double
    Private wantedLevel As Int16
    Private pedHitCount As Int16

    '-------------------------------------------
    'FAKE ROCKET SHOOT

    Private hkActivate As Keys
    Private hkThunderClap As Keys
    Private hkPunchGround As Keys
    Private hkGrab As Keys
    Private bGrabButtonUp As Boolean

    Private copsWithNormalGuns As List(Of GTA.Ped)
    Private copsWithRPG As List(Of GTA.Ped)
    Private fakeRocket As GTA.Object
    Private fakeRocketReady As Boolean
    Private fakeRocketLaunched As Boolean
    Private fakeRocketTimeOut As Double
    Private fakeRocketThrowDir As Vector3
    Private fakeRocketTimeSearch As Double
    Private fakeRocketList As List(Of GTA.Object)
    Private fakeRocketPTFX As Integer
    Private timeFinishfakeRocketPTFX As Double

    '-------------------------------------------

    Private Function settingsGetString(ByVal sOption As String, ByVal sCategory As String, ByVal sDefault As String) As String

        ' If the stored value equals the marker default, as it does when the key is missing,
        ' sDefault is written first, so the read below returns either the existing value or
        ' sDefault.
        If Settings.GetValueString(sOption, sCategory, "-666.666.666") = "-666.666.666" Then

            Settings.SetValue(sOption, sCategory, sDefault)

        End If

        Return Settings.GetValueString(sOption, sCategory, "")

    End Function

    ''' <summary>
    ''' Works out to FPS / 2, e.g. 15 at 30 FPS and 30 at 60 FPS, so countdowns drop by more per
    ''' tick when the frame rate is higher.
    ''' </summary>
    Public Shared Function intervalFix()

        Return (Game.FPS / 20.0F) * 10.0F

    End Function

    ''' <summary>
    ''' Passes the text and time straight to the shared TDisplayMsg instance.
    ''' </summary>
    Public Shared Sub msg(ByVal sMsg As String, ByVal time As Integer) '-> Puede ser barril de PRUEBAS -> NO USAR!

        DisplayMessage.Display(sMsg, time)

    End Sub


    ''' <summary>
    ''' Detaches customCam from whatever it follows without deactivating it.
    ''' </summary>
    Private Sub unattachCam()

        Native.Function.Call("UNATTACH_CAM", customCam)

    End Sub

    ''' <summary>
    ''' Re-binds customCam to the current player character, which is needed after anything that
    ''' replaces or moves the character.
    ''' </summary>
    Private Sub resetCamAttach()

        'Reset last camZAttach to avoid unexpected camera angles
        If Exists(Game.DefaultCamera) Then

            ' Stores how high the game camera sits above the player's feet, so later framing
            ' starts from the current view.
            camZAttach = Game.DefaultCamera.Position.Z - Player.Character.Position.Z

        Else 'If there's no default cam to follow

            camZAttach = 0.0

        End If

        Native.Function.Call("UNATTACH_CAM", customCam)
        Native.Function.Call("ATTACH_CAM_TO_PED", customCam, Player.Character)
        ' The offset puts the camera slightly to the side, 4.5 units behind and 7 above; the flag
        ' set next makes this offset follow the ped's orientation.
        Native.Function.Call("SET_CAM_ATTACH_OFFSET", customCam, -1.0, -4.5, 7.0)
        Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", customCam, True)

    End Sub

    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)

        ' The 0 key is ignored completely, before the activation check.
        If e.Key = Keys.D0 Then

            Exit Sub

        End If

        ' The mode can only be toggled on foot; in a vehicle the key does nothing.
        If e.Key = hkActivate AndAlso Not player.Character.isInVehicle Then

            detachAnyWeapon()
            customCam.Deactivate()

            ' Any weapon and the custom camera are cleared before the flip, so neither is left
            ' over in the new mode.
            bScriptOn = Not bScriptOn
            deactivateCustomCam = False

            player.Character.Task.ClearAllImmediately()

            If bScriptOn Then

                GTA.Game.FadeScreenOut(1000, True)


                ' The short wait runs while the screen is black, so the model swap below happens
                ' out of sight.
                Wait(300)

                Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetHit.Name, animHitGround_1, 1.0)

                ' If any step fails, the empty Catch skips the rest of the block, and the fade-in
                ' and shout still run.
                Try

                    player.Character.Weapons.Unarmed.Select()

                    player.Model = hulkModel

                    ' The attach point is detached and reattached to the character present after
                    ' the model change, with a 1.5 offset on X, at bone id 1202.
                    liftCar_AttachPoint.Detach()
                    liftCar_AttachPoint.AttachToPed(Player.Character, CType(1202, Bone), _
                        New Vector3(1.5F, 0.0F, 0.0F), Vector3.Zero)

                    ' 5000 matches the cap that the regeneration in general_tick heals up to.
                    player.MaxHealth = 5000
                    player.Character.MaxHealth = 5000

                    player.Character.Armor = 0
                    player.Character.MakeProofTo(False, True, True, True, True)
                    player.NeverGetsTired = True
                    player.Character.PreventRagdoll = False

                Catch

                End Try

                GTA.Game.FadeScreenIn(500)

                HULK_Shout(True)

                ' A low value makes the scare countdown run out almost at once.
                timeScarePeds = 10.0

            Else

                GTA.Game.FadeScreenOut(500, True)

                Wait(200)

                Try
                    player.Character.MakeProofTo(False, False, False, False, False)
                    player.Model = playerModel
                    Native.Function.Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", player.Character)
                    player.NeverGetsTired = False
                    player.Character.PreventRagdoll = False

                    player.MaxHealth = 100
                    player.Character.Health = 200

                    Wait(100)

                    ' A small backward push right after the swap back.
                    player.Character.ApplyForce(player.Character.Direction * -3.0F)

                Catch

                End Try

                GTA.Game.FadeScreenIn(2000)

            End If

        End If

        If Not bScriptOn Then

            Exit Sub

        End If


    End Sub

    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)

        If Not bScriptOn Then

            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' Per-tick handler for the active mode; every step after the gate depends on bScriptOn.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As System.EventArgs)

        If Not bScriptOn Then

            Exit Sub

        End If

        ' At 30 FPS the countdown drops by 15 per tick: 100 falls to -5 after seven ticks, so the
        ' walk style and proof flags are reapplied on every eighth tick.
        If timeRestoreWalkStyle < 0 Then

            timeRestoreWalkStyle = 100

            Native.Function.Call("SET_ANIM_GROUP_FOR_CHAR", player.Character, "move_player")
            Native.Function.Call("RESET_VISIBLE_PED_DAMAGE", player.Character)
            player.Character.MakeProofTo(False, True, True, True, True)
            player.NeverGetsTired = True

        Else

            timeRestoreWalkStyle -= intervalFix()

        End If

        '-------------------------------------
        'WANTED HEAL

        lastHealth = player.Character.Health
        ' Health is read fresh each tick, so damage taken elsewhere is never undone; it only gains
        ' one point per heal step.
        health = lastHealth
        ' With a start value of 200 and a step of 15 at 30 FPS, the value reaches -10 on the 14th
        ' decrement, so one point is added about every 15th tick until health reaches 5000.
        If timeHeal <= 0 Then

            timeHeal = 200

            If player.Character.Health < 5000 Then

                health = health + 1
                ' The limits are set again before the write, so a health value above the default
                ' maximum is not clamped.
                player.MaxHealth = 5000
                player.Character.MaxHealth = 5000

                player.Character.Health = CInt(health)

            End If

        Else

            timeHeal -= intervalFix()

        End If

        aimTick()

        '----------------------------------------

        grabTick()

        '--------------------------------------------------------

        If timeLastShout > 0 Then

            timeLastShout -= intervalFix()

        End If
        searchForTargetsTick()


        Dim v As GTA.Vector3

        '--------------------------------------------------------
        'BIG JUMP

        If bBigJumpAttack Then

            ' Only the vertical part of the velocity is changed; the horizontal speed is copied
            ' back unchanged.
            v = player.Character.Velocity
            Dim verticalSpeed As Double = player.Character.Velocity.Z
            v.Z = 0

            ' The rising phase ends once the character falls faster than 5 units per second.
            If bGoingUp AndAlso verticalSpeed < -5 Then

                bGoingUp = False

            End If

            ' Counts script interval time while the vertical speed is near zero, between -4 and 1.
            If verticalSpeed <= 1 AndAlso verticalSpeed > -4 Then

                timeZVelLower += Interval

            End If

            ' After the peak, the descent is forced by writing ZVelFix, which gets 0.4 lower each
            ' tick; ten ticks lower it by 4. Once the fall is faster than 20, the override stops
            ' and the game takes over.
            If Not bGoingUp AndAlso verticalSpeed > -20 Then

                ZVelFix -= 0.4
                v.Z = CSng(ZVelFix)
                player.Character.Velocity = v

            End If

        End If

        '-----------------------------------------------

        If player.Character.Weapons.Current <> Nothing Then

            ' Any selected weapon is switched back to unarmed; when a car or dumpster is held, the
            ' upper-body carry loop is started again so the carry pose plays.
            player.Character.Weapons.Unarmed.Select()

            If Exists(liftedCar) OrElse Exists(liftedDumpster) Then

                Native.Function.Call("TASK_PLAY_ANIM_SECONDARY_UPPER_BODY", player.Character, _
                    animLiftCar_Loop, animSetLiftCars_loop.Name, 8.0, False, False, False, True, 0)

            End If

        End If

        If bAdaptCCDefaultPos Then

            If Exists(Game.DefaultCamera) Then

                Dim d As Double
                d = customCam.Position.DistanceTo(Game.DefaultCamera.Position)

                ' The camera only moves while it gets closer each tick and stays between 0.5 and
                ' 15 away. lastCCDist is set to 15 wherever bAdaptCCDefaultPos is set, so the
                ' first step always runs. The step is rage times 0.02, so 2.0 units per tick at
                ' full rage.
                If d <= 15 AndAlso lastCCDist >= d AndAlso d >= 0.5 AndAlso customCam.isActive Then

                    customCam.Position += Vector3.Normalize(Game.DefaultCamera.Position - customCam.Position) * CSng(rageMeter) * 0.02F
                    lastCCDist = d

                Else

                    ' Easing ends for good on the first tick that fails the conditions, and the
                    ' custom camera is switched off so the game camera takes over.
                    bAdaptCCDefaultPos = False

                    If customCam.isActive Then

                        customCam.Deactivate()

                    End If

                End If

            Else

                ' With no game camera there is nothing to ease toward, so easing ends the same
                ' way.
                bAdaptCCDefaultPos = False

                If customCam.isActive Then

                    customCam.Deactivate()

                End If

            End If


        End If

        ' While rage is building it rises by rageMeterInc per tick, capped at 100. A held
        ' dumpster's mass follows it at 25 per point, up to 2500.
        If bIncreaseRage Then

            rageMeter += rageMeterInc

            If rageMeter > 100 Then

                rageMeter = 100

            End If

            If Exists(liftedDumpster) Then

                liftedDumpsterMass = rageMeter * 25


            End If

        Else

            ' While not building, rage falls by 0.33 per tick down to a floor of 10. It shouts
            ' while at 50 or more and keeps timeScarePeds at 200. Falling from 100 to below 50
            ' takes 152 ticks.
            If rageMeter > 10 Then

                If rageMeter >= 50 Then

                    HULK_Shout(False)

                End If

                rageMeter -= 0.33
                If rageMeter < 10 Then

                    rageMeter = 10

                End If

                timeScarePeds = 200

            End If

        End If

        '----------------------------------------------------

        FootStepsSoundTick()
        SprintTick()
        GrabbedThingsTick()

        '------------------------------------------------------------
        'LHULKATTACK

        BigJumpAttackTick()
        ' The landing effect fires once per big fall: multiplying by 0.2 drops any value up to
        ' 1000 to 200 or less (for example 300 becomes 60), so it cannot fire again until the
        ' value is raised.
        If bigJumpMaxFallSpeed > 200 AndAlso player.Character.Velocity.Z > -1 AndAlso player.Character.isRagdoll Then

            fallGroundEffect(False)
            bigJumpMaxFallSpeed = bigJumpMaxFallSpeed * 0.2

        End If

        '--------------------------------------------------------------
        'RUNNING WHILE ATTACKING

        If Game.isGameKeyPressed(GameKey.Sprint) AndAlso Game.isGameKeyPressed(GameKey.MoveForward) AndAlso _
            player.Character.Animation.isPlaying(animSetJump, "jump_land_roll") AndAlso _
          player.Character.Animation.GetCurrentAnimationTime(animSetJump, "jump_land_roll") > 0.45 Then

            ' Sprinting forward after 45% of the landing roll cuts the roll short and switches
            ' straight to the run animation.
            player.Character.Animation.Play(Me.animSetMovePlayer, "run", 8.0F, AnimationFlags.Unknown01)

        End If
        '--------------------------------------------------------------


        '------------------------------------------------------------
        'LHULKATTACK

        targetedDirectAttackTick()

        '---------------------------------------------------------
        'LHULKATTACK

        punchAttackTick()

        '---------------------------------------------------------------
        'LHULKATTACK

        thunderClapAttackTick()

        '-------------------------------------------------------------
        'LHULKATTACK

        punchGroundAttackTick()

        '-----------------------------------------------------------
        'LHULKATTACK

        restoreEntityMissionReqTick()

        '-------------------------------------------------------------
        'LHULKATTACK

        wallClimbTick()

        '-------------------------------------------------------------
        'LHULKATTACK

        aimCameraTick()

        '-------------------------------------------------------------
        'LHULKATTACK

        heliTick()

        '------------------------------------------------------------
        'LHULKATTACK

        checkWantedLevelTick()

        '------------------------------------------------------------
        'LHULKATTACK

        scarePedsTick()

        '------------------------------------------------------------
        'LHULKATTACK

        fakeRocketTick()

        '------------------------------------------------------------

        If Player.Character.Position.Z < -0.1 Then

            If Game.isGameKeyPressed(GameKey.Sprint) AndAlso Game.isGameKeyPressed(GameKey.MoveForward) Then

                If Player.Character.Animation.isPlaying(animsetSwimming, "run") OrElse _
                  Player.Character.Animation.isPlaying(animsetSwimming, "sprint") Then

                    ' The force builds from 1 to about 3 over 400 ticks of continuous sprinting,
                    ' because it grows by 0.005 per tick.
                    Player.Character.ApplyForce(Player.Character.Direction * CSng(pushOnWaterMulti))

                    If pushOnWaterMulti < 3 Then

                        pushOnWaterMulti += 0.005

                    End If

                    ' A splash effect plays at most once per 200 units of the countdown.
                    If timePTFXWater <= 0 Then

                        Native.Function.Call("trigger_PTFX", "break_water_barrel", Player.Character.Position.X, _
                            Player.Character.Position.Y, Player.Character.Position.Z, 0, 0, 0, 1.0)

                        timePTFXWater = 200

                    End If

                Else

                    ' Any break in swimming, sprinting or pressing forward resets the push to its
                    ' starting value.
                    pushOnWaterMulti = 1

                End If

            Else

                pushOnWaterMulti = 1

            End If

        Else

            pushOnWaterMulti = 1

        End If

        ' The splash countdown is lowered outside the water branch, so the cooldown keeps running
        ' on land.
        If timePTFXWater > 0 Then

            timePTFXWater -= intervalFix()

        End If

        ' Called every tick, so the character's ambient speech is cut off whenever it starts.
        player.Character.CancelAmbientSpeech()


    End Sub


End Class
