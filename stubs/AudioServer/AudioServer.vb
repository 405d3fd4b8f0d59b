' Stand-in for the remote audio server that source keys log in to, which is not to be had here.
' POST /index.html with member_name and member_password logs in: the right pair gets a new
' JSESSIONID cookie, with the usual attributes after it. The WebSocket
' /opus?audiotype=A&source=S&encoderrate=R, opened with that cookie, streams FOLDER/S.wav (48 kHz,
' 16-bit stereo, looping; silence where there is none) as Opus frames of 20 ms at real-time pace;
' {"rtpsource": "X"} or {"soundcardsource": "X"} switches the stream to X. Each answer about the
' source is the text "Source_Updated".
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Web
Imports Concentus.Enums
Imports Concentus.Structs
Imports NAudio.Wave
Imports Newtonsoft.Json.Linq
Imports WebSocketSharp
Imports WebSocketSharp.Server

Namespace StandIn
    Public Class AudioServer
        ' 20 ms at 48 kHz.
        Friend Const FrameSize As Integer = 960
        Friend ReadOnly Log As TextWriter
        Private ReadOnly folder As String
        Private ReadOnly sessionIds As New ConcurrentDictionary(Of String, Boolean)
        Private ReadOnly http As HttpServer

        Public Sub New(port As Integer, user As String, password As String, folder As String, log As TextWriter)
            Me.folder = folder
            Me.Log = log
            http = New HttpServer(IPAddress.Loopback, port)
            AddHandler http.OnPost, Sub(sender, e) Login(e, user, password)
            http.AddWebSocketService("/opus", Function() New OpusStream(Me))
            http.Start()
        End Sub

        Private Sub Login(e As HttpRequestEventArgs, user As String, password As String)
            If e.Request.Url.AbsolutePath <> "/index.html" Then
                e.Response.StatusCode = 404
                e.Response.Close()
                Return
            End If
            Dim form = HttpUtility.ParseQueryString(New StreamReader(e.Request.InputStream).ReadToEnd())
            Dim page As String
            If form("member_name") = user AndAlso form("member_password") = password Then
                Dim id = Guid.NewGuid().ToString("N").ToUpperInvariant()
                sessionIds(id) = True
                e.Response.Headers.Add("Set-Cookie", "JSESSIONID=" & id & "; Path=/; HttpOnly")
                page = "Logged in"
                Log.WriteLine($"login accepted: {form("member_name")}")
            Else
                page = "Login failed"
                Log.WriteLine($"login refused: {form("member_name")}")
            End If
            e.Response.ContentType = "text/html"
            Dim body = Text.Encoding.UTF8.GetBytes($"<html><body>{page}</body></html>")
            e.Response.ContentLength64 = body.Length
            e.Response.OutputStream.Write(body, 0, body.Length)
            e.Response.Close()
        End Sub

        Friend Function IsSession(id As String) As Boolean
            Return id IsNot Nothing AndAlso sessionIds.ContainsKey(id)
        End Function

        ''' <summary>The source's 16-bit stereo samples, or one frame of silence.</summary>
        Friend Function Load(source As String) As Short()
            Dim file = Path.Combine(folder, source & ".wav")
            If Not IO.File.Exists(file) Then Return New Short(FrameSize * 2 - 1) {}
            Using reader As New WaveFileReader(file)
                Dim bytes(CInt(reader.Length) - 1) As Byte
                reader.Read(bytes, 0, bytes.Length)
                Dim samples(bytes.Length \ 2 - 1) As Short
                Buffer.BlockCopy(bytes, 0, samples, 0, samples.Length * 2)
                Return samples
            End Using
        End Function

        Public Sub [Stop]()
            http.Stop()
        End Sub
    End Class

    Public Class OpusStream
        Inherits WebSocketBehavior
        Private ReadOnly server As AudioServer
        Private samples As Short()

        Public Sub New(server As AudioServer)
            Me.server = server
            CookiesValidator = Function(request, response)
                                   Dim accepted = server.IsSession(request("JSESSIONID")?.Value)
                                   server.Log.WriteLine($"handshake {If(accepted, "accepted", "refused")}: {Context.RequestUri.PathAndQuery}")
                                   Return accepted
                               End Function
        End Sub

        Protected Overrides Sub OnOpen()
            Switch(Context.QueryString("source"))
            Dim streamer As New Thread(AddressOf Stream) With {.IsBackground = True}
            streamer.Start(CInt(Context.QueryString("encoderrate")))
        End Sub

        Protected Overrides Sub OnMessage(e As MessageEventArgs)
            If Not e.IsText Then Return
            Dim message = JObject.Parse(e.Data)
            Dim source = If(message("rtpsource"), message("soundcardsource"))
            If source Is Nothing Then Return
            server.Log.WriteLine($"switch: {message.ToString(Newtonsoft.Json.Formatting.None)}")
            Switch(CStr(source))
        End Sub

        Private Sub Switch(source As String)
            samples = server.Load(source)
            Send("Source_Updated")
        End Sub

        Private Sub Stream(bitrate As Object)
            Dim encoder As New OpusEncoder(48000, 2, OpusApplication.OPUS_APPLICATION_AUDIO) With {.Bitrate = CInt(bitrate)}
            Dim frame(AudioServer.FrameSize * 2 - 1) As Short
            Dim packet(3999) As Byte
            Dim position = 0
            Dim clock = Stopwatch.StartNew()
            Dim sent As Long = 0
            While State = WebSocketState.Open
                Dim current = samples
                For i = 0 To frame.Length - 1
                    frame(i) = current((position + i) Mod current.Length)
                Next
                position = (position + frame.Length) Mod current.Length
                Dim length = encoder.Encode(frame, 0, AudioServer.FrameSize, packet, 0, packet.Length)
                Dim data(length - 1) As Byte
                Array.Copy(packet, data, length)
                Try
                    Send(data)
                Catch ex As InvalidOperationException
                    Exit While ' closed since the state was read
                End Try
                sent += 20
                If sent > clock.ElapsedMilliseconds Then Thread.Sleep(CInt(sent - clock.ElapsedMilliseconds))
            End While
        End Sub
    End Class

    Public Module AudioServerProgram
        ''' <summary>AudioServer PORT USER PASSWORD FOLDER</summary>
        Public Sub Main(args As String())
            Dim server As New AudioServer(CInt(args(0)), args(1), args(2), Path.GetFullPath(args(3)), Console.Out)
            Console.WriteLine($"Listening on http://127.0.0.1:{args(0)}, sources in {Path.GetFullPath(args(3))}")
            Thread.Sleep(Timeout.Infinite)
        End Sub
    End Module
End Namespace
