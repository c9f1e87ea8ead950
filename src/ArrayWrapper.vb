''' <summary>
''' Snapshots a MemorySpan or ByteSpan into an array via ToArray and exposes it as Items, which the
''' debugger shows as its elements in place of the property node.
''' </summary>
Friend NotInheritable Class ArrayWrapper(Of T)

    Private ReadOnly _items As T()

    Public Sub New(span As MemorySpan(Of T))
        _items = span.ToArray()
    End Sub

    Public Sub New(span As ByteSpan(Of T))
        _items = span.ToArray()
    End Sub

    <DebuggerBrowsable(DebuggerBrowsableState.RootHidden)>
    Public ReadOnly Property Items As T()
        Get
            Return _items
        End Get
    End Property
End Class
