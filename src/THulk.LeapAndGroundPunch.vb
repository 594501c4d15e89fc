' Runs two blocking melee moves for the player character: a leap toward a chosen target (a
' vehicle, else a ped, else a ground point) that ends in a slam, and a charged ground punch whose
' shockwave travels outward along the camera's flat heading. Both routines call Script.Wait inside
' their loops, so each one polls animation and physics state and runs to the end before the
' calling tick continues. They share class state: targetVeh, targetPed and targetGround pick the
' leap target, rageMeter sets the punch's charge, reach and force, and the leap resets
' bAdaptCCDefaultPos and lastCCDist when it finishes. Ragdoll checks and timers let the flight
' loops give up early.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Math
Imports System.Windows.Forms

Partial Public Class THulk
    Inherits Script

#Region "Attributes"

    'animations

    'other

#End Region

#Region "Functions/Subs"

    ''' <summary>
    ''' Returns at once when no vehicle, no ped and no ground point is set. A zero vector counts as
    ''' "no ground target" everywhere in this routine.
    ''' </summary>
    Private Sub targetedDirectAttackTick()
        If Not Exists(targetVeh) AndAlso Not Exists(targetPed) AndAlso targetGround = Vector3.Zero Then
            Return
        End If

        ' The attack starts only while the game key cast from 4 is held and canDoBasicAttacks
        ' returns True. A character below Z -0.1 falls into the empty branch and does nothing.
        If Game.isGameKeyPressed(CType(4, GameKey)) Then
            If canDoBasicAttacks() Then
                If Player.Character.Position.Z < -0.1 Then
                Else
                    ' Any exception in the sequence goes to the Catch block. That block clears the
                    ' character's tasks and sets the same camera fields as the normal end.
                    Try
                        Dim targetPos As Vector3
                        Dim targetVel As Vector3
                        ' Uses the same priority as the homing loop below: vehicle, then ped, then
                        ' ground. A ground target is aimed 0.5 units above the point and gets zero
                        ' velocity, so no lead is added.
                        If Exists(targetVeh) Then
                            targetPos = targetVeh.Position
                            targetVel = targetVeh.Velocity
                        ElseIf Exists(targetPed) Then
                            targetPos = targetPed.Position
                            targetVel = targetPed.Velocity
                        ElseIf targetGround <> Vector3.Zero Then
                            targetPos = targetGround + Vector3.WorldUp * 0.5
                            targetVel = Vector3.Zero
                        Else
                            Return
                        End If
                        ' Turns the character toward the target before the wind-up so the jab
                        ' plays facing it.
                        Dim hulkToDirVec As Vector3 = Vector3.Normalize(targetPos - Player.Character.Position)
                        Dim hulkToDirHeading As Single = Helper.DirectionToHeading(hulkToDirVec)
                        Player.Character.Heading = hulkToDirHeading
                        'Startup - jab
                        Player.Character.Animation.Play(animSetHit, animHitGround_1, 8.0F)
                        GTA.Script.Wait(10)
                        ' Polls every 10 ms until the jab reaches half its length or stops
                        ' playing. The heading is worked out again afterward because the character
                        ' may have moved.
                        While Player.Character.Animation.isPlaying(animSetHit, animHitGround_1) AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetHit, animHitGround_1) < 0.5
                            GTA.Script.Wait(10)
                        End While
                        ' A ragdoll during the wind-up ends the attack before any flight force is
                        ' applied.
                        If Player.Character.isRagdoll Then
                            Return
                        End If

                        'get directional vector towards target so that hulk faces it
                        hulkToDirHeading = Helper.DirectionToHeading(Vector3.Normalize(targetPos - Player.Character.Position))
                        Player.Character.Heading = hulkToDirHeading
                        ' The falling animation is slowed to 0.3 speed so it stays in the airborne
                        ' pose through both flight phases.
                        Player.Character.Animation.Play(animSetClimb, animAirFalling, 8.0F, AnimationFlags.Unknown05)
                        GTA.Script.Wait(10)
                        'set speed so that as hulk flies after target we dont miss car...
                        Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetClimb.Name, animAirFalling, 0.3)
                        'add sound effect for hulk taking off
                        Native.Function.Call("play_sound_from_ped", -1, "general_explosions_molotov_woof_near1_2", Player.Character)
                        ' The custom camera is turned off, reattached through resetCamAttach,
                        ' turned back on and pointed at the player, in that order, before the
                        ' flight starts.
                        customCam.Deactivate()
                        deactivateCustomCam = False
                        resetCamAttach()
                        customCam.Activate()
                        customCam.LookAt(Player)

                        ' distance is measured flat (2D). The strong force of 20 depends on the 3D
                        ' distance being over 50. fixDistance puts a floor of 10 on the climb
                        ' height.
                        Dim distance As Double = Player.Character.Position.DistanceTo2D(targetPos)
                        Dim fixDistance As Double = distance
                        Dim flightForce As Double = 5
                        If targetPos.DistanceTo(Player.Character.Position) > 50 Then
                            flightForce = 20
                        End If
                        If fixDistance < 10 Then
                            fixDistance = 10
                        End If
                        ' The first waypoint is 20% of the way to the target, lifted by
                        ' fixDistance, plus the target's velocity as a lead. Example: player at
                        ' the origin, stationary target at (30,0,0): (30,0,0) - (24,0,0) +
                        ' (0,0,30) = (6,0,30). A target 5 away gives (1,0,10).
                        Dim flyToPoint As Vector3 = targetPos + targetVel - (Vector3.Normalize(targetPos - Player.Character.Position) * (distance * 0.8)) + Vector3.WorldUp * fixDistance
                        Dim bailTimer As Double = 0
                        Dim currTimer As Double = 0
                        ' Pushes straight at the waypoint until within 3 units. currTimer only
                        ' grows while vertical speed is under 2 and never goes back down. Once it
                        ' passes 200 (in intervalFix units), the character ragdolls for 1000 ms,
                        ' gets pushed down and the attack ends.
                        While Player.Character.Position.DistanceTo(flyToPoint) > 3
                            Player.Character.ApplyForce(Vector3.Normalize(flyToPoint - Player.Character.Position) * flightForce)
                            Player.Character.CancelAmbientSpeech()
                            GTA.Script.Wait(10)
                            'hulk barely moving?
                            If Abs(Player.Character.Velocity.Z) < 2.0F Then
                                currTimer += intervalFix()
                            End If
                            If currTimer > 200 Then
                                Player.Character.Task.ClearAllImmediately()
                                Player.Character.ForceRagdoll(1000, True)
                                Player.Character.ApplyForce(Vector3.WorldDown * 5)
                                Return
                            End If
                            If Player.Character.isRagdoll Then
                                Return
                            End If
                        End While
                        ' When the apex is reached, a vehicle target loses half its speed.
                        If Exists(targetVeh) Then
                            targetVeh.Speed *= 0.5
                        End If

                        'not so smooth flight to target
                        If flightForce > 5 Then
                            ' Only long leaps (force 20) glide. That is 50 steps of 10 ms, each
                            ' pushing 0.5 along the facing direction and adding a downward push
                            ' while vertical speed is between -2 and 2. Short leaps just wait 500
                            ' ms.
                            Dim hulkAirTime As Double = 0
                            While hulkAirTime < 500
                                hulkAirTime += 10
                                GTA.Script.Wait(10)
                                Player.Character.ApplyForce(Player.Character.Direction * 0.5)
                                If Player.Character.Velocity.Z < 2 Then 'dont cancel flight if jump
                                    If Player.Character.Velocity.Z > -2 Then 'slowly descend if z force is near 0
                                        Player.Character.ApplyForce(Vector3.WorldDown)
                                    End If
                                End If
                            End While
                        Else
                            GTA.Script.Wait(500)
                        End If

                        ' Sets the offsets for the top, front and back contact points at 70% of
                        ' the model's dimensions. They stay 0 when there is no vehicle.
                        Dim targetVehSizeY As Double
                        Dim targetVehSizeZ As Double
                        If Exists(targetVeh) Then
                            targetVehSizeY = targetVeh.Model.GetDimensions().Y * 0.7
                            targetVehSizeZ = targetVeh.Model.GetDimensions().Z * 0.7
                        End If
                        Dim botherTimer As Double = 0
                        ' maxDistanceCheck starts at the current distance plus 100 and then
                        ' follows the closest distance seen. While the character is farther than
                        ' that, currTimer counts up, and above 200 homing stops but the impact
                        ' still happens.
                        Dim maxDistanceCheck As Double = Player.Character.Position.DistanceTo(targetPos) + 100
                        bailTimer = 0
                        ' The homing loop below keeps going for a vehicle until the character
                        ' touches it or comes within 2 of its top, front or back point. For a ped
                        ' it runs until within 2 of the ped's last position. For a ground target
                        ' it runs until within 2 of targetGround.
                        currTimer = 0
                        'not touching target yet...
                        While (Exists(targetVeh) AndAlso Not Player.Character.isTouching(targetVeh) AndAlso Player.Character.Position.DistanceTo(targetVeh.GetOffsetPosition(Vector3.RelativeTop * targetVehSizeZ)) > 2 AndAlso Player.Character.Position.DistanceTo(targetVeh.GetOffsetPosition(Vector3.RelativeFront * targetVehSizeY)) > 2 AndAlso Player.Character.Position.DistanceTo(targetVeh.GetOffsetPosition(Vector3.RelativeBack * targetVehSizeY)) > 2) OrElse (Exists(targetPed) AndAlso Player.Character.Position.DistanceTo(targetPos) > 2) OrElse (targetGround <> Vector3.Zero AndAlso Player.Character.Position.DistanceTo(targetGround) > 2)
                            'update target pos
                            If Exists(targetVeh) Then
                                targetPos = targetVeh.Position
                                targetVel = targetVeh.Velocity
                            ElseIf Exists(targetPed) Then
                                targetPos = targetPed.Position
                                targetVel = targetPed.Velocity
                            End If
                            If Exists(targetPed) Then
                                ' For peds the aim is the ground under them plus one unit up. The
                                ' force starts at 5 and rises by 0.3 per pass, so after 100 passes
                                ' (about a second of waits) it is 35.
                                Player.Character.ApplyForce(Vector3.Normalize((targetPos.ToGround() - Player.Character.Position) + Vector3.WorldUp) * (5 + botherTimer))
                            Else
                                Player.Character.ApplyForce(Vector3.Normalize((targetPos - Player.Character.Position) + Vector3.WorldUp) * (5 + botherTimer))
                            End If
                            botherTimer += 0.3
                            If Player.Character.Position.DistanceTo(targetPos) > maxDistanceCheck Then
                                currTimer += intervalFix()
                                If currTimer > 200 Then
                                    Exit While
                                End If
                            Else
                                maxDistanceCheck = Player.Character.Position.DistanceTo(targetPos)
                            End If
                            'slow the target vehicle down
                            If Exists(targetVeh) Then
                                ' Each pass keeps 90% of the vehicle's speed, so ten passes leave
                                ' about 35% of it.
                                targetVeh.Speed *= 0.9
                            End If
                            Player.Character.CancelAmbientSpeech()
                            GTA.Script.Wait(10)
                            'hulk barely moving?
                            If Abs(Player.Character.Velocity.Z) < 2.0F Then
                                ' A separate bailTimer uses the same low-vertical-speed rule and
                                ' ragdoll exit as the first flight phase.
                                bailTimer += intervalFix()
                            End If
                            If bailTimer > 200 Then
                                Player.Character.Task.ClearAllImmediately()
                                Player.Character.ForceRagdoll(1000, True)
                                Player.Character.ApplyForce(Vector3.WorldDown * 5)
                                Return
                            End If
                            If Player.Character.isRagdoll Then
                                Return
                            End If
                        End While
                        'hulk reached the target... let's damage it...
                        setRestoreEntityMissionReq(15)
                        If Exists(targetVeh) Then
                            ' On impact the vehicle is stopped and unfrozen. The character is then
                            ' driven down at speed 2 into the punch animation, played at 1.5
                            ' speed.
                            targetVeh.Speed = 0
                            targetVeh.FreezePosition = False
                        End If
                        Player.Character.Velocity = Vector3.WorldDown * 2
                        Player.Character.Animation.Play(animSetPunchs1, "pickuprubbish", 8, AnimationFlags.Unknown01)
                        GTA.Script.Wait(10)
                        Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetPunchs1.Name, "pickuprubbish", 1.5)
                        'if helicopter allow hulk to punch for in air hits
                        Dim isHelicopter As Boolean = False
                        ' isHelicopter stays False when there is no vehicle. Any vehicle target's
                        ' petrol tank health is set to -1.
                        If Exists(targetVeh) Then
                            isHelicopter = targetVeh.Model.isHelicopter
                            targetVeh.PetrolTankHealth = -1
                        End If
                        ' A non-helicopter impact makes a strength-1 explosion 3 units above the
                        ' character. A ped target also gets blood and concrete particles at its
                        ' feet, and a ground target gets concrete particles at the raised aim
                        ' point. A helicopter gets a strength-20 explosion at the character's
                        ' position.
                        If Not Exists(targetVeh) OrElse Not isHelicopter Then
                            World.AddExplosion(Player.Character.Position + Vector3.WorldUp * 3, ExplosionType.Default, 1, False, True, 0)
                            If Exists(targetPed) Then
                                targetPos = targetPed.Position.ToGround()
                                Native.Function.Call("trigger_PTFX_on_ped", "blood_shotgun_exit", targetPed, 0, 0, 0, 0, 0, 0, 5.0)
                                Native.Function.Call("trigger_PTFX", "imp_bullet_concrete", targetPos.X, targetPos.Y, targetPos.Z, 0, 0, 0, 5.0)
                            ElseIf targetGround <> Vector3.Zero Then
                                Native.Function.Call("trigger_PTFX", "imp_bullet_concrete", targetPos.X, targetPos.Y, targetPos.Z, 0, 0, 0, 5.0)
                            End If
                        Else
                            World.AddExplosion(Player.Character.Position, ExplosionType.Default, 20, False, True, 0)
                        End If
                        Native.Function.Call("CAM_PROCESS", Game.CurrentCamera, True)
                        Native.Function.Call("SET_CAM_SHAKE", Game.CurrentCamera, 0, 300)
                        Native.Function.Call("play_sound_from_ped", -1, "general_explosions_exp_mids_2_l", Player.Character)
                        ' The character is taken out of ragdoll and kept from ragdolling for the
                        ' slam.
                        Player.Character.isRagdoll = False
                        Player.Character.PreventRagdoll = True
                        ' For helicopters, both the character and the aircraft are pushed down
                        ' while the punch plays, then given a push of 10. Next comes a fall of up
                        ' to 2000 ms that ends within 2 units of the ground, or after 500 ms once
                        ' vertical speed is above -1.
                        If isHelicopter Then
                            Dim flightTime As Double = 0
                            While Player.Character.Animation.isPlaying(animSetPunchs1, "pickuprubbish")
                                GTA.Script.Wait(10)
                                targetVeh.ApplyForce(Vector3.WorldDown)
                                Player.Character.ApplyForce(Vector3.WorldDown)
                            End While
                            targetVeh.ApplyForce(Vector3.WorldDown * 10)
                            Player.Character.ApplyForce(Vector3.WorldDown * 10)
                            'hulk woosh to ground
                            Player.Character.Animation.Play(animSetClimb, animAirFalling, 8.0F, AnimationFlags.Unknown05)
                            GTA.Script.Wait(10)
                            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetClimb.Name, animAirFalling, 0.7)
                            While flightTime < 2000 AndAlso Player.Character.Position.DistanceTo(World.GetGroundPosition(Player.Character.Position, GroundType.Closest)) > 2
                                flightTime += 10
                                GTA.Script.Wait(10)
                                targetVeh.ApplyForce(Vector3.WorldDown)
                                Player.Character.ApplyForce(Vector3.WorldDown)
                                If flightTime > 500 AndAlso Player.Character.Velocity.Z > -1 Then
                                    Exit While
                                End If
                                If Player.Character.isRagdoll Then
                                    Return
                                End If
                            End While
                            Player.Character.Animation.Play(animSetHit, animHitGround_1, 8.0F, AnimationFlags.Unknown01)
                            GTA.Script.Wait(250)
                        Else
                            GTA.Script.Wait(250)
                        End If
                        ' Both the normal end and the Catch block set these camera fields to the
                        ' same values.
                        bAdaptCCDefaultPos = True
                        lastCCDist = 15
                    Catch
                        Player.Character.Task.ClearAllImmediately()
                        bAdaptCCDefaultPos = True
                        lastCCDist = 15
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing after more than 1000 of wallClimbTime, when canDoBasicAttacks is False, or
    ''' below Z -0.1.
    ''' </summary>
    Private Sub punchGroundAttackTick()
        If wallClimbTime > 1000 Then
            Return
        End If
        If Not canDoBasicAttacks() Then
            Return
        End If
        If Player.Character.Position.Z < -0.1 Then
            Return
        End If
        If Game.isKeyPressed(hkPunchGround) Then
            ' movePushAux and moveSpeed are set to 0.5 and 1 both at the start and at the end of
            ' the punch.
            movePushAux = 0.5
            moveSpeed = 1
            Dim currPlayerVelocity As Vector3 = Player.Character.Velocity
            Player.Character.Heading = Game.CurrentCamera.Heading

            Dim camDir As Vector3 = Game.CurrentCamera.Direction
            Dim affectPed As New List(Of Ped)()
            Dim jumpedPed As New List(Of Ped)()
            Dim affectVeh As New List(Of Vehicle)()
            Dim jumpedVeh As New List(Of Vehicle)()
            Dim flyingObj As New List(Of [Object])()
            Dim jumpedObj As New List(Of [Object])()
            ' This first explodePos includes the camera's vertical direction and the player's
            ' current velocity. It is only used to collect peds and objects, and camDir is
            ' flattened right after it.
            Dim explodePos As Vector3 = Player.Character.Position.ToGround() + camDir + currPlayerVelocity
            camDir.Z = 0

            'charge up and loop animation until key is release OR we reach max rage
            Player.Character.Animation.Play(animSetHit, animHitGround_1, 8.0F)
            GTA.Script.Wait(10)
            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetHit.Name, animHitGround_1, 0.5)
            ' The crouch plays at half speed until time 0.1, then nearly stops so the pose can be
            ' held by setting the time by hand.
            While Player.Character.Animation.isPlaying(animSetHit, animHitGround_1) AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetHit, animHitGround_1) < 0.1
                GTA.Script.Wait(10)
            End While
            'lock time to 0.01
            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetHit.Name, animHitGround_1, 0.01)
            ' While the key is held, the animation time is moved by 0.0003 per 10 ms step and
            ' reverses direction outside 0.105 to 0.11, which makes a small tremble. rageMeter
            ' gains 1 per step, and the loop ends on release or once rage is at 100.
            Dim currAnimTime As Double = 0.11
            Dim currTimeDir As Double = 0.0003
            While Game.isKeyPressed(hkPunchGround)
                Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetHit.Name, animHitGround_1, currAnimTime)
                GTA.Script.Wait(10)
                If currAnimTime > 0.11 OrElse currAnimTime < 0.105 Then
                    currTimeDir *= -1
                End If
                currAnimTime += currTimeDir
                If rageMeter < 100 Then
                    rageMeter += 1
                    If rageMeter > 100 Then
                        rageMeter = 100
                    End If
                Else
                    Exit While
                End If
            End While

            ' Collects peds within rageMeter units, skipping the player and anyone in a vehicle. A
            ' rage of 0 gives a radius of 0.
            For Each ped As Ped In World.GetPeds(explodePos, rageMeter)
                If Exists(ped) AndAlso ped <> Player.Character AndAlso Not ped.isInVehicle() Then
                    ped.PreventRagdoll = False
                    affectPed.Add(ped)
                End If
            Next
            ' Collects every world object within 25 units, skipping the lifted car attach point,
            ' the dumpster and both grabbed poles.
            For Each obj As [Object] In World.GetAllObjects()
                If Exists(obj) AndAlso obj <> liftCar_AttachPoint AndAlso obj <> liftedDumpster AndAlso obj <> grabbedPole AndAlso obj <> grabbedPoleOld Then
                    If obj.Position.DistanceTo(explodePos) < 25 Then
                        flyingObj.Add(obj)
                    End If
                End If
            Next

            ' Switches to the crouch movement group for the jump. The normal group is restored
            ' before the slam animation.
            Native.Function.Call("SET_ANIM_GROUP_FOR_CHAR", Player.Character, "move_crouch")
            Player.Character.Animation.Play(animSetPunchGround, "yawn_rub_eyes", 8.0F, CType(257, AnimationFlags))
            GTA.Script.Wait(10)
            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetPunchGround.Name, "yawn_rub_eyes", 1.5)
            Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetPunchGround.Name, "yawn_rub_eyes", 0)
            explodePos = Player.Character.Position.ToGround() + camDir
            Native.Function.Call("play_sound_from_position", -1, "molotov_woof_near1", explodePos.X, explodePos.Y, explodePos.Z)
            'hulk in firing position, do a jump then floor punch
            Player.Character.ApplyForce(Vector3.WorldUp * rageMeter)
            GTA.Script.Wait(200)
            ' While rising, the jump animation is frozen at 0.35 and the heading follows the
            ' camera. The loop ends when vertical speed falls under 2 (the apex) or the character
            ' is within 2 of the ground.
            While Player.Character.Animation.isPlaying(animSetPunchGround, "yawn_rub_eyes") AndAlso Player.Character.Position.DistanceTo(World.GetGroundPosition(Player.Character.Position, GroundType.Closest)) > 2
                If Player.Character.Animation.GetCurrentAnimationTime(animSetPunchGround, "yawn_rub_eyes") >= 0.35 Then
                    'hold the animation at this point while in the air
                    Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetPunchGround.Name, "yawn_rub_eyes", 0.001)
                    Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetPunchGround.Name, "yawn_rub_eyes", 0.35)
                End If
                If Player.Character.Velocity.Z < 2 Then
                    Exit While
                End If
                GTA.Script.Wait(10)
                Player.Character.Heading = Game.CurrentCamera.Heading
            End While

            ' At the apex the character stops, hangs for 300 ms, then is pushed down by 10 every
            ' 10 ms until within 3 of the ground.
            Player.Character.Velocity = Vector3.Zero

            GTA.Script.Wait(300)
            'smash to the ground to cause more destruction
            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetPunchGround.Name, "yawn_rub_eyes", 0.001)
            While Player.Character.Position.DistanceTo(World.GetGroundPosition(Player.Character.Position, GroundType.Closest)) > 3
                Player.Character.ApplyForce(Vector3.WorldDown * 10)
                GTA.Script.Wait(10)
                Player.Character.Heading = Game.CurrentCamera.Heading
            End While

            Native.Function.Call("SET_ANIM_GROUP_FOR_CHAR", Player.Character, "move_player")
            Player.Character.Animation.Play(animSetPunchs1, "pickuprubbish", 8.0F, AnimationFlags.Unknown01)
            GTA.Script.Wait(10)
            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetPunchs1.Name, "pickuprubbish", 1.5)

            ' Shake length is 200 + 2 × rage. At the maximum rage of 100 this gives 400, well
            ' inside Short.
            Dim screenShakeVal As Short = CShort(200 + (rageMeter * 2))
            camDir = Game.CurrentCamera.Direction
            camDir.Z = 0
            Native.Function.Call("CAM_PROCESS", Game.CurrentCamera, True)
            Native.Function.Call("SET_CAM_SHAKE", Game.CurrentCamera, 0, CInt(screenShakeVal))
            explodePos = Player.Character.Position.ToGround() + camDir
            Native.Function.Call("play_sound_from_position", -1, "general_explosions_exp_mids_2_l", explodePos.X, explodePos.Y, explodePos.Z)
            Dim maxPushForce As Double = 2
            ' First impulses: collected peds ragdoll for 3000 ms. Vehicles within rage range,
            ' except the player's own, are collected and lifted. Collected objects are detached
            ' and lifted.
            For Each ped As Ped In affectPed
                If Exists(ped) Then
                    ped.ForceRagdoll(3000, True)
                    ped.ApplyForce(Vector3.WorldUp * 2, Vector3.WorldNorth)
                End If
            Next
            For Each veh As Vehicle In World.GetVehicles(explodePos, rageMeter)
                If Exists(veh) Then
                    If veh <> Player.Character.CurrentVehicle Then
                        affectVeh.Add(veh)
                        veh.ApplyForce(Vector3.WorldUp * 2)
                    End If
                End If
            Next
            For Each objIt As [Object] In flyingObj
                If Exists(objIt) Then
                    objIt.Detach()
                    objIt.ApplyForce(Vector3.WorldUp)
                End If
            Next

            ' The shockwave starts one unit ahead along the flat camera direction and steps 2
            ' units per pass, snapping to the ground, until it is rageMeter away from the player.
            ' There is no Wait inside, so the whole wave runs in one tick. Rage 100 gives about 50
            ' passes, and rage 0 gives none.
            Dim pushForce As Double = 3
            While explodePos.DistanceTo(Player.Character.Position) < rageMeter
                ' The particle scale grows by 0.1 per unit of distance from the player, with a
                ' floor of 2. Example: 40 units away gives 4.
                maxPushForce = explodePos.DistanceTo(Player.Character.Position) * 0.1
                If maxPushForce < 2 Then
                    maxPushForce = 2
                End If

                Native.Function.Call("trigger_PTFX", "imp_bullet_concrete", explodePos.X, explodePos.Y, explodePos.Z, 0, 0, 0, maxPushForce)
                ' The hit radius is rage × 0.1 with a floor of 3. Rage 100 gives 10, and rage 20
                ' gives 3.
                pushForce = rageMeter * 0.1
                If pushForce < 3 Then
                    pushForce = 3
                End If

                For Each ped As Ped In affectPed
                    ' The jumped lists make sure each ped, vehicle or object is hit only once,
                    ' even though the wave overlaps itself from pass to pass.
                    If Exists(ped) AndAlso Not jumpedPed.Contains(ped) Then
                        If ped.Position.DistanceTo(explodePos) < pushForce Then
                            jumpedPed.Add(ped)
                            ped.Euphoria.BodyBalance.Start()
                            ' The upward push is 5 + rage × 0.1, plus 2 away from the player, plus
                            ' the camera direction. pedHitCount goes up for every ped hit
                            ' here.
                            ped.ApplyForce(Vector3.WorldUp * (5 + (rageMeter * 0.1)) + Vector3.Normalize(ped.Position - Player.Character.Position) * 2 + camDir, Vector3.WorldNorth)
                            ' Each hit ped loses 100 health. A ped that is not ragdolling is
                            ' killed outright.
                            ped.Health -= 100
                            pedHitCount += 1
                            If Not ped.isRagdoll Then
                                ped.Die()
                            End If
                        End If
                    End If
                Next
                For Each veh As Vehicle In affectVeh
                    If Exists(veh) AndAlso Not jumpedVeh.Contains(veh) Then
                        If veh.Position.DistanceTo(explodePos) < pushForce Then
                            jumpedVeh.Add(veh)
                            ' Vehicles are thrown up by 3 + rage × 0.1 plus twice the camera
                            ' direction. The force is applied off-centre so they spin, and the
                            ' petrol tank loses 250 health and the engine 500.
                            veh.ApplyForce(Vector3.WorldUp * (3 + (rageMeter * 0.1)) + (camDir * 2), Vector3.WorldNorth + Vector3.WorldEast * 0.5)
                            veh.PetrolTankHealth -= 250
                            veh.EngineHealth -= 500
                        End If
                    End If
                Next
                For Each obj As [Object] In flyingObj
                    If Exists(obj) AndAlso Not jumpedObj.Contains(obj) Then
                        If obj.Position.DistanceTo(explodePos) < pushForce Then
                            jumpedObj.Add(obj)
                            obj.Detach()
                            ' Objects get the same off-centre throw with an upward base of 5 +
                            ' rage × 0.1.
                            obj.ApplyForce(Vector3.WorldUp * (5 + rageMeter * 0.1) + camDir * 2, Vector3.WorldNorth + Vector3.WorldEast * 0.5)
                        End If
                    End If
                Next

                explodePos += camDir * 2
                explodePos = explodePos.ToGround()
            End While

            explodePos = Player.Character.Position
            ' A thunder sound plays only for punches charged to 50 rage or more. rageMeter is not
            ' lowered here.
            If rageMeter >= 50 Then
                Native.Function.Call("play_sound_from_position", -1, "trigger_close_vfx_thunder", explodePos.X, explodePos.Y, explodePos.Z)
            End If

            movePushAux = 0.5
            moveSpeed = 1
        End If
    End Sub

#End Region

End Class
