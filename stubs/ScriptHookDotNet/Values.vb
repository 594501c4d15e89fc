' Stand-in for the game's script hook (namespace GTA): a plain replacement written from its callers,
' since neither the hook nor the game behind it can be had here. This file holds its value types.
Imports System.Globalization

Namespace GTA

    ''' <summary>
    ''' Vector3 supplies vector arithmetic and fixed world and entity-relative directions, Helper
    ''' converts between headings, directions and pitch/roll/heading rotations, and Model keeps one
    ''' size per name in a table shared by all Model values. In that table the first
    ''' SetDefaultDimensions call for a name wins, and unknown names measure 1x1x1. ToGround depends
    ''' on World's state through GetGroundPosition, while Around always gives the same point. In
    ''' Bone, SKEL_R_Hand shares the value 3 with RightHand, so the two compare equal.
    ''' </summary>
    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3 = New Vector3(0, 0, 0)
        Public Shared ReadOnly Property WorldUp As Vector3 = New Vector3(0, 0, 1)
        Public Shared ReadOnly Property WorldDown As Vector3 = New Vector3(0, 0, -1)
        Public Shared ReadOnly Property WorldNorth As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property WorldEast As Vector3 = New Vector3(1, 0, 0)
        ' Offsets in an entity's own frame: X to its right, Y to its front, Z up.
        Public Shared ReadOnly Property RelativeRight As Vector3 = New Vector3(1, 0, 0)
        Public Shared ReadOnly Property RelativeLeft As Vector3 = New Vector3(-1, 0, 0)
        Public Shared ReadOnly Property RelativeFront As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property RelativeBack As Vector3 = New Vector3(0, -1, 0)
        Public Shared ReadOnly Property RelativeTop As Vector3 = New Vector3(0, 0, 1)

        Public Function Length() As Single
            Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Function DistanceTo(ByVal v As Vector3) As Single
            Return (v - Me).Length()
        End Function

        Public Function DistanceTo2D(ByVal v As Vector3) As Single
            Return CSng(Math.Sqrt((v.X - X) ^ 2 + (v.Y - Y) ^ 2))
        End Function

        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            Dim l As Single = v.Length()
            If l = 0 Then Return Zero
            Return v / l
        End Function

        ''' <summary>The same point on the surface below it (or the street, where it is under a roof).</summary>
        Public Function ToGround() As Vector3
            Return World.GetGroundPosition(Me, GroundType.Closest)
        End Function

        ''' <summary>A point r away; the world has no randomness, so it is always r to the east.</summary>
        Public Function Around(ByVal r As Single) As Vector3
            Return Me + WorldEast * r
        End Function

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(ByVal a As Vector3, ByVal s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator /(ByVal a As Vector3, ByVal s As Single) As Vector3
            Return New Vector3(a.X / s, a.Y / s, a.Z / s)
        End Operator
        Public Shared Operator =(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector2
        Public X, Y As Single
        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    ''' <summary>Headings are in degrees: 0 faces +Y (north), 90 faces -X.</summary>
    Public Class Helper
        Public Shared Function DirectionToHeading(ByVal dir As Vector3) As Single
            Dim h As Double = Math.Atan2(-dir.X, dir.Y) * 180 / Math.PI
            If h < 0 Then h += 360
            Return CSng(h)
        End Function

        Public Shared Function DegreeToRadian(ByVal degree As Single) As Single
            Return CSng(degree * Math.PI / 180)
        End Function

        ''' <summary>X is the pitch, Y the roll and Z the heading, in degrees.</summary>
        Public Shared Function DirectionToRotation(ByVal dir As Vector3, ByVal roll As Single) As Vector3
            dir = Vector3.Normalize(dir)
            Return New Vector3(CSng(Math.Asin(Math.Max(-1, Math.Min(1, dir.Z))) * 180 / Math.PI), roll, DirectionToHeading(dir))
        End Function

        Friend Shared Function HeadingToDirection(ByVal heading As Single, Optional ByVal pitch As Single = 0) As Vector3
            Dim h As Double = heading * Math.PI / 180, p As Double = pitch * Math.PI / 180
            Return New Vector3(CSng(-Math.Sin(h) * Math.Cos(p)), CSng(Math.Cos(h) * Math.Cos(p)), CSng(Math.Sin(p)))
        End Function
    End Class

    ''' <summary>A model by name. Its size is set when the first entity of it is made.</summary>
    Public Structure Model
        Private Shared ReadOnly sizes As New Dictionary(Of String, Vector3)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly helicopters As String() = {"annihilator", "maverick", "polmav"}
        Public ReadOnly Name As String

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Function GetDimensions() As Vector3
            Dim size As Vector3
            If Name IsNot Nothing AndAlso sizes.TryGetValue(Name, size) Then Return size
            Return New Vector3(1, 1, 1)
        End Function

        Friend Sub SetDefaultDimensions(ByVal size As Vector3)
            If Not sizes.ContainsKey(Name) Then sizes(Name) = size
        End Sub

        Public ReadOnly Property isHelicopter As Boolean
            Get
                Return Array.IndexOf(helicopters, Name.ToLowerInvariant()) >= 0
            End Get
        End Property

        Public Shared Operator =(ByVal a As Model, ByVal b As Model) As Boolean
            Return String.Equals(a.Name, b.Name, StringComparison.OrdinalIgnoreCase)
        End Operator
        Public Shared Operator <>(ByVal a As Model, ByVal b As Model) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Structure

    Public Class AnimationSet
        Public ReadOnly Property Name As String
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Enum Bone
        Head = 1
        LeftHand = 2
        RightHand = 3
        SKEL_R_Hand = 3
        LeftFoot = 4
        RightFoot = 5
        PH_R_Hand = 6
    End Enum

    Public Enum GameKey
        MoveForward = 1
        Sprint = 2
        Jump = 3
        Attack = 5
        Aim = 6
        Crouch = 7
        Run = 8
        VehicleShuffle = 9
    End Enum

    <Flags>
    Public Enum AnimationFlags
        None = 0
        Unknown01 = 1
        StayInEndFrame = 8
        Unknown05 = 16
    End Enum

    Public Enum ExplosionType
        [Default] = 0
        Rocket = 1
    End Enum

    Public Enum GroundType
        Closest = 0
        Highest = 1
        Lowest = 2
    End Enum

    Public Enum PedType
        CivMale = 0
        Cop = 1
    End Enum

    Public Enum Weapon
        Unarmed = 0
        Handgun_DesertEagle = 1
        Heavy_RocketLauncher = 2
    End Enum

End Namespace
