' Runs four per-tick routines: catching and throwing back incoming rockets, scaring nearby peds,
' keeping the wanted level in step with a hit count, and arming police and helicopters. Each
' routine throttles its heavier work with its own countdown field. That field is reduced by
' intervalFix() on each call and reset once it reaches zero. The routines share class fields:
' scarePedsTick can set pedHitCount, checkWantedLevelTick turns that count into a higher
' wantedLevel, and wantedLevel gates heliTick's helicopter tracking and rocket-armed cops. The
' rocket routine moves one reused fakeRocket object between ready (held in the hand), launched
' (flying) and hidden.
Imports GTA
Imports System.Windows.Forms

Partial Public Class THulk
    Inherits Script





    ''' <summary>
    ''' Rocket handling only runs on foot; the trailing ElseIf cancels a held or flying rocket once
    ''' the player is in a vehicle.
    ''' </summary>
    Private Sub fakeRocketTick()

        If Not Exists(Player.Character.CurrentVehicle) Then


            ' The scan repeats only after 100 units of intervalFix() time, so rockets fired since
            ' the last scan are not seen until the next one. fakeRocket is left out so the
            ' player's own thrown rocket can neither be caught nor hit the player.
            If fakeRocketTimeSearch <= 0 Then
                fakeRocketTimeSearch = 100
                fakeRocketList.Clear()
                For Each obj In World.GetAllObjects(New Model("cj_rpg_rocket"))
                    If Exists(obj) AndAlso obj <> fakeRocket AndAlso obj.Position.DistanceTo(Player.Character.Position) < 200 Then
                        fakeRocketList.Add(obj)
                    End If
                Next
            Else
                fakeRocketTimeSearch -= intervalFix()
            End If

            ' Holds the last measured distance; both branches below read it.
            Dim objDistance As Double = 0

            For Each obj In fakeRocketList
                ' Only objects moving faster than 2 count as incoming rockets, so rockets lying
                ' still are ignored.
                If Exists(obj) AndAlso obj.Velocity.Length > 2 Then
                    objDistance = obj.Position.DistanceTo(Player.Character.Position)
                    ' Catching needs the rocket within 2 units, free hands and the grab key held;
                    ' failing that, a rocket within 1.3 hits. A rocket at 1.5 with the key up does
                    ' nothing this tick, while one at 1.0 with the key up explodes on the player.
                    If Not fakeRocketReady AndAlso Not fakeRocketLaunched AndAlso objDistance < 2 AndAlso Not Exists(grabbedPed) AndAlso Not Exists(grabbedPole) AndAlso Not Exists(liftedCar) AndAlso Not Exists(liftedDumpster) AndAlso GTA.Game.isKeyPressed(hkGrab) Then
                        ' The caught rocket is moved to the origin rather than deleted, which puts
                        ' it out of the 200 and 2 unit range checks.
                        obj.Position = Vector3.Zero
                        Player.Character.Animation.Play(animSetMeleePedUnarmed, "hook_r", 8)
                        Wait(10)
                        Native.Function.Call("set_char_anim_speed", Player.Character, animSetMeleePedUnarmed.Name, "hook_r", 2.0)
                        Dim currentPos As Vector3 = Player.Character.Position
                        Native.Function.Call("play_sound_from_position", -1, "molotov_woof_near1", currentPos.X, currentPos.Y, currentPos.Z)
                        ' The caught rocket is replaced by fakeRocket at bone 1232 with a fixed
                        ' offset and rotation. Any earlier trail effect is stopped before a new
                        ' one starts, so only one handle stays live.
                        OH.releaseObject(fakeRocket, True, True)
                        fakeRocket.AttachToPed(Player.Character, 1232, New Vector3(0.35, 0.05, 0.2), New Vector3(80.0, 0.0, 0.0))
                        fakeRocketReady = True
                        fakeRocketLaunched = False
                        If fakeRocketPTFX > 0 Then
                            Native.Function.Call("stop_ptfx", fakeRocketPTFX)
                        End If
                        fakeRocketPTFX = Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", "weap_rocket_player", fakeRocket, 0, 0, 0.1, 0, 0, 0, 0.5)
                        ' The trail stops when this countdown, reduced further down, reaches zero.
                        timeFinishfakeRocketPTFX = 1000
                    ElseIf objDistance < 1.3 AndAlso Not Exists(liftedDumpster) AndAlso Not Exists(liftedCar) Then
                        ' A hit ragdolls the player for 1000 ms, pushes along the rocket's
                        ' direction and adds a small explosion; the Wait blocks the script for
                        ' that second.
                        Player.Character.ForceRagdoll(1000, True)
                        Player.Character.ApplyForce(obj.Direction)
                        World.AddExplosion(obj.Position, ExplosionType.Rocket, 0.35)
                        Wait(1000)
                        ' While a pole is held, ragdoll is cleared after the hit.
                        If Exists(grabbedPole) Then
                            Player.Character.isRagdoll = False
                            Wait(200)
                        End If
                    End If

                End If
            Next


            If timeFinishfakeRocketPTFX > 0 Then
                timeFinishfakeRocketPTFX -= intervalFix()
                If timeFinishfakeRocketPTFX <= 0 Then
                    Native.Function.Call("stop_ptfx", fakeRocketPTFX)
                End If
            End If
            

            ' Throwing needs a ready rocket, the player upright and the aim key held.
            If fakeRocketReady AndAlso Not Player.Character.isRagdoll AndAlso Not Player.Character.isGettingUp AndAlso GTA.Game.isGameKeyPressed(GameKey.Aim) Then

                Player.Character.Animation.Play(animSetThrow, animThrowShort, 8, AnimationFlags.StayInEndFrame)
                Wait(10)
                ' Waits in 10 ms steps until the throw animation is 40% through, so the rocket
                ' leaves at that point; the loop also ends if the animation stops.
                While Player.Character.Animation.isPlaying(animSetThrow, animThrowShort) AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetThrow, animThrowShort) < 0.4
                    Wait(10)
                End While

                Dim currentPos As Vector3 = Player.Character.Position
                Native.Function.Call("play_sound_from_position", -1, "molotov_woof_near1", currentPos.X, currentPos.Y, currentPos.Z)
                Me.setRestoreEntityMissionReq(5)
                fakeRocketReady = False
                fakeRocketLaunched = True

                ' The rocket is placed 0.2 right, 1.0 forward and 0.3 up from the player. It is
                ' first pushed along the direction kept from the previous throw. Only then is this
                ' throw's direction picked: target ped first, then target vehicle, else the camera
                ' direction.
                fakeRocket.Detach()
                fakeRocket.Position = Player.Character.GetOffsetPosition((Vector3.RelativeRight * 0.2) + (Vector3.RelativeFront * 1.0) + (Vector3.RelativeTop * 0.3))
                Wait(10)
                fakeRocket.Velocity = fakeRocketThrowDir * 10
                If Exists(targetPed) Then
                    fakeRocketThrowDir = Vector3.Normalize(targetPed.Position - fakeRocket.Position)
                ElseIf Exists(targetVeh) Then
                    fakeRocketThrowDir = Vector3.Normalize(targetVeh.Position - fakeRocket.Position)
                Else
                    fakeRocketThrowDir = GTA.Game.CurrentCamera.Direction
                End If

                ' Collision recording is off at launch and only turned back on once the rocket is
                ' 1.5 away, so touching the player at release is not counted as a hit.
                Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", fakeRocket, False)
                fakeRocketTimeOut = 0

            End If

            If fakeRocketLaunched Then
                Dim objPos As Vector3 = fakeRocket.Position
                If objPos.DistanceTo(Player.Character.Position) > 1.5 Then
                    Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", fakeRocket, True)
                End If
                ' Velocity is set again on every tick, so speed and direction stay fixed for the
                ' whole flight.
                fakeRocket.Velocity = fakeRocketThrowDir * 40

                ' fakeRocketTimeOut grows by a fixed 10 per tick rather than by intervalFix(), so
                ' a rocket that hits nothing explodes after just over 100 ticks.
                If fakeRocketTimeOut > 1000 OrElse Native.Function.Call(Of Boolean)("HAS_OBJECT_COLLIDED_WITH_ANYTHING", fakeRocket) Then
                    fakeRocketLaunched = False
                    Dim ExplosionPos As Vector3 = fakeRocket.Position
                    OH.hideObject(fakeRocket)
                    World.AddExplosion(ExplosionPos, ExplosionType.Rocket, 1.0)

                End If
                fakeRocketTimeOut += 10

            End If

        ElseIf fakeRocketLaunched OrElse fakeRocketReady Then
            ' Entering a vehicle clears both flags and hides the rocket, whether it was held or
            ' flying.
            fakeRocketLaunched = False
            fakeRocketReady = False
            OH.hideObject(fakeRocket)
        End If
    End Sub
    
    Private Sub scarePedsTick()
        ' The scare happens once, on the tick the countdown crosses zero; another part of the
        ' class arms it by setting timeScarePeds.
        If timeScarePeds > 0 Then
            timeScarePeds -= intervalFix()
            If timeScarePeds <= 0 Then
                ' The radius is rageMeter times 0.2 with a floor of 25: rageMeter 200 gives 40,
                ' while rageMeter 100 gives 20, which is raised to 25. Peds are fetched within 1.5
                ' times that radius so slightly farther cops are also seen.
                Dim scareRadius As Double = rageMeter * 0.2
                If scareRadius < 25 Then
                    scareRadius = 25
                End If
                For Each ped In World.GetPeds(Player.Character.Position, scareRadius * 1.5)
                    If Exists(ped) AndAlso ped <> Player.Character Then
                        ' A cop in range with no wanted level sets pedHitCount to 50, which
                        ' checkWantedLevelTick then turns into a wanted level.
                        If ped.PedType = PedType.Cop Then
                            If wantedLevel < 1 Then
                                pedHitCount = 50
                            End If

                        ElseIf ped.Position.DistanceTo(Player.Character.Position) <= scareRadius Then
                            ' Only non-cops inside the radius react: drivers cruise away at speed
                            ' 80, and peds on foot flee from the player.
                            If Exists(ped.CurrentVehicle) Then
                                ped.Task.CruiseWithVehicle(ped.CurrentVehicle, 80, False)
                            Else
                                ped.Task.FleeFromChar(Player.Character)
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub checkWantedLevelTick()
        ' Every 500 units the cascade tests from the highest level down, so the first true test
        ' gives the level. For example, level 3 fails "greater than 5, 4, 3" and passes "greater
        ' than 2".
        If timeCheckWantedLevel <= 0 Then
            timeCheckWantedLevel = 500
            If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 5) Then
                wantedLevel = 6
            ElseIf Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 4) Then
                wantedLevel = 5
            ElseIf Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 3) Then
                wantedLevel = 4
            ElseIf Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 2) Then
                wantedLevel = 3
            ElseIf Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 1) Then
                wantedLevel = 2
            ElseIf Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 0) Then
                wantedLevel = 1
            Else
                wantedLevel = 0
            End If

            ' Level 1 is not kept: it is raised to 2 at once and applied immediately.
            If wantedLevel = 1 Then
                wantedLevel = 2
                Native.Function.Call("ALTER_WANTED_LEVEL_NO_DROP", Player, 2)
                Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
            End If

            ' More than 5 hits raise the level by one and reset the count. NO_DROP keeps the
            ' level from falling.
            If pedHitCount > 5 Then
                pedHitCount = 0
                ' From level 0, for example after scarePedsTick sets 50, this gives 1, which the
                ' level-1 rule above raises to 2 on the next check.
                wantedLevel += 1
                Native.Function.Call("ALTER_WANTED_LEVEL_NO_DROP", Player, CInt(wantedLevel))
                Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
            End If

        Else
            timeCheckWantedLevel -= intervalFix()
        End If
    End Sub

    

    Private Sub heliTick()
        ' The search runs every 500 units, and only while a wanted level is set.
        If timeSearchForHeli <= 0 Then
            timeSearchForHeli = 500
            
            If wantedLevel > 0 Then
                Dim foundHeli As Boolean
                ' Each annihilator within 200 that is not yet wrapped gets one TShootingHeli; the
                ' inner loop matches by vehicle, so no helicopter is listed twice.
                For Each vehLoop As Vehicle In World.GetVehicles(Player.Character.Position, 200, New Model("annihilator"))
                    If Exists(vehLoop) Then
                        foundHeli = False
                        For Each sHeli In shootingHeliList
                            If sHeli.heli = vehLoop Then
                                foundHeli = True
                                Exit For
                            End If
                        Next
                        If Not foundHeli Then
                            tmpShootingHeli = New TShootingHeli(vehLoop)
                            shootingHeliList.Add(tmpShootingHeli)

                        End If
                    End If
                Next
                ' The lists are walked backwards so RemoveAt does not skip the entry after a
                ' removed one.
                For i As Short = copsWithNormalGuns.Count - 1 To 0 Step -1
                    If Not Exists(copsWithNormalGuns(i)) OrElse copsWithNormalGuns(i).Health <= 0 Then
                        copsWithNormalGuns.RemoveAt(i)
                    End If
                Next

                For i As Short = copsWithRPG.Count - 1 To 0 Step -1
                    If Not Exists(copsWithRPG(i)) OrElse copsWithRPG(i).Health <= 0 Then
                        copsWithRPG.RemoveAt(i)
                    ElseIf copsWithRPG(i).Position.DistanceTo(Player.Character.Position) < 10 Then
                        If copsWithRPG(i).Weapons.Current <> Weapon.Handgun_DesertEagle Then
                            copsWithRPG(i).Weapons.DesertEagle.Ammo = 50
                            copsWithRPG(i).Weapons.DesertEagle.Select()
                        End If
                    ElseIf copsWithRPG(i).Weapons.Current <> Weapon.Heavy_RocketLauncher Then
                        copsWithRPG(i).Weapons.RocketLauncher.Ammo = 100
                        copsWithRPG(i).Weapons.RocketLauncher.Select()
                    End If
                Next

                If wantedLevel > 3 Then

                    For Each pedLoop As Ped In World.GetPeds(Player.Character.Position, 50)
                        If Exists(pedLoop) Then
                            ' With a wanted level above 3, at most two cops at a time are given
                            ' rockets. Each ped is listed once.
                            If pedLoop.PedType = PedType.Cop AndAlso pedLoop.Health > 0 AndAlso Not copsWithNormalGuns.Contains(pedLoop) AndAlso Not copsWithRPG.Contains(pedLoop) AndAlso copsWithRPG.Count < 2 Then
                                pedLoop.Weapons.RemoveAll()
                                pedLoop.Weapons.RocketLauncher.Ammo = 100
                                pedLoop.Weapons.RocketLauncher.Select()
                                pedLoop.Accuracy = 100
                                copsWithRPG.Add(pedLoop)
                            ElseIf pedLoop.Health > 0 AndAlso Not copsWithNormalGuns.Contains(pedLoop) AndAlso Not copsWithRPG.Contains(pedLoop) Then
                                copsWithNormalGuns.Add(pedLoop)
                            End If

                        End If
                    Next

                End If
            End If
        Else
            timeSearchForHeli -= intervalFix()
        End If
        ' Runs on every call, not only on search ticks. Each live helicopter that is not the
        ' player's vehicle shoots at the player's current position. Destroyed or missing ones, and
        ' the one the player is in, are dropped, so stealing a helicopter stops it firing.
        For i As Short = shootingHeliList.Count - 1 To 0 Step -1
            If Exists(shootingHeliList(i).heli) AndAlso shootingHeliList(i).heli.Health > 0 AndAlso shootingHeliList(i).heli <> Player.Character.CurrentVehicle Then
                shootingHeliList(i).shootAtPos(Player.Character.Position)
            Else
                shootingHeliList.RemoveAt(i)
            End If
        Next
       
    End Sub
End Class
