''' <summary>
''' Owns a native handle built over a native copy of a byte array, together with the pointer to that
''' copy, and frees both on release. Each Create overload copies the bytes into native memory and
''' then builds the handle over that copy. Ownership passes to a new instance only once both steps
''' succeed; on any earlier failure, the Finally block frees whatever was allocated, the handle
''' first. ReleaseHandle lets the base release the handle and then frees the copy.
''' </summary>
Friend NotInheritable Class NativeContext
    Inherits Cursor

    Private dataPointer As IntPtr
    Private disposed As Boolean

    Private Sub New(ByVal data As IntPtr, ByVal handle As IntPtr, ByVal takeOwnership As Boolean)
        MyBase.New(handle, takeOwnership)
        Me.dataPointer = data
    End Sub

    Public Shared Function Create(ByVal unencrypted As Byte()) As NativeContext
        ArgumentChecks.RequireNonEmpty(unencrypted)
        Dim buffer, handle As IntPtr
        Dim context As NativeContext = Nothing
        buffer = IntPtr.Zero
        handle = IntPtr.Zero
        Try
            Dim code As ResultCode
            Dim len As Integer = 0
            ' ixn returns the native copy and sets len to its length, which the handle call then
            ' receives. A zero pointer is treated as out of memory.
            buffer = NativeBuffer.ixn(unencrypted, len)
            If buffer = IntPtr.Zero Then
                Throw New SqliteException(ResultCode.NoMem, DirectCast(Nothing, String))
            End If
            code = NativeMethods2.mpg(handle, len, buffer)
            If CInt(code) <> 0 Then
                Throw New SqliteException(code, StringResolver.Lookup(-2107948924))
            End If
            context = New NativeContext(buffer, handle, True)
        Finally
            ' Context is still Nothing only when an exception escaped, so the handle is closed
            ' before the buffer it was built on is freed.
            If context Is Nothing Then
                If handle <> IntPtr.Zero Then
                    NativeMethods2.mpp(handle)
                    handle = IntPtr.Zero
                End If
                If buffer <> IntPtr.Zero Then
                    NativeMemory.rtp(buffer)
                    buffer = IntPtr.Zero
                End If
            End If
        End Try
        Return context
    End Function

    Public Shared Function Create(ByVal unencrypted As Byte(), ByVal options As ContextOptions) As NativeContext
        ArgumentChecks.RequireNonEmpty(unencrypted)
        Dim buffer, handle As IntPtr
        Dim context As NativeContext = Nothing
        buffer = IntPtr.Zero
        handle = IntPtr.Zero
        Try
            Dim code As ResultCode
            Dim len As Integer = 0
            buffer = NativeBuffer.ixn(unencrypted, len)
            If buffer = IntPtr.Zero Then
                Throw New SqliteException(ResultCode.NoMem, DirectCast(Nothing, String))
            End If
            ' Same as the other overload, except that options go to mph and a different message is
            ' looked up.
            code = NativeMethods2.mph(handle, len, buffer, options)
            If CInt(code) <> 0 Then
                Throw New SqliteException(code, StringResolver.Lookup(-2107948903))
            End If
            context = New NativeContext(buffer, handle, True)
        Finally
            If context Is Nothing Then
                If handle <> IntPtr.Zero Then
                    NativeMethods2.mpp(handle)
                    handle = IntPtr.Zero
                End If
                If buffer <> IntPtr.Zero Then
                    NativeMemory.rtp(buffer)
                    buffer = IntPtr.Zero
                End If
            End If
        End Try
        Return context
    End Function

    Private Sub ThrowIfDisposed()
        If Me.disposed Then
            Throw New ObjectDisposedException(GetType(NativeContext).Name)
        End If
    End Sub

    Protected Overrides Sub ReleaseHandle(ByVal disposing As Boolean)
        ' The base releases the handle before the buffer is freed. Setting disposed in the Finally
        ' block keeps a second call from freeing the buffer again.
        MyBase.ReleaseHandle(disposing)
        Try
            If Not Me.disposed AndAlso Me.dataPointer <> IntPtr.Zero Then
                NativeMemory.rtp(Me.dataPointer)
                Me.dataPointer = IntPtr.Zero
            End If
        Finally
            Me.disposed = True
        End Try
    End Sub

End Class
