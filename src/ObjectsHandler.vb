Imports GTA
Imports GTA.Native

''' <summary>
''' Hides the script's helper vehicles and objects while they are not in use, and makes them usable
''' again.
''' </summary>
Public Class ObjectsHandler

    ''' <summary>Far below the map, where nothing the script searches for lies.</summary>
    Private ReadOnly hidePosition As New Vector3(0.0F, 0.0F, -100.0F)

    Public Sub hideVehicle(ByVal v As Vehicle)
        Native.Function.Call("DETACH_CAR", v)
        v.FreezePosition = True
        Native.Function.Call("SET_CAR_COLLISION", v, False)
        v.Visible = False
        v.Position = hidePosition
    End Sub

    Public Sub hideObject(ByVal o As GTA.Object)
        o.Detach()
        o.FreezePosition = True
        Native.Function.Call("SET_OBJECT_COLLISION", o, False)
        o.Visible = False
        o.Position = hidePosition
    End Sub

    ''' <summary>The vehicle stays frozen: its callers unfreeze it where they need to.</summary>
    Public Sub releaseVehicle(ByVal v As Vehicle, ByVal collision As Boolean, ByVal visible As Boolean)
        Native.Function.Call("SET_CAR_COLLISION", v, collision)
        v.Visible = visible
    End Sub

    ''' <summary>The object is unfrozen, since its callers attach it or throw it.</summary>
    Public Sub releaseObject(ByVal o As GTA.Object, ByVal collision As Boolean, ByVal visible As Boolean)
        o.FreezePosition = False
        Native.Function.Call("SET_OBJECT_COLLISION", o, collision)
        o.Visible = visible
    End Sub

End Class
