' Stand-in for the game's script hook (namespace GTA): a plain replacement written from its callers,
' since neither the hook nor the game behind it can be had here. This file holds the calls a script
' makes into the game: Game, World and the native functions. They read and change Host.Current.
Imports System.Windows.Forms

Namespace GTA

    Public Class Game
        Public Shared ReadOnly Property FPS As Integer
            Get
                Return Host.Current.FPS
            End Get
        End Property

        Public Shared ReadOnly Property Resolution As Drawing.Size
            Get
                Return Host.Current.Resolution
            End Get
        End Property

        Public Shared ReadOnly Property DefaultCamera As Camera
            Get
                Return Host.Current.defaultCamera
            End Get
        End Property

        ''' <summary>The script camera while that is active, else the default one.</summary>
        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                Return If(Host.Current.scriptCamera, Host.Current.defaultCamera)
            End Get
        End Property

        Public Shared ReadOnly Property Mouse As New Mouse()

        Public Shared Sub FadeScreenOut(ByVal ms As Integer, Optional ByVal wait As Boolean = False)
            Host.Current.Record("fade out over " & ms & " ms")
        End Sub

        Public Shared Sub FadeScreenIn(ByVal ms As Integer, Optional ByVal wait As Boolean = False)
            Host.Current.Record("fade in over " & ms & " ms")
        End Sub

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return Host.Current.IsHeld(key)
        End Function

        Public Shared Function isGameKeyPressed(ByVal key As GameKey) As Boolean
            Return Host.Current.IsHeld(key)
        End Function
    End Class

    Public Class Mouse
        ''' <summary>The movement the host set, until it sets another.</summary>
        Public ReadOnly Property Movement As Vector2
            Get
                Return Host.Current.MouseMovement
            End Get
        End Property
    End Class

    Public Class World
        Public Shared Function GetPeds(ByVal position As Vector3, ByVal radius As Single) As Ped()
            Return Host.Current.Near(Of Ped)(position, radius, Nothing)
        End Function

        Public Shared Function GetVehicles(ByVal position As Vector3, ByVal radius As Single, Optional ByVal model As Model = Nothing) As Vehicle()
            Return Host.Current.Near(Of Vehicle)(position, radius, model.Name)
        End Function

        Public Shared Function GetAllObjects(Optional ByVal model As Model = Nothing) As [Object]()
            Return Host.Current.Near(Of [Object])(Vector3.Zero, Single.PositiveInfinity, model.Name)
        End Function

        ''' <summary>
        ''' Lowest: the street. Highest: the roof where there is one, else the street. Closest: the
        ''' highest surface below the position.
        ''' </summary>
        Public Shared Function GetGroundPosition(ByVal position As Vector3, ByVal type As GroundType) As Vector3
            Dim h As Single = Host.Current.GroundHeight
            If type <> GroundType.Lowest Then h = Host.Current.Surface(position.X, position.Y, If(type = GroundType.Highest, Single.PositiveInfinity, position.Z))
            Return New Vector3(position.X, position.Y, h)
        End Function

        ''' <summary>Recorded; objects within the radius count as damaged.</summary>
        Public Shared Sub AddExplosion(ByVal position As Vector3, ByVal type As ExplosionType, ByVal radius As Single, Optional ByVal playSound As Boolean = True, Optional ByVal noVisual As Boolean = False, Optional ByVal cameraShake As Single = 1)
            Host.Current.Record(String.Format(Globalization.CultureInfo.InvariantCulture, "explosion {0} at {1} radius {2:0.##}", type, position, radius))
            For Each o As [Object] In GetAllObjects()
                If o.pos.DistanceTo(position) <= radius Then o.damaged = True
            Next
        End Sub

        Public Shared Function CreateVehicle(ByVal model As Model, ByVal position As Vector3) As Vehicle
            Return New Vehicle(model, position)
        End Function

        Public Shared Function CreateObject(ByVal model As Model, ByVal position As Vector3) As [Object]
            Return New [Object](model, position)
        End Function
    End Class

End Namespace

Namespace GTA.Native

    Public Class [Function]
        ''' <summary>Every call is recorded; those the script reads work from the world's state.</summary>
        Public Shared Sub [Call](ByVal name As String, ParamArray args() As System.Object)
            Host.Current.CallNative(name, args)
        End Sub

        Public Shared Function [Call](Of T)(ByVal name As String, ParamArray args() As System.Object) As T
            Dim result As System.Object = Host.Current.CallNative(name, args)
            If result Is Nothing Then Return Nothing
            Return CType(Convert.ChangeType(result, GetType(T)), T)
        End Function
    End Class

    ''' <summary>A value that a native call fills in.</summary>
    Public Class Pointer
        Public ReadOnly Property Type As Type
        Public Property Value As System.Object

        Public Sub New(ByVal t As Type)
            Type = t
        End Sub

        Public Sub SetValue(ByVal v As System.Object)
            Value = Convert.ChangeType(v, Type)
        End Sub

        Public Overrides Function ToString() As String
            Return "pointer"
        End Function
    End Class

End Namespace
