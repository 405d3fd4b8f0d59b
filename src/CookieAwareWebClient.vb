Imports System.Net

Namespace mitaVia.evranor
''' <summary>
''' A WebClient that keeps the cookies its responses set and sends them with its later requests.
''' </summary>
Public Class CookieAwareWebClient
    Inherits WebClient

    Private ReadOnly cookies As New CookieContainer()

    Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
        Dim request = MyBase.GetWebRequest(address)
        Dim httpRequest = TryCast(request, HttpWebRequest)
        If Not httpRequest Is Nothing Then
            httpRequest.CookieContainer = cookies
        End If
        Return request
    End Function
End Class
End Namespace
