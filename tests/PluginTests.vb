Imports System.Drawing
Imports System.IO
Imports mitaVia.evranor
Imports StandIn
Imports Xunit

Public Class PluginTests
    ''' <summary>
    ''' Expected pixel colours, as ARGB integers to match Harness.Pixel. Bar is Color.Green (0, 128,
    ''' 0), which differs from the forest green Active that a selected source key shows.
    ''' </summary>
    Private Shared ReadOnly Active As Integer = Color.FromArgb(34, 139, 34).ToArgb()
    Private Shared ReadOnly Failed As Integer = Color.FromArgb(217, 0, 0).ToArgb()
    Private Shared ReadOnly Blank As Integer = Color.Black.ToArgb()
    Private Shared ReadOnly Bar As Integer = Color.Green.ToArgb()

    Private Shared Function Connected(h As Harness, Optional port As Integer = 0) As Boolean
        Return h.Title("s1") = "Connected to " & vbCrLf & "127.0.0.1:" & If(port = 0, h.ServerPort, port)
    End Function

    ''' <summary>Status key s1 and source key k1 (channel 301, the tone) appear, and k1 is pressed.</summary>
    Private Shared Sub PlayTone(h As Harness)
        h.Send("willAppear", "ctxstatus", "s1")
        h.Send("willAppear", "source", "k1", h.Settings("301", 2))
        h.Send("keyUp", "source", "k1")
        Assert.True(Harness.WaitFor(Function() Connected(h)))
    End Sub

    <Fact>
    Public Sub StartRegistersOnlyWithLaunchArguments()
        ' Main with no launch arguments must leave connection unset, so the plug-in registers only
        ' when started with the host's arguments.
        Program.Main(New String() {})
        Assert.Null(Program.connection)
        ' The harness launches App.exe with single-dash arguments and waits for its registration.
        Using h As New Harness()
            h.Send("willAppear", "ctxstatus", "s1")
            Assert.True(Harness.WaitFor(Function() h.Title("s1") = "Not Connected" AndAlso h.Pixel("s1", 0, 0) = Blank))
        End Using
    End Sub

    <Fact>
    Public Sub SourceKeyLogsInAndPlays()
        Using h As New Harness()
            PlayTone(h)
            Assert.Contains("login accepted: u", h.ServerLog)
            ' The tone is played at full volume, and Opus encoding is lossy, so a peak within 10%
            ' of 8000 is accepted.
            Assert.InRange(h.PlayedPeak(), Harness.Tone * 0.9, Harness.Tone * 1.1)
        End Using
    End Sub

    <Fact>
    Public Sub OnlyTheActiveSourceTileIsGreen()
        Using h As New Harness()
            h.Send("willAppear", "source", "k1", h.Settings("301", 2))
            h.Send("willAppear", "source", "k2", h.Settings("302", 2))
            h.Send("keyUp", "source", "k2")
            Assert.True(Harness.WaitFor(Function() h.Pixel("k2", 20, 20) = Active AndAlso h.Pixel("k1", 20, 20) = Blank))
        End Using
    End Sub

    <Fact>
    Public Sub SameServerSwitchesOnItsSocketAndAnotherServerLogsInThere()
        Dim otherPort = PluginHost.FreePort()
        Dim otherLog As New StringWriter()
        ' A second server with its own port and log, reading its sources from the temporary folder
        ' instead of the harness folder.
        Dim other As New AudioServer(otherPort, "u", "p", Path.GetTempPath(), TextWriter.Synchronized(otherLog))
        Using h As New Harness()
            PlayTone(h)
            h.Send("willAppear", "source", "k2", h.Settings("302", 2))
            h.Send("willAppear", "source", "k3", h.Settings("301", 2, port:=otherPort))
            h.Send("keyUp", "source", "k2")
            ' Changing to another source on the same server sends a JSON rtpsource message on the
            ' open socket.
            Assert.True(Harness.WaitFor(Function() h.ServerLog.Contains("switch: {""rtpsource"":""239.192.1.46""}")))
            ' Splitting on "login accepted" and skipping the first piece leaves one piece per
            ' login, so exactly one login may have happened.
            Assert.Single(h.ServerLog.Split(New String() {"login accepted"}, StringSplitOptions.None).Skip(1))
            h.Send("keyUp", "source", "k3")
            Assert.True(Harness.WaitFor(Function() Connected(h, otherPort)))
            ' A key on a different server logs in and opens a new socket there, and the chosen
            ' source appears in the handshake query.
            Assert.Contains("handshake accepted: /opus?audiotype=2&source=239.192.1.45", otherLog.ToString())
        End Using
        other.Stop()
    End Sub

    <Fact>
    Public Sub LivewireChannelsBecomeMulticastAddressesForTypesOneAndTwo()
        Using h As New Harness()
            For type = 1 To 4
                h.Send("willAppear", "source", "k" & type, h.Settings("23501", type))
                h.Send("keyUp", "source", "k" & type)
                Dim expected = {"source=239.193.91.205", "{""rtpsource"":""239.192.91.205""}", "{""rtpsource"":""23501""}", "{""soundcardsource"":""23501""}"}(type - 1)
                Assert.True(Harness.WaitFor(Function() h.ServerLog.Contains(expected)), expected)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FailuresShowInRedOnStatusKeys()
        Using h As New Harness()
            h.Send("willAppear", "ctxstatus", "s1")
            Dim unreachable = PluginHost.FreePort()
            ' The three cases are a missing serveruser, a wrong password, and a free port with
            ' nothing listening. Each must set its own status title and turn the status key red.
            Dim cases = {({h.Settings("301", 2).Replace("""serveruser"":""u"",", ""), "Error"}),
                         ({h.Settings("301", 2, "wrong"), "Login Failed"}),
                         ({h.Settings("301", 2, port:=unreachable), "Cant Connect to" & vbCrLf & "127.0.0.1:" & unreachable})}
            For Each item In cases
                h.Send("willAppear", "source", "k1", item(0))
                h.Send("keyUp", "source", "k1")
                Assert.True(Harness.WaitFor(Function() h.Title("s1") = item(1) AndAlso h.Pixel("s1", 20, 20) = Failed), item(1))
            Next
            ' The wrong-password case must have reached the server and been refused there.
            Assert.Contains("login refused: u", h.ServerLog)
        End Using
    End Sub

    <Fact>
    Public Sub VolumeKeysChangeThePlayedLevel()
        Using h As New Harness()
            PlayTone(h)
            ' The first step waits for playing to start, before which the keys have nothing to act on.
            Dim steps = {(New String() {}, 1.0), ({"volup"}, 1.2), ({"voldown", "voldown", "voldown"}, 0.6), ({"mute"}, 0.0), ({"mute"}, 0.6),
                         ({"voldown", "voldown", "voldown", "voldown"}, 0.0), ({"volup"}, 0.2)}
            For Each [step] In steps
                For Each key As String In [step].Item1
                    h.Send("keyDown", key, "v1")
                Next
                ' For example, 0.6 allows peaks from 4320 to 5380. The extra 100 leaves room for
                ' encoding noise when the expected level is 0.
                Assert.InRange(h.PlayedPeak(), Harness.Tone * [step].Item2 * 0.9, Harness.Tone * [step].Item2 * 1.1 + 100)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MetersShowBarsUntilAKeyStopsThem()
        Using h As New Harness()
            h.Send("willAppear", "volmeter", "m1")
            h.Send("willAppear", "ctxstatus", "s1")
            h.Send("willAppear", "source", "k1", h.Settings("301", 2))
            ' Key k2 points at a free port where nothing listens.
            h.Send("willAppear", "source", "k2", h.Settings("301", 2, port:=PluginHost.FreePort()))
            ' A source key on a server where nothing listens, then a status key.
            For Each press In {({"keyUp", "source", "k2"}), ({"keyDown", "ctxstatus", "s1"})}
                h.Send("keyUp", "source", "k1")
                ' Bars are sampled at two x positions on row 287 of the meter image.
                Assert.True(Harness.WaitFor(Function() h.Pixel("m1", 110, 287) = Bar AndAlso h.Pixel("m1", 190, 287) = Bar))
                h.Send(press(0), press(1), press(2))
                Assert.True(Harness.WaitFor(Function() h.Pixel("m1", 110, 287) = Blank), press(1))
                Threading.Thread.Sleep(500)
                ' After half a second the meter must still be blank, so the stopped meter does not
                ' start again by itself.
                Assert.Equal(Blank, h.Pixel("m1", 110, 287))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MeterOrStatusKeyDisconnects()
        Using h As New Harness()
            h.Send("willAppear", "ctxstatus", "s1")
            h.Send("willAppear", "volmeter", "m1")
            h.Send("willAppear", "source", "k1", h.Settings("301", 2))
            For Each key In {({"volmeter", "m1"}), ({"ctxstatus", "s1"})}
                h.Send("keyUp", "source", "k1")
                Assert.True(Harness.WaitFor(Function() Connected(h) AndAlso h.Pixel("k1", 20, 20) = Active))
                ' A keyDown on the meter or on the status key must drop the connection, reset the
                ' status title and turn k1 black.
                h.Send("keyDown", key(0), key(1))
                Assert.True(Harness.WaitFor(Function() h.Title("s1") = "Not Connected" AndAlso h.Pixel("k1", 20, 20) = Blank), key(0))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreReplacedAndHiddenKeysGetNoImages()
        Using h As New Harness()
            h.Send("willAppear", "source", "k1", h.Settings("302", 2, "wrong"))
            h.Send("didReceiveSettings", "source", "k1", h.Settings("301", 2))
            h.Send("willAppear", "source", "k2", h.Settings("302", 2))
            h.Send("willAppear", "volmeter", "m1")
            h.Send("willDisappear", "source", "k2")
            h.Send("willDisappear", "volmeter", "m1")
            Threading.Thread.Sleep(300)
            ' Clearing the images after the hides leaves only images sent after the press. The
            ' one-second wait below gives any image for a hidden key time to arrive before the
            ' check.
            h.Host.Images.Clear()
            h.Send("keyUp", "source", "k1")
            Assert.True(Harness.WaitFor(Function() h.Pixel("k1", 20, 20) = Active))
            Threading.Thread.Sleep(1000)
            Assert.Contains("handshake accepted: /opus?audiotype=2&source=239.192.1.45", h.ServerLog)
            Assert.False(h.Host.Images.ContainsKey("k2"))
            Assert.False(h.Host.Images.ContainsKey("m1"))
        End Using
    End Sub
End Class
