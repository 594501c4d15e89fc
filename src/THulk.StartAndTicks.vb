' Sets up a game script that gives the player character outsized powers: aiming at nearby peds,
' vehicles or ground, grabbing and throwing cars, dumpsters and peds, a thunder clap that knocks
' back what is in front, and a faster sprint. Most routines are per-tick steps that count their
' own timers down by intervalFix() and share state such as rageMeter, the grab fields and the
' entity lists. The constructor must create those lists, the hidden helper entities and the sounds
' before it registers the event handlers. A throw calls setRestoreEntityMissionReq, which queues
' entities that restoreEntityMissionReqTick later releases, so both halves must keep running for
' flown entities to be freed.
Imports System
Imports System.Math
Imports System.Drawing
Imports GTA
Imports GTA.Native

Partial Public Class THulk
    Inherits Script

#Region "variables"
#Region "timers"


#End Region


#End Region

#Region "get Game Stuff functions"

#End Region
#Region "Handle cEntities info functions"

    ''' <summary>
    ''' Marks the peds and vehicles within radius of the player as required for the mission, so the game
    ''' keeps them while they fly, and queues each once for restoreEntityMissionReqTick.
    ''' </summary>
    Private Sub setRestoreEntityMissionReq(ByVal radius As Double)
        Dim pos As Vector3 = Player.Character.Position
        For Each p As Ped In World.GetPeds(pos, radius)
            ' The Exists lookup stops an entity from being queued twice, so a second throw nearby
            ' does not reset or duplicate the entry already counting down.
            If Exists(p) AndAlso p <> Player.Character AndAlso Not restoreEntityMissionReq.Exists(Function(r) r.p = p) Then
                p.isRequiredForMission = True
                tmpRestoreEntityMissionReq = New TrestoreMissionReq
                tmpRestoreEntityMissionReq.p = p
                restoreEntityMissionReq.Add(tmpRestoreEntityMissionReq)
            End If
        Next
        For Each v As Vehicle In World.GetVehicles(pos, radius)
            If Exists(v) AndAlso Not restoreEntityMissionReq.Exists(Function(r) r.v = v) Then
                v.isRequiredForMission = True
                tmpRestoreEntityMissionReq = New TrestoreMissionReq
                tmpRestoreEntityMissionReq.v = v
                restoreEntityMissionReq.Add(tmpRestoreEntityMissionReq)
            End If
        Next
    End Sub

    ''' <summary>Counts each queued entity's time down; when it runs out, the game may clean it up again.</summary>
    Private Sub restoreEntityMissionReqTick()
        ' Walks backwards so RemoveAt(i) does not shift the entries still to be visited.
        For i As Integer = restoreEntityMissionReq.Count - 1 To 0 Step -1
            tmpRestoreEntityMissionReq = restoreEntityMissionReq(i)
            ' Each entry starts from whatever time TrestoreMissionReq gives it and loses
            ' intervalFix() per call; at zero or below the flag is cleared.
            tmpRestoreEntityMissionReq.time -= intervalFix()
            If tmpRestoreEntityMissionReq.time <= 0 Then
                ' Only one of p and v is set in an entry, so the Exists checks also skip the empty
                ' side.
                If Exists(tmpRestoreEntityMissionReq.p) Then tmpRestoreEntityMissionReq.p.isRequiredForMission = False
                If Exists(tmpRestoreEntityMissionReq.v) Then tmpRestoreEntityMissionReq.v.isRequiredForMission = False
                restoreEntityMissionReq.RemoveAt(i)
            End If
        Next
    End Sub
#End Region

#Region "HUD"



#End Region


#Region "Enemy Detection"

    ''' <summary>
    ''' While aiming, every 100 of intervalFix time: the vehicle or ped 3 to 100 m away that lies nearest to
    ''' the camera's line of sight, within 3 m of it, becomes the target; with none, the ground point the
    ''' camera looks at. Not aiming clears the ground target (aimCameraTick clears the others) and the timer, so
    ''' the next aim searches at once.
    ''' </summary>
    Private Sub searchForTargetsTick()
        ' Clearing the timer here means the first tick of the next aim goes straight to a search
        ' instead of waiting out the old countdown.
        If Not bAimDown Then
            targetGround = Vector3.Zero
            timeSearchTargets = 0
            Exit Sub
        End If
        If timeSearchTargets > 0 Then
            timeSearchTargets -= intervalFix()
            Exit Sub
        End If
        timeSearchTargets = 100
        Dim camPos As Vector3 = Game.CurrentCamera.Position
        Dim camDir As Vector3 = Game.CurrentCamera.Direction
        Dim pos As Vector3 = Player.Character.Position
        Dim sightDistance = Function(target As Vector3) As Double
                                ' Projects the camera-to-target offset onto the view direction,
                                ' giving how far ahead along the line of sight the target lies.
                                Dim along As Single = (target.X - camPos.X) * camDir.X + (target.Y - camPos.Y) * camDir.Y + (target.Z - camPos.Z) * camDir.Z
                                ' Targets behind the camera or within 3 m of the player get
                                ' Double.MaxValue, so they can never beat the starting limit of 3.
                                If along <= 0 OrElse target.DistanceTo(pos) < 3 Then Return Double.MaxValue
                                ' Distance from the target to its nearest point on the view line.
                                ' Example: a car 10 m ahead and 2 m to the side gives along 10 and
                                ' a distance of 2, under 3, so it becomes a candidate.
                                Return target.DistanceTo(camPos + camDir * along)
                            End Function
        ' Starting at 3 makes 3 m off the sight line the acceptance limit; each closer candidate
        ' tightens it.
        Dim nearest As Double = 3
        targetVeh = Nothing
        targetPed = Nothing
        targetGround = Vector3.Zero
        Dim d As Double
        For Each veh As Vehicle In World.GetVehicles(pos, 100)
            If Not Exists(veh) Then Continue For
            d = sightDistance(veh.Position)
            If d < nearest Then
                nearest = d
                targetVeh = veh
            End If
        Next
        ' Peds share the same running minimum as vehicles, so a ped wins only if it is strictly
        ' closer to the line than the best vehicle; then the vehicle target is dropped.
        For Each p As Ped In World.GetPeds(pos, 100)
            If Not Exists(p) OrElse p = Player.Character Then Continue For
            d = sightDistance(p.Position)
            If d < nearest Then
                nearest = d
                targetPed = p
                targetVeh = Nothing
            End If
        Next
        If Exists(targetVeh) OrElse Exists(targetPed) Then Exit Sub
        ' Marches along the view ray in 1 m steps, up to 100 m, and stops at the first step whose
        ' height is at or below the highest ground there.
        For ahead As Integer = 1 To 100
            Dim ground As Vector3 = World.GetGroundPosition(camPos + camDir * ahead, GroundType.Highest)
            If camPos.Z + camDir.Z * ahead <= ground.Z Then
                targetGround = ground
                Exit For
            End If
        Next
    End Sub
#End Region
#Region "Weapons"

    ''' <summary>Adds the dumpsters and lamp poles within 20 m of the player to the lists that GrabTick walks.</summary>
    Private Sub SearchForObjectsAsWeapons()
        ' The array holds the same list objects as the fields, so adding to lists(i) fills
        ' dumpsters or lampPoles directly; models(i) pairs with lists(i).
        Dim lists() As List(Of GTA.Object) = {dumpsters, lampPoles}
        Dim models()() As String = {New String() {"CJ_DUMPSTER_1", "CJ_DUMPSTER_2", "BUST_CABINET_4"}, New String() {"CJ_LAMPPOST_1", "CJ_LAMPPOST_2"}}
        For i As Integer = 0 To 1
            For Each sModel As String In models(i)
                For Each obj As GTA.Object In World.GetAllObjects(New Model(sModel))
                    ' Every object of the model in the world is returned, so the 20 m distance
                    ' test and the Contains check decide what is added.
                    If Exists(obj) AndAlso Not lists(i).Contains(obj) AndAlso obj.Position.DistanceTo(Player.Character.Position) < 20 Then lists(i).Add(obj)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' The attack key while something is held. A lamp pole swings. A car, dumpster or ped charges rage
    ''' while the key is held, and is thrown when it is let go: a ped by grabbedPedThrow, a car or dumpster
    ''' along the camera's direction, harder with more rage.
    ''' </summary>
    Private Sub GrabbedThingsTick()
        ' The lifted car disappeared while it was still meant to be held, so the grab state is
        ' reset and the helper collision car and attach point are hidden again.
        If bShouldExistsLiftedCar AndAlso Not Exists(liftedCar) Then
            bShouldExistsLiftedCar = False
            liftedCar = Nothing
            bIncreaseRage = False
            bThrowLiftedCarCharge = False
            OH.hideVehicle(liftedCarCollision)
            OH.hideObject(liftCar_AttachPoint)
        End If
        If Exists(grabbedPed) AndAlso bResetGrabbedPed Then
            ' The ped is kept limp at the hand point where the grab left it.
            timePedGrabbed -= intervalFix()
            ' Re-forcing a 1000 ragdoll every 500 keeps the ped limp without a gap between the
            ' two.
            If timePedGrabbed <= 0 Then
                timePedGrabbed = 500
                grabbedPed.ForceRagdoll(1000, False)
            End If
            grabbedPed.Velocity = Vector3.Zero
            ' Pinned 0.7 below the right hand each tick, with velocity zeroed so physics cannot
            ' carry it away between ticks.
            grabbedPed.Position = Player.Character.GetBonePosition(Bone.SKEL_R_Hand) + Vector3.WorldDown * 0.7
        End If
        ' The car turns with the camera yaw, keeping the offset stored in liftedCarZRotDif.
        If Exists(liftedCar) Then liftedCar.Heading = Game.CurrentCamera.Rotation.Z + liftedCarZRotDif

        Dim bAttack As Boolean = Game.isGameKeyPressed(GameKey.Attack)
        ' A held pole takes priority; cars, dumpsters and peds are only considered when no pole is
        ' held.
        If Exists(grabbedPole) Then
            If bAttack Then grabbedPoleAttack()
        ElseIf Exists(liftedCar) OrElse Exists(liftedDumpster) OrElse Exists(grabbedPed) Then
            If bAttack Then
                bIncreaseRage = True
                bThrowLiftedCarCharge = True
            ElseIf bThrowLiftedCarCharge Then
                bIncreaseRage = False
                bThrowLiftedCarCharge = False
                If Exists(grabbedPed) Then
                    grabbedPedThrow()
                    Exit Sub
                End If
                bThrowLiftedCarRelease = True
                Player.Character.Animation.Play(animSetLiftCars_throw, animLiftCar_throw, 8, AnimationFlags.Unknown01)
                ' Lets the throw animation run before the force is applied.
                Wait(200)
                ' Force grows with rage: at the starting rage of 10 the camera-direction part is
                ' 13, at 100 it is 40, plus a lift of 2 upward.
                Dim throwForce As Vector3 = Game.CurrentCamera.Direction * CSng(10 + rageMeter * 0.3) + Vector3.WorldUp * 2
                If Exists(liftedCar) Then
                    Native.Function.Call("detach_car", liftedCar)
                    Native.Function.Call("set_car_collision", liftedCar, True)
                    ' Marks the thrown car and everything within 10 m as needed so the game does
                    ' not remove them in flight; restoreEntityMissionReqTick frees them later.
                    setRestoreEntityMissionReq(10)
                    liftedCar.ApplyForce(throwForce)
                    If protectedVehicles.Contains(liftedCar) Then protectedVehicles.Remove(liftedCar)
                    liftedCar = Nothing
                    bShouldExistsLiftedCar = False
                Else
                    liftedDumpster.Detach()
                    liftedDumpster.ApplyForce(throwForce)
                    liftedDumpster = Nothing
                End If
                OH.hideVehicle(liftedCarCollision)
                OH.hideObject(liftCar_AttachPoint)
                ' bThrowLiftedCarRelease is true only during the wait and the release above.
                bThrowLiftedCarRelease = False
            End If
        End If
    End Sub
#End Region
#Region "Ui Stuff"

    ''' <summary>Plays one of the two shouts. Without force, nothing happens until the cooldown has run out.</summary>
    Private Sub HULK_Shout(ByVal force As Boolean)
        If Not force AndAlso timeLastShout > 0 Then Exit Sub
        ' Next(0, 2) returns 0 or 1, so each shout has an even chance.
        If TRandom.Next(0, 2) = 0 Then
            sndShout_1.Play()
        Else
            sndShout_2.Play()
        End If
        ' A shout without force is refused until timeLastShout falls back to 0 or below.
        timeLastShout = 3000
    End Sub
#End Region

#Region "Car"


#End Region

#Region "Enemy"

    ''' <summary>
    ''' The thunder clap, on its key, when basic attacks are allowed, out of the water and off the wall. At
    ''' the clap, the peds and vehicles in front within 10 m plus a fifth of the rage are thrown away.
    ''' </summary>
    Private Sub thunderClapAttackTick()
        ' Position Z below -0.1 is the water check used here; the wall-climb limit of 1000 blocks
        ' the clap while climbing.
        If Not Game.isKeyPressed(hkThunderClap) OrElse Not canDoBasicAttacks() OrElse wallClimbTime > 1000 OrElse Player.Character.Position.Z < -0.1 Then
            Return
        End If
        movePushAux = 0.5
        moveSpeed = 1
        Player.Character.Heading = Game.CurrentCamera.Heading
        Player.Character.Animation.Play(animSetThunderClap, "clap", 8.0F)
        ' Gives the clip time to start, since the loop below ends at once if it is not yet
        ' playing.
        Wait(10)
        ' The hands meet halfway through the clip.
        While Player.Character.Animation.isPlaying(animSetThunderClap, "clap") AndAlso Player.Character.Animation.GetCurrentAnimationTime(animSetThunderClap, "clap") < 0.5
            Wait(10)
        End While
        Dim pos As Vector3 = Player.Character.Position
        Dim dir As Vector3 = Player.Character.Direction
        Native.Function.Call("play_sound_from_position", -1, "trigger_close_vfx_thunder", pos.X, pos.Y, pos.Z)
        Native.Function.Call("CAM_PROCESS", Game.CurrentCamera, True)
        Native.Function.Call("SET_CAM_SHAKE", Game.CurrentCamera, 0, 300)
        ' In front: within 60 degrees of the facing.
        Dim inFront = Function(target As Vector3) As Boolean
                          Dim away As Vector3 = Vector3.Normalize(target - pos)
                          ' A dot product above 0.5 keeps only targets within 60 degrees of the
                          ' facing on either side.
                          Return away.X * dir.X + away.Y * dir.Y + away.Z * dir.Z > 0.5
                      End Function
        ' Example: rage 10 gives a reach of 12 m; rage 50 gives 20 m.
        Dim reach As Double = 10 + rageMeter * 0.2
        For Each p As Ped In World.GetPeds(pos, reach)
            If Exists(p) AndAlso p <> Player.Character AndAlso inFront(p.Position) Then
                ' Ragdoll must be allowed before it is forced, or the knock-back force would not
                ' send the ped flying.
                p.PreventRagdoll = False
                p.ForceRagdoll(3000, True)
                p.ApplyForce(Vector3.Normalize(p.Position - pos) * 15.0F + Vector3.WorldUp * 3.0F)
                p.Health -= 100
                pedHitCount += 1
            End If
        Next
        For Each v As Vehicle In World.GetVehicles(pos, reach)
            If Exists(v) AndAlso inFront(v.Position) Then
                v.ApplyForce(Vector3.Normalize(v.Position - pos) * 10.0F + Vector3.WorldUp * 2.0F)
                v.EngineHealth -= 200
            End If
        Next
        Player.Character.Animation.Play(animSetThunderClapEnd, "clap", 8.0F)
    End Sub
#End Region

#Region "Replays"




#End Region


#Region "Main Camera"


#End Region


#Region "Pause"


#End Region

#Region "Blips"





#End Region


#Region "Detection"


#End Region


#Region "Continue"


#End Region



#Region "Init"

    ''' <summary>
    ''' The start: reads the hot keys and the model from the ini (writing missing defaults), prepares
    ''' the lists, animation sets, camera, sounds and hidden helper entities, and registers the handlers.
    ''' </summary>
    Public Sub New()
        ' Names are parsed ignoring case, so "h" and "H" both give the H key; the third argument
        ' is the default written when the entry is missing.
        hkActivate = [Enum].Parse(GetType(Keys), settingsGetString("ACTIVATE", "KEYS", "H"), True)
        hkThunderClap = [Enum].Parse(GetType(Keys), settingsGetString("THUNDER_CLAP", "KEYS", "T"), True)
        hkPunchGround = [Enum].Parse(GetType(Keys), settingsGetString("PUNCH_GROUND", "KEYS", "Q"), True)
        hkGrab = [Enum].Parse(GetType(Keys), settingsGetString("GRAB", "KEYS", "E"), True)
        sHulkModel = settingsGetString("HULK", "MODEL", "hulk")
        hulkModel = New Model(sHulkModel)
        ' Kept so the original model can be restored when the power is turned off.
        playerModel = Player.Model

        TRandom = New Random()
        myXControl = New XControls
        OH = New ObjectsHandler
        customCam = New Camera
        aimlockAvoidList = New List(Of Ped)
        lampPoles = New List(Of GTA.Object)
        dumpsters = New List(Of GTA.Object)
        protectedVehicles = New List(Of Vehicle)
        restoreEntityMissionReq = New List(Of TrestoreMissionReq)
        shootingHeliList = New List(Of TShootingHeli)
        copsWithNormalGuns = New List(Of Ped)
        copsWithRPG = New List(Of Ped)
        fakeRocketList = New List(Of GTA.Object)

        animSetJump = New AnimationSet("jump_std")
        animSetHit = New AnimationSet("hit_ground")
        animSetClimb = New AnimationSet("climb_std")
        ' The three lift sets load the same "lift_car" dictionary; the pick, loop and throw clip
        ' names below tell them apart.
        animSetLiftCars_lift = New AnimationSet("lift_car")
        animSetLiftCars_loop = New AnimationSet("lift_car")
        animSetLiftCars_throw = New AnimationSet("lift_car")
        animSetBaseball = New AnimationSet("melee_baseball")
        animSetThrow = New AnimationSet("throw_object")
        animSetMovePlayer = New AnimationSet("move_player")
        animSetMeleePedUnarmed = New AnimationSet("melee_ped_unarmed")
        animSetMeleePlayerGround = New AnimationSet("melee_player_ground")
        animSetThunderClap = New AnimationSet("clap_start")
        animSetThunderClapEnd = New AnimationSet("clap_end")
        animSetPunchs1 = New AnimationSet("pickup_object")
        animSetPunchGround = New AnimationSet("amb_yawn")
        animsetSwimming = New AnimationSet("swimming")
        animHitGround_1 = "hit_ground_1"
        animAirFalling = "air_falling"
        animLiftCar_Pick = "pick_up"
        animLiftCar_Loop = "hold_loop"
        animLiftCar_throw = "throw"
        animBaseballHitLeft = "swing_left"
        animBaseballHitRight = "swing_right"
        animBaseballHitGround = "swing_ground"
        animThrowShort = "throw_short"
        animThrowLong = "throw_long"

        ' Rage starts at 10, which sets the base throw force and thunder clap reach above.
        rageMeter = 10
        rageMeterInc = 1
        pushOnWaterMulti = 1
        lampPoleAttackCounter = 1
        moveSpeed = 1
        movePushAux = 0.5
        ' The drawing code is laid out for 1680 x 1050.
        width_Coef = Game.Resolution.Width / 1680
        height_Coef = Game.Resolution.Height / 1050
        ' The script's tick interval in milliseconds.
        Interval = 10

        Dim pos As Vector3 = Player.Character.Position
        ' Helper entities are made once at the player's position and hidden at once; the grab and
        ' hit code reuses them instead of creating new ones.
        liftCar_AttachPoint = World.CreateObject(New Model("cj_box_small"), pos)
        lampPoleAux = World.CreateObject(New Model("cj_box_small"), pos)
        fakeRocket = World.CreateObject(New Model("cj_rpg_rocket"), pos)
        liftedCarCollision = World.CreateVehicle(New Model("admiral"), pos)
        grabbedPedAux = World.CreateVehicle(New Model("admiral"), pos)
        HitObjectAux = World.CreateVehicle(New Model("admiral"), pos)
        ' The helper car's size is read once here so later hit tests need not ask again.
        HitObjectAuxDimensions = HitObjectAux.Model.GetDimensions()
        OH.hideObject(liftCar_AttachPoint)
        OH.hideObject(lampPoleAux)
        OH.hideObject(fakeRocket)
        OH.hideVehicle(liftedCarCollision)
        OH.hideVehicle(grabbedPedAux)
        OH.hideVehicle(HitObjectAux)

        ' Silent placeholder sounds, shipped beside the script.
        Dim sndFolder As String = IO.Path.Combine(IO.Path.GetDirectoryName([GetType]().Assembly.Location), "THulk")
        sndSteps = New System.Media.SoundPlayer(IO.Path.Combine(sndFolder, "steps.wav"))
        sndShout_1 = New System.Media.SoundPlayer(IO.Path.Combine(sndFolder, "shout_1.wav"))
        sndShout_2 = New System.Media.SoundPlayer(IO.Path.Combine(sndFolder, "shout_2.wav"))

        ' Registered last, once every field the handlers read is set.
        AddHandler MyBase.Tick, AddressOf general_tick
        AddHandler MyBase.KeyDown, AddressOf keyDown
        AddHandler MyBase.KeyUp, AddressOf keyUp
        AddHandler MyBase.PerFrameDrawing, AddressOf GraphicsEventHandler
    End Sub
#End Region

#Region "Tick"

    ''' <summary>
    ''' Sprint and forward on foot, on the ground and free to attack: moveSpeed and the push along the
    ''' facing grow step by step to 2. Otherwise both fall back to 1 and 0.5.
    ''' </summary>
    Private Sub SprintTick()
        If Game.isGameKeyPressed(GameKey.Sprint) AndAlso Game.isGameKeyPressed(GameKey.MoveForward) AndAlso canDoBasicAttacks() AndAlso Player.Character.Position.Z >= -0.1 Then
            ' Each tick adds 0.02: moveSpeed needs 50 ticks to go from 1 to 2, the push 75 ticks
            ' from 0.5 to 2.
            If moveSpeed < 2 Then moveSpeed += 0.02
            If movePushAux < 2 Then movePushAux += 0.02
            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animSetMovePlayer.Name, "run", moveSpeed)
            ' The push along the facing adds speed on top of the faster run animation.
            Player.Character.ApplyForce(Player.Character.Direction * CSng(movePushAux))
        Else
            moveSpeed = 1
            movePushAux = 0.5
        End If
    End Sub

    ''' <summary>The step sound loops while moving on the ground; it is started and stopped once.</summary>
    Private Sub FootStepsSoundTick()
        Dim bMoving As Boolean = Player.Character.Velocity.Length > 1 AndAlso Not Player.Character.isInAir AndAlso Player.Character.Position.Z >= -0.1
        ' Acting only when the state changes keeps PlayLooping from restarting the loop on every
        ' tick.
        If bMoving <> bPlayStepSound Then
            bPlayStepSound = bMoving
            If bMoving Then sndSteps.PlayLooping() Else sndSteps.Stop()
        End If
    End Sub
#End Region

#Region "Classes"
    Partial Private Class TDisplayMsg


        Private x As Short
        Public Sub Tick(ByVal e As GraphicsEventArgs)
            ' The message shows until timeCount reaches time, with 20 added per draw; a time of
            ' 3000 gives 150 draws.
            If (bDisplay = True) AndAlso (sMsg.Length > 0) AndAlso (timeCount < time) Then
                timeCount += 20
                Call drawTextWithEffect(e, sMsg, x * height_Coef, 950)

            End If
        End Sub

    End Class
    Private Class TShootingHeli
        Public heli As Vehicle = Nothing
        ''' <summary>
        ''' Flipped on each shot between -2 and 2, so the fire alternates between the two sides of
        ''' the helicopter.
        ''' </summary>
        Private shootSide As Short = -2
        Private timeWait As Double = 0

        Public Sub New(ByVal h As Vehicle)
            heli = h
        End Sub
        Public Sub shootAtPos(ByVal pos As GTA.Vector3)
            If heli IsNot Nothing Then
                shootSide = shootSide * -1
                Dim dist As Double = pos.DistanceTo(heli.Position)
                Dim dist_offset As Double = dist

                'Predict position in the future, make it hard for the player
                Dim vel_offset As GTA.Vector3 = heli.Position + heli.Direction * dist
                'distance offset to get projection, making it hard when distance really big engaging
                If dist > 100 Then
                    dist_offset = 200
                ElseIf dist > 50 Then
                    dist_offset = 70
                ElseIf dist > 20 Then
                    dist_offset = 50
                End If

                ' Fires only when the target is near that point ahead. Example: a target 60 m away
                ' gives dist_offset 70, so it must be within 14 m; at 20 m or less the window is a
                ' fifth of the real distance.
                If pos.DistanceTo(vel_offset) < dist_offset * 0.2 Then
                    Dim wep_pos As GTA.Vector3 = heli.GetOffsetPosition(GTA.Vector3.RelativeRight * shootSide + GTA.Vector3.RelativeFront * 2 + GTA.Vector3.RelativeTop * 0.2)
                    Dim wep_dir As GTA.Vector3 = GTA.Vector3.Normalize(pos - wep_pos)
                    ' Aims at a point near the target, shifted by up to 0.2, so shots spread
                    ' slightly.
                    wep_dir = GTA.Vector3.Normalize(pos.Around(0.2) + wep_dir * 5 - wep_pos)

                    Dim rot As GTA.Vector3 = GTA.Helper.DirectionToRotation(wep_dir, 0)

                    Dim pos2 As GTA.Vector3 = wep_pos + wep_dir * dist
                    ' The tracer effect is pitched by -90 on top of the aim rotation; the muzzle
                    ' flash uses the rotation as is.
                    GTA.Native.Function.Call("TRIGGER_PTFX", "wpn_bullet_trace", wep_pos.X, wep_pos.Y, wep_pos.Z, -90.0 + rot.X, 0, rot.Z, 3.0)
                    GTA.Native.Function.Call("TRIGGER_PTFX", "muz_minigun", wep_pos.X, wep_pos.Y, wep_pos.Z, rot.X, 0, rot.Z, 1.0)
                    ' The bullet starts 2 further forward than the effects, and ends at the aim
                    ' point at the same distance as the target.
                    wep_pos += heli.Direction * 2
                    GTA.Native.Function.Call("FIRE_SINGLE_BULLET", wep_pos.X, wep_pos.Y, wep_pos.Z, pos2.X, pos2.Y, pos2.Z, 50)
                    GTA.Native.Function.Call("play_sound_from_position", -1, "heli_minigun_shot", wep_pos.X, wep_pos.Y, wep_pos.Z)

                End If
            End If
        End Sub
    End Class
#End Region

#Region "controller class"

#End Region
End Class

#Region "class xmenu"
Public Class XControls
    ''' <summary>
    ''' Native pointers that GET_POSITION_OF_ANALOGUE_STICKS writes the stick values into.
    ''' </summary>
    Public leftStick_x, leftStick_y, rightStick_x, rightStick_y As GTA.Native.Pointer
    ''' <summary>
    ''' Button codes passed to IS_BUTTON_PRESSED.
    ''' </summary>
    Public BUTTON_BACK As Short = 13
    Public BUTTON_START As Short = 12
    Public BUTTON_X As Short = 14
    Public BUTTON_Y As Short = 15
    Public BUTTON_A As Short = 16
    Public BUTTON_B As Short = 17
    Public BUTTON_DPAD_UP As Short = 8
    Public BUTTON_DPAD_DOWN As Short = 9
    Public BUTTON_DPAD_LEFT As Short = 10
    Public BUTTON_DPAD_RIGHT As Short = 11
    Public BUTTON_TRIGGER_LEFT As Short = 5
    Public BUTTON_TRIGGER_RIGHT As Short = 7
    Public BUTTON_BUMPER_LEFT As Short = 4
    Public BUTTON_BUMPER_RIGHT As Short = 6
    Public BUTTON_STICK_LEFT As Short = 18
    Public BUTTON_STICK_RIGHT As Short = 19
    Public PacketNumber As Integer = 0
    Public Sub New()
        leftStick_x = New GTA.Native.Pointer(GetType(Integer))
        leftStick_y = New GTA.Native.Pointer(GetType(Integer))
        rightStick_x = New GTA.Native.Pointer(GetType(Integer))
        rightStick_y = New GTA.Native.Pointer(GetType(Integer))
        ' Zeroed so reads before the first update give 0 rather than an unset value.
        leftStick_x.SetValue(0)
        leftStick_y.SetValue(0)
        rightStick_x.SetValue(0)
        rightStick_y.SetValue(0)
        PacketNumber = 1
    End Sub
    Public Function usingController() As Boolean
        Return GTA.Native.Function.Call(Of Boolean)("IS_USING_CONTROLLER")
    End Function

    Public Sub UpdateAnalogueSticksData(Optional ByVal control_number As Short = 0)
        If usingController() Then
            ' PacketNumber is 1 after New and rises with each isButtonDown call; after it wraps to
            ' 0 the sticks are not read until the next button check moves it back above 0.
            If PacketNumber > 0 Then
                GTA.Native.Function.Call("GET_POSITION_OF_ANALOGUE_STICKS", control_number, leftStick_x, leftStick_y, rightStick_x, rightStick_y)
            End If
        End If
    End Sub
    Public Function isButtonDown(ByVal button As Short, Optional ByVal control_number As Short = 0) As Boolean
        If usingController() Then
            PacketNumber += 1
            ' Wraps after 9999 so the counter stays small.
            If PacketNumber > 9999 Then PacketNumber = 0
            Return GTA.Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", control_number, button)
        Else
            ' Without a controller every button reads as up.
            Return False
        End If
    End Function
End Class
#End Region
