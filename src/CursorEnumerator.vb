''' <summary>
''' Enumerates change-set items by stepping a cursor it owns. MoveNext checks that the enumerator is
''' not disposed and that the cursor is present and open, then advances it. Current wraps the cursor
''' in a new NativeHandleCache on every read. Subclasses can swap in another cursor through
''' ReplaceCursor. Disposing releases the cursor once; the finalizer only marks the enumerator
''' disposed, and Reset always throws.
''' </summary>
Friend MustInherit Class CursorEnumerator
    Implements IEnumerator(Of IChangeSetItem), IDisposable, IEnumerator

    Private _cursor As Cursor
    Private _disposed As Boolean

    Public Sub New(source As Cursor)
        SetCursor(source)
    End Sub

    Private Sub CheckCursor()
        If _cursor Is Nothing Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107959937))
        End If
        _cursor.EnsureOpen()
    End Sub

    Private Sub SetCursor(source As Cursor)
        _cursor = source
    End Sub

    Private Sub DisposeCursor()
        If _cursor IsNot Nothing Then
            _cursor.Dispose()
            _cursor = Nothing
        End If
    End Sub

    Protected Sub ReplaceCursor(source As Cursor)
        ' The old cursor is disposed before the new one is taken, so ownership passes to this
        ' enumerator.
        DisposeCursor()
        SetCursor(source)
    End Sub

    Public ReadOnly Property Current As IChangeSetItem Implements IEnumerator(Of IChangeSetItem).Current
        Get
            CheckDisposed()
            Return New NativeHandleCache(_cursor)
        End Get
    End Property

    Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
        Get
            CheckDisposed()
            Return Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        CheckDisposed()
        CheckCursor()
        Return _cursor.Step()
    End Function

    Public Overridable Sub Reset() Implements IEnumerator.Reset
        CheckDisposed()
        Throw New NotImplementedException()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose3(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub CheckDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(GetType(CursorEnumerator).Name)
        End If
    End Sub

    Protected Overridable Sub Dispose3(disposing As Boolean)
        Try
            If Not _disposed Then
                If disposing Then
                    DisposeCursor()
                End If
            End If
        Finally
            ' The flag is set in Finally, so a failing cursor dispose still leaves the enumerator
            ' marked disposed, and a second Dispose does nothing.
            _disposed = True
        End Try
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Dispose3(False)
        Finally
            MyBase.Finalize()
        End Try
    End Sub
End Class
