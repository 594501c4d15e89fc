Imports GTA

Partial Public Class THulk : Inherits Script

    Partial Private Class TDisplayMsg
        ''' <summary>
        ''' Stores a message, its display time and an elapsed counter; Display resets these and
        ''' derives a horizontal offset from the trimmed length.
        ''' </summary>
        Dim sMsg As String = ""
        Dim time As Double = 3000
        Dim timeCount As Double = 0
        Dim bDisplay As Boolean = False

        Public Sub Display(ByVal sMessage As String, Optional ByVal display_time As Double = 3000)

            bDisplay = False
            time = display_time
            timeCount = 0
            sMsg = sMessage + "    "
            ' Blank or whitespace-only text leaves display off.
            bDisplay = (sMsg.Trim.Length > 0)
            ' A 20-character message gives x = 840 - 10 * 10 = 740.
            x = 840 - (sMsg.Trim.Length / 2) * 10

        End Sub

    End Class

End Class
