' Drives the hero's wall climbing and aim mode each tick, and decides when basic attacks are
' allowed. wallClimbTick samples ground heights ahead of, under and behind the player to spot a
' tall wall. While Jump is held there, it pins the player in a frozen ladder_climb pose. Crouch
' climbs a step and Attack leaps off the wall. aimTick stores the Aim key in bAimDown and keeps
' nearby peds out of aim lock, while aimCameraTick reads bAimDown to place customCam. The three
' routines share wallClimbTime, wallClimbGrabPos, wallClimbStep and the custom camera, and their
' Wait calls pause this script mid-tick.
Imports GTA
Imports GTA.Native

Partial Public Class THulk
    Inherits Script

#Region "WALL CLIMBING"
    Private Sub wallClimbTick()
        ' The check timer counts down by whatever intervalFix returns, and the ground probes below
        ' only run once it reaches zero.
        If timeCheckWallClimb > 0 Then timeCheckWallClimb -= intervalFix()
        ' Below a Z of -0.1 the whole routine is skipped, including the wallClimbTime countdown
        ' further down.
        If Player.Character.Position.Z < -0.1 Then Exit Sub
        ' During an active climb (wallClimbTime > 0) the probes run every tick; otherwise they run
        ' at most once per 250 ms.
        If wallClimbTime > 0 OrElse timeCheckWallClimb <= 0 Then
            Dim tempVec As Vector3
            Dim playerGroundPos As Vector3
            Dim aheadGroundPos As Vector3
            timeCheckWallClimb = 250
            ' Sampling the highest ground 1.2 units ahead makes a wall's top register as a high
            ' ground Z, while the lowest ground under the player gives the real floor.
            aheadGroundPos = World.GetGroundPosition(Player.Character.Position + Player.Character.Direction * 1.2, GroundType.Highest)
            playerGroundPos = World.GetGroundPosition(Player.Character.Position, GroundType.Lowest)
            ' Ragdoll is allowed when more than 1.5 units above the floor; near the floor it is
            ' blocked, but only if the player is not already ragdolling.
            If Player.Character.Position.DistanceTo(playerGroundPos) > 1.5 Then
                Player.Character.PreventRagdoll = False
            Else
                If Not Player.Character.isRagdoll Then Player.Character.PreventRagdoll = True
            End If
            ' A climb needs the player more than 5 units above the floor with Jump held, e.g.
            ' standing at Z 20 over ground at Z 12 gives 8 and qualifies.
            If Player.Character.Position.Z - playerGroundPos.Z > 5 AndAlso Game.isGameKeyPressed(GameKey.Jump) Then
                ' The ground ahead must rise more than 2 units above the player, and upward speed
                ' must not exceed 3, so a fast rising jump does not grab.
                If aheadGroundPos.Z - Player.Character.Position.Z > 2 AndAlso Player.Character.Velocity.Z <= 3 Then
                    Dim behindGroundPos As Vector3
                    Dim tempVec2 As Vector3
                    behindGroundPos = World.GetGroundPosition(Player.Character.Position - Player.Character.Direction * 2, GroundType.Highest)
                    ' If the highest ground 2 units behind is within 1 unit of the ground ahead
                    ' (e.g. 30.0 vs 29.4), there is no wall edge, and the routine exits before any
                    ' countdown.
                    If Math.Abs(behindGroundPos.Z - aheadGroundPos.Z) < 1 Then
                        Exit Sub
                    Else
                        bBigJumpAttack = False
                        jumpDownTime = 0
                        ' wallClimbTime is reset to 2000 on every tick the climb conditions hold,
                        ' so the countdown at the release branch only starts once they fail.
                        wallClimbTime = 2000
                        ' A 0.1 velocity toward wallClimbGrabPos holds the player against the last
                        ' recorded grip point instead of letting them fall.
                        Player.Character.Velocity = Vector3.Normalize(wallClimbGrabPos - Player.Character.Position) * 0.1
                        If customCam.isActive Then customCam.Deactivate()
                        ' Attack only triggers the leap when the climb pose is already playing, so
                        ' the first grab always happens first.
                        If Game.isGameKeyPressed(GameKey.Attack) AndAlso Player.Character.Animation.isPlaying(animSetClimb, "ladder_climb") Then
                            Wait(200)
                            [Function].Call("play_sound_from_ped", -1, "general_explosions_molotov_woof_near1_2", Player.Character)
                            ' The wall-facing heading uses the ahead ground point flattened to the
                            ' player's height, so only the horizontal direction counts.
                            tempVec = aheadGroundPos
                            tempVec.Z = Player.Character.Position.Z
                            Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(tempVec - Player.Character.Position))
                            tempVec = Player.Character.GetBonePosition(Bone.RightHand)
                            [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec.X, tempVec.Y, tempVec.Z, 0, 0, 0, 0.5)
                            tempVec = Player.Character.GetBonePosition(Bone.LeftHand)
                            [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec.X, tempVec.Y, tempVec.Z, 0, 0, 0, 0.5)
                            tempVec = Player.Character.GetBonePosition(Bone.RightFoot)
                            [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec.X, tempVec.Y, tempVec.Z, 0, 0, 0, 0.5)
                            tempVec = Player.Character.GetBonePosition(Bone.LeftFoot)
                            [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec.X, tempVec.Y, tempVec.Z, 0, 0, 0, 0.5)
                            Player.Character.Animation.Play(animSetClimb, animAirFalling, 8)
                            Wait(10)
                            [Function].Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetClimb.Name, animAirFalling, 0.5)
                            ' The leap pushes 5 back and 15 up; 300 ms later a push of 10 follows
                            ' the camera, with its Z forced to 0.5 for a steady lift.
                            Player.Character.ApplyForce(Player.Character.Direction * -5 + Vector3.WorldUp * 15)
                            Wait(300)
                            tempVec = Game.CurrentCamera.Direction
                            tempVec.Z = 0.5
                            Player.Character.ApplyForce(tempVec * 10)
                            Wait(200)
                            ' If the player still lands more than 3 units from the ground point
                            ' ahead, a further flat push of 6 along the camera is added.
                            If Player.Character.Position.DistanceTo(aheadGroundPos) > 3 Then
                                tempVec.Z = 0
                                Player.Character.ApplyForce(tempVec * 6)
                                Wait(200)
                            End If
                        Else
                            ' The grab setup runs only when the climb pose is not yet playing; on
                            ' later ticks only the frame re-pinning below runs.
                            If Not Player.Character.Animation.isPlaying(animSetClimb, "ladder_climb") Then
                                Player.Character.isRagdoll = False
                                tempVec = aheadGroundPos
                                tempVec.Z = Player.Character.Position.Z
                                Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(tempVec - Player.Character.Position))
                                ' wallClimbStep alternates between 1 and 2 (2 wraps to 1) and
                                ' picks which frozen frame of ladder_climb is shown.
                                wallClimbStep += 1
                                If wallClimbStep > 2 Then wallClimbStep = 1
                                Player.Character.Animation.Play(animSetClimb, "ladder_climb", 8, AnimationFlags.Unknown01)
                                Wait(10)
                                ' A speed of 0.0001 freezes the clip, and the current time then
                                ' holds it at 0.5 for step 1 or 0.8 for step 2.
                                [Function].Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetClimb.Name, "ladder_climb", 0.0001)
                                If wallClimbStep = 1 Then
                                    [Function].Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetClimb.Name, "ladder_climb", 0.5)
                                Else
                                    [Function].Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetClimb.Name, "ladder_climb", 0.8)
                                End If
                                Wait(10)
                                ' The impact sound is placed 11 units along the camera's direction
                                ' from the player.
                                tempVec2 = Player.Character.Position + Game.CurrentCamera.Direction * 11
                                [Function].Call("play_sound_from_position", -1, "general_explosions_exp_mids_2_l", tempVec2.X, tempVec2.Y, tempVec2.Z)
                                Wait(10)
                                [Function].Call("play_sound_from_ped", -1, "bullet_impact_dino_bone", Player.Character)
                                ' Five dust bursts at hands and feet, 50 ms apart, each with a
                                ' small push along the camera, last roughly 250 ms.
                                For i As Short = 1 To 5
                                    tempVec2 = Player.Character.GetBonePosition(Bone.RightHand)
                                    [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec2.X, tempVec2.Y, tempVec2.Z, 0, 0, 0, 2.0)
                                    tempVec2 = Player.Character.GetBonePosition(Bone.LeftHand)
                                    [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec2.X, tempVec2.Y, tempVec2.Z, 0, 0, 0, 2.0)
                                    tempVec2 = Player.Character.GetBonePosition(Bone.RightFoot)
                                    [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec2.X, tempVec2.Y, tempVec2.Z, 0, 0, 0, 3.0)
                                    tempVec2 = Player.Character.GetBonePosition(Bone.LeftFoot)
                                    [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec2.X, tempVec2.Y, tempVec2.Z, 0, 0, 0, 3.0)
                                    Wait(50)
                                    Player.Character.ApplyForce(Game.CurrentCamera.Direction)
                                Next
                                ' The position after the pushes becomes the grip point that the
                                ' velocity line above pulls back toward on later ticks.
                                wallClimbGrabPos = Player.Character.Position
                            End If
                            ' Each tick re-pins the frozen frame for the current step, so the pose
                            ' does not drift while holding on.
                            If wallClimbStep = 1 Then
                                [Function].Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetClimb.Name, "ladder_climb", 0.5)
                            Else
                                [Function].Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetClimb.Name, "ladder_climb", 0.8)
                            End If
                            ' Crouch climbs a step only when not aiming: the step advances, and an
                            ' upward push of 6 follows. Step 1 rewinds the clip to 0, then it
                            ' plays at 1.5 speed for 200 ms.
                            If Not bAimDown AndAlso Game.isGameKeyPressed(GameKey.Crouch) Then
                                wallClimbStep += 1
                                If wallClimbStep > 2 Then wallClimbStep = 1
                                tempVec = Player.Character.GetBonePosition(Bone.RightHand)
                                [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec.X, tempVec.Y, tempVec.Z, 0, 0, 0, 0.5)
                                tempVec = Player.Character.GetBonePosition(Bone.LeftHand)
                                [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec.X, tempVec.Y, tempVec.Z, 0, 0, 0, 0.5)
                                tempVec = Player.Character.GetBonePosition(Bone.RightFoot)
                                [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec.X, tempVec.Y, tempVec.Z, 0, 0, 0, 0.5)
                                tempVec = Player.Character.GetBonePosition(Bone.LeftFoot)
                                [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec.X, tempVec.Y, tempVec.Z, 0, 0, 0, 0.5)
                                Player.Character.ApplyForce(Vector3.WorldUp * 6)
                                If wallClimbStep = 1 Then [Function].Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetClimb.Name, "ladder_climb", 0)
                                [Function].Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetClimb.Name, "ladder_climb", 1.5)
                                Wait(200)
                                ' Two more bursts with a forward push of 2 each carry the player
                                ' over; the clip is then frozen again and the grip point updated.
                                For i As Short = 1 To 2
                                    tempVec2 = Player.Character.GetBonePosition(Bone.RightHand)
                                    [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec2.X, tempVec2.Y, tempVec2.Z, 0, 0, 0, 1.0)
                                    tempVec2 = Player.Character.GetBonePosition(Bone.LeftHand)
                                    [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec2.X, tempVec2.Y, tempVec2.Z, 0, 0, 0, 1.0)
                                    tempVec2 = Player.Character.GetBonePosition(Bone.RightFoot)
                                    [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec2.X, tempVec2.Y, tempVec2.Z, 0, 0, 0, 1.0)
                                    tempVec2 = Player.Character.GetBonePosition(Bone.LeftFoot)
                                    [Function].Call("trigger_PTFX", "imp_bullet_concrete", tempVec2.X, tempVec2.Y, tempVec2.Z, 0, 0, 0, 1.0)
                                    Wait(50)
                                    Player.Character.ApplyForce(Player.Character.Direction * 2)
                                Next
                                [Function].Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetClimb.Name, "ladder_climb", 0.0001)
                                wallClimbGrabPos = Player.Character.Position
                                ' This step sound sits 14 units along the camera; the waits in
                                ' this branch add up to about 610 ms.
                                tempVec2 = Player.Character.Position + Game.CurrentCamera.Direction * 14
                                [Function].Call("play_sound_from_position", -1, "general_explosions_exp_mids_2_l", tempVec2.X, tempVec2.Y, tempVec2.Z)
                                Wait(10)
                                [Function].Call("play_sound_from_ped", -1, "bullet_impact_dino_bone", Player.Character)
                                Wait(300)
                            End If
                        End If
                        ' Returning here keeps the release and falling logic below from running on
                        ' any tick where the climb conditions held.
                        Exit Sub
                    End If
                End If
            End If
            ' Whenever the climb conditions fail, a still-playing ladder_climb is replaced by
            ' playing an empty animation name from the same set.
            If Player.Character.Animation.isPlaying(animSetClimb, "ladder_climb") Then
                Player.Character.Animation.Play(animSetClimb, String.Empty, 8)
            End If
            If wallClimbTime > 0 Then
                ' The release window only shrinks on ticks that fail the climb test, because each
                ' successful tick restores it to 2000.
                wallClimbTime -= intervalFix()
                playerGroundPos = World.GetGroundPosition(Player.Character.Position, GroundType.Lowest)
                '-[TO GROUND CLEAN JUMP BACK]-----------------------------------------------
                If wallClimbTime < 50 AndAlso
                    Not Player.Character.Animation.isPlaying(animSetClimb, "climb_idle") AndAlso
                    Not Player.Character.Animation.isPlaying(animSetClimb, "shymmi_l") AndAlso
                    Not Player.Character.Animation.isPlaying(animSetClimb, "shymmi_r") AndAlso
                    Not Player.Character.isRagdoll Then
                    ' In the last 50 ms of the window, if no hang or shimmy animation is playing,
                    ' the player is not ragdolling and is over 5 units up, Euphoria balance takes
                    ' over. It runs for 1000 ms with a downward push of 3.
                    If Player.Character.Position.DistanceTo(playerGroundPos) > 5 Then
                        Player.Character.PreventRagdoll = False
                        Player.CanControlRagdoll = True
                        Player.Character.Euphoria.BodyBalance.Start(1000)
                        Player.Character.ApplyForce(Vector3.WorldDown * 3)
                        Exit Sub
                    End If
                End If
                '---------------------------------------------------------------------------
                If Not Player.Character.Animation.isPlaying(animSetClimb, animAirFalling) Then
                    ' Otherwise, more than 5 units above the floor, the falling animation is
                    ' started if it is not already playing.
                    If Player.Character.Position.DistanceTo(playerGroundPos) > 5 Then
                        Player.Character.Animation.Play(animSetClimb, animAirFalling, 8)
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "AIM"
    ''' <summary>
    ''' While aiming, ragdoll stays off and the player turns to the camera heading unless climbing,
    ''' and customCam is set behind the player. On release, the camera is handed back once through
    ''' the flags below.
    ''' </summary>
    Private Sub aimCameraTick()
        If bAimDown Then
            Player.Character.PreventRagdoll = True
            ' Without a default camera, the player's tasks are cleared and no custom camera
            ' placement happens that tick.
            If Not Exists(Game.DefaultCamera) Then
                Player.Character.Task.ClearAll()
            Else
                If wallClimbTime <= 0 Then Player.Character.Heading = Game.DefaultCamera.Heading
                ' When carrying an object the camera sits 4 units back and higher up. A dumpster
                ' uses 3, and a car uses 1.5 times its Z size plus 0.02 per unit of positive
                ' pitch. E.g. a Z size of 1.6 at pitch 20 gives 2.4 + 0.4 = 2.8.
                If Exists(liftedCar) OrElse Exists(liftedDumpster) Then
                    Dim extraHeight As Double = 0
                    Dim carHeight As Double
                    If Exists(liftedCar) Then
                        If customCam.Rotation.X > 0.0 Then
                            extraHeight = customCam.Rotation.X * 0.02
                        End If
                    End If
                    carHeight = 3
                    If Exists(liftedCar) Then carHeight = liftedCarDimensions.Z * 1.5
                    customCam.Position = Player.Character.Position + Vector3.WorldUp * (carHeight + extraHeight) - Game.DefaultCamera.Direction * 4
                Else
                    ' Without a lifted object the camera is 1 up and 2 behind along the camera's
                    ' direction. During a climb it is 1 behind the player's own facing, as the
                    ' player is turned to the wall.
                    If wallClimbTime <= 0 Then
                        customCam.Position = Player.Character.Position + Vector3.WorldUp - Game.DefaultCamera.Direction * 2
                    Else
                        customCam.Position = Player.Character.Position + Vector3.WorldUp - Player.Character.Direction
                    End If
                End If
                customCam.Direction = Game.DefaultCamera.Direction
                ' unattachCam runs before activation, and only on the tick the camera is switched
                ' on.
                If Not customCam.isActive Then
                    unattachCam()
                    customCam.Activate()
                End If
                ' This flag marks the camera as claimed by aiming, so the release branch fires
                ' just once after the Aim key is let go.
                deactivateCustomCam = True
            End If
        Else
            ' Release does not switch the camera off here. It clears the flag, sets
            ' bAdaptCCDefaultPos and sets lastCCDist to 15.
            If customCam.isActive AndAlso deactivateCustomCam Then
                deactivateCustomCam = False
                bAdaptCCDefaultPos = True
                lastCCDist = 15
            End If
            targetPed = Nothing
            targetVeh = Nothing
        End If
    End Sub

    Private Sub aimTick()
        ' bAimDown is refreshed from the Aim key every tick and read by aimCameraTick and by the
        ' Crouch step in wallClimbTick.
        bAimDown = Game.isGameKeyPressed(GameKey.Aim)
        If bAimDown Then
            ' While aiming, every 100 ms each ped within 25 units is added once to
            ' aimlockAvoidList and flagged never-targeted; releasing Aim zeroes the timer so the
            ' next aim scans at once.
            If timeCheckAimlockAvoidList <= 0 Then
                timeCheckAimlockAvoidList = 100
                For Each iPed As Ped In World.GetPeds(Player.Character.Position, 25)
                    If Exists(iPed) AndAlso iPed <> Player.Character AndAlso Not aimlockAvoidList.Contains(iPed) Then
                        aimlockAvoidList.Add(iPed)
                        [Function].Call("SET_CHAR_NEVER_TARGETTED", iPed, True)
                    End If
                Next
            Else
                timeCheckAimlockAvoidList -= intervalFix()
            End If
        Else
            timeCheckAimlockAvoidList = 0
        End If
        ' Cleanup runs every 500 ms whether or not aiming. Each entry that no longer exists or is
        ' over 30 units away is dropped, so the 5-unit margin over the 25-unit scan stops edge
        ' peds from churning.
        If timeClearAimlockAvoidList <= 0 Then
            timeClearAimlockAvoidList = 500
            ' The loop walks backwards so RemoveAt does not shift entries that have not been
            ' checked yet.
            For i As Short = aimlockAvoidList.Count - 1 To 0 Step -1
                If Not Exists(aimlockAvoidList(i)) OrElse aimlockAvoidList(i).Position.DistanceTo(Player.Character.Position) > 30 Then
                    aimlockAvoidList.RemoveAt(i)
                End If
            Next
        Else
            timeClearAimlockAvoidList -= intervalFix()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Returns False if any blocking state holds: a ready fake rocket, a big jump attack or
    ''' ragdolling. Being airborne, in a vehicle or getting up also blocks it, as does holding a
    ''' car, dumpster, pole or ped; otherwise it returns True.
    ''' </summary>
    Private Function canDoBasicAttacks() As Boolean
        If fakeRocketReady OrElse bBigJumpAttack OrElse Player.Character.isRagdoll OrElse Player.Character.isInAir OrElse
            Player.Character.isInVehicle OrElse Player.Character.isGettingUp OrElse
            Exists(liftedCar) OrElse Exists(liftedDumpster) OrElse
            Exists(grabbedPole) OrElse Exists(grabbedPed) Then Return False
        Return True
    End Function
End Class
