''' <summary>
''' Gives incremental read and write access to a single blob cell through a native blob handle. The
''' first Open takes a data record and column ordinal and resolves them to connection, database,
''' table, column and row id. It then calls the second Open, which opens the native handle, reports
''' it to the connection's operation listeners and wraps it. Read, Write, Seek and GetSize each
''' check for disposal and a non-zero handle before calling the native layer. Dispose, Close and the
''' finalizer share one Dispose(Boolean) path, which releases the handle once.
''' </summary>
Friend NotInheritable Class BlobStream
    Implements IDisposable

    Friend Owner As NativeMethods
    Friend Handle As OwnedHandle
    Private disposed As Boolean

    Private Sub New(ownerObject As NativeMethods, blobHandle As OwnedHandle)
        Owner = ownerObject
        Handle = blobHandle
    End Sub

    Public Shared Function Open(dataRecord As Record,
                                ordinal As Integer,
                                readOnlyAccess As Boolean) As BlobStream

        If dataRecord Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107961340))
        End If

        ' A column that yields no row id cannot be opened as a blob, so the record is rejected
        ' here before any native call.
        Dim rowId As Long? = dataRecord.GetRowId(ordinal)
        If Not rowId.HasValue Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107961329))
        End If

        ' Forwards to the named overload, so both entry points share the same validation, native
        ' open and listener notification.
        Return Open(Record.GetConnection(dataRecord),
                    dataRecord.GetDatabaseName(ordinal),
                    dataRecord.GetTableName(ordinal),
                    dataRecord.GetName(ordinal),
                    rowId.Value,
                    readOnlyAccess)
    End Function

    Public Shared Function Open(connection As Connection2,
                                databaseName As String,
                                tableName As String,
                                columnName As String,
                                rowId As Long,
                                readOnlyAccess As Boolean) As BlobStream

        If connection Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107961117))
        End If

        ' The connection's Session must be a SessionHandle with a non-null Handle, and each
        ' missing piece raises InvalidOperationException.
        Dim session As SessionHandle = TryCast(connection.Session, SessionHandle)

        If session Is Nothing Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107961098))
        End If

        Dim dbHandle As ManagedHandle = session.Handle

        If dbHandle Is Nothing Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107961130))
        End If

        Dim blobHandle As OwnedHandle = Nothing

        ' The native open and the wrapping of its pointer run inside the Finally block, which an
        ' asynchronous thread abort does not interrupt, so the step from native pointer to
        ' OwnedHandle is not cut off.
        Try
        Finally
            Dim result As ResultCode
            Dim nativeBlob As IntPtr = IntPtr.Zero

            ' Names go through BoolParser.ToNativeString first. The write flag is 0 for read-only
            ' access and 1 otherwise, and nativeBlob receives the native handle on success.
            result = NativeMethods2.BlobOpen(
                CType(dbHandle, IntPtr),
                BoolParser.ToNativeString(databaseName),
                BoolParser.ToNativeString(tableName),
                BoolParser.ToNativeString(columnName),
                rowId,
                If(readOnlyAccess, 0, 1),
                nativeBlob)

            ' Any result other than Ok throws before a wrapper exists, so there is nothing to
            ' dispose on this path.
            If result <> ResultCode.Ok Then
                Throw New SqliteException(result, Nothing)
            End If

            blobHandle = New OwnedHandle(dbHandle, nativeBlob)
        End Try

        ' Listeners, if any, receive the new handle and an argument array repeating the open
        ' request: type, database, table, column, row id and read-only flag.
        If Connection2.HasOperationListeners(connection, False) Then
            Connection2.RaiseOperation(connection,
                                       New DbOperationEventArgs(
                                           ErrorKind.NewCriticalHandle,
                                           Nothing,
                                           Nothing,
                                           Nothing,
                                           Nothing,
                                           blobHandle,
                                           Nothing,
                                           New Object() {GetType(BlobStream), databaseName, tableName, columnName, rowId, readOnlyAccess}))
        End If

        ' The session is kept as Owner next to the handle.
        Return New BlobStream(session, blobHandle)
    End Function

    Private Sub EnsureValid()
        ' Handle is converted to IntPtr, and a zero pointer means the native blob is gone.
        If CType(Handle, IntPtr) = IntPtr.Zero Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107961154))
        End If
    End Sub

    ''' <summary>
    ''' Rejects a null buffer, a negative count and an offset below 0 or past buffer.Length.
    ''' </summary>
    Private Sub CheckArguments(buffer() As Byte, offset As Integer, count As Integer)
        If buffer Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107961195))
        End If

        If count < 0 Then
            Throw New ArgumentException(StringResolver.Lookup(-2107961192))
        ElseIf offset < 0 Then
            Throw New ArgumentException(StringResolver.Lookup(-2107960453))
        ElseIf offset > buffer.Length Then
            Throw New ArgumentException(StringResolver.Lookup(-2107960539))
        End If
    End Sub

    Public Sub Seek(offset As Long)
        CheckDisposed()
        EnsureValid()

        ' A failed seek disposes the stream before throwing, so afterwards only Dispose and Close
        ' remain usable. Read and Write, by contrast, throw without disposing.
        Dim result As ResultCode = NativeMethods2.BlobSeek(CType(Handle, IntPtr), offset)
        If result <> ResultCode.Ok Then
            Me.Dispose()
            Throw New SqliteException(result, Nothing)
        End If
    End Sub

    Public Function GetSize() As Integer
        CheckDisposed()
        EnsureValid()

        Return NativeMethods2.BlobSize(CType(Handle, IntPtr))
    End Function

    Public Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        CheckDisposed()
        EnsureValid()
        CheckArguments(buffer, offset, count)

        ' A native failure surfaces as SqliteException carrying the result code, and the stream
        ' stays open.
        Dim result As ResultCode = NativeMethods2.BlobWrite(CType(Handle, IntPtr), buffer, offset, count)
        If result <> ResultCode.Ok Then
            Throw New SqliteException(result, Nothing)
        End If
    End Sub

    Public Sub Read(buffer() As Byte, offset As Integer, count As Integer)
        CheckDisposed()
        EnsureValid()
        CheckArguments(buffer, offset, count)

        Dim result As ResultCode = NativeMethods2.BlobRead(CType(Handle, IntPtr), buffer, offset, count)
        If result <> ResultCode.Ok Then
            Throw New SqliteException(result, Nothing)
        End If
    End Sub

    Public Sub Close()
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub CheckDisposed()
        If disposed Then
            Throw New ObjectDisposedException(GetType(BlobStream).Name)
        End If
    End Sub

    ''' <summary>
    ''' Runs only once, because disposed guards repeat calls. With disposing True the handle is
    ''' disposed and both references are cleared. From the finalizer only the flag is set, leaving
    ''' Handle and Owner alone, since they may already have been finalized.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If disposed = False Then
            If disposing = True Then
                If Handle IsNot Nothing Then
                    Handle.Dispose()
                    Handle = Nothing
                End If
                Owner = Nothing
            End If
            disposed = True
        End If
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Dispose(False)
        Finally
            MyBase.Finalize()
        End Try
    End Sub
End Class
