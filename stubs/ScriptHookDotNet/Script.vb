' Stand-in for the game's script hook (namespace GTA): a plain replacement written from its callers,
' since neither the hook nor the game behind it can be had here. This file holds the script base class
' that the host loads, its settings file and the event arguments it hands to the script.
Imports System.Globalization
Imports System.IO

Namespace GTA

    Public Class Script
        Public Property Interval As Integer = 100
        Public ReadOnly Property Settings As SettingsFile

        Public Event Tick As EventHandler
        Public Event KeyDown(ByVal sender As System.Object, ByVal e As KeyEventArgs)
        Public Event KeyUp(ByVal sender As System.Object, ByVal e As KeyEventArgs)
        Public Event PerFrameDrawing(ByVal sender As System.Object, ByVal e As GraphicsEventArgs)

        ''' <summary>The settings are the ini file named after the script, in the host's script folder.</summary>
        Public Sub New()
            Settings = New SettingsFile(Path.Combine(Host.Current.ScriptFolder, [GetType]().Name & ".ini"))
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Host.Current.Player
            End Get
        End Property

        ''' <summary>Lets the game run on for ms milliseconds there and then.</summary>
        Public Shared Sub Wait(ByVal ms As Double)
            Host.Current.Advance(ms)
        End Sub

        Public Shared Function Exists(ByVal thing As System.Object) As Boolean
            Dim e As Entity = TryCast(thing, Entity)
            If e IsNot Nothing Then Return e.exists
            Return thing IsNot Nothing
        End Function

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseKey(ByVal down As Boolean, ByVal key As Windows.Forms.Keys)
            If down Then RaiseEvent KeyDown(Me, New KeyEventArgs(key)) Else RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        Friend Sub RaiseDrawing(ByVal e As GraphicsEventArgs)
            RaiseEvent PerFrameDrawing(Me, e)
        End Sub
    End Class

    ''' <summary>An ini file: [category] sections of name=value lines.</summary>
    Public Class SettingsFile
        Private ReadOnly file As String

        Friend Sub New(ByVal path As String)
            file = path
        End Sub

        Private Function Lines() As List(Of String)
            If Not IO.File.Exists(file) Then Return New List(Of String)
            Return IO.File.ReadAllLines(file).ToList()
        End Function

        ''' <summary>Index of the name's line in the category, or -1; insertAt is where a new one goes (-1: no category).</summary>
        Private Function Find(ByVal all As List(Of String), ByVal name As String, ByVal category As String, ByRef insertAt As Integer) As Integer
            Dim inCategory As Boolean = False
            insertAt = -1
            For i As Integer = 0 To all.Count - 1
                Dim line As String = all(i).Trim()
                If line.StartsWith("[") Then
                    inCategory = String.Equals(line, "[" & category & "]", StringComparison.OrdinalIgnoreCase)
                    If inCategory Then insertAt = i + 1
                ElseIf inCategory AndAlso line.Contains("=") Then
                    If String.Equals(line.Substring(0, line.IndexOf("=")).Trim(), name, StringComparison.OrdinalIgnoreCase) Then Return i
                    insertAt = i + 1
                End If
            Next
            Return -1
        End Function

        Public Function GetValueString(ByVal name As String, ByVal category As String, ByVal defaultValue As String) As String
            Dim all As List(Of String) = Lines()
            Dim i As Integer = Find(all, name, category, Nothing)
            If i < 0 Then Return defaultValue
            Return all(i).Substring(all(i).IndexOf("=") + 1).Trim()
        End Function

        ''' <summary>Sets the value and writes the file at once.</summary>
        Public Sub SetValue(ByVal name As String, ByVal category As String, ByVal value As String)
            Dim all As List(Of String) = Lines()
            Dim insertAt As Integer
            Dim i As Integer = Find(all, name, category, insertAt)
            If i >= 0 Then
                all(i) = name & "=" & value
            ElseIf insertAt < 0 Then
                all.Add("[" & category & "]")
                all.Add(name & "=" & value)
            Else
                all.Insert(insertAt, name & "=" & value)
            End If
            IO.File.WriteAllLines(file, all)
            Host.Current.Record(String.Format(CultureInfo.InvariantCulture, "settings written: [{0}] {1}={2} in {3}", category, name, value, file))
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Property Key As Windows.Forms.Keys
        Public Sub New(ByVal k As Windows.Forms.Keys)
            Key = k
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Property Graphics As New Graphics()
    End Class

    Public Class Texture
    End Class

    ''' <summary>Records what the script draws in one frame, a line each.</summary>
    Public Class Graphics
        Public ReadOnly Property Drawn As New List(Of String)

        Private Sub Add(ByVal format As String, ParamArray args() As System.Object)
            Drawn.Add(String.Format(CultureInfo.InvariantCulture, format, args))
        End Sub

        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal color As Drawing.Color)
            Add("text {1:0},{2:0} {0}", text, x, y)
        End Sub

        Public Sub DrawRectangle(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal color As Drawing.Color)
            Add("rectangle {0:0},{1:0} {2:0}x{3:0}", x, y, width, height)
        End Sub

        Public Sub DrawLine(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal width As Single, ByVal color As Drawing.Color)
            Add("line {0:0},{1:0} to {2:0},{3:0}", x1, y1, x2, y2)
        End Sub

        Public Sub DrawSprite(ByVal tex As Texture, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal rotation As Single, ByVal color As Drawing.Color)
            Add("sprite {0:0},{1:0} {2:0}x{3:0}", x, y, width, height)
        End Sub
    End Class

End Namespace
