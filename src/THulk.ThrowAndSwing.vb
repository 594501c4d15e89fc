' Drives three held-item actions: throwing or slamming a grabbed ped, swinging a lifted vehicle as
' a club in a three-swing cycle, and dropping whatever is held. Each routine blocks with Wait
' calls while it polls an animation or steps it by hand through native calls, applying forces at
' chosen animation times. They share class state: grabbedPed, liftedCarCollision, liftedCar,
' liftedDumpster, grabbedPole, lampPoleAttackCounter and rageMeter. The ped and club routines
' freeze the player while they run and unfreeze the player only when they reach their end.
Imports System.Math
Imports GTA

Partial Public Class THulk
    Inherits GTA.Script

#Region "Members"

#End Region

#Region "Grab Ped Throw"
    ''' <summary>
    ''' grabbedPed is used without an existence check, so it must be set on entry. With rageMeter at
    ''' 70 or more and a vehicle or ped target, the ped is thrown at that target. Otherwise it is
    ''' slammed back and forth four times and killed. Both paths clear grabbedPed and hide the
    ''' helper entities.
    ''' </summary>
    Private Sub grabbedPedThrow()
        Dim animCounter As Double
        Dim bMakeForce, bMakeCollision As Boolean
        ' Example: rageMeter 80 with targetPed set takes the throw branch. rageMeter 80 with no
        ' target, or rageMeter 60 with any target, takes the slam branch.
        If (rageMeter >= 70 AndAlso (Exists(targetVeh) OrElse Exists(targetPed))) Then

            ' Freezing the player and turning off their collision keeps them in place and stops
            ' them colliding with the ped during the throw. Both are undone at the end of the
            ' method.
            Player.Character.FreezePosition = True
            GTA.Native.Function.Call("set_char_collision", Player.Character, False)
            Wait(200)
            Player.Character.Animation.Play(animSetThrow, animThrowLong, 8.0F, AnimationFlags.Unknown01)
            Wait(100)
            grabbedPed.ApplyForce(Player.Character.Direction * -10.0F)
            ' Jumps the throw animation to 20% so the wind-up is shortened.
            GTA.Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetThrow.Name, animThrowLong, 0.2)

            bMakeForce = True
            bMakeCollision = True
            animCounter = 0.0
            ' If the animation failed to start, animCounter is set past 0.55 so the polling loop
            ' is skipped.
            If Not Player.Character.Animation.isPlaying(animSetThrow, animThrowLong) Then
                animCounter = 1.0
            End If

            ' Polls the throw until 55% or until it stops. On the first poll past 40%, one upward
            ' push lifts the ped; bMakeForce keeps it to a single push.
            While (animCounter < 0.55 AndAlso Player.Character.Animation.isPlaying(animSetThrow, animThrowLong))
                animCounter = Player.Character.Animation.GetCurrentAnimationTime(animSetThrow, animThrowLong)

                If (animCounter > 0.4) Then

                    If (bMakeForce = True) Then
                        bMakeForce = False
                        grabbedPed.ApplyForce(Vector3.WorldUp * 10.0F)
                    End If
                End If
                Wait(10)

            End While


            GTA.Native.Function.Call("play_sound_from_ped", -1, "general_explosions_molotov_woof_near1_2", Player.Character)


            ' Releases the grab, makes the ped flee and takes 50 health before the launch force is
            ' applied.
            grabbedPed.Euphoria.Grab.Stop()

            grabbedPed.IsRequiredForMission = False
            grabbedPed.Task.AlwaysKeepTask = True
            grabbedPed.Task.FleeFromChar(Player.Character)
            grabbedPed.Health = grabbedPed.Health - 50
            Wait(10)
            grabbedPed.FreezePosition = True

            Wait(10)
            grabbedPed.FreezePosition = False
            grabbedPed.Euphoria.BodyBalance.Start()
            ' Uses the camera direction, scaled by rageMeter, only when neither target still
            ' exists after the earlier waits.
            If (Not Exists(targetVeh) AndAlso Not Exists(targetPed)) Then
                grabbedPed.ApplyForce(GTA.Game.CurrentCamera.Direction * rageMeter)
            ElseIf (Exists(targetVeh)) Then
                ' Leads a moving vehicle by one second of its velocity. Example: target at
                ' (10,0,0) moving (5,0,0) with the ped at the origin gives direction (1,0,0), so
                ' the force is (50,0,0).
                grabbedPed.ApplyForce(Vector3.Normalize((targetVeh.Position + targetVeh.Velocity) - grabbedPed.Position) * 50.0F)
            ElseIf (Exists(targetPed)) Then
                ' Lets the target ped ragdoll so it can be knocked over by the thrown body.
                targetPed.PreventRagdoll = False
                ' Leads a target ped by only a tenth of its velocity, with Z zeroed so the aim
                ' stays level.
                Dim vel As Vector3 = targetPed.Velocity * 0.1F
                vel.Z = 0
                grabbedPed.ApplyForce(Vector3.Normalize((targetPed.Position + vel) - grabbedPed.Position) * 50.0F)
            End If

        Else

            Player.Character.FreezePosition = True
            ' The facing is captured once, so every slam force below uses the direction the player
            ' had when the slam began.
            Dim playerDirection As Vector3 = Player.Character.Direction
            grabbedPed.ApplyForce(Player.Character.Direction * -10.0F + Vector3.WorldDown)
            Player.Character.Animation.Play(animSetThrow, animThrowLong, 8.0F, AnimationFlags.Unknown01)
            Wait(100)

            GTA.Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetThrow.Name, animThrowLong, 0.4)
            animCounter = 0.4
            Dim framesToEndLoop As Double = 0.0
            Dim indexNum As Short = 1
            Dim runIndex As Short = 1
            ' Runs 1 to 3 each do a forward sweep, a settle, a reverse sweep and a settle. Run 4
            ' stops after its forward sweep.
            While (runIndex <= 4)
                indexNum = 1
                animCounter = 0.4
                ' Steps the animation by hand from 40% to 60% in 0.025 steps. Setting the speed to
                ' 0.1 and setting the time each step makes the pose follow animCounter.
                While animCounter <= 0.6
                    GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetThrow.Name, animThrowLong, 0.1)
                    GTA.Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetThrow.Name, animThrowLong, animCounter)

                    Wait(intervalFix())

                    ' indexNum counts steps. Steps 1-2 pull the ped back and down, steps 4-5 lift
                    ' it, and step 8 onward slams it forward and down with a sound. Steps 3, 6 and
                    ' 7 apply no force.
                    If (indexNum <= 2) Then

                        grabbedPed.ApplyForce(playerDirection * -10.0F + Vector3.WorldDown * 15.0F)
                    ElseIf (indexNum > 3 AndAlso indexNum < 6) Then

                        grabbedPed.ApplyForce(Vector3.WorldUp * 15.0F)
                    ElseIf (indexNum >= 8) Then

                        grabbedPed.ApplyForce(playerDirection * 10.0F + Vector3.WorldDown * 15.0F)
                        GTA.Native.Function.Call("play_sound_from_ped", -1, "general_explosions_molotov_woof_near1_2", Player.Character)
                    End If
                    indexNum = indexNum + 1

                    animCounter = animCounter + 0.025

                End While
                ' Ending the last run here leaves the ped slammed forward rather than swung back.
                If (runIndex = 4) Then Exit While
                'other half


                grabbedPed.Velocity = playerDirection * 15.0F + Vector3.WorldDown * 15.0F
                framesToEndLoop = 0.0
                ' framesToEndLoop rises by 10 up to 50, so this is five steps that advance the
                ' animation a further 0.05 while the ped's velocity carries it forward and down.
                While framesToEndLoop < 50
                    GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetThrow.Name, animThrowLong, 0.1)
                    GTA.Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetThrow.Name, animThrowLong, animCounter)

                    animCounter = animCounter + 0.01
                    Wait(intervalFix())
                    framesToEndLoop = framesToEndLoop + 10
                End While
                ' Reverse sweep from 60% back to 40%, with indexNum counting down from 8. Steps
                ' 8-7 push forward and down, steps 5-3 lift, and step 1 pulls back and down with a
                ' sound.
                indexNum = 8
                animCounter = 0.6
                While animCounter >= 0.4
                    GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetThrow.Name, animThrowLong, 0.1)
                    GTA.Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetThrow.Name, animThrowLong, animCounter)
                    Wait(intervalFix())

                    If (indexNum = 1) Then

                        grabbedPed.ApplyForce(playerDirection * -10.0F + Vector3.WorldDown * 15.0F)
                        GTA.Native.Function.Call("play_sound_from_ped", -1, "general_explosions_molotov_woof_near1_2", Player.Character)
                    ElseIf (indexNum > 2 AndAlso indexNum < 6) Then

                        grabbedPed.ApplyForce(Vector3.WorldUp * 15.0F)
                    ElseIf (indexNum >= 7) Then

                        grabbedPed.ApplyForce(playerDirection * 10.0F + Vector3.WorldDown * 15.0F)
                    End If
                    indexNum = indexNum - 1

                    animCounter = animCounter - 0.025

                End While

                grabbedPed.Velocity = playerDirection * -15.0F + Vector3.WorldDown * 15.0F
                ' Five more steps rewind the animation by 0.05 while the ped is driven backward
                ' and down.
                framesToEndLoop = 0.0
                While framesToEndLoop < 50
                    GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetThrow.Name, animThrowLong, 0.1)
                    GTA.Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetThrow.Name, animThrowLong, animCounter)

                    animCounter = animCounter - 0.01
                    Wait(intervalFix())
                    framesToEndLoop = framesToEndLoop + 10
                End While
                'end other half

                runIndex = runIndex + 1
            End While


            ' Restores normal playback speed after the manual stepping.
            GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetThrow.Name, animThrowLong, 1.0)

            ' Stops the ped, drops it, ends the grab and kills it after a short pause.
            grabbedPed.Velocity = Vector3.Zero
            grabbedPed.ApplyForce(Vector3.WorldDown * 5.0F)

            grabbedPed.Euphoria.Grab.Stop()
            grabbedPed.Euphoria.BodyBalance.Start()


            Wait(100)
            grabbedPed.Die()


        End If

        ' This cleanup runs after either branch.
        grabbedPed = Nothing

        Wait(300)
        GTA.Native.Function.Call("set_char_collision", Player.Character, True)
        Player.Character.FreezePosition = False

        OH.hideVehicle(grabbedPedAux)
        OH.hideObject(liftCar_AttachPoint)
    End Sub
#End Region

#Region "LampPost Throw"
    ''' <summary>
    ''' Swings liftedCarCollision as a club. lampPoleAttackCounter picks the swing: 1 is a right
    ''' hit, 2 a left hit, and anything else a ground hit. It starts only when no swing animation is
    ''' in progress.
    ''' </summary>
    Private Sub grabbedPoleAttack()
        Dim animCounter As Double
        Dim animCounterLeft As Double
        Dim animCounterGround As Double
        Dim rot As Vector3
        Dim hitNearPosition As Vector3
        Dim anim As String
        Dim bMakeForce As Boolean
        Dim stopAnimTime As Double

        animCounter = Player.Character.Animation.GetCurrentAnimationTime(animSetBaseball, animBaseballHitRight)

        animCounterLeft = Player.Character.Animation.GetCurrentAnimationTime(animSetBaseball, animBaseballHitLeft)

        animCounterGround = Player.Character.Animation.GetCurrentAnimationTime(animSetBaseball, animBaseballHitGround)

        ' A time of 0 or past 80% counts as not mid-swing. Example: a right hit at 50% makes this
        ' call do nothing, so repeated presses can't restart a swing.
        If (animCounter = 0.0 OrElse animCounter > 0.8) Then

            If (animCounterLeft = 0.0 OrElse animCounterLeft > 0.8) Then

                If (animCounterGround = 0.0 OrElse animCounterGround > 0.8) Then

                    'detach car if it's attached
                    OH.releaseVehicle(liftedCarCollision, True, False)
                    setRestoreEntityMissionReq(15)

                    liftedCarCollision.FreezePosition = False
                    ' Puts the club 5 units up and 4 ahead of the player, then takes the camera
                    ' rotation with Y forced to 110.
                    liftedCarCollision.Position = Player.Character.Position + (Vector3.WorldUp * 5.0F) + (Player.Character.Direction * 4.0F)
                    Wait(10)
                    rot = GTA.Game.CurrentCamera.Rotation
                    rot.Y = 110.0F
                    liftedCarCollision.Rotation = rot


                    If (lampPoleAttackCounter = 1) Then

                        anim = animBaseballHitRight
                        ' Side swings shift the club 3 units toward the swing's side; the ground
                        ' hit keeps the centred spot.
                        liftedCarCollision.Position = (Player.Character.GetOffsetPosition(Vector3.RelativeRight * 3.0F)) + (Vector3.WorldUp * 5.0F) + (Player.Character.Direction * 4.0F)
                    ElseIf (lampPoleAttackCounter = 2) Then

                        anim = animBaseballHitLeft
                        liftedCarCollision.Position = Player.Character.GetOffsetPosition(Vector3.RelativeLeft * 3.0F) + (Vector3.WorldUp * 5.0F) + (Player.Character.Direction * 4.0F)
                    Else

                        anim = animBaseballHitGround
                    End If
                    timeScarePeds = 100
                    Player.Character.Animation.Play(animSetBaseball, anim, 8.0F, AnimationFlags.Unknown01)
                    liftedCarCollision.CanBeDamaged = False
                    liftedCarCollision.CanBeVisiblyDamaged = False
                    ' The hit point is fixed 4 units in front before the swing starts. It is used
                    ' both for the club's impact direction and for the area knockdown.
                    hitNearPosition = Player.Character.GetOffsetPosition(Vector3.RelativeFront * 4.0F)

                    Wait(10)


                    animCounter = Player.Character.Animation.GetCurrentAnimationTime(animSetBaseball, anim)

                    ' The left swing plays at 1.5 speed and the others at 1.2.
                    If (lampPoleAttackCounter = 2) Then


                        GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetBaseball.Name, anim, 1.5)
                    Else


                        GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetBaseball.Name, anim, 1.2)
                    End If

                    ' Waits until the impact moment: 30% for side swings and 50% for the ground
                    ' hit.
                    While ((lampPoleAttackCounter <> 3 AndAlso animCounter < 0.3) OrElse (lampPoleAttackCounter = 3 AndAlso animCounter < 0.5)) AndAlso Player.Character.Animation.isPlaying(animSetBaseball, anim)

                        animCounter = Player.Character.Animation.GetCurrentAnimationTime(animSetBaseball, anim)
                        Wait(10)

                    End While
                    Player.Character.FreezePosition = True
                    GTA.Native.Function.Call("play_sound_from_ped", -1, "general_explosions_molotov_woof_near1_2", Player.Character)

                    ' Drives the club toward the hit point with force 50.
                    liftedCarCollision.ApplyForce(Vector3.Normalize((hitNearPosition - liftedCarCollision.Position)) * 50.0F)

                    bMakeForce = True
                    ' The left swing ends earlier, at 70%, matching its faster speed.
                    stopAnimTime = 0.8
                    If (lampPoleAttackCounter = 2) Then
                        stopAnimTime = 0.7
                    End If


                    ' A reading of 0 also ends this loop, which covers the animation having reset.
                    While (animCounter > 0.0 AndAlso (animCounter < stopAnimTime AndAlso Player.Character.Animation.isPlaying(animSetBaseball, anim)))

                        animCounter = Player.Character.Animation.GetCurrentAnimationTime(animSetBaseball, anim)

                        ' Once, past 50%, every ped within 5 units of the hit point except the
                        ' player ragdolls for 1000 ms. Those peds and nearby vehicles other than
                        ' the club are pushed down and along the camera direction.
                        If (animCounter > 0.5) Then

                            If (bMakeForce = True) Then
                                bMakeForce = False
                                For Each p As Ped In GTA.World.GetPeds(hitNearPosition, 5.0F)

                                    If (Exists(p) AndAlso p <> Player.Character) Then
                                        p.ForceRagdoll(1000, True)
                                        p.ApplyForce(Vector3.WorldDown * 5.0F + GTA.Game.CurrentCamera.Direction * 2.0F)
                                    End If
                                Next
                                For Each vt As Vehicle In GTA.World.GetVehicles(hitNearPosition, 5.0F)

                                    If (Exists(vt) AndAlso vt <> liftedCarCollision) Then

                                        vt.ApplyForce(Vector3.WorldDown * 5.0F + GTA.Game.CurrentCamera.Direction * 2.0F)
                                    End If
                                Next
                            End If
                        End If

                        Wait(10)

                    End While


                    ' A speed of 15 runs out the rest of the swing almost at once.
                    GTA.Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetBaseball.Name, anim, 15.0)
                    OH.hideVehicle(liftedCarCollision)
                    Player.Character.FreezePosition = False
                    ' Cycles the swing 1, 2, 3, then back to 1.
                    lampPoleAttackCounter = lampPoleAttackCounter + 1
                    If (lampPoleAttackCounter > 3) Then
                        lampPoleAttackCounter = 1
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "Detach any weapon"
    ''' <summary>
    ''' Releases only the first held item found, in the order car, dumpster, pole, ped. Hiding the
    ''' club vehicle and the attach point and clearing bIncreaseRage happen whatever was held.
    ''' </summary>
    Private Sub detachAnyWeapon()

        OH.hideVehicle(liftedCarCollision)
        If (Exists(liftedCar)) Then

            GTA.Native.Function.Call("detach_car", liftedCar)

            ' Takes the released car out of protectedVehicles.
            If (protectedVehicles.Contains(liftedCar)) Then

                protectedVehicles.Remove(liftedCar)
            End If

            liftedCar = Nothing
        ElseIf (Exists(liftedDumpster)) Then

            liftedDumpster.Detach()
            liftedDumpster = Nothing
        ElseIf (Exists(grabbedPole)) Then

            grabbedPole.Detach()
            ' The offset one unit to the right minus the player position gives a rightward vector,
            ' so the dropped pole tips to the player's right.
            grabbedPole.ApplyForce(Player.Character.GetOffsetPosition(Vector3.RelativeRight) - Player.Character.Position)
            grabbedPole = Nothing
        ElseIf (Exists(grabbedPed)) Then

            grabbedPed.Euphoria.Grab.Stop()
            grabbedPed.Invincible = False
            grabbedPed = Nothing
            OH.hideVehicle(grabbedPedAux)
            OH.hideObject(liftCar_AttachPoint)
        End If
        ' Hidden again outside the branches so it is cleared even when nothing was held.
        OH.hideObject(liftCar_AttachPoint)
        bIncreaseRage = False
    End Sub
#End Region

End Class
