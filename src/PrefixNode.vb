''' <summary>
''' Indexes a byte sequence under a label. CreateTable starts a level-0 search state whose 256
''' prefix slots are keyed by byte value.
''' </summary>
Public NotInheritable Class PrefixNode
    Friend _label As LaunchOptions

    ''' <summary>The bytes to index.</summary>
    Friend _sequence As Byte()

    Friend Function CreateTable() As AgTable.SearchState
        Dim state As New AgTable.SearchState With {
            .Level = 0,
            .Prefixes = New List(Of PrefixNode)(255) {},
            .Children = New List(Of TreeNode)(255) {}
        }
        ' Only the slot for the first byte gets a list, holding this node; every other prefix slot
        ' and every child slot stays Nothing. An empty _sequence throws here.
        state.Prefixes(_sequence(0)) = New List(Of PrefixNode) From {Me}

        Return state
    End Function

    Public Overrides Function ToString() As String
        Return String.Format(StringResolver.Lookup(-2108081228), _label, BitConverter.ToString(_sequence))
    End Function
End Class
