' Applies SQLite change sets held in streams. Invert and Restore read the input stream and write
' their result to the output stream, Export applies the input to this connection's database, and
' enumeration reads items from the input. The Check methods create the stream wrappers lazily on
' the first operation that needs them and reuse them afterwards, so a missing stream is reported
' only at that point. Disposal releases the wrappers but leaves the streams with whoever supplied
' them.
Imports System.Data.SQLite
Imports System.IO

Friend NotInheritable Class StreamConnection
    Inherits SQLiteConnectionCore
    Implements IChangeSet, IEnumerable(Of IChangeSetItem)

    ''' <summary>
    ''' Created on first use and then reused, so repeated calls read and write through the same
    ''' wrapper.
    ''' </summary>
    Private _inputIo As SqliteStreamIo
    Private _outputIo As SqliteStreamIo
    Private _inputStream As Stream
    Private _outputStream As Stream
    Private _options As ContextOptions
    Private _disposed As Boolean

    Friend Sub New(input As Stream, output As Stream, handle As ManagedHandle, flags As SQLiteConnectionFlags)
        MyBase.New(handle, flags)
        _inputStream = input
        _outputStream = output
    End Sub

    Friend Sub New(input As Stream, output As Stream, handle As ManagedHandle, flags As SQLiteConnectionFlags, options As ContextOptions)
        MyBase.New(handle, flags)
        _inputStream = input
        _outputStream = output
        _options = options
    End Sub

    Private Sub CheckInputStream()
        If _inputStream Is Nothing Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107918050))
        End If
        If _inputIo Is Nothing Then
            _inputIo = New SqliteStreamIo(_inputStream, GetFlags())
        End If
    End Sub

    Private Sub CheckOutputStream()
        If _outputStream Is Nothing Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107917827))
        End If
        If _outputIo Is Nothing Then
            _outputIo = New SqliteStreamIo(_outputStream, GetFlags())
        End If
    End Sub

    Public Function Invert() As IChangeSet Implements IChangeSet.Invert
        CheckDisposed()
        CheckInputStream()
        CheckOutputStream()
        ' The inverted changes are written to the output stream, so callers read the result there;
        ' the method returns Nothing on success.
        Dim result As ResultCode = NativeMethods2.ChangesetInvertStream(_inputIo.GetReadCallback(), IntPtr.Zero, _outputIo.GetWriteCallback(), IntPtr.Zero)
        If result <> ResultCode.Ok Then
            Throw New SqliteException(result, StringResolver.Lookup(-2107917859))
        End If
        Return Nothing
    End Function

    Public Function Restore(changeSet As IChangeSet) As IChangeSet Implements IChangeSet.Restore
        CheckDisposed()
        CheckInputStream()
        CheckOutputStream()
        ' The other change set must also be stream-based. This input is read first and the other's
        ' input second, and the joined set goes to this output.
        Dim other As StreamConnection = TryCast(changeSet, StreamConnection)
        If other Is Nothing Then
            Throw New ArgumentException(StringResolver.Lookup(-2107917896), StringResolver.Lookup(-2107918236))
        End If
        ' Only the other input is needed, so its output stream may be absent.
        other.CheckInputStream()
        Dim result As ResultCode = NativeMethods2.ChangesetConcatStream(_inputIo.GetReadCallback(), IntPtr.Zero, other._inputIo.GetReadCallback(), IntPtr.Zero, _outputIo.GetWriteCallback(), IntPtr.Zero)
        If result <> ResultCode.Ok Then
            Throw New SqliteException(result, StringResolver.Lookup(-2107918225))
        End If
        Return Nothing
    End Function

    Public Sub Export(onConflict As ConflictHandler, state As Object) Implements IChangeSet.Export
        CheckDisposed()
        ' No table filter is passed, so CreateCollation receives Nothing for it.
        Export(onConflict, CType(Nothing, AuthorizerHandler), state)
    End Sub

    Public Sub Export(onConflict As ConflictHandler, tableFilter As AuthorizerHandler, state As Object) Implements IChangeSet.Export
        CheckDisposed()
        CheckInputStream()
        If onConflict Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107918262))
        End If
        ' Both native callbacks are built from the handlers with the same state object; only the
        ' conflict handler is required.
        Dim filterCallback As NativeMethods2.NativeCallback = CreateCollation(tableFilter, state)
        Dim conflictCallback As NativeMethods2.NativeConflictCallback = CreateFunction(onConflict, state)
        ' Changes are applied to the database behind this connection's handle, reading from the
        ' input stream.
        Dim result As ResultCode = NativeMethods2.ChangesetApplyStream(GetHandle(), _inputIo.GetReadCallback(), IntPtr.Zero, filterCallback, conflictCallback, IntPtr.Zero)
        If result <> ResultCode.Ok Then
            Throw New SqliteException(result, StringResolver.Lookup(-2107918243))
        End If
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of IChangeSetItem) Implements IEnumerable(Of IChangeSetItem).GetEnumerator
        ' Each call opens a fresh enumerator over the same input stream and passes the options
        ' only when some are set; disposal is not checked here.
        If _options <> ContextOptions.None Then
            Return New SqliteStreamConnection(_inputStream, GetFlags(), _options)
        End If
        Return New SqliteStreamConnection(_inputStream, GetFlags())
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Private Sub CheckDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(GetType(StreamConnection).Name)
        End If
    End Sub

    Protected Overrides Sub Dispose2(disposing As Boolean)
        Try
            If Not _disposed Then
                If disposing Then
                    If _outputIo IsNot Nothing Then
                        _outputIo.Dispose()
                        _outputIo = Nothing
                    End If
                    If _inputIo IsNot Nothing Then
                        _inputIo.Dispose()
                        _inputIo = Nothing
                    End If
                    ' The stream references are dropped without disposing the streams, which stay
                    ' with whoever supplied them.
                    If _outputStream IsNot Nothing Then
                        _outputStream = Nothing
                    End If
                    If _inputStream IsNot Nothing Then
                        _inputStream = Nothing
                    End If
                End If
            End If
        Finally
            ' Base disposal and the flag run in Finally, so they happen even if a wrapper's
            ' Dispose throws.
            MyBase.Dispose2(disposing)
            _disposed = True
        End Try
    End Sub
End Class
