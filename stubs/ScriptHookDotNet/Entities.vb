' Stand-in for the game's script hook (namespace GTA): a plain replacement written from its callers,
' since neither the hook nor the game behind it can be had here. This file holds the game's entities;
' their motion is worked out by Host.
Namespace GTA

    ''' <summary>What peds, vehicles and objects share: place, motion, attachment and health.</summary>
    Public MustInherit Class Entity
        Public ReadOnly Property Id As Integer
        Friend pos, vel As Vector3
        Friend pitch, roll, yaw As Single
        Friend frozen As Boolean
        Friend parent As Entity
        Friend parentBone As Bone
        Friend offset As Vector3
        Friend collision As Boolean = True
        Friend exists As Boolean = True
        Friend modelValue As Model

        Public Property Health As Integer = 1000
        Public Property isRequiredForMission As Boolean
        Public Property Visible As Boolean = True
        ''' <summary>The last MakeProofTo: bullet, fire, explosion, fall, melee.</summary>
        Public Property Proofs As String = "False, False, False, False, False"

        Friend Sub New(ByVal model As Model, ByVal size As Vector3, ByVal position As Vector3)
            model.SetDefaultDimensions(size)
            modelValue = model
            pos = position
            Id = Host.Current.Register(Me)
        End Sub

        Public ReadOnly Property Model As Model
            Get
                Return modelValue
            End Get
        End Property

        Public Property Position As Vector3
            Get
                Return pos
            End Get
            Set(ByVal value As Vector3)
                pos = value
            End Set
        End Property

        Public Property Velocity As Vector3
            Get
                Return vel
            End Get
            Set(ByVal value As Vector3)
                If Not frozen Then vel = value
            End Set
        End Property

        Public Property Heading As Single
            Get
                Return yaw
            End Get
            Set(ByVal value As Single)
                yaw = CSng(((value Mod 360) + 360) Mod 360)
            End Set
        End Property

        Public Property Rotation As Vector3
            Get
                Return New Vector3(pitch, roll, yaw)
            End Get
            Set(ByVal value As Vector3)
                pitch = value.X : roll = value.Y : Heading = value.Z
            End Set
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.HeadingToDirection(yaw)
            End Get
        End Property

        Public Property FreezePosition As Boolean
            Get
                Return frozen
            End Get
            Set(ByVal value As Boolean)
                frozen = value
                If value Then vel = Vector3.Zero
            End Set
        End Property

        ''' <summary>The entity this one is attached to, or Nothing.</summary>
        Public ReadOnly Property AttachedTo As Entity
            Get
                Return parent
            End Get
        End Property

        ''' <summary>Adds the force to the velocity; the offset plays no part here.</summary>
        Public Sub ApplyForce(ByVal force As Vector3, Optional ByVal offset As Vector3 = Nothing)
            ' Mass plays no part here, so a ped and a vehicle given the same force gain the same
            ' velocity, unlike the game, where the physics engine moves a light body further than
            ' a heavy one.
            If Not frozen AndAlso parent Is Nothing Then vel += force
        End Sub

        Public Function GetOffsetPosition(ByVal offset As Vector3) As Vector3
            Return pos + ToWorld(offset)
        End Function

        Friend Function ToWorld(ByVal offset As Vector3) As Vector3
            Return Helper.HeadingToDirection(yaw - 90) * offset.X + Direction * offset.Y + Vector3.WorldUp * offset.Z
        End Function

        Public Sub MakeProofTo(ByVal bullets As Boolean, ByVal fire As Boolean, ByVal explosions As Boolean, ByVal falls As Boolean, ByVal melee As Boolean)
            ' Only records the five flags as text; in this stub they never change what damage the
            ' entity takes, while the hook's method makes it immune to the chosen kinds of damage.
            Proofs = String.Join(", ", bullets, fire, explosions, falls, melee)
        End Sub

        Friend Sub AttachTo(ByVal target As Entity, ByVal bone As Bone, ByVal where As Vector3)
            parent = target : parentBone = bone : offset = where : vel = Vector3.Zero
        End Sub

        ''' <summary>Height of its centre above the surface it stands on.</summary>
        Friend Overridable ReadOnly Property Lift As Single
            Get
                Return modelValue.GetDimensions().Z / 2
            End Get
        End Property

        Friend Shared Function Touching(ByVal a As Entity, ByVal b As Entity) As Boolean
            Return a.collision AndAlso b.collision AndAlso a.exists AndAlso b.exists AndAlso Not ReferenceEquals(a, b) AndAlso
                a.pos.DistanceTo(b.pos) < (a.modelValue.GetDimensions().X + b.modelValue.GetDimensions().X) / 2
        End Function

        Public Shared Operator =(ByVal a As Entity, ByVal b As Entity) As Boolean
            Return ReferenceEquals(a, b)
        End Operator
        Public Shared Operator <>(ByVal a As Entity, ByVal b As Entity) As Boolean
            Return Not ReferenceEquals(a, b)
        End Operator
    End Class

    Public Class Ped
        Inherits Entity

        Friend ragdollUntil, getUpUntil As Double
        Public Property MaxHealth As Integer = 200
        Public Property Armor As Integer
        Public Property PreventRagdoll As Boolean
        Public Property Invincible As Boolean
        Public Property Accuracy As Integer
        Public Property PedType As PedType
        Public ReadOnly Property CurrentVehicle As Vehicle
        ''' <summary>The last task or Euphoria behaviour the ped was given.</summary>
        Public Property CurrentTask As String = "none"
        Public ReadOnly Property Animation As PedAnimation
        Public ReadOnly Property Task As PedTasks
        Public ReadOnly Property Euphoria As Euphoria
        Public ReadOnly Property Weapons As WeaponCollection

        Friend Sub New(ByVal model As Model, ByVal position As Vector3)
            MyBase.New(model, New Vector3(0.6F, 0.6F, 2), position)
            Health = 200
            Animation = New PedAnimation()
            Task = New PedTasks(Me)
            Euphoria = New Euphoria(Me)
            Weapons = New WeaponCollection()
        End Sub

        Friend Overrides ReadOnly Property Lift As Single
            Get
                Return 1
            End Get
        End Property

        Public Property isRagdoll As Boolean
            Get
                Return Host.Current.Time < ragdollUntil
            End Get
            Set(ByVal value As Boolean)
                If value Then ForceRagdoll(1000, False) Else ragdollUntil = 0
            End Set
        End Property

        Public Sub ForceRagdoll(ByVal ms As Integer, ByVal tumble As Boolean)
            If PreventRagdoll Then Exit Sub
            ragdollUntil = Host.Current.Time + ms
            getUpUntil = ragdollUntil + 500
        End Sub

        ''' <summary>Half a second after a ragdoll ends, if alive.</summary>
        Public ReadOnly Property isGettingUp As Boolean
            Get
                Return Health > 0 AndAlso Not isRagdoll AndAlso Host.Current.Time < getUpUntil
            End Get
        End Property

        Public Sub Die()
            ' Here this only sets Health to 0; no death animation or ragdoll follows, as it does
            ' in the game.
            Health = 0
        End Sub

        Public ReadOnly Property isInAir As Boolean
            Get
                Return parent Is Nothing AndAlso pos.Z > Host.Current.RestHeight(Me, pos) + 0.1
            End Get
        End Property

        Public Function isInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function

        Public Function isSittingInVehicle() As Boolean
            ' The same test as isInVehicle here, so a ped still climbing in or out counts as
            ' sitting; in the game only a fully seated ped does.
            Return CurrentVehicle IsNot Nothing
        End Function

        Friend Sub SeatIn(ByVal v As Vehicle)
            _CurrentVehicle = v
            AttachTo(v, 0, Vector3.Zero)
        End Sub

        ''' <summary>Centres closer than the sum of the two models' half widths, both with collision.</summary>
        Public Function isTouching(ByVal other As Entity) As Boolean
            Return other IsNot Nothing AndAlso Touching(Me, other)
        End Function

        ''' <summary>Fixed offsets from the ped: head, hands and feet; any other bone is its centre.</summary>
        Public Function GetBonePosition(ByVal b As Bone) As Vector3
            Select Case b
                Case Bone.Head : Return GetOffsetPosition(New Vector3(0, 0, 0.7F))
                Case Bone.LeftHand : Return GetOffsetPosition(New Vector3(-0.4F, 0.3F, 0.1F))
                Case Bone.RightHand, Bone.PH_R_Hand : Return GetOffsetPosition(New Vector3(0.4F, 0.3F, 0.1F))
                Case Bone.LeftFoot : Return GetOffsetPosition(New Vector3(-0.15F, 0, -0.95F))
                Case Bone.RightFoot : Return GetOffsetPosition(New Vector3(0.15F, 0, -0.95F))
            End Select
            Return pos
        End Function

        ''' <summary>
        ''' The empty body does nothing here, while the hook's method stops the ped's current
        ''' ambient speech.
        ''' </summary>
        Public Sub CancelAmbientSpeech()
        End Sub

        Public Sub BecomeMissionCharacter()
            isRequiredForMission = True
        End Sub

        Public Overrides Function ToString() As String
            Return "ped " & Id
        End Function
    End Class

    ''' <summary>One clip at a time. A clip runs 1 s at speed 1: its time grows by elapsed seconds times speed.</summary>
    Public Class PedAnimation
        Friend clipSet, clipName As String
        Friend time, speed As Double
        Friend flags As AnimationFlags

        ''' <summary>
        ''' The blend argument is ignored, so the new clip replaces the old one at once at full
        ''' weight; in the game it blends in over time at the given rate.
        ''' </summary>
        Public Sub Play(ByVal animSet As AnimationSet, ByVal name As String, ByVal blend As Single, Optional ByVal flags As AnimationFlags = AnimationFlags.None)
            If String.IsNullOrEmpty(name) Then
                clipName = Nothing
                Exit Sub
            End If
            clipSet = animSet.Name : clipName = name : time = 0 : speed = 1 : Me.flags = flags
        End Sub

        Public Function isPlaying(ByVal animSet As AnimationSet, ByVal name As String) As Boolean
            Return IsClip(animSet.Name, name)
        End Function

        Public Function GetCurrentAnimationTime(ByVal animSet As AnimationSet, ByVal name As String) As Single
            Return If(isPlaying(animSet, name), CSng(time), 0)
        End Function

        Friend Function IsClip(ByVal setName As String, ByVal name As String) As Boolean
            Return clipName IsNot Nothing AndAlso String.Equals(clipSet, setName, StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(clipName, name, StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Sub Advance(ByVal seconds As Double)
            If clipName Is Nothing Then Exit Sub
            time += seconds * speed
            If time >= 1 Then
                If (flags And AnimationFlags.StayInEndFrame) <> 0 Then time = 1 Else clipName = Nothing
            End If
        End Sub

        Public Overrides Function ToString() As String
            If clipName Is Nothing Then Return "none"
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}/{1} at {2:0.00}", clipSet, clipName, time)
        End Function
    End Class

    ''' <summary>Tasks are only kept as the ped's current task.</summary>
    Public Class PedTasks
        Private ReadOnly ped As Ped
        Public Property AlwaysKeepTask As Boolean

        Friend Sub New(ByVal p As Ped)
            ped = p
        End Sub

        Public Sub ClearAllImmediately()
            ped.CurrentTask = "none"
            ped.Animation.clipName = Nothing
        End Sub

        Public Sub ClearAll()
            ped.CurrentTask = "none"
        End Sub

        Public Sub FleeFromChar(ByVal other As Ped)
            ped.CurrentTask = "flee from " & other.ToString()
        End Sub

        Public Sub CruiseWithVehicle(ByVal v As Vehicle, ByVal speed As Single, ByVal obeyTraffic As Boolean)
            ped.CurrentTask = "cruise with " & v.ToString()
        End Sub
    End Class

    Public Class Euphoria
        Public ReadOnly Property Grab As EuphoriaBehaviour
        Public ReadOnly Property BodyBalance As EuphoriaBehaviour

        Friend Sub New(ByVal p As Ped)
            Grab = New EuphoriaBehaviour(p, "grab")
            BodyBalance = New EuphoriaBehaviour(p, "body balance")
        End Sub
    End Class

    Public Class EuphoriaBehaviour
        Private ReadOnly ped As Ped
        Private ReadOnly name As String

        Friend Sub New(ByVal p As Ped, ByVal behaviour As String)
            ped = p : name = behaviour
        End Sub

        ''' <summary>
        ''' The duration argument is ignored and the behaviour is only recorded as the ped's current
        ''' task, whereas the hook sends the behaviour to the ped's Euphoria ragdoll.
        ''' </summary>
        Public Sub Start(Optional ByVal ms As Integer = 0)
            ped.CurrentTask = "euphoria " & name
        End Sub

        ''' <summary>
        ''' Only records the stop as the current task; the ped's ragdoll is untouched here.
        ''' </summary>
        Public Sub [Stop]()
            ped.CurrentTask = "euphoria " & name & " stopped"
        End Sub
    End Class

    Public Class WeaponCollection
        Public Property Current As Weapon
        Public ReadOnly Property Unarmed As WeaponSlot
        Public ReadOnly Property DesertEagle As WeaponSlot
        Public ReadOnly Property RocketLauncher As WeaponSlot

        Friend Sub New()
            Unarmed = New WeaponSlot(Me, Weapon.Unarmed)
            DesertEagle = New WeaponSlot(Me, Weapon.Handgun_DesertEagle)
            RocketLauncher = New WeaponSlot(Me, Weapon.Heavy_RocketLauncher)
        End Sub

        Public Sub RemoveAll()
            Current = Weapon.Unarmed
            DesertEagle.Ammo = 0
            RocketLauncher.Ammo = 0
        End Sub
    End Class

    Public Class WeaponSlot
        Private ReadOnly owner As WeaponCollection
        Private ReadOnly kind As Weapon
        Public Property Ammo As Integer

        Friend Sub New(ByVal weapons As WeaponCollection, ByVal w As Weapon)
            owner = weapons : kind = w
        End Sub

        Public Sub [Select]()
            owner.Current = kind
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity

        Public Property EngineHealth As Single = 1000
        Public Property PetrolTankHealth As Single = 1000
        Public Property CanBeDamaged As Boolean = True
        Public Property CanBeVisiblyDamaged As Boolean = True

        Friend Sub New(ByVal model As Model, ByVal position As Vector3)
            MyBase.New(model, New Vector3(2, 4.5F, 1.5F), position)
        End Sub

        ''' <summary>Its speed over the ground; setting it keeps the direction of travel.</summary>
        Public Property Speed As Single
            Get
                Return New Vector3(vel.X, vel.Y, 0).Length()
            End Get
            Set(ByVal value As Single)
                Dim flat As New Vector3(vel.X, vel.Y, 0)
                If flat.Length() = 0 Then flat = Direction
                Velocity = Vector3.Normalize(flat) * value + Vector3.WorldUp * vel.Z
            End Set
        End Property

        Public Sub Explode()
            Health = 0
            World.AddExplosion(pos, ExplosionType.Default, 5)
        End Sub

        Public Overrides Function ToString() As String
            Return "car " & Id
        End Function
    End Class

    Public Class [Object]
        Inherits Entity

        Friend damaged, recordsCollisions, collided As Boolean

        Friend Sub New(ByVal model As Model, ByVal position As Vector3)
            MyBase.New(model, New Vector3(1, 1, 1), position)
        End Sub

        Public Sub AttachToPed(ByVal ped As Ped, ByVal b As Bone, ByVal offset As Vector3, ByVal rotation As Vector3)
            AttachTo(ped, b, offset)
        End Sub

        Public Sub Detach()
            parent = Nothing
        End Sub

        Public Overrides Function ToString() As String
            Return "object " & Id
        End Function
    End Class

    Public Class Player
        Public ReadOnly Property Character As Ped
        Public Property MaxHealth As Integer = 200
        Public Property NeverGetsTired As Boolean
        Public Property CanControlCharacter As Boolean = True
        Public Property CanControlRagdoll As Boolean

        Friend Sub New(ByVal ped As Ped)
            Character = ped
        End Sub

        Public Property Model As Model
            Get
                Return Character.Model
            End Get
            Set(ByVal value As Model)
                value.SetDefaultDimensions(New Vector3(0.6F, 0.6F, 2))
                Character.modelValue = value
                Host.Current.Record("model swap: player is now " & value.Name)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return "player"
        End Function
    End Class

    ''' <summary>
    ''' The default camera sits behind the player, looking along its heading with the pitch that the
    ''' host sets; a script camera goes where the script puts it.
    ''' </summary>
    Public Class Camera
        Private ReadOnly isDefault As Boolean
        Private pos As Vector3
        Private dir As Vector3 = Vector3.WorldNorth

        Public Sub New()
        End Sub

        Friend Sub New(ByVal defaultCamera As Boolean)
            isDefault = defaultCamera
        End Sub

        Public Property Position As Vector3
            Get
                If Not isDefault Then Return pos
                Dim p As Ped = Host.Current.Player.Character
                Return p.pos - p.Direction * 4 + Vector3.WorldUp * 1.5F
            End Get
            Set(ByVal value As Vector3)
                pos = value
            End Set
        End Property

        Public Property Direction As Vector3
            Get
                If isDefault Then Return Helper.HeadingToDirection(Host.Current.Player.Character.yaw, Host.Current.CameraPitch)
                Return dir
            End Get
            Set(ByVal value As Vector3)
                dir = Vector3.Normalize(value)
            End Set
        End Property

        Public ReadOnly Property Rotation As Vector3
            Get
                Return Helper.DirectionToRotation(Direction, 0)
            End Get
        End Property

        Public ReadOnly Property Heading As Single
            Get
                Return Rotation.Z
            End Get
        End Property

        Public ReadOnly Property isActive As Boolean
            Get
                Return Host.Current.scriptCamera Is Me
            End Get
        End Property

        Public Sub Activate()
            If isActive Then Exit Sub
            Host.Current.scriptCamera = Me
            Host.Current.Record("camera: script camera on")
        End Sub

        Public Sub Deactivate()
            If Not isActive Then Exit Sub
            Host.Current.scriptCamera = Nothing
            Host.Current.Record("camera: script camera off")
        End Sub

        Public Sub LookAt(ByVal target As Ped)
            Direction = target.pos - Position
        End Sub

        Public Sub LookAt(ByVal target As Player)
            LookAt(target.Character)
        End Sub

        Public Overrides Function ToString() As String
            Return If(isDefault, "default camera", "script camera")
        End Function
    End Class

End Namespace
