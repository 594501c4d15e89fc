' Runs the player's grab action, called repeatedly as GrabTick, with the hkGrab key acting as an
' edge-triggered toggle. A fresh press with nothing held tries targets in a fixed priority: a
' pedestrian just ahead, then props through SearchForObjectsAsWeapons, then a touched vehicle, a
' dumpster from dumpsters, and a lamp pole from lampPoles. Each successful grab plays a lift or
' throw animation, polled in Script.Wait loops, and ties the target to liftCar_AttachPoint on the
' player's right hand. A fresh press while something is held throws or drops it and deactivates
' customCam. The fields grabbedPed, liftedCar, liftedDumpster and grabbedPole record what is held,
' and bGrabButtonUp carries the key state between calls.
Imports System.Math
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Partial Public Class THulk
    Inherits Script

    Private Sub GrabTick()
        ' The key is read once so that the branch below and the bGrabButtonUp update at the end
        ' use the same value.
        Dim btnGrab_Press As Boolean = Game.isKeyPressed(hkGrab)
        ' bGrabButtonUp is True only when the key was up on the previous call, so holding the key
        ' does not repeat a grab or release.
        If bGrabButtonUp Then
            If btnGrab_Press Then
                ' Leaving here skips the bGrabButtonUp update at the end, so while fakeRocketReady
                ' stays True and the key stays down, every call returns here; once it clears with
                ' the key still held, the grab runs.
                If fakeRocketReady Then
                    Exit Sub
                End If
                ' Nothing held means a grab attempt; otherwise the Else branch releases the held
                ' object.
                If Not Exists(grabbedPed) AndAlso Not Exists(liftedCar) AndAlso Not Exists(grabbedPole) AndAlso Not Exists(liftedDumpster) Then
                    ' These resets clear leftovers from any earlier grab, so the Exists checks
                    ' later in this call start with nothing held.
                    Player.Character.FreezePosition = False
                    bIncreaseRage = False
                    OH.hideVehicle(liftedCarCollision)
                    OH.hideObject(liftCar_AttachPoint)
                    bThrowLiftedCarCharge = False
                    bThrowLiftedCarRelease = False
                    If Exists(liftedCar) AndAlso protectedVehicles.Contains(liftedCar) Then protectedVehicles.Remove(liftedCar)
                    liftedCar = Nothing
                    liftedDumpster = Nothing
                    grabbedPole = Nothing
                    grabbedPed = Nothing

                    'Grab Ped
                    Dim distance, disttomin As Double
                    ' A starting bound of 10 is larger than any distance from the search below,
                    ' whose sphere of radius 0.6 around a point one Direction step ahead keeps
                    ' peds within about 1.6 units, so the first valid ped always replaces it and
                    ' the nearest one wins.
                    disttomin = 10
                    For Each nearbyPed As Ped In World.GetPeds(Player.Character.Position + Player.Character.Direction, 0.6)
                        ' The player and peds sitting in a vehicle are never chosen.
                        If Exists(nearbyPed) AndAlso nearbyPed <> Player.Character AndAlso Not Exists(nearbyPed.CurrentVehicle) Then
                            distance = nearbyPed.Position.DistanceTo(Player.Character.Position)
                            If distance < disttomin Then
                                disttomin = distance
                                grabbedPed = nearbyPed
                            End If
                        End If
                    Next

                    If Exists(grabbedPed) Then
                        pedHitCount += 1
                        ' The player is locked in place for the scripted sequence; both the
                        ' success path and the Catch undo these two settings.
                        Player.CanControlCharacter = False
                        Player.Character.FreezePosition = True
                        Try
                            setRestoreEntityMissionReq(5)
                            grabbedPed.Task.ClearAllImmediately()
                            grabbedPed.Invincible = True
                            grabbedPed.BecomeMissionCharacter()
                            ' Half a unit to the player's right, captured before the animation; it
                            ' becomes the target of the pull force further down.
                            Dim newPos As Vector3 = Player.Character.GetOffsetPosition(Vector3.RelativeRight * 0.5)
                            ' The hold point, 0.7 below the right hand, is also taken now, before
                            ' the player moves, and is where the ped is finally placed.
                            Dim posGrab As Vector3 = Player.Character.GetBonePosition(Bone.SKEL_R_Hand) + Vector3.WorldDown * 0.7 'Attached point

                            ' The ped is put into ragdoll so the forces applied later move its
                            ' body physically.
                            grabbedPed.PreventRagdoll = False
                            grabbedPed.isRagdoll = True
                            grabbedPed.ForceRagdoll(1000, False)
                            Script.Wait(10)
                            OH.releaseObject(liftCar_AttachPoint, True, False)
                            ' The attach point follows the right hand bone with no offset, so
                            ' anything attached to it moves with that hand.
                            liftCar_AttachPoint.AttachToPed(Player.Character, Bone.SKEL_R_Hand, Vector3.Zero, Vector3.Zero)
                            ' grabbedPedAux is moved to the player and attached to the hand point
                            ' 0.25 along Y with its collision off, each step separated by short
                            ' waits.
                            OH.releaseVehicle(grabbedPedAux, True, False)
                            grabbedPedAux.FreezePosition = False
                            grabbedPedAux.Position = Player.Character.Position
                            Script.Wait(10)
                            Native.Function.Call("ATTACH_CAR_TO_OBJECT_PHYSICALLY", grabbedPedAux, liftCar_AttachPoint, False, 0, 0.25, 0, 0, 0, 0, 0, 0, 0)
                            Native.Function.Call("set_car_collision", grabbedPedAux, False)
                            Script.Wait(10)
                            Player.Character.Animation.Play(animSetThrow, animThrowShort, 8.0F)
                            Script.Wait(100)
                            ' After 100 ms the throw animation is jumped to 35 percent, skipping
                            ' its wind-up.
                            Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animSetThrow.Name, animThrowShort, 0.35)
                            ' Polls every 10 ms until the animation passes 55 percent, stops
                            ' playing, or the ped comes within 0.5 units of the right hand,
                            ' whichever happens first.
                            While Player.Character.Animation.GetCurrentAnimationTime(animSetThrow, animThrowShort) < 0.55 AndAlso Player.Character.Animation.isPlaying(animSetThrow, animThrowShort)
                                If grabbedPed.Position.DistanceTo(Player.Character.GetBonePosition(Bone.SKEL_R_Hand)) < 0.5 Then
                                    Exit While
                                End If
                                Script.Wait(10)
                            End While
                            Native.Function.Call("play_sound_from_position", -1, "ped_collisions_body_collision", grabbedPed.Position.X, grabbedPed.Position.Y, grabbedPed.Position.Z)
                            ' A ped that has left ragdoll cannot be moved this way, so the throw
                            ' sends control straight to the Catch, which undoes the locks and
                            ' drops the ped.
                            If Not grabbedPed.isRagdoll Then Throw New Exception("")
                            ' The player's collision is turned off before the pull so the ped can
                            ' pass through the player; the pull scales with distance, so a ped 1
                            ' unit from newPos gets a force of magnitude 3.
                            grabbedPed.ApplyForce(Vector3.WorldDown * 20)
                            Native.Function.Call("set_char_collision", Player.Character, False)
                            grabbedPed.ApplyForce((newPos - grabbedPed.Position) * 3)
                            Script.Wait(200)
                            setRestoreEntityMissionReq(5)
                            ' With the ped's collision off, it is snapped to the hold point
                            ' captured at the start and turned to face the player's heading.
                            Native.Function.Call("set_char_collision", grabbedPed, False)
                            grabbedPed.Velocity = Vector3.Zero
                            grabbedPed.Position = posGrab
                            grabbedPed.Heading = Player.Character.Heading
                            Script.Wait(10)
                            ' This flag and the zeroed timer are only set once the ped has been
                            ' placed at the hold point.
                            bResetGrabbedPed = True
                            timePedGrabbed = 0
                            ' Control and collision are given back in the reverse of the order
                            ' they were taken.
                            Player.CanControlCharacter = True
                            Native.Function.Call("set_char_collision", Player.Character, True)
                            Player.Character.FreezePosition = False

                        Catch
                            ' Any exception in the sequence lands here: the player is unlocked,
                            ' the helper and attach point go through the OH hide calls, and the
                            ' ped is killed and cleared so the next press starts a fresh search.
                            Player.CanControlCharacter = True
                            Native.Function.Call("set_char_collision", Player.Character, True)
                            Player.Character.FreezePosition = False
                            OH.hideVehicle(grabbedPedAux)
                            OH.hideObject(liftCar_AttachPoint)
                            If Exists(grabbedPed) Then
                                grabbedPed.Invincible = False
                                grabbedPed.isRequiredForMission = False
                                grabbedPed.Die()
                                grabbedPed = Nothing
                            End If
                        End Try
                    Else
                        'Grab Prop
                        SearchForObjectsAsWeapons()

                        'Grab Vehicle
                        If Not Player.Character.isRagdoll AndAlso Player.Character.Health > 0 Then
                            ' The large sphere only gathers candidates; the isTouching test means
                            ' only a vehicle in contact with the player is lifted.
                            For Each veh As Vehicle In World.GetVehicles(Player.Character.Position + Player.Character.Direction * 2, 5.0)
                                ' liftedCarCollision is excluded because it is the helper vehicle
                                ' used for the held car's collision, not a lift target.
                                If Exists(veh) AndAlso veh <> liftedCarCollision AndAlso Player.Character.isTouching(veh) Then
                                    bShouldExistsLiftedCar = True
                                    liftedCar = veh
                                    ' The car stays in protectedVehicles while held and is removed
                                    ' when it is thrown.
                                    If Not protectedVehicles.Contains(veh) Then protectedVehicles.Add(veh)
                                    liftedCarOriginalRotation = veh.Rotation
                                    ' The helper copy keeps only the yaw, with pitch and roll set
                                    ' to zero.
                                    liftedCarCollisionOriginalRotation = veh.Rotation
                                    liftedCarCollisionOriginalRotation.X = 0
                                    liftedCarCollisionOriginalRotation.Y = 0
                                    veh.Speed = 0
                                    setRestoreEntityMissionReq(10)
                                    OH.releaseVehicle(liftedCarCollision, False, False)
                                    liftedCarCollision.FreezePosition = False
                                    ' The helper is parked 200 units above the player until it is
                                    ' attached to the hand point after the lift.
                                    liftedCarCollision.Position = Player.Character.Position + Vector3.WorldUp * 200

                                    OH.releaseObject(liftCar_AttachPoint, True, False)
                                    ' Offset 1.5 units from the PH_R_Hand bone so the car body
                                    ' sits clear of the player.
                                    liftCar_AttachPoint.AttachToPed(Player.Character, Bone.PH_R_Hand, New Vector3(1.5, 0, 0), Vector3.Zero)
                                    ' The car's yaw relative to the camera's yaw at the moment of
                                    ' the grab, stored in liftedCarZRotDif.
                                    liftedCarZRotDif = liftedCar.Rotation.Z - Game.CurrentCamera.Rotation.Z

                                    Player.Character.Animation.Play(animSetLiftCars_lift, animLiftCar_Pick, 20.0)
                                    Script.Wait(100)
                                    ' The freeze comes 100 ms after the animation starts.
                                    Player.Character.FreezePosition = True

                                    Dim currentTime As Double = 0
                                    Dim playsound As Boolean = True
                                    ' Each straightening step is 2 percent of the starting tilt;
                                    ' for an X tilt of 30 the step is 0.6 per 10 ms pass, taking
                                    ' 34 passes to reach 9.6, after which the greater-than-10 test
                                    ' stops further change.
                                    Dim deformX As Double = Abs(liftedCarOriginalRotation.X) * 0.02
                                    Dim deformY As Double = Abs(liftedCarOriginalRotation.Y) * 0.02
                                    While Player.Character.Animation.isPlaying(animSetLiftCars_lift, animLiftCar_Pick)
                                        ' The speed is set again on every pass so the lift
                                        ' animation runs at 2.5 times normal speed throughout.
                                        Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetLiftCars_lift.Name, animLiftCar_Pick, 2.5)
                                        currentTime = Player.Character.Animation.GetCurrentAnimationTime(animSetLiftCars_lift, animLiftCar_Pick)

                                        liftedCar.Speed = 0
                                        ' Between 60 and 85 percent of the animation the car is
                                        ' raised and levelled; past 85 percent the loop ends
                                        ' early.
                                        If currentTime > 0.85 Then
                                            Exit While
                                        ElseIf currentTime > 0.6 Then
                                            ' playsound makes the collision change and the landing
                                            ' sound happen once, on the first pass inside the
                                            ' window.
                                            If playsound Then
                                                playsound = False
                                                Native.Function.Call("set_car_collision", liftedCar, False)
                                                Native.Function.Call("play_sound_from_ped", -1, "vehicle_jump_land", Player.Character)
                                            End If
                                            If liftedCarOriginalRotation.X > 10 Then
                                                liftedCarOriginalRotation.X -= deformX
                                                If liftedCarOriginalRotation.X < 0 Then liftedCarOriginalRotation.X = 0
                                            End If
                                            If liftedCarOriginalRotation.X < -10 Then
                                                liftedCarOriginalRotation.X += deformX
                                                If liftedCarOriginalRotation.X > 0 Then liftedCarOriginalRotation.X = 0
                                            End If
                                            If liftedCarOriginalRotation.Y > 5 Then
                                                liftedCarOriginalRotation.Y -= deformY
                                                If liftedCarOriginalRotation.Y < 0 Then liftedCarOriginalRotation.Y = 0
                                            End If
                                            If liftedCarOriginalRotation.Y < -5 Then
                                                liftedCarOriginalRotation.Y += deformY
                                                If liftedCarOriginalRotation.Y > 0 Then liftedCarOriginalRotation.Y = 0
                                            End If
                                            liftedCar.Rotation = liftedCarOriginalRotation
                                            ' The force is normalized, so it always has magnitude
                                            ' 4 toward a point 3 units above the player, whatever
                                            ' the distance.
                                            liftedCar.ApplyForce(Vector3.Normalize(Player.Character.Position + Vector3.WorldUp * 3 - liftedCar.Position) * 4)
                                        End If
                                        Script.Wait(10)
                                    End While
                                    ' After the lift only the yaw is kept in
                                    ' liftedCarOriginalRotation.
                                    liftedCarOriginalRotation.X = 0
                                    liftedCarOriginalRotation.Y = 0


                                    ' The car is attached only if the animation got past 60
                                    ' percent; otherwise it stays loose but liftedCar remains set,
                                    ' so the next press goes to the release branch.
                                    If currentTime > 0.6 Then
                                        Native.Function.Call("TASK_PLAY_ANIM_SECONDARY_UPPER_BODY", Player.Character, animLiftCar_Loop, animSetLiftCars_loop.Name, 8.0, False, False, False, True, 0)
                                        Native.Function.Call("set_car_collision", liftedCar, False)
                                        liftedCarDimensions = liftedCar.Model.GetDimensions()
                                        ' The Y offset scales with the model's height; a car 1.5
                                        ' units tall is attached at -0.225.
                                        Native.Function.Call("ATTACH_CAR_TO_OBJECT_PHYSICALLY", liftedCar, liftCar_AttachPoint, False, 0, liftedCarDimensions.Z * -0.15, 0.5, 0, 0, 0, 0, 0, 0)
                                        ' The helper shares the same attach point, and its
                                        ' collision is turned on 50 ms later while the held car's
                                        ' collision stays off.
                                        Native.Function.Call("ATTACH_CAR_TO_OBJECT_PHYSICALLY", liftedCarCollision, liftCar_AttachPoint, False, 0, 0, 0, 0, 0, 0, 0, 0, 0)
                                        Script.Wait(50)
                                        Native.Function.Call("set_car_collision", liftedCarCollision, True)
                                    End If
                                    Player.Character.FreezePosition = False
                                    ' Only one vehicle is lifted per press.
                                    Exit For
                                End If

                            Next
                            ' A dumpster is tried only when no vehicle was lifted.
                            If Not Exists(liftedCar) Then
                                For Each dumpster As GTA.Object In dumpsters
                                    If Exists(dumpster) AndAlso Player.Character.isTouching(dumpster) Then
                                        liftedDumpster = dumpster
                                        ' Detaching, unanchoring and unfreezing let the dumpster
                                        ' be moved by the forces below.
                                        liftedDumpster.Detach()
                                        Native.Function.Call("ANCHOR_OBJECT", liftedDumpster, False, 1.0)
                                        liftedDumpster.FreezePosition = False
                                        ' liftedCarOriginalRotation is reused to hold the
                                        ' dumpster's rotation, which is reapplied on every pass so
                                        ' it does not tumble while raised.
                                        liftedCarOriginalRotation = liftedDumpster.Rotation

                                        OH.releaseObject(liftCar_AttachPoint, True, False)
                                        liftCar_AttachPoint.AttachToPed(Player.Character, Bone.PH_R_Hand, New Vector3(1.5, 0, 0), Vector3.Zero)

                                        Player.Character.Animation.Play(animSetLiftCars_lift, animLiftCar_Pick, 20.0)
                                        Script.Wait(100)

                                        Dim currentTime As Double = 0
                                        Dim playsound As Boolean = True
                                        Player.Character.FreezePosition = True
                                        While Player.Character.Animation.isPlaying(animSetLiftCars_lift, animLiftCar_Pick)
                                            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetLiftCars_lift.Name, animLiftCar_Pick, 2.5)
                                            currentTime = Player.Character.Animation.GetCurrentAnimationTime(animSetLiftCars_lift, animLiftCar_Pick)

                                            ' Velocity is zeroed on every pass so only this loop's
                                            ' force moves the dumpster.
                                            liftedDumpster.Velocity = Vector3.Zero
                                            If currentTime > 0.85 Then
                                                Exit While
                                            ElseIf currentTime > 0.6 Then
                                                If playsound Then
                                                    playsound = False
                                                    Native.Function.Call("play_sound_from_ped", -1, "jump_landing_metal_multi_rand_03", Player.Character)
                                                End If
                                                liftedDumpster.Rotation = liftedCarOriginalRotation
                                                liftedDumpster.ApplyForce(Vector3.Normalize(Player.Character.Position + Vector3.WorldUp * 3 - liftedDumpster.Position) * 4)
                                            End If
                                            Script.Wait(10)
                                        End While

                                        ' As with vehicles, the dumpster is attached only when the
                                        ' animation passed 60 percent.
                                        If currentTime > 0.6 Then
                                            Native.Function.Call("TASK_PLAY_ANIM_SECONDARY_UPPER_BODY", Player.Character, animLiftCar_Loop, animSetLiftCars_loop.Name, 8.0, False, False, False, True, 0)
                                            ' BUST_CABINET_4 is attached with an X offset of 0.32,
                                            ' every other dumpster with -0.6, both turned 90
                                            ' degrees on the same rotation argument.
                                            If liftedDumpster.Model = New Model("BUST_CABINET_4") Then
                                                Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", liftedDumpster, liftCar_AttachPoint, False, 0.32, 0.5, 0, 0, Helper.DegreeToRadian(90.0F), 0)
                                            Else
                                                Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", liftedDumpster, liftCar_AttachPoint, False, -0.6, 0.5, 0, 0, Helper.DegreeToRadian(90.0F), 0)
                                            End If
                                            ' A 250 ms wait before the player is unfrozen.
                                            Script.Wait(250)
                                        End If
                                        Player.Character.FreezePosition = False
                                        Exit For
                                    End If
                                Next
                            End If

                            ' Lamp poles are tried last, only when neither a vehicle nor a
                            ' dumpster was lifted.
                            If Not Exists(liftedCar) AndAlso Not Exists(liftedDumpster) Then
                                For Each lpole As GTA.Object In lampPoles
                                    If Exists(lpole) Then
                                        ' Damaged poles are never picked.
                                        If Native.Function.Call(Of Boolean)("HAS_OBJECT_BEEN_DAMAGED", lpole) Then
                                            Continue For
                                        End If
                                        ' A pole qualifies if the player touches it directly, or
                                        ' if lampPoleAux lies within 1.75 units of it and the
                                        ' player touches lampPoleAux.
                                        If Not Player.Character.isTouching(lpole) Then
                                            If lpole.Position.DistanceTo(lampPoleAux.Position) >= 1.75 OrElse Not Player.Character.isTouching(lampPoleAux) Then
                                                Continue For
                                            End If

                                        End If
                                        Dim olderpole As GTA.Object = grabbedPoleOld
                                        ' Any pole grabbed earlier is detached before the new one
                                        ' is taken.
                                        If Exists(grabbedPoleOld) Then
                                            grabbedPoleOld.Detach()
                                            grabbedPoleOld = Nothing
                                        End If

                                        ' lampPoleAux joins lampPoles so later searches can match
                                        ' against it.
                                        If Not lampPoles.Contains(lampPoleAux) Then
                                            lampPoles.Add(lampPoleAux)
                                        End If

                                        ' grabbedPoleOld keeps the real pole, while grabbedPole is
                                        ' the helper object that the release branch detaches and
                                        ' pushes.
                                        grabbedPoleOld = lpole
                                        grabbedPole = lampPoleAux
                                        OH.releaseObject(liftCar_AttachPoint, True, False)
                                        liftCar_AttachPoint.AttachToPed(Player.Character, Bone.SKEL_R_Hand, Vector3.Zero, Vector3.Zero)

                                        Player.Character.Animation.Play(animSetLiftCars_lift, animLiftCar_Pick, 20.0)
                                        Script.Wait(100)

                                        Dim currentTime As Double = 0
                                        Dim playsound As Boolean = True
                                        Player.Character.FreezePosition = True
                                        While Player.Character.Animation.isPlaying(animSetLiftCars_lift, animLiftCar_Pick)
                                            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetLiftCars_lift.Name, animLiftCar_Pick, 2.5)
                                            currentTime = Player.Character.Animation.GetCurrentAnimationTime(animSetLiftCars_lift, animLiftCar_Pick)

                                            ' Velocity is zeroed on every pass so only this loop's
                                            ' force moves grabbedPole.
                                            grabbedPole.Velocity = Vector3.Zero
                                            If currentTime > 0.85 Then
                                                Exit While
                                            ElseIf currentTime > 0.6 Then
                                                ' On the first pass past 60 percent, the helper is
                                                ' attached to the hand point and the real pole is
                                                ' hung 1.7 units below it, with its lights turned
                                                ' off.
                                                If playsound Then
                                                    playsound = False
                                                    Native.Function.Call("SET_OBJECT_HEALTH", lpole, 999.0)
                                                    Native.Function.Call("play_sound_from_ped", -1, "jump_landing_metal_multi_rand_03", Player.Character)
                                                    OH.releaseObject(lampPoleAux, True, False)
                                                    Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", lampPoleAux, liftCar_AttachPoint, False, 0.35, 0.1, 0.8, 0, 0, 0)
                                                    Native.Function.Call("SET_OBJECT_LIGHTS", lpole, 0)
                                                    lpole.Detach()
                                                    Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", lpole, lampPoleAux, False, 0, 0, -1.7, 0, 0, 0)
                                                End If

                                                grabbedPole.ApplyForce(Vector3.Normalize(Player.Character.Position + Vector3.WorldUp * 3 - grabbedPole.Position) * 4)
                                            End If
                                            Script.Wait(10)
                                        End While
                                        ' Unlike the other targets, the pole is attached inside
                                        ' the loop, so there is no separate check after the
                                        ' animation.
                                        Player.Character.FreezePosition = False
                                        Exit For
                                    End If
                                Next

                            End If
                        End If
                    End If

                Else
                    ' The release branch; its if-chains pick the held kind in the order ped, then
                    ' vehicle, dumpster, pole.
                    If Exists(grabbedPed) Then
                        OH.hideVehicle(grabbedPedAux)
                        ' The ped's grab behaviour is stopped and invincibility removed before the
                        ' reference is dropped.
                        grabbedPed.Euphoria.Grab.Stop()
                        grabbedPed.Invincible = False
                        grabbedPed = Nothing
                    End If
                    ' The attach point goes through the OH hide call whichever kind was held.
                    OH.hideObject(liftCar_AttachPoint)

                    ' The car is thrown in two pushes: a small up-and-forward force, then 200 ms
                    ' into the throw animation a second one with four times the forward part.
                    If Exists(liftedCar) Then
                        OH.hideVehicle(liftedCarCollision)
                        Native.Function.Call("detach_car", liftedCar)

                        liftedCar.ApplyForce(Vector3.WorldUp + Player.Character.Direction)
                        Player.Character.Animation.Play(animSetLiftCars_throw, animLiftCar_throw, 8, AnimationFlags.Unknown01)
                        Script.Wait(200)
                        liftedCar.ApplyForce(Vector3.WorldUp + Player.Character.Direction * 4)

                        ' The car leaves protectedVehicles once it is no longer held.
                        If protectedVehicles.Contains(liftedCar) Then protectedVehicles.Remove(liftedCar)
                        liftedCar = Nothing

                    ElseIf Exists(liftedDumpster) Then
                        ' The dumpster gets the same two-step throw as a vehicle.
                        liftedDumpster.Detach()
                        liftedDumpster.ApplyForce(Vector3.WorldUp + Player.Character.Direction)
                        Player.Character.Animation.Play(animSetLiftCars_throw, animLiftCar_throw, 8, AnimationFlags.Unknown01)
                        Script.Wait(200)
                        liftedDumpster.ApplyForce(Vector3.WorldUp + Player.Character.Direction * 4)
                        liftedDumpster = Nothing

                    ElseIf Exists(grabbedPole) Then
                        grabbedPole.Detach()
                        ' The pole is pushed by a one-unit vector toward the player's right side.
                        grabbedPole.ApplyForce(Player.Character.GetOffsetPosition(Vector3.RelativeRight) - Player.Character.Position)
                        grabbedPole = Nothing
                    End If
                    ' The custom camera is turned off on every release.
                    customCam.Deactivate()
                End If
            End If
        End If
        ' Stores the key state for the next call; every path through the method reaches this line
        ' except the early exit when fakeRocketReady is set.
        bGrabButtonUp = Not btnGrab_Press
    End Sub
End Class
