' Stand-in for the game itself, behind the script hook (namespace GTA): a plain, deterministic world
' written from the script's callers, since the game cannot be had here. The example host and the tests
' drive it: they build a world, load a script, press keys, run the clock and read what happened.
Imports System.Globalization
Imports System.Windows.Forms

Namespace GTA

    Public Class Host
        Public Shared Property Current As Host

        Public ReadOnly Property Player As Player
        Public ReadOnly Property Entities As New List(Of Entity)
        ''' <summary>Every event the game recorded, a line each, with the game time.</summary>
        Public ReadOnly Property Events As New List(Of String)
        Public Event Recorded(ByVal line As String)
        ''' <summary>What the script drew in the last frame.</summary>
        Public Property LastFrame As New List(Of String)

        Public Property Time As Double
        Public Property FPS As Integer = 30
        Public Property Resolution As New Drawing.Size(1680, 1050)
        ''' <summary>The street's height; below 0 it is sea, with its surface at 0. Loose things settle on the new one.</summary>
        Public Property GroundHeight As Single
            Get
                Return street
            End Get
            Set(ByVal value As Single)
                street = value
                For Each e As Entity In Entities
                    If e.parent Is Nothing AndAlso Not e.frozen Then e.pos.Z = RestHeight(e, New Vector3(e.pos.X, e.pos.Y, Single.PositiveInfinity))
                Next
            End Set
        End Property
        Public Property WantedLevel As Integer
        Public Property CameraPitch As Single
        Public Property MouseMovement As Vector2
        Public Property PadConnected As Boolean
        Public ReadOnly Property PadButtons As New HashSet(Of Integer)
        ''' <summary>Left X, left Y, right X, right Y.</summary>
        Public ReadOnly Property PadSticks As Integer() = {0, 0, 0, 0}
        ''' <summary>Where a script's ini file goes: by default beside the script's assembly.</summary>
        Public Property ScriptFolder As String

        Friend scriptCamera As Camera
        Friend ReadOnly defaultCamera As New Camera(True)
        Private ReadOnly buildings As New List(Of Single())
        Private ReadOnly held As New Dictionary(Of System.Object, Double)
        Private ReadOnly keyUps As New List(Of Keys)
        Private script As Script
        Private stepDebt, sinceTick As Double
        Private pendingWanted As Integer
        Private street As Single = 5
        Private ptfxHandles As Integer
        ''' <summary>No thing moves faster: one pushed on and on, or falling, settles at this speed (m/s).</summary>
        Private Const TopSpeed As Single = 50

        ''' <summary>A world with the player standing at (0, 0) facing +Y.</summary>
        Public Sub New()
            Current = Me
            Player = New Player(New Ped(New Model("player"), New Vector3(0, 0, GroundHeight + 1)))
        End Sub

        Friend Function Register(ByVal e As Entity) As Integer
            Entities.Add(e)
            Return Entities.Count
        End Function

        Friend Sub Record(ByVal text As String)
            Dim line As String = String.Format(CultureInfo.InvariantCulture, "{0,8:0} ms  {1}", Time, text)
            Events.Add(line)
            RaiseEvent Recorded(line)
        End Sub

#Region "Building the world"

        Public Sub AddBuilding(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal roof As Single)
            buildings.Add({Math.Min(x1, x2), Math.Min(y1, y2), Math.Max(x1, x2), Math.Max(y1, y2), roof})
        End Sub

        Public Function AddPed(ByVal x As Single, ByVal y As Single, Optional ByVal cop As Boolean = False) As Ped
            Dim p As New Ped(New Model(If(cop, "M_Y_COP", "M_Y_CITIZEN")), New Vector3(x, y, 0))
            p.pos.Z = RestHeight(p, New Vector3(x, y, Single.PositiveInfinity))
            If cop Then p.PedType = PedType.Cop
            Return p
        End Function

        ''' <summary>A vehicle on the ground, or with z in the air.</summary>
        Public Function AddVehicle(ByVal model As String, ByVal x As Single, ByVal y As Single, Optional ByVal z As Single = Single.NaN) As Vehicle
            Return Place(New Vehicle(New Model(model), New Vector3(x, y, z)))
        End Function

        Public Function AddObject(ByVal model As String, ByVal x As Single, ByVal y As Single, Optional ByVal z As Single = Single.NaN, Optional ByVal velocity As Vector3 = Nothing) As [Object]
            Dim o As [Object] = Place(New [Object](New Model(model), New Vector3(x, y, z)))
            o.vel = velocity
            Return o
        End Function

        Private Function Place(Of T As Entity)(ByVal e As T) As T
            If Single.IsNaN(e.pos.Z) Then e.pos.Z = RestHeight(e, New Vector3(e.pos.X, e.pos.Y, Single.PositiveInfinity))
            Return e
        End Function

        Public Sub MarkDamaged(ByVal o As [Object])
            o.damaged = True
        End Sub

        Public Sub PutInVehicle(ByVal p As Ped, ByVal v As Vehicle)
            p.SeatIn(v)
        End Sub

        Public Sub Delete(ByVal e As Entity)
            e.exists = False
        End Sub

        ''' <summary>Turns the player, and with it the default camera, and sets the camera's pitch.</summary>
        Public Sub Turn(ByVal heading As Single, Optional ByVal pitch As Single = 0)
            Player.Character.Heading = heading
            CameraPitch = pitch
        End Sub

#End Region

#Region "Running the game"

        ''' <summary>Loads the script: its constructor runs with the world in place.</summary>
        Public Function Load(ByVal scriptType As Type) As Script
            If ScriptFolder Is Nothing Then ScriptFolder = IO.Path.GetDirectoryName(scriptType.Assembly.Location)
            script = CType(Activator.CreateInstance(scriptType), Script)
            Return script
        End Function

        ''' <summary>Key down (a KeyDown event for keyboard keys), one frame, key up.</summary>
        Public Sub Press(ByVal key As System.Object)
            Hold(key)
            Frame()
            Release(key)
        End Sub

        ''' <summary>Holds a Keys or GameKey value, for ms of game time if given.</summary>
        Public Sub Hold(ByVal key As System.Object, Optional ByVal ms As Double = Double.PositiveInfinity)
            held(key) = Time + ms
            If TypeOf key Is Keys AndAlso script IsNot Nothing Then script.RaiseKey(True, CType(key, Keys))
        End Sub

        Public Sub Release(ByVal key As System.Object)
            If held.Remove(key) AndAlso TypeOf key Is Keys AndAlso script IsNot Nothing Then script.RaiseKey(False, CType(key, Keys))
        End Sub

        Friend Function IsHeld(ByVal key As System.Object) As Boolean
            Return held.ContainsKey(key)
        End Function

        ''' <summary>Runs frames for ms of game time: each steps the world, ticks the script once its Interval has passed, and draws.</summary>
        Public Sub Run(ByVal ms As Double)
            Dim until As Double = Time + ms - 0.001
            While Time < until
                Frame()
            End While
        End Sub

        Private Sub Frame()
            Dim frameMs As Double = 1000.0 / FPS
            Advance(frameMs)
            For Each k As Keys In keyUps.ToArray()
                If script IsNot Nothing Then script.RaiseKey(False, k)
            Next
            keyUps.Clear()
            If script Is Nothing Then Exit Sub
            sinceTick += frameMs
            If sinceTick >= script.Interval Then
                sinceTick = 0
                script.RaiseTick()
            End If
            Dim e As New GraphicsEventArgs()
            script.RaiseDrawing(e)
            LastFrame = e.Graphics.Drawn
        End Sub

        ''' <summary>Moves the world on by ms, in steps of 10 ms.</summary>
        Friend Sub Advance(ByVal ms As Double)
            stepDebt += ms
            While stepDebt >= 10
                stepDebt -= 10
                StepWorld()
            End While
        End Sub

#End Region

#Region "The world's rules"

        ''' <summary>The highest surface at or below height z: a roof, or else the street.</summary>
        Friend Function Surface(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Single
            Dim h As Single = GroundHeight
            For Each b As Single() In buildings
                If x >= b(0) AndAlso x <= b(2) AndAlso y >= b(1) AndAlso y <= b(3) AndAlso b(4) <= z + 0.05 Then h = Math.Max(h, b(4))
            Next
            Return h
        End Function

        ''' <summary>Where an entity's centre rests: 1 m above the ground for a ped (floating at -0.5 on the sea), half its height for the rest.</summary>
        Friend Function RestHeight(ByVal e As Entity, ByVal at As Vector3) As Single
            Dim ground As Single = Surface(at.X, at.Y, at.Z - e.Lift)
            If TypeOf e Is Ped AndAlso ground < 0 Then Return -0.5F
            Return ground + e.Lift
        End Function

        Private Function InsideWall(ByVal at As Vector3, ByVal e As Entity) As Boolean
            For Each b As Single() In buildings
                If at.X > b(0) AndAlso at.X < b(2) AndAlso at.Y > b(1) AndAlso at.Y < b(3) AndAlso at.Z - e.Lift < b(4) - 0.05 Then Return True
            Next
            Return False
        End Function

        Friend Function Near(Of T As Entity)(ByVal position As Vector3, ByVal radius As Single, ByVal model As String) As T()
            Return Entities.OfType(Of T)().Where(Function(e) e.exists AndAlso e.pos.DistanceTo(position) <= radius AndAlso
                (model Is Nothing OrElse String.Equals(e.Model.Name, model, StringComparison.OrdinalIgnoreCase))).ToArray()
        End Function

        Private Sub StepWorld()
            Time += 10
            For Each k As System.Object In held.Keys.ToArray()
                If held(k) <= Time Then
                    held.Remove(k)
                    If TypeOf k Is Keys Then keyUps.Add(CType(k, Keys))
                End If
            Next
            For Each e As Entity In Entities
                If e.exists AndAlso e.parent Is Nothing AndAlso Not e.frozen Then Move(e)
            Next
            For Each e As Entity In Entities
                Follow(e)
                Dim p As Ped = TryCast(e, Ped)
                If p IsNot Nothing Then p.Animation.Advance(0.01)
                Dim o As [Object] = TryCast(e, [Object])
                ' A thing whose collision is off collides with nothing.
                If o IsNot Nothing AndAlso o.recordsCollisions AndAlso o.collision AndAlso Not o.collided Then
                    o.collided = o.pos.Z <= RestHeight(o, o.pos) + 0.01 OrElse Entities.Any(Function(other) other IsNot o.parent AndAlso Entity.Touching(o, other))
                End If
            Next
        End Sub

        ''' <summary>
        ''' One 10 ms step of an entity that is neither frozen nor attached: gravity while above its rest
        ''' height (helicopters hover), the top speed, friction on the ground, walls of buildings, and the
        ''' player's walk.
        ''' </summary>
        Private Sub Move(ByVal e As Entity)
            Dim rest As Single = RestHeight(e, e.pos)
            If e.pos.Z <= rest + 0.01 AndAlso e.vel.Z <= 0 Then
                e.vel = New Vector3(e.vel.X * 0.95F, e.vel.Y * 0.95F, 0)
                If e Is Player.Character Then Walk(Player.Character)
            ElseIf Not e.Model.isHelicopter Then
                e.vel.Z -= 0.098F
            End If
            If e.vel.Length() > TopSpeed Then e.vel = Vector3.Normalize(e.vel) * TopSpeed
            Dim nextPos As Vector3 = e.pos + e.vel * 0.01F
            If InsideWall(nextPos, e) Then
                nextPos = New Vector3(e.pos.X, e.pos.Y, nextPos.Z)
                e.vel = New Vector3(0, 0, e.vel.Z)
            End If
            ' It lands on the highest surface under the step's higher end, so a fall meets a roof it passes.
            Dim nextRest As Single = RestHeight(e, New Vector3(nextPos.X, nextPos.Y, Math.Max(e.pos.Z, nextPos.Z)))
            ' A thing put more than 2 m under the ground keeps falling. A ped landing faster than
            ' 10 m/s falls over.
            If e.pos.Z > rest - 2 AndAlso nextPos.Z < nextRest Then
                nextPos.Z = nextRest
                If TypeOf e Is Ped AndAlso e.vel.Z < -10 Then CType(e, Ped).ForceRagdoll(1000, True)
                e.vel.Z = 0
            End If
            e.pos = nextPos
        End Sub

        ''' <summary>
        ''' While MoveForward is held and the player may control the character, it walks along its
        ''' heading (2 m/s, 5 with Sprint) or swims (1 m/s, 2 with Sprint, playing the swimming set's
        ''' run or sprint clip).
        ''' </summary>
        Private Sub Walk(ByVal p As Ped)
            Dim swimming As Boolean = p.pos.Z < 0
            Dim sprint As Boolean = IsHeld(GameKey.Sprint)
            If Not IsHeld(GameKey.MoveForward) OrElse Not Player.CanControlCharacter OrElse p.isRagdoll OrElse p.Health <= 0 Then
                If swimming AndAlso p.Animation.clipSet = "swimming" Then p.Animation.clipName = Nothing
                Exit Sub
            End If
            Dim speed As Single = If(swimming, If(sprint, 2, 1), If(sprint, 5, 2))
            Dim along As Single = p.vel.X * p.Direction.X + p.vel.Y * p.Direction.Y
            If along < speed Then p.vel += p.Direction * (speed - along)
            Dim clip As String = If(sprint, "sprint", "run")
            If swimming AndAlso Not p.Animation.IsClip("swimming", clip) Then p.Animation.Play(New AnimationSet("swimming"), clip, 8)
        End Sub

        ''' <summary>An attached entity keeps its offset from its parent (from a bone of a ped).</summary>
        Private Sub Follow(ByVal e As Entity)
            If e.parent Is Nothing Then Exit Sub
            Follow(e.parent)
            Dim p As Ped = TryCast(e.parent, Ped)
            Dim anchor As Vector3 = If(p Is Nothing, e.parent.pos, p.GetBonePosition(e.parentBone))
            e.pos = anchor + e.parent.ToWorld(e.offset)
            e.yaw = e.parent.yaw
        End Sub

#End Region

#Region "Native functions"

        Friend Function CallNative(ByVal name As String, ByVal args() As System.Object) As System.Object
            Record("native " & name & "(" & String.Join(", ", args.Select(AddressOf Describe)) & ")")
            Dim f = Function(i As Integer) Convert.ToSingle(args(i), CultureInfo.InvariantCulture)
            Select Case name.ToUpperInvariant()
                Case "SET_CHAR_ANIM_SPEED", "SET_CHAR_ANIM_CURRENT_TIME"
                    Dim anim As PedAnimation = CType(args(0), Ped).Animation
                    If anim.IsClip(CStr(args(1)), CStr(args(2))) Then
                        If name.ToUpperInvariant().EndsWith("SPEED") Then anim.speed = f(3) Else anim.time = f(3)
                    End If
                Case "ATTACH_OBJECT_TO_OBJECT", "ATTACH_CAR_TO_OBJECT_PHYSICALLY"
                    CType(args(0), Entity).AttachTo(CType(args(1), Entity), 0, New Vector3(f(3), f(4), f(5)))
                Case "DETACH_CAR"
                    CType(args(0), Entity).parent = Nothing
                Case "SET_CHAR_COLLISION", "SET_CAR_COLLISION", "SET_OBJECT_COLLISION"
                    CType(args(0), Entity).collision = CBool(args(1))
                Case "IS_WANTED_LEVEL_GREATER"
                    Return WantedLevel > CInt(args(1))
                Case "ALTER_WANTED_LEVEL_NO_DROP"
                    pendingWanted = Math.Max(WantedLevel, CInt(args(1)))
                Case "APPLY_WANTED_LEVEL_CHANGE_NOW"
                    WantedLevel = Math.Max(WantedLevel, pendingWanted)
                Case "HAS_OBJECT_BEEN_DAMAGED"
                    Return CType(args(0), [Object]).damaged
                Case "SET_OBJECT_RECORDS_COLLISIONS"
                    Dim o As [Object] = CType(args(0), [Object])
                    If CBool(args(1)) AndAlso Not o.recordsCollisions Then o.collided = False
                    o.recordsCollisions = CBool(args(1))
                Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING"
                    ' The record is of the collisions since recording was last turned on; while it is off there is none.
                    Dim o As [Object] = CType(args(0), [Object])
                    Return o.recordsCollisions AndAlso o.collided
                Case "START_PTFX_ON_OBJ"
                    ptfxHandles += 1
                    Return ptfxHandles
                Case "IS_USING_CONTROLLER"
                    Return PadConnected
                Case "IS_BUTTON_PRESSED"
                    Return PadConnected AndAlso PadButtons.Contains(CInt(args(1)))
                Case "GET_POSITION_OF_ANALOGUE_STICKS"
                    For i As Integer = 0 To 3
                        CType(args(i + 1), Native.Pointer).SetValue(PadSticks(i))
                    Next
            End Select
            Return Nothing
        End Function

        Private Shared Function Describe(ByVal arg As System.Object) As String
            If TypeOf arg Is String Then Return """" & CStr(arg) & """"
            If TypeOf arg Is Single OrElse TypeOf arg Is Double Then Return CDbl(arg).ToString("0.###", CultureInfo.InvariantCulture)
            Return Convert.ToString(arg, CultureInfo.InvariantCulture)
        End Function

#End Region

    End Class

End Namespace
