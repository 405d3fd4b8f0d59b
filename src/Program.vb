' Runs as a plugin for the deck app. When a source key is released, it logs into a remote audio
' server over HTTP and opens a WebSocket that carries Opus packets. It decodes those packets to 48
' kHz 16-bit stereo PCM and plays them, while drawing level meters and connection status onto
' keys. Main normalises the launch arguments and hands them to RunPlugin, which builds the meter
' chain and logger, wires the deck events and then blocks until the deck disconnects. Key settings
' arrive through the appear and settings events and are cached per key context; ConnectSource
' reads them and calls pressPlay, which either reuses the live socket or starts ClientBegin on a
' new thread. All state is Shared, so socket handlers, deck handlers and drawing helpers work on
' the same socket, decoder, buffers and dictionaries.
Imports System
Imports streamdeck_client_csharp
Imports Newtonsoft.Json.Linq
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Threading.Thread
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Drawing
Imports NAudio.Wave
Imports FragLabs.Aural.Encoding
Imports System.Threading
Imports System.Diagnostics
Imports Microsoft.Extensions
Imports Microsoft.Extensions.Logging
Imports WebSocketSharp
Imports System.Security.Authentication
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Reflection
Imports System.Resources
Imports NAudio.Wave.SampleProviders
Imports CommandLine
Imports Serilog

Namespace mitaVia.evranor
Public Class Program
    ''' <summary>
    ''' Deck connection created in RunPlugin; every drawing helper sends its titles and images
    ''' through it, so they rely on RunPlugin having assigned it.
    ''' </summary>
    Public Shared connection As StreamDeckConnection
    ''' <summary>
    ''' Cached settings of every visible key, keyed by its context; source keys are matched against
    ''' the current server and source from these entries, and UpdateMeters and updateSourceTileImg
    ''' draw only on contexts present here.
    ''' </summary>
    Public Shared settings As Dictionary(Of String, JObject)
    ''' <summary>
    ''' Contexts of the volume meter keys; UpdateMeters redraws each of them on every meter
    ''' notification.
    ''' </summary>
    Public Shared volumemeters As Dictionary(Of String, JObject)
    ''' <summary>
    ''' Contexts of the connection status keys; UpdateConnectionStatus sets the title and image of
    ''' each one.
    ''' </summary>
    Public Shared ctxstatus As Dictionary(Of String, JObject)
    ''' <summary>
    ''' Plays volumeProvider, which wraps _playBuffer; all three are created together in
    ''' CreatePlayBuffer.
    ''' </summary>
    Public Shared _waveOut As WaveOutEvent
    Public Shared _playBuffer As BufferedWaveProvider
    ''' <summary>
    ''' Created when a socket opens and by StartDecoding, so decoder state from one connection is
    ''' not reused by the next.
    ''' </summary>
    Public Shared _decoder As OpusDecoder
    ''' <summary>
    ''' Server, source, credentials and mode of the current or last connection; pressPlay compares
    ''' its ip to choose between switching source and reconnecting.
    ''' </summary>
    Public Shared clientobject As ClientServerObject
    Public Shared clientThread As Thread
    Public Shared UDP As Thread
    Public Shared rawSrc As BufferedWaveProvider
    ''' <summary>
    ''' Separate copy of the decoded PCM used only for metering, so reading it for levels never
    ''' drains the audio queued for playback.
    ''' </summary>
    Public Shared meterBuffer As BufferedWaveProvider
    ''' <summary>
    ''' WithEvents lets playstateChanged handle the PlayStateChanged event of this object.
    ''' </summary>
    Public Shared WithEvents PlayBackState As New StreamingPlayBackState
    Public Shared rplaysettings As New ServerSettings
    Public Shared connected As Boolean = False
    Private Shared _segmentFrames As Integer
    Private Shared _bytesPerSegment As Integer
    Private Shared _bytesSent As ULong
    Private Shared _bytesReceived As ULong
    Private Shared _startTime As DateTime
    Public Shared sampleChannel As SampleChannel
    Public Shared postVolumeMeter As MeteringSampleProvider
    Public Shared packetcount As Integer = 0
    Public Shared bytecount As Integer = 0
    Public Shared packetcountprev As Integer = 0
    Public Shared bytecountprev As Integer = 0
    Public Shared prevsequence As Integer = -1
    Public Shared sequenceerrors As Integer = 0
    Public Shared rtpsource As String
    ''' <summary>
    ''' Gain stage between _playBuffer and _waveOut; VolumeUp, VolumeDown and Mute change only this
    ''' gain.
    ''' </summary>
    Private Shared volumeProvider As VolumeWaveProvider16
    Public Shared pendingconnection As List(Of PendingConnection)
    ''' <summary>
    ''' Current audio socket; ClientBegin replaces it, disconnectwebsocket only closes it, and
    ''' pressPlay uses IsAlive to tell a live connection from a closed one.
    ''' </summary>
    Public Shared ws As WebSocket

    ''' <summary>
    ''' Level that Mute restores when toggled off; every volume change also updates it.
    ''' </summary>
    Public Shared prevvolume As Single
    Public Shared mutestatus As Boolean = False
    Public Shared loggerFactory As LoggerFactory
    Public Shared lastCallLogExpireTime As Integer = 20
    ''' <summary>
    ''' Assigned in RunPlugin before connection.Run starts delivering the events whose handlers log
    ''' through it.
    ''' </summary>
    Public Shared logger As Serilog.ILogger
    ''' <summary>
    ''' Launch arguments passed by the deck app; every option is required, so a launch that lacks
    ''' any of them stops at the parser and RunPlugin never runs.
    ''' </summary>
    Public Class Options
        <[Option]("port", Required:=True, HelpText:="The websocket port to connect to", SetName:="port")>
        Public Property Port As Integer

        <[Option]("pluginUUID", Required:=True, HelpText:="The UUID of the plugin")>
        Public Property PluginUUID As String

        <[Option]("registerEvent", Required:=True, HelpText:="The event triggered when the plugin is registered?")>
        Public Property RegisterEvent As String

        <[Option]("info", Required:=True, HelpText:="Extra JSON launch data")>
        Public Property Info As String
    End Class

    Public Shared Sub Main(ByVal args As String())

        ' Prefixes each single-dash argument with another dash, so "-port 1234" becomes "--port
        ' 1234" and matches the long option names; arguments already starting with "--" are left
        ' unchanged.
        For i = 0 To args.Length - 1
            If args(i).StartsWith("-") AndAlso Not args(i).StartsWith("--") Then
                args(i) = $"-{args(i)}"
            End If
        Next

        ' Names are matched case-insensitively and unknown arguments are skipped, so extra launch
        ' arguments do not fail the parse.
        Dim cmdParser As New Parser(Sub(parserSettings)
                                        With parserSettings
                                            .EnableDashDash = True
                                            .CaseInsensitiveEnumValues = True
                                            .CaseSensitive = False
                                            .IgnoreUnknownArguments = True
                                            .HelpWriter = Console.Error
                                        End With
                                    End Sub)
        ' On a successful parse RunPlugin runs on this thread, and Main returns only after it
        ' does; parse errors are written to standard error and nothing else runs.
        cmdParser.ParseArguments(Of Options)(args).WithParsed(Sub(opts) RunPlugin(opts)).WithNotParsed(Function(errs) 1)

    End Sub

    ''' <summary>
    ''' Starts or redirects playback of a source, zeroing the meters first. With no socket or a dead
    ''' one, a new ClientServerObject is handed to ClientBegin on its own thread. With a live socket
    ''' to the same server, only a source-change message is sent. With a live socket to another
    ''' server, the socket is closed and dropped, and the recursive call then takes the
    ''' new-connection branch. Queued audio is cleared at the end so the old source stops.
    ''' </summary>
    Public Shared Sub pressPlay(ByVal source As String, ByVal server As String, ByVal user As String, ByVal password As String, ByVal mode As Integer)

        UpdateMeters(volumemeters, connection, New MeterData With {.Right = 0, .Left = 0})

        If Not ws Is Nothing Then
            If Not ws.IsAlive Then
                'start new connection
                clientobject = New ClientServerObject(server, source, user, password, mode)
                clientThread = New Thread(AddressOf ClientBegin)
                clientThread.Start(clientobject)
            Else
                ' Compares only the ip that ClientServerObject derives from the server argument,
                ' so a change of user, password or mode on the same server keeps the existing
                ' connection.
                If Not clientobject.ip = New ClientServerObject(server, source, user, password, mode).ip Then
                    ws.Close()
                    ' Clearing ws is what sends the recursive call down the new-connection branch
                    ' below.
                    ws = Nothing
                    pressPlay(source, server, user, password, mode)
                    Return
                End If
                clientobject.source = source
                ' Mode 4 is sent under the soundcardsource key; every other mode, soundcard type 3
                ' included, is sent as a JSON object whose rtpsource property holds the source
                ' string.
                If Not mode = 4 Then
                    ws.Send(New JObject(New JProperty("rtpsource", source)).ToString)
                Else
                    ws.Send(New JObject(New JProperty("soundcardsource", source)).ToString)
                End If

            End If
        Else
            'start new connection
            clientobject = New ClientServerObject(server, source, user, password, mode)
            clientThread = New Thread(AddressOf ClientBegin)
            clientThread.Start(clientobject)
        End If

        If Not _playBuffer Is Nothing Then
            ' Cleared after the switch so audio buffered from the previous source is not played
            ' afterwards.
            _playBuffer.ClearBuffer()
        End If


    End Sub

    ''' <summary>
    ''' Creates a 48 kHz stereo decoder, the same format as the play buffer, and sets PlayBackState
    ''' to Buffering.
    ''' </summary>
    Public Shared Sub StartDecoding()
        _decoder = OpusDecoder.Create(48000, 2)
        PlayBackState.State = StreamingPlayBackState.PlayState.Buffering
    End Sub


    ''' <summary>
    ''' Builds the playback chain _playBuffer -&gt; volumeProvider -&gt; _waveOut, creating each
    ''' part only when it is missing, so repeated calls from the message handler create nothing
    ''' twice.
    ''' </summary>
    Public Shared Sub CreatePlayBuffer()

        If _playBuffer Is Nothing Then
            _playBuffer = New BufferedWaveProvider(New WaveFormat(48000, 16, 2))
            ' With overflow discarding on, AddSamples drops data that does not fit rather than
            ' throwing when packets arrive faster than playback consumes them.
            _playBuffer.DiscardOnBufferOverflow = True
        End If

        If volumeProvider Is Nothing Then
            volumeProvider = New VolumeWaveProvider16(_playBuffer)
            ' Unity gain, mirrored into prevvolume, so a mute followed by an unmute restores 1.
            volumeProvider.Volume = 1
            prevvolume = 1
        End If

        If _waveOut Is Nothing Then
            _waveOut = New WaveOutEvent()
            _waveOut.Init(volumeProvider)

            ' Playback starts pulling from the buffer at once; until packets arrive, the buffered
            ' provider supplies silence.
            _waveOut.Play()
        End If
    End Sub

    ''' <summary>
    ''' Every case exits without action, so state changes are received but change nothing.
    ''' </summary>
    Private Shared Sub playstateChanged(state As StreamingPlayBackState.PlayState) Handles PlayBackState.PlayStateChanged
        Select Case state
            Case StreamingPlayBackState.PlayState.Buffering
                Exit Select
            Case StreamingPlayBackState.PlayState.Paused
                Exit Select
            Case StreamingPlayBackState.PlayState.Playing
                Exit Select
            Case StreamingPlayBackState.PlayState.Stopped
                Exit Select
        End Select
    End Sub


    ''' <summary>
    ''' Accepts a server certificate only when validation reported no policy errors; ClientBegin
    ''' installs it process-wide for the HTTP login.
    ''' </summary>
    Private Shared Function AcceptValidCertificates(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal policyErrors As SslPolicyErrors) As Boolean
        Return policyErrors = SslPolicyErrors.None
    End Function


    ''' <summary>
    ''' Runs on clientThread. Closes any previous socket and builds the new one. Logs in with a form
    ''' POST, then copies the JSESSIONID from the reply into the socket's cookie before connecting,
    ''' so the socket request carries the login session. A failure before any reply shows a red
    ''' "Cant Connect"; a reply without Set-Cookie shows "Login Failed". The handlers attached
    ''' afterwards decode audio, update status and redraw tiles.
    ''' </summary>
    Public Shared Sub ClientBegin(ByVal client As ClientServerObject)

        If Not ws Is Nothing Then
            ws.Close()
            ws = Nothing
        End If

        Dim loginClient As New CookieAwareWebClient()
        ' Process-wide callback used by WebClient for an HTTPS login; the socket gets its own
        ' callback below.
        ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf AcceptValidCertificates)

        Try
            ws = New WebSocket(client.ssl & client.ip & "/opus?audiotype=" & client.mode & "&source=" & client.source & "&encoderrate=64000")

            ' TLS 1.2 is set only for secure schemes; a plain scheme leaves SslConfiguration
            ' untouched.
            If client.ssl = "wss://" Or client.ssl = "https://" Then
                ws.SslConfiguration.ServerCertificateValidationCallback = Function(sender As Object, certificate As X509Certificate, chain As X509Chain, policyErrors As SslPolicyErrors)
                                                                              Return policyErrors = SslPolicyErrors.None
                                                                          End Function
                ws.SslConfiguration.EnabledSslProtocols = SslProtocols.Tls12
            End If

            ' "index.html" in the POST below resolves against this base of client.http plus the
            ' ip.
            loginClient.BaseAddress = client.http & client.ip
            Dim loginData As NameValueCollection = New NameValueCollection() From {
            {"member_name", client.user},
            {"member_password", client.password}
            }

            ' The form fields member_name and member_password carry the credentials; the reply
            ' body is ignored and only its headers are read below.
            loginClient.UploadValues("index.html", "POST", loginData)
        Catch ex As Exception
            ' Any failure while creating the socket or reaching the login page ends this thread
            ' here and leaves the status keys red.
            logger.Information("Client Begin Fail - " & ex.Message)
            UpdateConnectionStatus(ctxstatus, connection, "Cant Connect to" & vbCrLf & client.ip, True)
            Exit Sub
        End Try

        ' ResponseHeaders belongs to the last request loginClient made, so this is the Set-Cookie
        ' header of the login reply.
        Dim cookies = loginClient.ResponseHeaders("Set-Cookie")
        If cookies Is Nothing Then
            UpdateConnectionStatus(ctxstatus, connection, "Login Failed", True)
            Exit Sub
        End If

        ' Mid is 1-based, so IndexOf("=") + 2 is the first character after "=". The length assumes
        ' the header starts with "JSESSIONID=" (11 characters) and ends the value at the first ";".
        ' For example "JSESSIONID=ABCD; Path=/" gives start 12 and length 4, so the result is "ABCD".
        Dim jSession = New WebSocketSharp.Net.Cookie("JSESSIONID", Mid(cookies, cookies.IndexOf("=") + 2, cookies.Split(";"c)(0).Length - 11))

        ws.SetCookie(jSession)
        ' Handlers are attached before Connect so the open event is not missed.
        AddHandler ws.OnOpen,
        Sub(sender, e)

            ' A fresh decoder for each connection; binary messages that arrive while _decoder is
            ' Nothing are dropped.
            _decoder = OpusDecoder.Create(48000, 2)

            UpdateConnectionStatus(ctxstatus, connection, "Connected to " & vbCrLf & client.ip)
        End Sub

        AddHandler ws.OnMessage,
        Sub(sender, e)

            If e.IsBinary Then

                Dim decodedLength As Integer
                Dim opus As Byte() = e.RawData
                If _decoder Is Nothing Then Return
                ' decodedLength receives the count of PCM bytes written, and only that many are
                ' queued.
                Dim pcm As Byte() = _decoder.Decode(opus, opus.Length, decodedLength)
                _bytesReceived = opus.Length

                If Not _playBuffer Is Nothing Then
                    _playBuffer.AddSamples(pcm, 0, decodedLength)
                Else
                    ' The packet that triggers creation of the play buffer is not queued; playback
                    ' starts with the next one.
                    CreatePlayBuffer()
                End If

                If Not _waveOut Is Nothing Then
                    ' Levels are fed only while the output is actually playing.
                    If _waveOut.PlaybackState = NAudio.Wave.PlaybackState.Playing Then
                        ' meterBuffer feeds only the meter chain; reading postVolumeMeter pulls
                        ' through sampleChannel and raises StreamVolume, which redraws the meter
                        ' keys.
                        meterBuffer.AddSamples(pcm, 0, decodedLength)
                        ' A VB array bound is the upper index, so this buffer holds
                        ' decodedLength + 1 elements.
                        Dim lbuffer(decodedLength) As Single
                        postVolumeMeter.Read(lbuffer, 0, decodedLength)
                        sampleChannel.Read(lbuffer, 0, decodedLength)

                        ' Counts packets that reached the meter chain.
                        packetcount += 1
                    End If

                Else
                    ' Reached when _waveOut is still missing; CreatePlayBuffer fills in only the
                    ' missing parts.
                    CreatePlayBuffer()
                End If

            ElseIf e.IsText Then
                ' The server's text notices of a source or encoder change redraw the source keys,
                ' so the highlighted key follows the new source.
                If e.Data = "Encoder_Updated" Or e.Data = "Source_Updated" Then
                    UpdateSourceTiles(client.source)

                End If

            End If


        End Sub


        ' Close and error both reset the status to "Not Connected" and return every source key to
        ' its plain image.
        AddHandler ws.OnClose,
        Sub(sender, e)

            UpdateConnectionStatus(ctxstatus, connection, "Not Connected")
            ClearSourceTiles()
        End Sub

        AddHandler ws.OnError,
        Sub(sender, e)
            UpdateConnectionStatus(ctxstatus, connection, "Not Connected")
            ClearSourceTiles()
        End Sub

        ws.Connect()
    End Sub

    ''' <summary>
    ''' Redraws every configured source key against the current connection. A key is green only when
    ''' two things match clientobject: its address, stripped of scheme and slashes, equals the ip,
    ''' and its source, converted by sourcetype as ConnectSource does, equals the source. Other
    ''' source keys get the plain image. The loop runs over a snapshot of settings, and any error
    ''' aborts the whole redraw and is logged.
    ''' </summary>
    Public Shared Sub UpdateSourceTiles(src As String)
        Try
            For Each kvp As KeyValuePair(Of String, JObject) In settings.ToArray()
                If kvp.Value.ContainsKey("serveraddress") AndAlso kvp.Value.ContainsKey("serversource") Then
                    Dim key As String = kvp.Key
                    If ((TryCast(kvp.Value.Item("serveraddress"), JValue)).Value.replace("https://", "").replace("http://", "").replace("ws://", "").replace("wss://", "").replace("/", "") = clientobject.ip) Then
                        Dim sourcestring = ""
                        Try
                            ' A missing sourcetype makes TryCast return Nothing, and reading Value
                            ' then throws, which sends the key to the From Source default in the
                            ' catch below.
                            Select Case (TryCast(kvp.Value.Item("sourcetype"), JValue).Value)
                                Case 1 '"to-primary" Livewire Multicast source
                                    sourcestring = Common.livewire_to_multicast((TryCast(kvp.Value.Item("serversource"), JValue)).Value, "To Source")
                                Case 2 ' "from-primary" Livewire Multicast source
                                    sourcestring = Common.livewire_to_multicast((TryCast(kvp.Value.Item("serversource"), JValue)).Value, "From Source")
                                Case 3 ' "from-primary" Soundcard source
                                    sourcestring = (TryCast(kvp.Value.Item("serversource"), JValue)).Value
                                Case 4 ' "to-primary" Soundcard Source (recording/loopback)
                                    sourcestring = (TryCast(kvp.Value.Item("serversource"), JValue)).Value
                            End Select

                        Catch ex As Exception
                            logger.Information("No Source Type Set for this Tile so Defaulting to From Source")
                            sourcestring = Common.livewire_to_multicast((TryCast(kvp.Value.Item("serversource"), JValue)).Value, "From Source")
                        End Try
                        ' Compared with the source string last sent to the server, so only an
                        ' exact match is highlighted.
                        If sourcestring = clientobject.source Then
                            updateSourceTileImg(key, connection, True)
                        Else
                            updateSourceTileImg(key, connection, False)
                        End If
                    Else
                        updateSourceTileImg(key, connection, False)
                    End If
                End If
            Next
        Catch ex As Exception
            logger.Information("UpdateSourceTiles Fail - " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Connects to the deck app, creates the settings dictionaries, the meter chain and the logger,
    ''' and registers the deck handlers before Run starts delivering events. Those handlers fill the
    ''' dictionaries that the drawing helpers read. The method then stays here until the deck
    ''' disconnects, after which it releases the audio output and closes the socket.
    ''' </summary>
    Public Shared Sub RunPlugin(ByVal options As Options)
        'Wait for the app to be up and running before continuing
        Dim appReady As New ManualResetEvent(False)
        ' appReady is set by OnConnected and appClosed by OnDisconnected; the wait at the end
        ' depends on both.
        Dim appClosed As New ManualResetEvent(False)

        connection = New StreamDeckConnection(options.Port, options.PluginUUID, options.RegisterEvent)

        AddHandler connection.OnConnected,
                Sub(sender, args)
                    appReady.Set()
                End Sub
        AddHandler connection.OnDisconnected,
                Sub(sender, args)
                    appClosed.Set()
                End Sub

        AddHandler connection.OnApplicationDidLaunch,
                Sub(sender, args)
                    System.Diagnostics.Debug.WriteLine($"App Launch: {args.Event.Payload.Application}")
                End Sub
        AddHandler connection.OnApplicationDidTerminate,
                Sub(sender, args)
                    System.Diagnostics.Debug.WriteLine($"App Terminate: {args.Event.Payload.Application}")
                End Sub

        settings = New Dictionary(Of String, JObject)()
        volumemeters = New Dictionary(Of String, JObject)()
        ctxstatus = New Dictionary(Of String, JObject)()

        Dim audioFormat As New WaveFormat(48000, 16, 2)
        meterBuffer = New BufferedWaveProvider(audioFormat)
        ' Twenty seconds at 48000 Hz, 2 channels and 2 bytes per sample is 20 × 192000 = 3,840,000
        ' bytes; with discarding on, samples that do not fit are dropped instead of raising an
        ' error.
        meterBuffer.BufferDuration = TimeSpan.FromSeconds(20)
        meterBuffer.DiscardOnBufferOverflow = True

        sampleChannel = New SampleChannel(meterBuffer)

        ' OnPreVolumeMeter is empty, so only the post-volume meter drives the key images.
        AddHandler sampleChannel.PreVolumeMeter, AddressOf OnPreVolumeMeter

        ' Meter chain: meterBuffer -> sampleChannel -> postVolumeMeter, separate from the playback
        ' chain in CreatePlayBuffer.
        postVolumeMeter = New MeteringSampleProvider(sampleChannel)
        AddHandler postVolumeMeter.StreamVolume, AddressOf OnPostVolumeMeter

        loggerFactory = New LoggerFactory()

        ' Debug and above go to a daily rolling file named from the date, keeping up to 31 files.
        logger = New LoggerConfiguration() _
        .MinimumLevel.Debug() _
        .WriteTo.RollingFile("buttonlog-{Date}.txt", retainedFileCountLimit:=31) _
        .CreateLogger()
        ' Routes Microsoft.Extensions logging through the same Serilog logger; False means the
        ' factory does not dispose it.
        loggerFactory.AddSerilog(logger, False)

        ' Volume and mute act on press, and a press on a meter or status key closes the audio
        ' socket; a source key press does nothing here, because connecting happens on release in
        ' OnKeyUp.
        AddHandler connection.OnKeyDown, Sub(sender, args)

                                             Select Case args.Event.Action
                                                 Case "com.gallerel.remoteplay.source"
                                                     If settings.ContainsKey(args.Event.Context) Then

                                                    End If
                                                 Case "com.gallerel.remoteplay.volup"
                                                     VolumeUp()
                                                 Case "com.gallerel.remoteplay.voldown"
                                                     VolumeDown()
                                                 Case "com.gallerel.remoteplay.mute"
                                                     Mute()

                                                 Case "com.gallerel.remoteplay.volmeter"
                                                     disconnectwebsocket()
                                                 Case "com.gallerel.remoteplay.ctxstatus"
                                                     disconnectwebsocket()
                                             End Select
                                         End Sub


        AddHandler connection.OnKeyUp, Sub(sender, args)

                                           Select Case args.Event.Action
                                               Case "com.gallerel.remoteplay.source"
                                                   If settings.ContainsKey(args.Event.Context) Then
                                                       ' Only keys whose settings have been captured can
                                                       ' connect, so a source key released before its
                                                       ' settings arrived is ignored.
                                                       ConnectSource(args.Event.Context)
                                                   End If
                                               Case Else
                                           End Select

                                       End Sub
        ' When a key appears, its settings are cached; source keys are redrawn so a new key shows
        ' whether it is the active source, and status keys are drawn with the current connection
        ' state at once.
        AddHandler connection.OnWillAppear, Sub(sender, args)

                                                Select Case args.Event.Action
                                                    Case "com.gallerel.remoteplay.source"
                                                        Program.CaptureSettings(args.Event.Context, args.Event.Payload.Settings)
                                                        If Not clientobject Is Nothing Then
                                                            UpdateSourceTiles(clientobject.source)
                                                        End If
                                                    Case "com.gallerel.remoteplay.volmeter"
                                                        ' Locking the dictionary itself matches the lock
                                                        ' UpdateMeters takes while iterating, so adding a
                                                        ' meter and redrawing meters do not interleave.
                                                        SyncLock volumemeters
                                                            Program.CaptureSettings(args.Event.Context, args.Event.Payload.Settings)
                                                            volumemeters(args.Event.Context) = args.Event.Payload.Settings
                                                        End SyncLock
                                                    Case "com.gallerel.remoteplay.ctxstatus"
                                                        SyncLock ctxstatus
                                                            Program.CaptureSettings(args.Event.Context, args.Event.Payload.Settings)
                                                            ctxstatus(args.Event.Context) = args.Event.Payload.Settings
                                                            ' ws can be closed without being cleared by
                                                            ' disconnectwebsocket, so IsAlive, not just Nothing,
                                                            ' decides the status text.
                                                            If Not ws Is Nothing Then
                                                                If ws.IsAlive Then
                                                                    UpdateConnectionStatus(ctxstatus, connection, "Connected to " & vbCrLf & clientobject.ip)
                                                                Else
                                                                    UpdateConnectionStatus(ctxstatus, connection, "Not Connected")

                                                                End If

                                                            Else
                                                                UpdateConnectionStatus(ctxstatus, connection, "Not Connected")

                                                            End If
                                                        End SyncLock
                                                End Select

                                            End Sub


        AddHandler connection.OnDidReceiveGlobalSettings, Sub(sender, args)


                                                          End Sub

        AddHandler connection.OnPropertyInspectorDidAppear,
                Sub(sender, args)
                End Sub

        AddHandler connection.OnPropertyInspectorDidDisappear,
                Sub(sender, args)


                End Sub
        ' Settings changed in the property inspector replace the cached copy, so the next release
        ' or redraw uses them.
        AddHandler connection.OnDidReceiveSettings, Sub(sender, args)

                                                        Select Case args.Event.Action
                                                            Case "com.gallerel.remoteplay.source"
                                                                Program.CaptureSettings(args.Event.Context, args.Event.Payload.Settings)
                                                            Case "com.gallerel.remoteplay.volmeter"
                                                                SyncLock volumemeters
                                                                    Program.CaptureSettings(args.Event.Context, args.Event.Payload.Settings)
                                                                    volumemeters(args.Event.Context) = args.Event.Payload.Settings
                                                                End SyncLock
                                                            Case "com.gallerel.remoteplay.ctxstatus"
                                                                SyncLock ctxstatus
                                                                    Program.CaptureSettings(args.Event.Context, args.Event.Payload.Settings)
                                                                    ctxstatus(args.Event.Context) = args.Event.Payload.Settings
                                                                End SyncLock
                                                        End Select

                                                    End Sub

        ' The context leaves settings and, for a status or meter key, its list, so nothing is
        ' drawn on it until it appears again.
        AddHandler connection.OnWillDisappear, Sub(sender, args)
                                                   ' Locks are taken in a fixed nesting here: settings
                                                   ' first, then ctxstatus or volumemeters inside it.
                                                   SyncLock settings
                                                       If settings.ContainsKey(args.Event.Context) Then
                                                           settings.Remove(args.Event.Context)
                                                       End If
                                                       If ctxstatus.ContainsKey(args.Event.Context) Then
                                                           SyncLock ctxstatus
                                                               ctxstatus.Remove(args.Event.Context)
                                                           End SyncLock
                                                       End If
                                                       If volumemeters.ContainsKey(args.Event.Context) Then
                                                           SyncLock volumemeters
                                                               volumemeters.Remove(args.Event.Context)
                                                           End SyncLock
                                                       End If
                                                   End SyncLock
                                               End Sub

        'Run the plugin.
        connection.Run()

        'The following code will ensure the plugin has been verified and we can run on the application

        If appReady.WaitOne(TimeSpan.FromSeconds(10)) Then
            ' If the deck does not connect within 10 seconds, the loop is skipped and cleanup runs
            ' at once; otherwise it polls every second until OnDisconnected sets appClosed.
            While Not appClosed.WaitOne(TimeSpan.FromMilliseconds(1000))

            End While
        End If

        ' Cleanup runs only after the wait ends: the output is disposed, the shared references are
        ' cleared and the socket is closed last.
        If Not _waveOut Is Nothing Then
            _waveOut.Dispose()
            _waveOut = Nothing
        End If

        If Not volumeProvider Is Nothing Then

            volumeProvider = Nothing

        End If

        If Not sampleChannel Is Nothing Then

            sampleChannel = Nothing

        End If

        If Not ws Is Nothing Then
            ws.Close()
            ws = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Closes but keeps ws, so a later pressPlay sees a dead socket and opens a new connection
    ''' instead of sending a source change.
    ''' </summary>
    Public Shared Sub disconnectwebsocket()
        If Not (ws Is Nothing) Then
            ws.Close()
        End If
        ' Zeroed once the socket is closed, so no audio still arriving redraws the old level.
        UpdateMeters(volumemeters, connection, New MeterData With {.Right = 0, .Left = 0})

    End Sub
    ''' <summary>
    ''' Sets txt as the title of every status key. In normal states each key gets the embedded
    ''' action1.bmp image, copied into a new bitmap before sending. With senderror, one 40 by 40
    ''' bitmap is filled with opaque red and that same bitmap is sent to each key. The ctxstatus
    ''' lock keeps keys from being added by the appear handler mid-loop.
    ''' </summary>
    Public Shared Sub UpdateConnectionStatus(ctx As Dictionary(Of String, JObject), connection As StreamDeckConnection, txt As String, Optional senderror As Boolean = False)
        Dim bmp = New Bitmap(40, 40)

        Dim g = Graphics.FromImage(bmp)

        SyncLock ctxstatus
            For Each kvp As KeyValuePair(Of String, JObject) In ctxstatus.ToArray()

                connection.SetTitleAsync(txt, kvp.Key)

                If senderror = False Then
                    Dim s = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("mitaVia.action1.bmp")
                    g.Dispose()
                    bmp.Dispose()
                    bmp = DirectCast(Image.FromStream(s), Bitmap)

                    Dim bmpCopy = New Bitmap(bmp.Width, bmp.Height)
                    Dim g1 = Graphics.FromImage(bmpCopy)
                    g1.DrawImage(bmp, 0, 0)

                    connection.SetImageAsync(bmpCopy, kvp.Key)
                    g1.Dispose()
                    bmpCopy.Dispose()
                    bmp.Dispose()
                    s.Dispose()
                Else

                    Using red As New SolidBrush(Color.FromArgb(255, 217, 0, 0))
                        g.FillRectangle(red, 0, 0, 40, 40)
                    End Using
                    connection.SetImageAsync(bmp, kvp.Key)

                End If

            Next
        End SyncLock
        g.Dispose()
        bmp.Dispose()

    End Sub
    ''' <summary>
    ''' Draws a two-bar meter on every meter key that still has settings, starting from the embedded
    ''' image each time. Levels are percentages from 0 to 100 and are scaled to a 288-pixel height:
    ''' 60 percent gives 60 × 288 / 100 = 172.8, which CInt rounds to 173 pixels.
    ''' </summary>
    Public Shared Sub UpdateMeters(meters As Dictionary(Of String, JObject), connection As StreamDeckConnection, meterdata As MeterData)
        Dim bmp = New Bitmap(40, 40)

        Dim g = Graphics.FromImage(bmp)


        ' The lock is always on volumemeters, whichever dictionary is passed; every call in this
        ' class passes volumemeters.
        SyncLock volumemeters
            For Each kvp As KeyValuePair(Of String, JObject) In meters.ToArray()
                Dim cfg As JObject
                settings.TryGetValue(kvp.Key, cfg)

                If Not cfg Is Nothing Then
                    Dim s = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("mitaVia.action1.bmp")
                    g.Dispose()
                    bmp.Dispose()
                    bmp = DirectCast(Image.FromStream(s), Bitmap)

                    Dim bmpCopy = New Bitmap(bmp.Width, bmp.Height)
                    Dim g1 = Graphics.FromImage(bmpCopy)
                    g1.DrawImage(bmp, 0, 0)

                    Dim leftBarHeight As Integer = CInt(meterdata.Left * 288 / 100)
                    Dim rightBarHeight As Integer = CInt(meterdata.Right * 288 / 100)

                    ' After the flip, y 0 is the bottom edge of a 288-pixel-high image, so each
                    ' bar grows upward; the left bar spans x 75 to 145 and the right bar x 155 to
                    ' 225.
                    g1.TranslateTransform(0, 288) ' set offset x = 0, y = the image height
                    g1.ScaleTransform(1, -1) ' inverse the Y but not X
                    g1.FillRectangle(Brushes.Green, 75, 0, 70, leftBarHeight)
                    g1.FillRectangle(Brushes.Green, 155, 0, 70, rightBarHeight)

                    connection.SetImageAsync(bmpCopy, kvp.Key)
                    g1.Dispose()
                    bmpCopy.Dispose()
                    bmp.Dispose()
                    s.Dispose()
                End If

            Next

        End SyncLock
        g.Dispose()
        bmp.Dispose()

    End Sub

    ''' <summary>
    ''' Subscribed to PreVolumeMeter in RunPlugin; its body does nothing.
    ''' </summary>
    Private Shared Sub OnPreVolumeMeter(ByVal sender As Object, ByVal e As NAudio.Wave.SampleProviders.StreamVolumeEventArgs)

    End Sub

    ''' <summary>
    ''' Each press adds 0.2, for example 1 becomes 1.2, and the new level becomes the one Mute
    ''' restores; nothing happens before the play chain exists.
    ''' </summary>
    Public Shared Sub VolumeUp()
        If Not volumeProvider Is Nothing Then
            volumeProvider.Volume += 0.2
            prevvolume = volumeProvider.Volume
        End If
    End Sub

    ''' <summary>
    ''' Each press lowers the gain by 0.2 and clamps it at 0, so from 0.3 two presses give 0.1 and
    ''' then 0.
    ''' </summary>
    Public Shared Sub VolumeDown()
        If Not volumeProvider Is Nothing Then
            volumeProvider.Volume -= 0.2
            If volumeProvider.Volume < 0 Then
                volumeProvider.Volume = 0
            End If
            prevvolume = volumeProvider.Volume

        End If
    End Sub

    ''' <summary>
    ''' Toggles between silence and prevvolume. Volume changes while muted also set prevvolume:
    ''' muted from 1, a VolumeUp gives 0.2, and unmuting then restores 0.2. Without a play chain,
    ''' only the flag flips.
    ''' </summary>
    Public Shared Sub Mute()
        If mutestatus Then
            If Not volumeProvider Is Nothing Then
                volumeProvider.Volume = prevvolume
            End If
            mutestatus = False
        Else
            If Not volumeProvider Is Nothing Then
                prevvolume = volumeProvider.Volume
                volumeProvider.Volume = 0
            End If
            mutestatus = True
        End If
    End Sub

    ''' <summary>
    ''' Reads a source key's cached settings. Types 1 and 2 are converted with
    ''' Common.livewire_to_multicast, and types 3 and 4 are used as entered. The result goes to
    ''' pressPlay with the server, the credentials and the type as mode. A missing field makes
    ''' TryCast return Nothing and its Value throw, which is logged and shown as a red "Error" on
    ''' the status keys.
    ''' </summary>
    Public Shared Sub ConnectSource(context As String)

        Try
            Dim cfg As JObject
            settings.TryGetValue(context, cfg)

            If Not cfg Is Nothing Then

                Dim serveraddress = (TryCast(cfg.Item("serveraddress"), JValue)).Value
                Dim serverstring = (TryCast(cfg.Item("serversource"), JValue)).Value
                Dim serveruser = (TryCast(cfg.Item("serveruser"), JValue)).Value
                Dim serverpassword = (TryCast(cfg.Item("serverpassword"), JValue)).Value
                Dim sourcetype = (TryCast(cfg.Item("sourcetype"), JValue)).Value


                Select Case sourcetype
                    Case 1 '"to-primary" Livewire Multicast source
                        serverstring = Common.livewire_to_multicast(serverstring, "To Source")
                    Case 2 ' "from-primary" Livewire Multicast source
                        serverstring = Common.livewire_to_multicast(serverstring, "From Source")
                    Case 3 ' "from-primary" Soundcard source
                        serverstring = serverstring
                    Case 4 ' "to-primary" Soundcard Source (recording/loopback)
                        serverstring = serverstring
                End Select

                pressPlay(serverstring, serveraddress, serveruser, serverpassword, sourcetype)

                ' The log line records user and source but not the password.
                logger.Information("Press Play Source - " & serverstring & " Address - " & serveraddress & " - user - " & serveruser & " - sourcetype -" & sourcetype)

            End If
        Catch ex As Exception
            logger.Information("Connect Source Fail - " & ex.Message)
            UpdateConnectionStatus(ctxstatus, connection, "Error", True)

        End Try

    End Sub

    ''' <summary>
    ''' MaxSampleValues holds one peak per channel for the block just read, index 0 left and index 1
    ''' right.
    ''' </summary>
    Public Shared Sub OnPostVolumeMeter(sender As Object, e As StreamVolumeEventArgs)
        ' we know it is stereo
        UpdateMeters(volumemeters, connection, ToMeterData(e.MaxSampleValues(0), e.MaxSampleValues(1)))

    End Sub

    ''' <summary>
    ''' Converts peak amplitudes to percentages on a -50 to 0 dB scale: 0.1 gives 20 × log10(0.1) =
    ''' -20 dB, and (-20 + 50) / 50 = 0.6, so 60. Silence gives log10(0) = negative infinity,
    ''' clamped to -50 and so 0; peaks at or above 1 clamp to 0 dB and give 100.
    ''' </summary>
    Private Shared Function ToMeterData(amplitudeL As Double, amplitudeR As Double) As MeterData

        Dim dMinLevel As Double = -50      ' dB
        Dim dMaxLevel As Double = 0
        Dim dbValueL = 20.0 * Math.Log10(amplitudeL)
        Dim dbValueR = 20.0 * Math.Log10(amplitudeR)

        If dbValueL < dMinLevel Then
            dbValueL = dMinLevel
        End If
        If dbValueL > dMaxLevel Then
            dbValueL = dMaxLevel
        End If

        If dbValueR < dMinLevel Then
            dbValueR = dMinLevel
        End If
        If dbValueR > dMaxLevel Then
            dbValueR = dMaxLevel
        End If

        'percent
        Dim percentL = (dbValueL - dMinLevel) / (dMaxLevel - dMinLevel)
        Dim percentR = (dbValueR - dMinLevel) / (dMaxLevel - dMinLevel)


        Return New MeterData With {.Left = 100 * percentL, .Right = 100 * percentR}

    End Function

    ''' <summary>
    ''' Stores the payload for the context, replacing any earlier one; a Nothing payload becomes an
    ''' empty JObject, so the ContainsKey calls in UpdateSourceTiles and ClearSourceTiles never hit
    ''' Nothing.
    ''' </summary>
    Public Shared Sub CaptureSettings(context As String, payload As JObject)
        SyncLock settings

            settings(context) = payload
            If settings(context) Is Nothing Then
                settings(context) = New JObject

            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Draws one source key: an active key gets a solid opaque green 40 by 40 image, an inactive
    ''' one the embedded image. Contexts without cached settings are skipped, which covers keys that
    ''' have disappeared.
    ''' </summary>
    Public Shared Sub updateSourceTileImg(context As String, connection As StreamDeckConnection, active As Boolean)


        Dim bmp = New Bitmap(40, 40)

        Dim g = Graphics.FromImage(bmp)


        SyncLock settings
            Dim cfg As JObject
            settings.TryGetValue(context, cfg)

            If Not cfg Is Nothing Then
                If active = True Then

                    Using green As New SolidBrush(Color.FromArgb(255, 34, 139, 34))
                        g.FillRectangle(green, 0, 0, 40, 40)
                    End Using
                    connection.SetImageAsync(bmp, context)
                Else
                    Dim s = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("mitaVia.action1.bmp")
                    g.Dispose()
                    bmp.Dispose()
                    bmp = DirectCast(Image.FromStream(s), Bitmap)

                    Dim bmpCopy = New Bitmap(bmp.Width, bmp.Height)
                    Dim g1 = Graphics.FromImage(bmpCopy)
                    g1.DrawImage(bmp, 0, 0)

                    connection.SetImageAsync(bmpCopy, context)
                    g1.Dispose()
                    bmpCopy.Dispose()
                    bmp.Dispose()
                    s.Dispose()

                End If
            End If

        End SyncLock
        g.Dispose()
        bmp.Dispose()

    End Sub

    ''' <summary>
    ''' Returns every configured source key, one with both serveraddress and serversource, to the
    ''' embedded image; called when the socket closes or fails, so no key stays highlighted.
    ''' </summary>
    Public Shared Sub ClearSourceTiles()

        Dim bmp = New Bitmap(40, 40)
        Dim g = Graphics.FromImage(bmp)

        For Each kvp As KeyValuePair(Of String, JObject) In settings.ToArray()
            If kvp.Value.ContainsKey("serveraddress") AndAlso kvp.Value.ContainsKey("serversource") Then
                Dim s = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("mitaVia.action1.bmp")
                g.Dispose()
                bmp.Dispose()
                bmp = DirectCast(Image.FromStream(s), Bitmap)

                Dim bmpCopy = New Bitmap(bmp.Width, bmp.Height)
                Dim g1 = Graphics.FromImage(bmpCopy)
                g1.DrawImage(bmp, 0, 0)

                connection.SetImageAsync(bmpCopy, kvp.Key)
                g1.Dispose()
                bmpCopy.Dispose()
                bmp.Dispose()
                s.Dispose()

            End If
        Next
        g.Dispose()
        bmp.Dispose()

    End Sub



End Class


End Namespace
