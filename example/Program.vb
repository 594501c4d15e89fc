' The example host. It does the game's part for THulk on the stand-in world of stubs/: it builds a
' world with the player standing at (0, 0) facing +Y, loads THulk, then reads commands, one a line,
' from standard input or from the file named as its argument, and prints what the game saw.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports GTA

Module Program

    ''' <summary>
    ''' Set once in Main before any input is read; Execute and Show both use this host.
    ''' </summary>
    Private host As Host

    Sub Main(ByVal args() As String)
        host = New Host()
        ' Each Recorded event is printed as it arrives, so the game's output lands between the
        ' echoed "> " command lines.
        AddHandler host.Recorded, Sub(recorded) Console.WriteLine(recorded)
        host.Load(GetType(THulk))
        ' With an argument, commands come from that file; without one, from standard input until
        ' it ends.
        Dim input As TextReader = If(args.Length > 0, New StreamReader(args(0)), Console.In)
        Dim line As String = input.ReadLine()
        While line IsNot Nothing
            line = line.Trim()
            ' The line is trimmed first, so an indented "#" line is also skipped as a comment.
            If line <> "" AndAlso Not line.StartsWith("#") Then
                Console.WriteLine("> " & line)
                ' A failing command, such as a missing word, a bad number or an unknown name,
                ' prints its message and the loop goes on to the next line.
                Try
                    ' Empty entries are removed, so several spaces between words count as one
                    ' separator.
                    Execute(line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
                Catch ex As Exception
                    Console.WriteLine("error: " & ex.Message)
                End Try
            End If
            line = input.ReadLine()
        End While
    End Sub

    Private Function Num(ByVal word As String) As Single
        ' Invariant culture makes "1.5" parse the same under any locale; text that is not a number
        ' throws, and Main reports it.
        Return Single.Parse(word, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A GameKey name or number, else a System.Windows.Forms.Keys name.</summary>
    Private Function Key(ByVal word As String) As Object
        ' A number always becomes a GameKey, even one no member has. A GameKey name must match
        ' case exactly. Anything else is parsed as a Keys name ignoring case, so "enter" gives
        ' Keys.Enter, and an unknown name throws.
        Dim number As Integer
        If Integer.TryParse(word, number) Then Return CType(number, GameKey)
        If [Enum].IsDefined(GetType(GameKey), word) Then Return [Enum].Parse(GetType(GameKey), word)
        Return [Enum].Parse(GetType(Keys), word, True)
    End Function

    Private Sub Execute(ByVal w() As String)
        ' Only the command word ignores case; arguments such as "cop" and "on" are compared
        ' exactly.
        Select Case w(0).ToLowerInvariant()
            Case "ped"
                Console.WriteLine(host.AddPed(Num(w(1)), Num(w(2)), w.Length > 3 AndAlso w(3) = "cop"))
            Case "car"
                ' The heading is optional; when the fourth number is missing, NaN is passed.
                Console.WriteLine(host.AddVehicle(w(1), Num(w(2)), Num(w(3)), If(w.Length > 4, Num(w(4)), Single.NaN)))
            Case "object"
                ' A velocity is used only when all three of its numbers are given; "object name 1
                ' 2 3 4 5" has seven words, so the velocity stays zero.
                Dim velocity As Vector3 = If(w.Length > 7, New Vector3(Num(w(5)), Num(w(6)), Num(w(7))), Vector3.Zero)
                Console.WriteLine(host.AddObject(w(1), Num(w(2)), Num(w(3)), If(w.Length > 4, Num(w(4)), Single.NaN), velocity))
            Case "damaged"
                ' The index is 1-based, so "damaged 1" means Entities(0); an entity that is not a
                ' GTA.Object throws on the cast.
                host.MarkDamaged(CType(host.Entities(CInt(w(1)) - 1), GTA.Object))
            Case "ground"
                host.GroundHeight = Num(w(1))
            Case "building"
                host.AddBuilding(Num(w(1)), Num(w(2)), Num(w(3)), Num(w(4)), Num(w(5)))
            Case "wanted"
                host.WantedLevel = CInt(w(1))
            Case "turn"
                host.Turn(Num(w(1)), If(w.Length > 2, Num(w(2)), 0))
            Case "mouse"
                host.MouseMovement = New Vector2(Num(w(1)), Num(w(2)))
            Case "pad"
                ' Two words, "pad on", set the connection. Three words, "pad 5 on", add button 5,
                ' and any word other than "on" removes it.
                If w.Length = 2 Then
                    host.PadConnected = (w(1) = "on")
                ElseIf w(2) = "on" Then
                    host.PadButtons.Add(CInt(w(1)))
                Else
                    host.PadButtons.Remove(CInt(w(1)))
                End If
            Case "stick"
                ' Four numbers are needed; if one is missing, the sticks before it have already
                ' been written when the error is thrown.
                For i As Integer = 0 To 3
                    host.PadSticks(i) = CInt(w(i + 1))
                Next
            Case "press"
                host.Press(Key(w(1)))
            Case "hold"
                ' With no duration the key is held with PositiveInfinity.
                host.Hold(Key(w(1)), If(w.Length > 2, Num(w(2)), Double.PositiveInfinity))
            Case "release"
                host.Release(Key(w(1)))
            Case "run"
                host.Run(Num(w(1)))
            Case "show"
                Show()
            Case Else
                Throw New ArgumentException("unknown command " & w(0))
        End Select
    End Sub

    Private Sub Show()
        Dim p As Ped = host.Player.Character
        Console.WriteLine("player: model {0} at {1} velocity {2} heading {3:0} health {4}/{5} clip {6} ragdoll {7} frozen {8}",
            p.Model, p.Position, p.Velocity, p.Heading, p.Health, p.MaxHealth, p.Animation, p.isRagdoll, p.FreezePosition)
        Console.WriteLine("wanted level {0}", host.WantedLevel)
        Dim hidden As Integer = 0
        For Each e As Entity In host.Entities
            ' The player was already printed on its own line above.
            If e Is p Then Continue For
            If Not e.Visible Then hidden += 1 : Continue For
            Dim state As String = ""
            Dim ped As Ped = TryCast(e, Ped)
            ' Dead takes precedence over ragdoll: a ragdolled ped with health 0 shows only "dead".
            If ped IsNot Nothing Then state = If(ped.Health <= 0, " dead", If(ped.isRagdoll, " ragdoll", "")) & " task " & ped.CurrentTask & " weapon " & ped.Weapons.Current.ToString()
            ' For a vehicle the engine health replaces the ped state instead of adding to it.
            If TypeOf e Is Vehicle Then state = " engine " & CType(e, Vehicle).EngineHealth
            Console.WriteLine("{0} {1} at {2} health {3}{4} attached to {5} mission {6}{7}", e, e.Model, e.Position, e.Health, state,
                If(e.AttachedTo Is Nothing, "nothing", e.AttachedTo.ToString()), e.isRequiredForMission, If(Script.Exists(e), "", " (gone)"))
        Next
        Console.WriteLine("({0} hidden helpers not listed)", hidden)
        ' Only entries from the last frame that begin with "text" are printed.
        For Each drawn As String In host.LastFrame
            If drawn.StartsWith("text") Then Console.WriteLine("drawn " & drawn)
        Next
    End Sub

End Module
