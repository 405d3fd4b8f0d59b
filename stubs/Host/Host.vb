' Stand-in for the Stream Deck application, which is not to be had here: it does the host's part
' of the protocol and no more. It serves a WebSocket on a free 127.0.0.1 port, launches the plug-in
' as the host does and waits for its registration, then sends each typed command as the host's
' event. It prints each setTitle and setImage the plug-in sends and saves the latest image of each
' key as CONTEXT.png.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports WebSocketSharp
Imports WebSocketSharp.Server

Namespace StandIn
    Public Class PluginHost
        Public ReadOnly Titles As New ConcurrentDictionary(Of String, String)
        Public ReadOnly Images As New ConcurrentDictionary(Of String, Byte())
        Public ReadOnly Registered As New ManualResetEvent(False)
        Public ReadOnly Port As Integer
        Private ReadOnly folder As String
        Private ReadOnly server As WebSocketServer
        Private plugin As Process

        Public Sub New(folder As String)
            Me.folder = folder
            Directory.CreateDirectory(folder)
            Port = FreePort()
            server = New WebSocketServer(IPAddress.Loopback, Port)
            server.AddWebSocketService("/", Function() New PluginSession(Me))
            server.Start()
        End Sub

        Public Shared Function FreePort() As Integer
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End Function

        ''' <summary>Starts App.exe with the host's launch arguments, through mono under Mono.</summary>
        Public Function Launch(app As String) As Boolean
            Dim arguments = $"-port {Port} -pluginUUID {Guid.NewGuid():N} -registerEvent registerPlugin -info {{}}"
            If Type.GetType("Mono.Runtime") Is Nothing Then
                plugin = Process.Start(app, arguments)
            Else
                plugin = Process.Start("mono", $"""{app}"" {arguments}")
            End If
            Return Registered.WaitOne(TimeSpan.FromSeconds(20))
        End Function

        ''' <summary>EVENT ACTION CONTEXT [SETTINGS-JSON], sent as the host's JSON event.</summary>
        Public Sub Send(command As String)
            Dim parts = command.Split(New Char() {" "c}, 4, StringSplitOptions.RemoveEmptyEntries)
            Dim settings = If(parts.Length > 3, JObject.Parse(parts(3)), New JObject())
            Dim message As New JObject(New JProperty("event", parts(0)), New JProperty("action", parts(1)),
                                       New JProperty("context", parts(2)), New JProperty("device", "stand-in"),
                                       New JProperty("payload", New JObject(New JProperty("settings", settings))))
            server.WebSocketServices("/").Sessions.Broadcast(message.ToString())
        End Sub

        ''' <summary>Closes the socket, so the plug-in cleans up and exits, and waits for it.</summary>
        Public Sub Quit()
            server.Stop()
            plugin?.WaitForExit(20000)
        End Sub

        Friend Sub Received(text As String)
            Dim message = JObject.Parse(text)
            Dim context = CStr(message("context"))
            Select Case CStr(message("event"))
                Case "registerPlugin"
                    Console.WriteLine($"registered {message("uuid")}")
                    Registered.Set()
                Case "setTitle"
                    Titles(context) = CStr(message("payload")("title"))
                    Console.WriteLine($"setTitle {context}: {Titles(context).Replace(vbCrLf, " ")}")
                Case "setImage"
                    Dim url = CStr(message("payload")("image"))
                    Dim png = Convert.FromBase64String(url.Substring(url.IndexOf(",") + 1))
                    Images(context) = png
                    File.WriteAllBytes(Path.Combine(folder, context & ".png"), png)
                    Console.WriteLine($"setImage {context}: {png.Length} bytes")
            End Select
        End Sub
    End Class

    Public Class PluginSession
        Inherits WebSocketBehavior
        Private ReadOnly host As PluginHost

        Public Sub New(host As PluginHost)
            Me.host = host
        End Sub

        Protected Overrides Sub OnMessage(e As MessageEventArgs)
            host.Received(e.Data)
        End Sub
    End Class

    Public Module HostProgram
        ''' <summary>Host APP.EXE [FOLDER]: FOLDER, "keys" by default, gets the key images.</summary>
        Public Sub Main(args As String())
            Dim folder = Path.GetFullPath(If(args.Length > 1, args(1), "keys"))
            Dim host As New PluginHost(folder)
            Console.WriteLine($"Listening on ws://127.0.0.1:{host.Port}; key images go to {folder}")
            If Not host.Launch(args(0)) Then Console.WriteLine("The plug-in did not register.")
            Dim line = Console.ReadLine()
            While line IsNot Nothing AndAlso line.Trim() <> "quit"
                Try
                    If line.Trim() <> "" Then host.Send(line)
                Catch ex As Exception
                    Console.WriteLine($"Not sent ({ex.Message}): type EVENT ACTION CONTEXT [SETTINGS-JSON], or quit.")
                End Try
                line = Console.ReadLine()
            End While
            host.Quit()
        End Sub
    End Module
End Namespace
