''' <summary>
''' Base for memory owners that hand out ArrayMemory views over themselves, leaving cursor creation,
''' segment lookup, closing and resource release to subclasses.
''' </summary>
Friend MustInherit Class SegmentSourceBase(Of T)
    Inherits MemoryOwner(Of T)
    Implements System.IDisposable, bgy

    Public MustOverride Function CreateCursor() As MemorySpan(Of T)
    Public MustOverride Function GetSegment(Optional ByVal index As Integer = 0) As bit Implements bgy.GetSegment
    Public MustOverride Sub Close() Implements bgy.Close
    Protected MustOverride Sub ReleaseResources(ByVal disposing As Boolean)

    ''' <summary>
    ''' Creates a cursor only to read its length, so the default view spans everything that cursor
    ''' covers.
    ''' </summary>
    Public Overridable Function CreateView() As ArrayMemory(Of T)
        Return New ArrayMemory(Of T)(Me, CreateCursor().GetLength())
    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Protected Function SubRange(ByVal length As Integer) As ArrayMemory(Of T)
        Return New ArrayMemory(Of T)(Me, length)
    End Function

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Protected Function SubRange(ByVal start As Integer, ByVal length As Integer) As ArrayMemory(Of T)
        Return New ArrayMemory(Of T)(Me, start, length)
    End Function

    ''' <summary>
    ''' By default no backing array is exposed, so callers must use other access paths; a subclass
    ''' over a plain array can override this.
    ''' </summary>
    Protected Friend Overridable Function TryGetBuffer(ByRef segment As System.ArraySegment(Of T)) As Boolean
        segment = Nothing
        Return False
    End Function

    Private Sub System_IDisposable_Dispose() Implements System.IDisposable.Dispose
        ReleaseResources(True)
        System.GC.SuppressFinalize(Me)
    End Sub
End Class
