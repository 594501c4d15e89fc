Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GTA
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Loads THulk on a fresh stand-in world, as the example host does.</summary>
Friend Module Play

    Friend Hulk As THulk

    ''' <summary>A world with THulk loaded (its ini in a fresh folder) and, unless told not to, turned on.</summary>
    Friend Function Start(Optional ByVal turnOn As Boolean = True, Optional ByVal ini As String = Nothing) As Host
        Dim h As New Host()
        h.ScriptFolder = Path.Combine(Path.GetTempPath(), "thulk-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(h.ScriptFolder)
        If ini IsNot Nothing Then File.WriteAllText(Path.Combine(h.ScriptFolder, "THulk.ini"), ini)
        Hulk = CType(h.Load(GetType(THulk)), THulk)
        If turnOn Then
            h.Press(Keys.H)
            h.Run(2000)
        End If
        Return h
    End Function

    Friend Function Logged(ByVal h As Host, ByVal text As String) As Boolean
        Return h.Events.Any(Function(line) line.Contains(text))
    End Function

    ''' <summary>Where the first event holding the text stands in the log, or -1.</summary>
    Friend Function LogIndex(ByVal h As Host, ByVal text As String, Optional ByVal from As Integer = 0) As Integer
        Return h.Events.FindIndex(from, Function(line) line.Contains(text))
    End Function

    ''' <summary>A private field of the loaded script, for what the game cannot see (its sounds).</summary>
    Friend Function Field(Of T)(ByVal name As String) As T
        Return CType(GetType(THulk).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Hulk), T)
    End Function

    Friend Sub Tap(ByVal h As Host, ByVal key As Object, Optional ByVal ms As Double = 100)
        h.Hold(key, ms)
        h.Run(ms)
    End Sub

End Module
