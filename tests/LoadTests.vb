Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports Xunit

''' <summary>J1 load, J2 change into the Hulk and back.</summary>
Public Class LoadTests

    ''' <summary>
    ''' The folder handed to the script starts empty here, so every pair found in THulk.ini must
    ''' have been written by the script at load, before any key is pressed.
    ''' </summary>
    <Fact>
    Public Sub LoadWritesDefaultSettingsAndStartsAllHandlers()
        Dim h As Host = Play.Start(turnOn:=False)
        Dim ini As String = File.ReadAllText(Path.Combine(h.ScriptFolder, "THulk.ini"))
        For Each setting As String In {"ACTIVATE=H", "THUNDER_CLAP=T", "PUNCH_GROUND=Q", "GRAB=E", "HULK=hulk"}
            Assert.Contains(setting, ini)
        Next
        ' Pressing the default activate key and waiting 500 ms is enough for the model swap and
        ' the walk animation group to show in the event log.
        h.Press(Keys.H)
        h.Run(500)
        Assert.True(Logged(h, "model swap: player is now hulk"))
        Assert.True(Logged(h, "SET_ANIM_GROUP_FOR_CHAR(ped 1, ""move_player"")"))
        ' The HUD rage line reads 10 straight after turning on.
        Assert.Contains(h.LastFrame, Function(line) line.EndsWith("RAGE: 10"))
    End Sub

    <Fact>
    Public Sub StoredSettingsAreKeptAndMissingOnesWritten()
        ' The stored file sets ACTIVATE and HULK but has no GRAB, so the test shows stored values
        ' surviving the load while the missing key is added with its default.
        Dim h As Host = Play.Start(turnOn:=False, ini:="[KEYS]" & vbLf & "ACTIVATE=J" & vbLf & "[MODEL]" & vbLf & "HULK=giant")
        Dim ini As String = File.ReadAllText(Path.Combine(h.ScriptFolder, "THulk.ini"))
        Assert.Contains("ACTIVATE=J", ini)
        Assert.Contains("GRAB=E", ini)
        ' H no longer activates, since the stored activate key J replaces it, and the model stays
        ' "player".
        h.Press(Keys.H)
        h.Run(500)
        Assert.Equal("player", h.Player.Character.Model.Name)
        h.Press(Keys.J)
        h.Run(500)
        Assert.Equal("giant", h.Player.Character.Model.Name)
    End Sub

    <Fact>
    Public Sub ActivateKeyTurnsTheHulkOnAndOff()
        Dim h As Host = Play.Start()
        Dim p As Ped = h.Player.Character
        Assert.Equal("hulk", p.Model.Name)
        Assert.Equal(5000, p.MaxHealth)
        Assert.Equal(5000, h.Player.MaxHealth)
        ' Of the five proofs, the first stays off and the other four are set while the Hulk is on.
        Assert.Equal("False, True, True, True, True", p.Proofs)
        ' LogIndex gives -1 for text never logged, so the "> 0" check only holds when the fade in
        ' was logged after the first event.
        Assert.True(LogIndex(h, "fade out over 1000 ms") < LogIndex(h, "model swap") AndAlso LogIndex(h, "fade in over 500 ms") > 0)
        Assert.True(Field(Of Double)("timeLastShout") > 0)
        ' Turning off needs a longer wait than turning on: 3000 ms against the 2000 ms that Start
        ' waits.
        h.Press(Keys.H)
        h.Run(3000)
        Assert.Equal("player", p.Model.Name)
        Assert.Equal(100, h.Player.MaxHealth)
        Assert.Equal(200, p.Health)
        Assert.Equal("False, False, False, False, False", p.Proofs)
        Assert.DoesNotContain(h.LastFrame, Function(line) line.Contains("RAGE"))
    End Sub

    <Fact>
    Public Sub ActivateKeyIsIgnoredInAVehicleAndAsTheZeroKey()
        Dim h As Host = Play.Start(turnOn:=False)
        h.PutInVehicle(h.Player.Character, h.AddVehicle("admiral", 0, 5))
        h.Press(Keys.H)
        h.Run(500)
        Assert.False(Logged(h, "model swap"))
        ' A fresh host is needed because the first one already holds a loaded script and a player
        ' inside a car.
        h = Play.Start(turnOn:=False, ini:="[KEYS]" & vbLf & "ACTIVATE=D0")
        h.Press(Keys.D0)
        h.Run(500)
        Assert.False(Logged(h, "model swap"))
    End Sub

End Class
