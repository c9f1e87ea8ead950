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


Public NotInheritable Class PrefixNode
    Friend _label As LaunchOptions

    ''' <summary>The bytes to index.</summary>
    Friend _sequence As Byte()

    ''' <summary>
    ''' 256 slots indexed by byte value, with only the slot for the first byte filled. An empty
    ''' _sequence throws here.
    ''' </summary>
    Friend Function CreateTable() As AgTable.SearchState
        Dim state As New AgTable.SearchState With {
            .Level = 0,
            .Prefixes = New List(Of PrefixNode)(255) {},
            .Children = New List(Of TreeNode)(255) {}
        }
        state.Prefixes(_sequence(0)) = New List(Of PrefixNode) From {Me}

        Return state
    End Function

    Public Overrides Function ToString() As String
        Return String.Format(StringResolver.Lookup(-2108081228), _label, BitConverter.ToString(_sequence))
    End Function
End Class
