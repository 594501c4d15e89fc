Imports GTA
Imports GTA.Native
Imports NativeFunction = GTA.Native.Function
Imports System
Imports System.Linq
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Partial Public Class THulk : Inherits Script

#Region "Class Variables"

    ''' <summary>
    ''' Holds a vehicle, a ped and a time that starts at 500.
    ''' </summary>
    Private Class TrestoreMissionReq
        Public v As Vehicle = Nothing
        Public p As Ped = Nothing
        Public time As Double = 500
    End Class

#End Region

#Region "Timer handle"

    ''' <summary>
    ''' Runs in two parts. While bBigJumpAttack is set, it steers the flight and ends it on landing
    ''' through fallGroundEffect. Then, while Aim is held near the ground, it may launch a new jump
    ''' that sets bBigJumpAttack for the following ticks.
    ''' </summary>
    Private Sub bigJumpAttackTick()

        If bBigJumpAttack Then

            movePushAux = 0.5
            moveSpeed = 1

            ' The custom camera is activated only on the first flight tick after the jump starts.
            If customCam.isActive = False Then
                resetCamAttach()
                customCam.Activate()
                customCam.LookAt(Player.Character)
            End If

            ' Mouse X turns the body and mouse Y moves the camera's height offset, which is then
            ' clamped to the range -12 to 12.
            Player.Character.Heading += Game.Mouse.Movement.X * -50
            camZAttach += Game.Mouse.Movement.Y * 10

            If camZAttach > 12 Then camZAttach = 12
            If camZAttach < -12 Then camZAttach = -12

            Call NativeFunction.Call("SET_CAM_ATTACH_OFFSET", customCam, -1.0, -4.5, camZAttach)

            ' Causa: Aparecia Anim. Entrar Carro na queda
            If Exists(liftedCar) OrElse Exists(liftedDumpster) Then
                If Not Player.Character.Animation.isPlaying(animSetLiftCars_loop, animLiftCar_Loop) Then Player.Character.Animation.Play(animSetLiftCars_loop, animLiftCar_Loop, 8, AnimationFlags.Unknown05)
            End If

            ' Holding Run keeps the horizontal speed. Jump alone damps it by 5% per tick until its
            ' length reaches 0.1, so 20 becomes 19, then 18.05.
            If Game.isGameKeyPressed(GameKey.Run) Then
                'cont
            ElseIf Game.isGameKeyPressed(GameKey.Jump) Then
                If initialVelocity.Length() > 0.1 Then initialVelocity *= 0.95F
            End If

            ' Horizontal motion comes from initialVelocity, stored at launch, and vertical motion
            ' from the current physics.
            Dim vel As Vector3 = initialVelocity
            vel.Z = Player.Character.Velocity.Z

            ' A fall is sped up by 10% per tick, so -10 becomes -11, then -12.1.
            If vel.Z < 0 Then
                vel.Z = vel.Z * 1.1
            Else
                If Game.isGameKeyPressed(GameKey.Aim) Then
                    ' With Aim held while rising faster than 10, each tick adds 2 upward until
                    ' jumpDownTimeIncreaseJump reaches 500. Looking up subtracts camera Z times 8
                    ' from that budget, so it lasts longer; at Z 0.5 it grows by Interval - 4 per
                    ' tick.
                    If (vel.Z > 10.0F) AndAlso (jumpDownTimeIncreaseJump < 500) Then
                        jumpDownTimeIncreaseJump += Interval
                        vel.Z += 2
                        If (Game.CurrentCamera.Direction.Z > 0) Then jumpDownTimeIncreaseJump -= (Game.CurrentCamera.Direction.Z * 8)
                    End If
                End If
            End If

            Player.Character.Velocity = vel

            Dim toEndJump As Boolean = False

            ' Touching any vehicle gathered at launch pushes the first such vehicle down and ends
            ' the jump.
            If Exists(bigJumpAffectedVehs) Then
                For Each v As Vehicle In bigJumpAffectedVehs
                    If Exists(v) AndAlso Player.Character.isTouching(v) Then
                        v.ApplyForce(Vector3.WorldDown * 20)
                        toEndJump = True
                        Exit For
                    End If
                Next
            End If

            toEndJump = (toEndJump OrElse (timeZVelLower > 300))

            ' The falling clip plays only when nothing is lifted, because the lift loop owns the
            ' pose then.
            If Not Exists(liftedCar) AndAlso Not Exists(liftedDumpster) AndAlso Not Player.Character.Animation.isPlaying(animSetClimb, animAirFalling) Then Player.Character.Animation.Play(animSetClimb, animAirFalling, 8, AnimationFlags.Unknown01 Or AnimationFlags.Unknown05)

            If Player.Character.Animation.isPlaying(animSetClimb, animAirFalling) Then
                Dim currentTime As Double = Player.Character.Animation.GetCurrentAnimationTime(animSetClimb, animAirFalling)
                ' Past 0.6 of the clip, speed 0.1 and a scrubbed time keep the pose swinging.
                ' jumpAnimPercent rises by 0.007 per tick until the clip reads above 0.95, then
                ' falls until it reads below 0.75. Between those marks it keeps its last
                ' direction.
                If currentTime >= 0.6 Then
                    If currentTime < 0.75 Then
                        jumpAnimPercentModifier = 0.007
                    ElseIf currentTime > 0.95 Then
                        jumpAnimPercentModifier = -0.007
                    End If
                    jumpAnimPercent += jumpAnimPercentModifier
                    Call NativeFunction.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetClimb.Name, animAirFalling, 0.1)
                    Call NativeFunction.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetClimb.Name, animAirFalling, jumpAnimPercent)
                Else
                    ' Before 0.6 the clip plays at 1.2, and the scrub restarts from 0.6 for the
                    ' next hold.
                    jumpAnimPercent = 0.6
                    Call NativeFunction.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetClimb.Name, animAirFalling, 1.2)
                End If
            End If

            ' This counter builds while the player moves slower than 3; after 300 the flight
            ' counts as stalled.
            If Player.Character.Velocity.Length() < 3 Then
                bigJumpSpeedCheckAux += Interval
            Else
                bigJumpSpeedCheckAux = 0
            End If

            ' The flight ends when it has stalled, touched a vehicle, timeZVelLower passes 300, or
            ' the player is within 2 units of the ground.
            If bigJumpSpeedCheckAux > 300 OrElse toEndJump OrElse Player.Character.Position.DistanceTo(World.GetGroundPosition(Player.Character.Position, GroundType.Closest)) < 2.0F Then
                ' Causa: Deu congelnado ou "Braon" na queda...
                '+1 Causa: Aparecia Anim. Entrar Carro na queda
                '***Brooon demorou mais***
                fallGroundEffect(True)
                ' The camera is detached and slid 0.5 per 10 ms wait toward the default camera.
                ' From 10 units away that takes about 18 steps. It does not move if it starts
                ' within 1 or beyond 15.
                unattachCam()
                While customCam.isActive AndAlso (customCam.Position.DistanceTo(Game.DefaultCamera.Position) > 1.0F) AndAlso (customCam.Position.DistanceTo(Game.DefaultCamera.Position) < 15.0F)
                    customCam.Position += Vector3.Normalize(Game.DefaultCamera.Position - customCam.Position) * 0.5F
                    customCam.LookAt(Player.Character)
                    Wait(10)
                End While
                customCam.Deactivate()

                If Exists(liftedCar) OrElse Exists(liftedDumpster) Then
                    ' After landing, the lift loop resumes on the upper body.
                    Call NativeFunction.Call("TASK_PLAY_ANIM_SECONDARY_UPPER_BODY", Player.Character, animLiftCar_Loop, animSetLiftCars_loop.Name, 8.0, False, False, False, True, 0)
                End If

                bBigJumpAttack = False
            End If
        End If

        ' Solução (MELHOR): Está dando BUG dar Big-Jump serguido... (o jogador fica invisível e não consegue andar... mesmo é no chão...)
        '                   vBUGv Está alguma coisa relacionada com KeyUp-N... então foi atribuido o KeyUp-N, para a função BigJumpTick

        If timeCheckBigJumpBug <= 0.0 Then
            ' Every 200, a slow player near the ground who is still in the falling clip is
            ' switched to the hit-ground clip.
            timeCheckBigJumpBug = 200
            If Player.Character.Velocity.Length() < 3 Then

                If ((Player.Character.Position.DistanceTo(Player.Character.Position.ToGround()) < 2) AndAlso (Player.Character.Animation.isPlaying(animSetClimb, animAirFalling))) Then
                    Player.Character.Animation.Play(animSetHit, animHitGround_1, 8.0F)
                End If
            End If
        Else
            timeCheckBigJumpBug -= intervalFix()
        End If

        ' A launch needs Aim held, no ragdoll, health above 0 and no vehicle; otherwise
        ' jumpDownTime resets to 0. It grows by Interval per tick, to about 500, and later sets
        ' the launch height.
        If Game.isGameKeyPressed(GameKey.Aim) AndAlso Not Player.Character.isRagdoll AndAlso Player.Character.Health > 0 AndAlso Not Exists(Player.Character.CurrentVehicle) Then
            ' Causa: Ataque demora, demora para atacar, já voltou sobre o solo...
            '+1 Causa: Raramente, Numa altura X começa a voar, e não é possível lançar o Big-Jump...

            If jumpDownTime < 500 Then jumpDownTime += Interval

            Dim gp As Vector3 = World.GetGroundPosition(Player.Character.Position, GroundType.Closest)

            ' Ground at or below 0 ends the whole tick here, so the counters at the end are not
            ' updated this tick.
            If gp.Z <= 0 Then Exit Sub

            Dim dist As Double = Player.Character.Position.DistanceTo(gp)

            ' A new launch needs 500 since the last one, unless the player is already in the
            ' falling clip, which lets jumps chain in the air.
            If ((timeSinceLastBigJump >= 500) OrElse (Player.Character.Animation.isPlaying(animSetClimb, animAirFalling))) Then

                If (((dist < 2) AndAlso (Player.Character.Animation.isPlaying(animSetClimb, animAirFalling))) OrElse
                                            (dist < 1.5) OrElse
                                            (Player.Character.Animation.isPlaying(animSetJump, "jump_on_spot")) OrElse
                                            (Player.Character.Animation.isPlaying(animSetJump, "jump_inair_l")) OrElse
                                            (Player.Character.Animation.isPlaying(animSetJump, "jump_inair_r"))) Then
                    ' wallClimbTime under 500 keeps launches out of a climb. A held Aim above 30,
                    ' or the falling clip, is also required.
                    If (wallClimbTime < 500) AndAlso (jumpDownTime > 30 OrElse Player.Character.Animation.isPlaying(animSetClimb, animAirFalling)) Then 'Teste: FixAllWallClimbSideEffects...

                        If (Player.Character.Position.Z < -0.1) Then Exit Sub

                        ' A held ped or pole is dropped before launching.
                        If Exists(grabbedPed) OrElse Exists(grabbedPole) Then detachAnyWeapon()

                        wallClimbTime = 0
                        Player.Character.FreezePosition = False
                        jumpDownTimeIncreaseJump = 0

                        bBigJumpAttack = True
                        bGoingUp = True
                        timeZVelLower = 0
                        ' Flight state is reset for the new jump.
                        ZVelFix = -1
                        timeSinceLastBigJump = 0

                        If Not Exists(liftedCar) AndAlso Not Exists(liftedDumpster) Then
                            Player.Character.Task.ClearAllImmediately()
                        End If

                        Player.Character.Heading = Game.CurrentCamera.Heading

                        ' When the camera looks up more than 0.3, a ground launch first plays the
                        ' hit-ground clip at speed 2.5, pinning the velocity until half of it has
                        ' played. In the air, Run instead adds 2 forward and 2 up.
                        If Game.CurrentCamera.Direction.Z > 0.3 Then
                            Dim actualVel As Vector3 = Player.Character.Velocity

                            Player.Character.Task.ClearAllImmediately()

                            If Not Player.Character.Animation.isPlaying(animSetClimb, animAirFalling) Then
                                Player.Character.Animation.Play(animSetHit, animHitGround_1, 8.0F)

                                Wait(100)

                            ElseIf Game.isGameKeyPressed(GameKey.Run) Then
                                Player.Character.Velocity += Player.Character.Direction * 2 + Vector3.WorldUp * 2
                            End If

                            'Causa: Bug Tredêsco + Difícil controlar o Bug-Smash
                            While Player.Character.Animation.isPlaying(animSetHit, animHitGround_1)
                                Wait(50)
                                If Player.Character.Animation.GetCurrentAnimationTime(animSetHit, animHitGround_1) > 0.5 Then Exit While
                                Call NativeFunction.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetHit.Name, animHitGround_1, 2.5)
                                Player.Character.Velocity = actualVel
                            End While

                            ' Forcing 200 makes an upward-looking launch a fixed height: 500 up
                            ' with Run, 100 without.
                            jumpDownTime = 200
                        End If

                        NativeFunction.Call("PLAY_SOUND_FROM_PED", -1, "EXPLOSION_WOOF", Player.Character)

                        NativeFunction.Call("trigger_ptfx", "imp_bullet_concrete", Player.Character.Position.X, Player.Character.Position.Y, Player.Character.Position.Z, 0, 0, 0, 5.0)

                        ' The lifted car's collision helper is hidden for the flight.
                        If Exists(liftedCar) Then OH.hideVehicle(liftedCarCollision)

                        ' With Run, no chain and jumpDownTime 200 facing +X with a level camera,
                        ' this gives (1,0,0) + (0,0,500) + (10,0,0) = (11,0,500). Attack adds
                        ' another 10 along the camera, and chaining from the falling clip adds 20
                        ' forward.
                        initialVelocity = Player.Character.Direction

                        If Player.Character.Animation.isPlaying(animSetClimb, animAirFalling) Then
                            initialVelocity += Player.Character.Direction * 20
                        End If

                        If Game.isGameKeyPressed(GameKey.Run) Then
                            initialVelocity += Vector3.WorldUp * jumpDownTime * 2.5F + Game.CurrentCamera.Direction * 10
                            If Game.isGameKeyPressed(GameKey.Attack) Then
                                initialVelocity += Game.CurrentCamera.Direction * 10
                            End If
                        Else
                            initialVelocity += Vector3.WorldUp * jumpDownTime * 0.5F
                        End If

                        Player.Character.Velocity = initialVelocity

                        If Not Exists(liftedCar) AndAlso Not Exists(liftedDumpster) Then
                            Player.Character.Animation.Play(animSetClimb, animAirFalling, 8, AnimationFlags.Unknown01 Or AnimationFlags.Unknown05)
                        End If

                        ' Vehicles within 100 and all objects are captured once here; the flight
                        ' tick and fallGroundEffect both work from these lists.
                        bigJumpAffectedVehs = World.GetVehicles(Player.Character.Position, 100)
                        bigJumpAffectedObjects = World.GetAllObjects()

                        For Each v As Vehicle In bigJumpAffectedVehs
                            If Exists(v) Then
                                v.CanBeDamaged = True
                                v.CanBeVisiblyDamaged = True
                                If Player.Character.isTouching(v) Then v.ApplyForce(Vector3.WorldDown * 10)
                            End If
                        Next

                        ' The fall-speed accumulator starts from zero for each jump.
                        bigJumpMaxFallSpeed = 0

                    ElseIf Player.Character.Animation.isPlaying(animSetClimb, animAirFalling) Then
                        ' If Aim is held while the launch conditions fail in the falling clip, the
                        ' clip is cleared with an empty name.
                        Player.Character.Animation.Play(animSetClimb, "", 8.0F)
                    End If
                End If
            End If

        Else
            jumpDownTime = 0
        End If

        If timeSinceLastBigJump < 500 Then timeSinceLastBigJump += Interval

        ' The accumulator grows by Interval per tick while on foot, faster than 3 and falling
        ' faster than 5. Otherwise it decays twice as fast. It later sets the impact radius.
        If Not Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.Velocity.Length() > 3 Then 'Causa: Sobrepossão de velocidades
            If (Player.Character.Velocity.Z < -5) Then bigJumpMaxFallSpeed += Interval
        ElseIf (bigJumpMaxFallSpeed > 0) Then
            bigJumpMaxFallSpeed -= Interval * 2
        End If

    End Sub

    ''' <summary>
    ''' Applies the landing impact. The radius is the accumulator times 0.05, capped at 50. Without
    ''' explodeEffect it is halved and then capped at 5, so 600 gives 30, then 15, then 5. With
    ''' explodeEffect it stays 30.
    ''' </summary>
    Private Sub fallGroundEffect(ByVal bNormalAttack As Boolean)

        ' Kept so a call that is not a normal attack can restore the accumulator at the end.
        Dim bigJumpMaxFallSpeedAux As Double = bigJumpMaxFallSpeed
        Dim explodeEffect As Boolean
        Dim p As Ped()

        bigJumpMaxFallSpeed *= 0.05
        If (bigJumpMaxFallSpeed > 50) Then bigJumpMaxFallSpeed = 50
        ' explodeEffect needs a normal attack with VehicleShuffle held.
        explodeEffect = (bNormalAttack AndAlso (Game.isGameKeyPressed(GameKey.VehicleShuffle)))

        If bNormalAttack Then
            ' With Aim still held, the function leaves with jumpDownTime at 30, so the next tick's
            ' increment passes the launch check's 30 and the jump can chain. The accumulator stays
            ' scaled.
            If Game.isGameKeyPressed(GameKey.Aim) Then
                jumpDownTime = 30
                Exit Sub
            Else
                Dim v As Vector3 = Player.Character.Velocity
                ' Clearing tasks would drop the velocity, so it is saved and restored.
                Player.Character.Task.ClearAllImmediately()
                Player.Character.Velocity = v
            End If
        End If


        ' A jump that ended by stalling, over 300, gets no impact effects.
        If bigJumpSpeedCheckAux <= 300 Then 'Causa: Relês

            Call NativeFunction.Call("SET_CAM_SHAKE", customCam, 0, 1000)

            If bNormalAttack AndAlso Not Exists(liftedCar) AndAlso Not Exists(liftedDumpster) Then
                If (Game.isGameKeyPressed(GameKey.Run)) Then
                    Player.Character.Animation.Play(animSetJump, "jump_land_roll", 2.0F, AnimationFlags.Unknown01)
                Else
                    Player.Character.Animation.Play(animSetHit, animHitGround_1, 8, AnimationFlags.Unknown01)
                End If
            End If


            Dim pAux As Vector3 = Player.Character.Position
            Dim noEffPos As Vector3 = pAux 'Causa o incomodo do Campo de Partículas...
            Dim pos As Vector3 = pAux

            ' Without explodeEffect the radius is halved here.
            If (explodeEffect) Then
                NativeFunction.Call("play_sound_from_position", -1, "trigger_close_vfx_thunder", pos.X, pos.Y, pos.Z)
            Else
                bigJumpMaxFallSpeed *= 0.5
                NativeFunction.Call("play_sound_from_position", -1, "general_explosions_main_exp_3_r", pos.X, pos.Y, pos.Z)
            End If

            NativeFunction.Call("trigger_ptfx", "imp_bullet_concrete", noEffPos.X, noEffPos.Y, noEffPos.Z, 0, 0, 0, 5.0) 'não faz grosseiras partículas, melhor chão

            If (explodeEffect) Then
                pos = pos.Around(2.0F)
                NativeFunction.Call("trigger_ptfx", "imp_bullet_concrete", pos.X, pos.Y, pos.Z, 0, 0, 0, 5.0)
            End If

            ' After halving, a normal landing is at most 25, so this extra burst only happens with
            ' explodeEffect.
            If bigJumpMaxFallSpeed > 40 Then
                pos = pos.Around(2.0F)
                NativeFunction.Call("trigger_ptfx", "imp_bullet_concrete", pos.X, pos.Y, pos.Z, 0, 0, 0, 5.0)
            End If

            If (explodeEffect) Then
                ' The player stays frozen through the effect and is unfrozen at the end.
                Player.Character.FreezePosition = True 'Evita problemas depois do pulo
            End If

            ' With explodeEffect, a lifted car is pushed along the camera, blown up if its health
            ' is above 0 and dropped from protectedVehicles; a dumpster is only detached. The
            ' attach point is then hidden.
            If (Exists(liftedCar) OrElse Exists(liftedDumpster)) Then
                If (explodeEffect) Then
                    If Exists(liftedCar) Then
                        OH.hideVehicle(liftedCarCollision)
                        NativeFunction.Call("detach_car", liftedCar)
                        liftedCar.ApplyForce(Game.CurrentCamera.Direction * 2)

                        If (liftedCar.Health > 0) Then liftedCar.Explode()
                        If (protectedVehicles.Contains(liftedCar)) Then protectedVehicles.Remove(liftedCar)

                        liftedCar = Nothing
                    ElseIf Exists(liftedDumpster) Then
                        liftedDumpster.Detach()
                        liftedDumpster = Nothing
                    End If

                    OH.hideObject(liftCar_AttachPoint)
                End If
            End If

            ' HitObjectAux is made solid but invisible and unfrozen, placed above the player by
            ' its Y dimension, turned, proofed and pushed down by 200. Player collision is off
            ' meanwhile on a normal attack.
            If (explodeEffect AndAlso Exists(HitObjectAux)) Then
                OH.releaseVehicle(HitObjectAux, True, False)
                HitObjectAux.CanBeDamaged = False
                HitObjectAux.CanBeVisiblyDamaged = False
                HitObjectAux.FreezePosition = False
                If bNormalAttack Then Call NativeFunction.Call("SET_CHAR_COLLISION", Player.Character, False)

                setRestoreEntityMissionReq(15)
                HitObjectAux.Position = pAux + Vector3.WorldUp * (HitObjectAuxDimensions.Y)
                HitObjectAux.Rotation = Vector3.RelativeRight * 90
                HitObjectAux.MakeProofTo(True, True, True, True, True)
                HitObjectAux.ApplyForce(Vector3.WorldDown * 200)
            End If

            Dim timeSinceLastExplosion As Double = 0

            If (Not explodeEffect) AndAlso (bigJumpMaxFallSpeed > 5) Then bigJumpMaxFallSpeed = 5

            ' Each vehicle in the radius is pushed away by radius minus distance, plus 2 up: at
            ' radius 5, a car 2 away gets 3 outward. The lifted car and its collision helper are
            ' skipped.
            For Each vObj As Vehicle In World.GetVehicles(pAux, bigJumpMaxFallSpeed)
                If (Exists(vObj) AndAlso (vObj <> liftedCar) AndAlso (vObj <> liftedCarCollision)) Then
                    Dim p1 As Vector3 = vObj.Position
                    Dim dist As Double = p1.DistanceTo(pAux)

                    vObj.ApplyForce((Vector3.Normalize(p1 - pAux) * (bigJumpMaxFallSpeed - dist)) + (Vector3.WorldUp * 2), (Vector3.WorldNorth + Vector3.WorldEast) * 3)

                    vObj.EngineHealth -= 200
                    vObj.PetrolTankHealth -= 50
                End If
            Next

            ' The first pass ragdolls, damages and counts peds not sitting in vehicles; the second
            ' pushes every ped, seated ones included.
            p = World.GetPeds(pAux, bigJumpMaxFallSpeed)

            If Exists(p) Then
                For Each pObj As Ped In p
                    If (Exists(pObj) AndAlso (pObj <> Player.Character) AndAlso Not pObj.isSittingInVehicle) Then
                        pObj.Task.ClearAllImmediately()
                        pObj.ForceRagdoll(3000, True)
                        pObj.Health -= 200
                        pedHitCount += 1
                    End If
                Next

                For Each pObj As Ped In p
                    If (Exists(pObj) AndAlso (pObj <> Player.Character)) Then
                        Dim p1 As Vector3 = pObj.Position
                        Dim dist As Double = p1.DistanceTo(pAux)

                        pObj.ApplyForce((Vector3.Normalize(p1 - pAux) * (bigJumpMaxFallSpeed - dist)) + (Vector3.WorldUp * 2), (Vector3.WorldNorth + Vector3.WorldEast) * 3)
                    End If
                Next
            End If

            ' Objects from the launch snapshot are detached and pushed, except the attach point,
            ' the dumpster and both poles.
            If Exists(bigJumpAffectedObjects) Then
                For Each objObj As GTA.Object In bigJumpAffectedObjects
                    If Exists(objObj) Then
                        If objObj.Position.DistanceTo(pAux) < bigJumpMaxFallSpeed AndAlso
                                objObj <> liftCar_AttachPoint AndAlso
                                objObj <> liftedDumpster AndAlso
                                objObj <> grabbedPole AndAlso
                                objObj <> grabbedPoleOld Then

                            objObj.Detach()
                            Dim p1 As Vector3 = objObj.Position
                            Dim dist As Double = p1.DistanceTo(pAux)

                            objObj.ApplyForce((Vector3.Normalize(p1 - pAux) * (bigJumpMaxFallSpeed - dist)) + (Vector3.WorldUp * 2), (Vector3.WorldNorth + Vector3.WorldEast) * 3)
                        End If
                    End If
                Next
            End If

            If explodeEffect AndAlso Exists(HitObjectAux) Then
                ' Waits until HitObjectAux drops within 1 of the landing point, adding Interval
                ' per 10 ms wait up to 150, then 500 more before hiding it.
                While (timeSinceLastExplosion < 150) AndAlso (HitObjectAux.Position.DistanceTo(pAux) > 1)
                    Wait(10)
                    timeSinceLastExplosion += Interval
                End While
                Wait(500)
                OH.hideVehicle(HitObjectAux)
                Call NativeFunction.Call("SET_CHAR_COLLISION", Player.Character, True)
            End If

            ' A normal attack clears the accumulator; other calls restore the value they started
            ' with.
            If bNormalAttack = False Then
                bigJumpMaxFallSpeed = bigJumpMaxFallSpeedAux
            Else
                bigJumpMaxFallSpeed = 0
            End If

            Player.Character.FreezePosition = False

        End If

    End Sub

#End Region

#Region "Drawing"

    ''' <summary>
    ''' With square set, the height is also scaled by the width coefficient, so the sprite keeps its
    ''' proportions.
    ''' </summary>
    Private Sub drawSpriteAux(ByVal e As GraphicsEventArgs, ByVal tex As Texture, ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double, ByVal rot As Double, ByVal col As Color, Optional ByVal square As Boolean = False)
        If square Then
            e.Graphics.DrawSprite(tex, x * width_Coef, y * height_Coef, w * width_Coef, h * width_Coef, rot, col)
        Else
            e.Graphics.DrawSprite(tex, x * width_Coef, y * height_Coef, w * width_Coef, h * height_Coef, rot, col)
        End If
    End Sub

    ''' <summary>
    ''' Draws a translucent black band 29 high from y + 11, then the text in green offset by 2 and
    ''' in light green on top.
    ''' </summary>
    Public Shared Sub drawTextAtPos(ByVal e As GraphicsEventArgs, ByVal text As String, ByVal x As Double, ByVal y As Double)
        e.Graphics.DrawRectangle(840 * width_Coef, (y + 11) * height_Coef, 1680 * width_Coef, 29 * height_Coef, Color.FromArgb(100, 0, 0, 0))
        e.Graphics.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef, Color.Green)
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, Color.LightGreen)
    End Sub

    ''' <summary>
    ''' Draws the same band and text as drawTextAtPos.
    ''' </summary>
    Public Shared Sub drawTextWithEffect(ByVal e As GraphicsEventArgs, ByVal text As String, ByVal x As Double, ByVal y As Double)
        e.Graphics.DrawRectangle(840 * width_Coef, (y + 11) * height_Coef, 1680 * width_Coef, 29 * height_Coef, Color.FromArgb(100, 0, 0, 0))
        e.Graphics.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef, Color.Green)
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, Color.LightGreen)
    End Sub

    ''' <summary>
    ''' The same two-colour text without the band.
    ''' </summary>
    Private Sub drawTextWithShadow(ByVal e As GraphicsEventArgs, ByVal text As String, ByVal x As Double, ByVal y As Double)
        e.Graphics.DrawText(text, (x + 2) * width_Coef, (y + 2) * height_Coef, Color.Green)
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, Color.LightGreen)
    End Sub

#End Region

#Region "Client events"

    ' Triggers every game frame
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GraphicsEventArgs)
        ' DisplayMessage is ticked every frame, even while the script is off.
        DisplayMessage.Tick(e)
        If bScriptOn Then
            Dim xAux As Int16 = 0
            Dim yAux As Int16 = 0

            ' Above 20 rage the readout shakes by up to 10% of rage, so rage 50 gives offsets from
            ' about -5 to 5.
            If (rageMeter > 20) Then
                xAux = TRandom.Next(rageMeter * (-0.1), rageMeter * 0.1)
                yAux = TRandom.Next(rageMeter * (-0.1), rageMeter * 0.1)
            End If

            drawTextWithShadow(e, "RAGE: " + Math.Round(rageMeter, 0).ToString(), 290 + xAux, 940 + yAux)
            drawTextWithShadow(e, "Health: " + Player.Character.Health.ToString(), 265 + xAux, 970 + yAux)

            ' The crosshair while aiming is two 4-wide green lines, each with a 2-wide translucent
            ' line drawn over it.
            If bAimDown Then
                e.Graphics.DrawLine(829 * width_Coef, 525 * height_Coef, 849 * width_Coef, 525 * height_Coef, 4, Color.Green)
                e.Graphics.DrawLine(840 * width_Coef, 515 * height_Coef, 840 * width_Coef, 535 * height_Coef, 4, Color.Green)
                e.Graphics.DrawLine(829 * width_Coef, 525 * height_Coef, 849 * width_Coef, 525 * height_Coef, 2, Color.FromArgb(100, 0, 50, 100))
                e.Graphics.DrawLine(840 * width_Coef, 515 * height_Coef, 840 * width_Coef, 535 * height_Coef, 2, Color.FromArgb(100, 0, 50, 100))
            End If

        End If

    End Sub

#End Region

End Class
