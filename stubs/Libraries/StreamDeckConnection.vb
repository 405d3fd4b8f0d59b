' Stand-in for the Stream Deck client library (namespace streamdeck_client_csharp), which no
' registry serves: a WebSocket client of the host's protocol, with only the members the plug-in
' calls.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading.Tasks
Imports Newtonsoft.Json.Linq
Imports WebSocketSharp

Namespace streamdeck_client_csharp
    Public Class StreamDeckPayload
        ''' <summary>
        ''' Only the settings and the application name are kept from a host event's payload, and any
        ''' other field the host sends is dropped. The library's own per-event payload types also
        ''' carry fields such as a key's coordinates and state.
        ''' </summary>
        Public Property Settings As JObject
        Public Property Application As String
    End Class

    ''' <summary>One event from the host: its name, the key's action and context, and its payload.</summary>
    Public Class StreamDeckEvent
        Public Property [Event] As String
        Public Property Action As String
        Public Property Context As String
        Public Property Payload As StreamDeckPayload
    End Class

    Public Class StreamDeckEventArgs
        Inherits EventArgs
        Public Property [Event] As StreamDeckEvent
    End Class

    Public Class StreamDeckConnection
        Private ReadOnly socket As WebSocket
        Private ReadOnly uuid As String
        Private ReadOnly registerEvent As String

        Public Event OnConnected As EventHandler
        Public Event OnDisconnected As EventHandler
        Public Event OnApplicationDidLaunch As EventHandler(Of StreamDeckEventArgs)
        Public Event OnApplicationDidTerminate As EventHandler(Of StreamDeckEventArgs)
        Public Event OnKeyDown As EventHandler(Of StreamDeckEventArgs)
        Public Event OnKeyUp As EventHandler(Of StreamDeckEventArgs)
        Public Event OnWillAppear As EventHandler(Of StreamDeckEventArgs)
        Public Event OnWillDisappear As EventHandler(Of StreamDeckEventArgs)
        Public Event OnDidReceiveSettings As EventHandler(Of StreamDeckEventArgs)
        Public Event OnDidReceiveGlobalSettings As EventHandler(Of StreamDeckEventArgs)
        Public Event OnPropertyInspectorDidAppear As EventHandler(Of StreamDeckEventArgs)
        Public Event OnPropertyInspectorDidDisappear As EventHandler(Of StreamDeckEventArgs)

        Public Sub New(port As Integer, uuid As String, registerEvent As String)
            Me.uuid = uuid
            Me.registerEvent = registerEvent
            socket = New WebSocket($"ws://127.0.0.1:{port}")
            AddHandler socket.OnOpen, AddressOf Opened
            AddHandler socket.OnClose, Sub(sender, e) RaiseEvent OnDisconnected(Me, EventArgs.Empty)
            AddHandler socket.OnMessage, AddressOf Received
        End Sub

        ''' <summary>Connects without blocking; OnConnected follows the registration.</summary>
        Public Sub Run()
            socket.ConnectAsync()
        End Sub

        Private Sub Opened(sender As Object, e As EventArgs)
            socket.Send(New JObject(New JProperty("event", registerEvent), New JProperty("uuid", uuid)).ToString())
            RaiseEvent OnConnected(Me, EventArgs.Empty)
        End Sub

        Private Sub Received(sender As Object, e As MessageEventArgs)
            Dim args As New StreamDeckEventArgs With {.Event = JObject.Parse(e.Data).ToObject(Of StreamDeckEvent)()}
            Select Case args.Event.Event
                Case "applicationDidLaunch" : RaiseEvent OnApplicationDidLaunch(Me, args)
                Case "applicationDidTerminate" : RaiseEvent OnApplicationDidTerminate(Me, args)
                Case "keyDown" : RaiseEvent OnKeyDown(Me, args)
                Case "keyUp" : RaiseEvent OnKeyUp(Me, args)
                Case "willAppear" : RaiseEvent OnWillAppear(Me, args)
                Case "willDisappear" : RaiseEvent OnWillDisappear(Me, args)
                Case "didReceiveSettings" : RaiseEvent OnDidReceiveSettings(Me, args)
                Case "didReceiveGlobalSettings" : RaiseEvent OnDidReceiveGlobalSettings(Me, args)
                Case "propertyInspectorDidAppear" : RaiseEvent OnPropertyInspectorDidAppear(Me, args)
                Case "propertyInspectorDidDisappear" : RaiseEvent OnPropertyInspectorDidDisappear(Me, args)
            End Select
        End Sub

        Public Function SetTitleAsync(title As String, context As String) As Task
            Return Send("setTitle", context, New JProperty("title", title))
        End Function

        ''' <summary>Sends the image as a PNG data URL.</summary>
        Public Function SetImageAsync(image As Image, context As String) As Task
            Using png As New MemoryStream()
                image.Save(png, ImageFormat.Png)
                Return Send("setImage", context, New JProperty("image", "data:image/png;base64," & Convert.ToBase64String(png.ToArray())))
            End Using
        End Function

        ''' <summary>A send on a closed connection fails the task it returns.</summary>
        Private Function Send(name As String, context As String, value As JProperty) As Task
            Dim payload As New JObject(value, New JProperty("target", 0))
            Try
                socket.Send(New JObject(New JProperty("event", name), New JProperty("context", context), New JProperty("payload", payload)).ToString())
                Return Task.CompletedTask
            Catch ex As InvalidOperationException
                Return Task.FromException(ex)
            End Try
        End Function
    End Class
End Namespace
