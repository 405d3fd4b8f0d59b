Namespace mitaVia.evranor
''' <summary>
''' One login to an audio server: the address without its scheme, and the schemes its socket and
''' login page use; https:// and wss:// addresses are secure.
''' </summary>
Public Class ClientServerObject
    Public ip As String
    Public source As String
    Public user As String
    Public password As String
    Public mode As Integer
    Public ssl As String
    Public http As String

    Public Sub New(ByVal server As String, ByVal source As String, ByVal user As String, ByVal password As String, ByVal mode As Integer)
        ' Stripped exactly as UpdateSourceTiles strips the stored serveraddress.
        ip = server.Replace("https://", "").Replace("http://", "").Replace("ws://", "").Replace("wss://", "").Replace("/", "")
        Me.source = source
        Me.user = user
        Me.password = password
        Me.mode = mode
        Dim secure = server.StartsWith("https://") OrElse server.StartsWith("wss://")
        ssl = If(secure, "wss://", "ws://")
        http = If(secure, "https://", "http://")
    End Sub
End Class
End Namespace
