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


#End Region

#Region "HUD"



#End Region


#Region "Enemy Detection"


#End Region
#Region "Weapons"





#End Region
#Region "Ui Stuff"

#End Region

#Region "Car"


#End Region

#Region "Enemy"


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

#End Region

#Region "Tick"

#End Region

#Region "Classes"
    Partial Private Class TDisplayMsg


        Private x As Short
        Public Sub Tick(ByVal e As GraphicsEventArgs)
            ' sMsg must be set before Tick, since its Length is read.
            If (bDisplay = True) AndAlso (sMsg.Length > 0) AndAlso (timeCount < time) Then
                ' Each tick adds 20, so the message draws for time/20 ticks, e.g. 3000 gives 150.
                timeCount += 20
                Call drawTextWithEffect(e, sMsg, x * height_Coef, 950)

            End If
        End Sub

    End Class
    ''' <summary>
    ''' Fires minigun shots from alternating sides of the given helicopter, only when the target
    ''' lies near the point ahead of its nose.
    ''' </summary>
    Private Class TShootingHeli
        Public heli As Vehicle = Nothing
        ''' <summary>
        ''' Flipped before each shot, so the first shot comes from +2 (right), then -2, +2 and so
        ''' on.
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
                    ' Tolerance scale by range: over 100 gives 200, over 50 gives 70, over 20
                    ' gives 50; up to 20 it stays the distance itself.
                    dist_offset = 200
                ElseIf dist > 50 Then
                    dist_offset = 70
                ElseIf dist > 20 Then
                    dist_offset = 50
                End If

                ' Fires only when the target is within 20% of dist_offset of that point, e.g. dist
                ' 120 gives a 40-unit radius.
                If pos.DistanceTo(vel_offset) < dist_offset * 0.2 Then
                    Dim wep_pos As GTA.Vector3 = heli.GetOffsetPosition(GTA.Vector3.RelativeRight * shootSide + GTA.Vector3.RelativeFront * 2 + GTA.Vector3.RelativeTop * 0.2)
                    Dim wep_dir As GTA.Vector3 = GTA.Vector3.Normalize(pos - wep_pos)
                    ' Scatters the aim with a random point within 0.2 of the target, pulled 5
                    ' units along the first aim direction.
                    wep_dir = GTA.Vector3.Normalize(pos.Around(0.2) + wep_dir * 5 - wep_pos)

                    Dim rot As GTA.Vector3 = GTA.Helper.DirectionToRotation(wep_dir, 0)

                    ' The end point sits at the heli-to-target distance along the scattered
                    ' direction, not exactly on the target.
                    Dim pos2 As GTA.Vector3 = wep_pos + wep_dir * dist
                    GTA.Native.Function.Call("TRIGGER_PTFX", "wpn_bullet_trace", wep_pos.X, wep_pos.Y, wep_pos.Z, -90.0 + rot.X, 0, rot.Z, 3.0)
                    GTA.Native.Function.Call("TRIGGER_PTFX", "muz_minigun", wep_pos.X, wep_pos.Y, wep_pos.Z, rot.X, 0, rot.Z, 1.0)
                    ' Moved after the effects are placed, so the bullet starts 2 units ahead of
                    ' the flash.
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
    Public leftSitck_x, leftSitck_y, rightStick_x, rightStick_y As GTA.Native.Pointer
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
        leftSitck_x = New GTA.Native.Pointer(GetType(Integer))
        leftSitck_y = New GTA.Native.Pointer(GetType(Integer))
        rightStick_x = New GTA.Native.Pointer(GetType(Integer))
        rightStick_y = New GTA.Native.Pointer(GetType(Integer))
        ' Sticks read 0 until the first update with a controller.
        leftSitck_x.SetValue(0)
        leftSitck_y.SetValue(0)
        rightStick_x.SetValue(0)
        rightStick_y.SetValue(0)
        PacketNumber = 1
    End Sub
    Public Function usingController() As Boolean
        Return GTA.Native.Function.Call(Of Boolean)("IS_USING_CONTROLLER")
    End Function

    Public Sub UpdateAnalogueSticksData(Optional ByVal control_number As Short = 0)
        If usingController() Then
            If PacketNumber > 0 Then
                GTA.Native.Function.Call("GET_POSITION_OF_ANALOGUE_STICKS", control_number, leftSitck_x, leftSitck_y, rightStick_x, rightStick_y)
            End If
        End If
    End Sub
    Public Function isButtonDown(ByVal button As Short, Optional ByVal control_number As Short = 0) As Boolean
        If usingController() Then
            PacketNumber += 1
            ' After wrapping to 0, stick updates are skipped until the next isButtonDown call.
            If PacketNumber > 9999 Then PacketNumber = 0
            Return GTA.Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", control_number, button)
        Else
            Return False
        End If
    End Function
End Class
#End Region
