Imports System.Net

''' <summary>WebClient that disables keep-alive on HTTP requests.</summary>
Friend Class NoKeepAliveWebClient
    Inherits WebClient

    ''' <summary>
    ''' Keep-alive is turned off so each request closes its connection. Only HTTP requests are
    ''' changed; other schemes pass through as created.
    ''' </summary>
    Protected Overloads Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
        Dim request As WebRequest = MyBase.GetWebRequest(address)
        Dim http As HttpWebRequest = TryCast(request, HttpWebRequest)
        If http IsNot Nothing Then
            http.KeepAlive = False
        End If
        Return request
    End Function
End Class
