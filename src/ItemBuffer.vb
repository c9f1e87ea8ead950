''' <summary>
''' Holds an item array and a Segment value whose blocks are an array of ArraySlice(Of T).
''' </summary>
Friend NotInheritable Class ItemBuffer(Of T)

    Private ReadOnly _items As T()
    Private ReadOnly _segments As Segment

    Public Function GetSegments() As Segment
        Return _segments
    End Function

    ''' <summary>
    ''' RootHidden makes the debugger list the array elements directly instead of a node for the
    ''' property.
    ''' </summary>
    <DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
    Public ReadOnly Property Items As T()
        Get
            Return _items
        End Get
    End Property

    ''' <summary>
    ''' Segment is a structure, so GetSegments returns a copy, and SetBlocks on that copy leaves the
    ''' buffer's own field unchanged.
    ''' </summary>
    Public Structure Segment
        Private _blocks As ArraySlice(Of T)()

        <MarkerAttribute3>
        Public Function GetBlocks() As ArraySlice(Of T)()
            Return _blocks
        End Function

        Public Sub SetBlocks(blocks As ArraySlice(Of T)())
            _blocks = blocks
        End Sub
    End Structure

End Class
