''' <summary>
''' Holds marker and key bytes with an owner and offset. CreateNode seeds an AgTable.SearchState
''' from the first marker equal to 255: the level is that position plus Offset, and the children
''' slot keyed by the matching key byte holds only this node. For example, markers {0, 255} with
''' Offset 4 give level 5.
''' </summary>
Public NotInheritable Class TreeNode
    Friend Owner As LaunchOptions
    Friend Offset As Integer
    Friend Markers As Byte()
    Friend Keys As Byte()

    Public Sub New()
    End Sub

    Friend Function CreateNode() As AgTable.SearchState
        Dim i As Integer
        Dim result As AgTable.SearchState
        i = -1
        For j As Integer = 0 To Markers.Length - 1
            If Markers(j) = 255 Then
                i = j
                Exit For
            End If
        Next
        Diagnostics.Trace.Assert(i >= 0)
        result = New AgTable.SearchState()
        result.Level = i + Me.Offset
        result.Prefixes = New List(Of PrefixNode)(255) {}
        result.Children = New List(Of TreeNode)(255) {}
        result.Children(Me.Keys(i)) = New List(Of TreeNode) From {
            Me
        }
        Return result
    End Function

    Public Overrides Function ToString() As String
        Return String.Format(StringResolver.Lookup(-2108147744), Me.Owner, Me.Offset, BitConverter.ToString(Me.Keys), BitConverter.ToString(Me.Markers))
    End Function
End Class
