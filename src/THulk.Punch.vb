' Runs the player's melee attack each tick: it counts down a cooldown, then, when the attack key
' is held or a chained attack is pending, either stomps a downed ped nearby or plays one of three
' punches picked by a rotating counter (right hook, left hook, ground slam). The routine blocks
' inside the tick with Wait calls while it drives the animation's time and speed through native
' calls, pushes the player forward and then damages and throws peds and vehicles near the fist. It
' shares timeSinceLastPunch, basicAttackCounter, redoPunchAttack, pedHitCount, movePushAux and
' moveSpeed with the rest of the class. It ends by sampling the attack key into redoPunchAttack,
' so the next tick chains another punch.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Partial Public Class THulk
    Inherits Script

#Region "Declarations"

#End Region

#Region "Player Punch"
    Private Sub punchAttackTick()
        ' The cooldown drops by whatever intervalFix returns each tick. When it reaches zero, the
        ' counter is reset to 0 or 1, so after the increment below the next punch is a right or
        ' left hook, never the slam.
        If timeSinceLastPunch > 0.0 Then
            timeSinceLastPunch -= intervalFix()
            If timeSinceLastPunch <= 0.0 Then
                basicAttackCounter = TRandom.Next(0, 2)
            End If
        End If
        If wallClimbTime > 1000.0 Then
            Return
        ElseIf Not canDoBasicAttacks() Then
            Return
        ElseIf redoPunchAttack OrElse Game.isGameKeyPressed(GameKey.Attack) Then

            Dim pos As Vector3
            Dim speedPush As Vector3 = Player.Character.Velocity
            ' Each attack restarts the 250 cooldown, so the combo counter is only randomised after
            ' a pause with no attacks.
            timeSinceLastPunch = 250.0
            timeScarePeds = 50

            ' Any dead, ragdolled or rising ped within 2 units of the point one unit ahead turns
            ' the attack into a ground stomp. The first such ped ends the whole method.
            For Each coli As Ped In World.GetPeds(Player.Character.Position + Player.Character.Direction, 2.0F)
                If (Exists(coli) AndAlso coli.Health <= 0) OrElse coli.isRagdoll OrElse coli.isGettingUp Then
                    Player.Character.Animation.Play(animSetMeleePlayerGround, "ground_attack_b", 8.0F)
                    Wait(10)
                    ' The explosion and effects wait until the stomp animation passes 40%, or
                    ' until it stops playing.
                    While Player.Character.Animation.isPlaying(animSetMeleePlayerGround, "ground_attack_b") AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetMeleePlayerGround, "ground_attack_b") < 0.4
                        Wait(10)
                    End While
                    pos = Player.Character.Position.ToGround + Player.Character.Direction
                    World.AddExplosion(pos, ExplosionType.Default, 0.5F, False, True, 0.05F)
                    Native.Function.Call("trigger_PTFX", "imp_bullet_concrete", pos.X, pos.Y, pos.Z, 0, 0, 0, 2.0)
                    Native.Function.Call("play_sound_from_position", -1, "general_explosions_exp_mids_2_l", pos.X, pos.Y, pos.Z)
                    ' The stomp clears the chain flag, so holding the key afterwards starts a
                    ' fresh attack rather than a chained one.
                    redoPunchAttack = False
                    Return
                End If
            Next
            ' Cycles the counter 1, 2, 3 and back to 1; for example, 3 becomes 4 and wraps to 1.
            basicAttackCounter += 1
            If basicAttackCounter > 3 Then
                basicAttackCounter = 1
            End If

            ' These are fractions of the animation. pre is where playback starts, post is where
            ' the forward lunge ends (for the slam, where it resumes after impact), htime is when
            ' the hit lands and wtime is when the player is released.
            Dim pre As Double = 0.1, post As Double = 0.25, htime As Double = 0.27, wtime As Double = 0.8
            Dim animName As String = "hook_r_long", animSet As AnimationSet = animSetMeleePedUnarmed
            ' Above speed 3 the slam is swapped for a right hook, so a moving player only throws
            ' hooks.
            If Player.Character.Velocity.Length > 3.0F AndAlso basicAttackCounter = 3 Then
                basicAttackCounter = 1
            End If
            If basicAttackCounter = 2 Then 'Left Hand
                animName = "hook_l_long"
                pre = 0.1
                post = 0.2
                htime = 0.28
                wtime = 0.8
            ElseIf basicAttackCounter = 3 Then ' Bomb
                pre = 0.05
                post = 0.39
                htime = 0.34
                wtime = 0.8
            End If
            If redoPunchAttack Then
                ' A chained attack lets go earlier, e.g. wtime 0.8 becomes 0.64. The chain is
                ' taken here, so a return before the hit does not start another attack.
                wtime *= 0.8
                redoPunchAttack = False
            End If
            ' Slam wind-up: yawn_rub_eyes plays at double speed from its start, and the code waits
            ' until it passes 45% (or the player ragdolls) before switching to the pickuprubbish
            ' animation.
            If basicAttackCounter = 3 Then
                animName = "pickuprubbish"
                animSet = animSetPunchs1
                Player.Character.Animation.Play(animSetPunchGround, "yawn_rub_eyes", 8.0F, AnimationFlags.Unknown01)
                Wait(10)
                Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetPunchGround.Name, "yawn_rub_eyes", 2.0)
                Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetPunchGround.Name, "yawn_rub_eyes", 0)
                Do While Player.Character.Animation.isPlaying(animSetPunchGround, "yawn_rub_eyes") AndAlso Not Player.Character.isRagdoll
                    If Player.Character.Animation.GetCurrentAnimationTime(animSetPunchGround, "yawn_rub_eyes") > 0.45 Then Exit Do
                    Wait(10)
                Loop
            End If

            ' A ragdoll during the wind-up cancels the attack before any damage is done.
            If Player.Character.isRagdoll Then Return

            Player.Character.Heading = Game.CurrentCamera.Heading
            Player.Character.Animation.Play(animSet, animName, 8, AnimationFlags.Unknown01)
            Wait(10)
            pos = Player.Character.Position
            If basicAttackCounter = 3 Then
                Native.Function.Call("play_sound_from_position", -1, "molotov_woof_near1", pos.X, pos.Y, pos.Z)
            End If
            ' Near-zero speed holds the animation still, so the time can jump to pre before normal
            ' 1.5× playback resumes.
            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSet.Name, animName, 0.001)
            Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSet.Name, animName, pre)
            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSet.Name, animName, 1.5)

            ' Hooks only: until post, the player keeps facing the camera and is pushed forward
            ' whenever slower than 5 or slower than at the start of the attack. A 100 ms
            ' half-speed pause follows.
            If basicAttackCounter <> 3 Then
                While Player.Character.Animation.isPlaying(animSet, animName) AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSet, animName) < post
                    Wait(10)
                    Player.Character.Heading = Game.CurrentCamera.Heading

                    If Player.Character.Velocity.Length < 5.0F OrElse Player.Character.Velocity.Length < speedPush.Length Then
                        Player.Character.ApplyForce(Player.Character.Direction * 3.0F)
                    End If
                End While
                Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSet.Name, animName, 0.5)
                Wait(100)
                Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSet.Name, animName, 1.5)
            End If

            If Player.Character.isRagdoll Then Return
            ' Waits for the hit moment htime while still turning with the camera.
            Do While Player.Character.Animation.isPlaying(animSet, animName) AndAlso Not Player.Character.isRagdoll AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSet, animName) < htime
                Wait(10)
                Player.Character.Heading = Game.CurrentCamera.Heading
            Loop


            If Player.Character.Velocity.Length < 5.0F OrElse Player.Character.Velocity.Length < speedPush.Length Then
                Player.Character.ApplyForce(Player.Character.Direction * 3.0F)
            End If


            ' posR, one unit ahead, is the centre of the hit. posL sets the throw direction from
            ' the player: 2 units left and 2 ahead for the right hook, mirrored for the left hook,
            ' and 3 straight ahead for the slam.
            Dim posR As Vector3 = Player.Character.Position + Player.Character.Direction
            Dim posL As Vector3 = Player.Character.GetOffsetPosition(Vector3.RelativeLeft * 2.0F) + Player.Character.Direction * 2.0F
            If basicAttackCounter = 2 Then
                posL = Player.Character.GetOffsetPosition(Vector3.RelativeRight * 2.0F) + Player.Character.Direction * 2.0F
            ElseIf basicAttackCounter = 3 Then
                posL = Player.Character.Position + Player.Character.Direction * 3.0F
            End If

            ' Only the hook branch fills this list, so for the slam the ped loop below does
            ' nothing.
            Dim pedsPunched As New List(Of Ped)
            ' Slam: the animation is nearly frozen for the impact effects and camera shake. Then
            ' three steps at 2, 3 and 4 units ahead of the ground point each hit everything within
            ' 2.5. Because the spheres overlap, one ped can be hit up to three times, taking 300
            ' health and adding 3 to pedHitCount.
            If basicAttackCounter = 3 Then
                pos = Player.Character.Position.ToGround + Player.Character.Direction
                Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSet.Name, animName, 0.05)
                Native.Function.Call("trigger_PTFX", "imp_bullet_concrete", pos.X, pos.Y, pos.Z, 0, 0, 0, 2.0)
                Native.Function.Call("play_sound_from_position", -1, "general_explosions_exp_mids_2_l", pos.X, pos.Y, pos.Z)
                Native.Function.Call("CAM_PROCESS", Game.CurrentCamera, True)
                Native.Function.Call("SET_CAM_SHAKE", Game.CurrentCamera, 0, 200)
                World.AddExplosion(Player.Character.Position + Vector3.WorldUp * 2.0F, ExplosionType.Default, 0.1F, False, True, 0.0F)
                For i = 1 To 3
                    pos = pos + Player.Character.Direction
                    Native.Function.Call("trigger_PTFX", "imp_bullet_concrete", pos.X, pos.Y, pos.Z, 0, 0, 0, 2.0)
                    For Each coli As Ped In World.GetPeds(pos, 2.5F)
                        If Exists(coli) AndAlso coli <> Player.Character Then
                            coli.PreventRagdoll = False
                            coli.ForceRagdoll(3000, True)
                            coli.ApplyForce(Vector3.WorldUp * 2.0F + Vector3.Normalize(coli.Position - Player.Character.Position) * 2.0F, Vector3.WorldNorth)
                            coli.Health -= 100
                            pedHitCount += 1
                        End If
                    Next
                    ' The player's own vehicle is excluded; every other vehicle hit loses 200
                    ' engine and 200 petrol tank health per step.
                    For Each coli As Vehicle In World.GetVehicles(pos, 2.5F)
                        If Exists(coli) AndAlso coli <> Player.Character.CurrentVehicle Then
                            coli.ApplyForce(Vector3.WorldUp * 2.0F, Vector3.WorldNorth)
                            coli.EngineHealth -= 200
                            coli.PetrolTankHealth -= 200
                        End If
                    Next
                Next
            Else
                ' pos here is still the player position taken after the punch animation started.
                For Each coli As Ped In World.GetPeds(posR, 1.5F)
                    If Exists(coli) AndAlso coli <> Player.Character Then
                        pedsPunched.Add(coli)
                        coli.PreventRagdoll = False
                    End If
                Next
                Native.Function.Call("play_sound_from_position", -1, "molotov_woof_near1", pos.X, pos.Y, pos.Z)
            End If


            Dim posHit As Vector3 = posR + Vector3.WorldUp * 0.5F
            For Each coli As Ped In pedsPunched
                If Exists(coli) AndAlso coli <> Player.Character AndAlso Not coli.isInVehicle Then
                    ' A gathered ped is only struck if its head is within 0.5 of the height half a
                    ' unit above posR, so peds much lower or higher than the fist are skipped.
                    If Math.Abs(coli.GetBonePosition(Bone.Head).Z - posHit.Z) < 0.5 Then
                        pos = coli.Position + Vector3.WorldUp * 0.5F
                        Native.Function.Call("trigger_PTFX", "blood_shotgun_exit", pos.X, pos.Y, pos.Z, 0, 0, 0, 2.0)
                        Native.Function.Call("play_sound_from_position", -1, "ped_collisions_body_collision", pos.X, pos.Y, pos.Z)
                        coli.ForceRagdoll(3000, True)
                        coli.ApplyForce(Vector3.Normalize(posL - Player.Character.Position) * 15.0F + Vector3.WorldUp, Vector3.WorldNorth)
                        coli.Health -= 100
                        pedHitCount += 1
                    End If
                End If
            Next

            ' This one sample decides both whether the next tick chains and, below, whether struck
            ' vehicles are launched or stopped.
            redoPunchAttack = Game.isGameKeyPressed(GameKey.Attack)

            Dim vehCol As List(Of Vehicle)
            vehCol = New List(Of Vehicle)
            Dim posActor As Vector3
            posActor = Player.Character.Position + Player.Character.Direction
            Dim sphereTest As Boolean
            sphereTest = True
            ' sphereTest becomes False for any existing vehicle within 6 units, even one that is
            ' then skipped as too far. The small hook explosion below therefore only happens when
            ' no vehicle is near.
            For Each veh As Vehicle In World.GetVehicles(posR, 6.0F)

                Dim wd As Double, ld As Double
                If Exists(veh) Then
                    sphereTest = False
                    wd = veh.Model.GetDimensions().X * 0.5
                    ld = veh.Model.GetDimensions().Y * 0.5
                    ' wd and ld are half the model's width and length. A vehicle counts as struck
                    ' only if the player touches it, or posActor is within 1 unit of its centre, a
                    ' side midpoint, an end, or a point halfway to an end.
                    If Not Player.Character.isTouching(veh) AndAlso veh.Position.DistanceTo(posActor) >= 1.0F _
                    AndAlso veh.GetOffsetPosition(Vector3.RelativeLeft * wd).DistanceTo(posActor) >= 1.0F _
                    AndAlso veh.GetOffsetPosition(Vector3.RelativeRight * wd).DistanceTo(posActor) >= 1.0F _
                    AndAlso veh.GetOffsetPosition(Vector3.RelativeFront * ld).DistanceTo(posActor) >= 1.0F _
                    AndAlso veh.GetOffsetPosition(Vector3.RelativeBack * ld).DistanceTo(posActor) >= 1.0F _
                    AndAlso veh.GetOffsetPosition(Vector3.RelativeFront * ld * 0.5F).DistanceTo(posActor) >= 1.0F _
                    AndAlso veh.GetOffsetPosition(Vector3.RelativeBack * ld * 0.5F).DistanceTo(posActor) >= 1.0F Then
                        Continue For
                    End If
                    ' The player stays frozen while vehicles are struck and is released after the
                    ' recovery wait.
                    Player.Character.FreezePosition = True
                    vehCol.Add(veh)
                    pos = veh.Position
                    ' Door indices are chosen by which side lies within 1.5 of the player: 0 and 2
                    ' on the left, 1 and 3 on the right, 4 at the front and 5 at the back.
                    If Player.Character.Position.DistanceTo(veh.GetOffsetPosition(Vector3.RelativeLeft * wd)) < 1.5 Then
                        Native.Function.Call("break_car_door", veh, 0, False)
                        Native.Function.Call("break_car_door", veh, 2, False)
                    End If
                    If Player.Character.Position.DistanceTo(veh.GetOffsetPosition(Vector3.RelativeRight * wd)) < 1.5 Then
                        Native.Function.Call("break_car_door", veh, 1, False)
                        Native.Function.Call("break_car_door", veh, 3, False)
                    End If
                    If Player.Character.Position.DistanceTo(veh.GetOffsetPosition(Vector3.RelativeFront * ld)) < 1.5 Then
                        Native.Function.Call("break_car_door", veh, 4, False)
                    End If
                    If Player.Character.Position.DistanceTo(veh.GetOffsetPosition(Vector3.RelativeBack * ld)) < 1.5 Then
                        Native.Function.Call("break_car_door", veh, 5, False)
                    End If
                    veh.ApplyForce(Vector3.WorldDown * 55.0F)
                    Native.Function.Call("play_sound_from_position", -1, "collisions_collisions_ped_car_body_collision_6", pos.X, pos.Y, pos.Z)
                End If

            Next

            ' If the attack is not chained, each struck vehicle is thrown toward posL and upward,
            ' with the force applied off-centre. If it is chained, its speed is zeroed so it stays
            ' in reach of the next punch.
            For Each veh As Vehicle In vehCol
                If Exists(veh) Then
                    If Not redoPunchAttack Then
                        veh.ApplyForce(Vector3.Normalize(posL - Player.Character.Position) * 15.0F + Vector3.WorldUp * 10.0F, Vector3.WorldNorth * 2.0F + Vector3.WorldEast * 2.0F)
                    Else
                        veh.Speed = 0
                    End If
                End If
            Next

            ' Below height -0.1 the player is treated as in water and a splash effect is shown.
            If Player.Character.Position.Z < -0.1 Then
                Native.Function.Call("trigger_PTFX", "break_water_barrel", Player.Character.Position.X, Player.Character.Position.Y, Player.Character.Position.Z, 0, 0, 0, 2.0)
            End If

            ' The slam jumps to post at slow speed, holds 250 ms and then finishes at 2.5× speed.
            If basicAttackCounter = 3 Then
                Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSet.Name, animName, 0.1)
                Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSet.Name, animName, post)
                Wait(250)
                Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSet.Name, animName, 2.5)
            Else
                If sphereTest Then
                    World.AddExplosion(Player.Character.Position + Player.Character.Direction, ExplosionType.Default, 0.1F, False, True, 0.02F)
                End If
            End If
            ' The player is held until wtime; chained attacks reach it sooner because wtime was
            ' scaled by 0.8.
            Do While Player.Character.Animation.isPlaying(animSet, animName) AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSet, animName) < wtime
                Wait(10)
            Loop
            Player.Character.FreezePosition = False
            Player.Character.Animation.Play(animSet, "", 8.0F)
            ' Movement values used elsewhere in the class are reset after every finished punch.
            movePushAux = 0.5
            moveSpeed = 1.0
        End If
    End Sub
#End Region

End Class
