''' <summary>
''' Wraps a native prepared-statement pointer and advances it row by row. Step returns True for
''' another row and False when the statement is done, and treats every other code, Ok included, as
''' an error. Wrap builds a cursor that does not own the pointer. Disposing or finalizing such a
''' cursor clears the pointer without finalizing the native statement.
''' </summary>
Friend Class Cursor
    Implements IDisposable

    Private statementHandle As IntPtr
    ''' <summary>
    ''' Decides whether ReleaseHandle finalizes the native statement, and Wrap always sets it to
    ''' False.
    ''' </summary>
    Private owned As Boolean
    Private disposed As Boolean

    Protected Sub New(handle As IntPtr, ownsHandle As Boolean)
        statementHandle = handle
        owned = ownsHandle
    End Sub

    Friend Sub EnsureOpen()
        If statementHandle = IntPtr.Zero Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107959982))
        End If
    End Sub

    Friend Function GetHandle() As IntPtr
        Return statementHandle
    End Function

    Public Function [Step]() As Boolean
        CheckDisposed()
        EnsureOpen()
        Dim result As ResultCode = NativeMethods2.StepStatement(statementHandle)
        ' Ok is not an accepted answer from a step, so it raises an exception like any unlisted
        ' code.
        Select Case result
            Case ResultCode.Ok
                Throw New SqliteException(ResultCode.Ok, StringResolver.Lookup(-2107960011))
            Case ResultCode.Row
                Return True
            Case ResultCode.Done
                Return False
            Case Else
                Throw New SqliteException(result, StringResolver.Lookup(-2107959833))
        End Select
    End Function

    Public Shared Function Wrap(handle As IntPtr) As Cursor
        Return New Cursor(handle, False)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ReleaseHandle(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub CheckDisposed()
        If disposed Then
            Throw New ObjectDisposedException(GetType(Cursor).Name)
        End If
    End Sub

    ''' <summary>
    ''' The Finally marks the cursor disposed even when native finalization throws, so neither a
    ''' second call nor the finalizer repeats it.
    ''' </summary>
    Protected Overridable Sub ReleaseHandle(disposing As Boolean)
        Try
            If Not disposed AndAlso statementHandle <> IntPtr.Zero Then
                If owned Then
                    NativeMethods2.FinalizeCursor(statementHandle)
                End If
                statementHandle = IntPtr.Zero
            End If
        Finally
            disposed = True
        End Try
    End Sub

    Protected Overrides Sub Finalize()
        Try
            ReleaseHandle(False)
        Finally
            MyBase.Finalize()
        End Try
    End Sub
End Class
