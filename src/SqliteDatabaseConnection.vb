' Wraps a native database handle opened through NativeMethods2 on top of the connection handle
' held by the base class. Every public method other than the constructor checks that the object is
' not disposed and that the handle is open, then calls one native entry point. Where that call
' returns a result code, a non-Ok code becomes a SqliteException. Native buffers and error strings
' returned by those calls are freed in Finally blocks, and one callback delegate is kept in a
' field while native code may call it. Dispose2 closes the native handle before passing disposal
' on to the base class.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO

Friend NotInheritable Class SqliteDatabaseConnection
    Inherits SQLiteConnectionBase
    Implements IDatabaseHandle
    Private _converter As BlobConverter
    Private _databaseName As String
    ''' <summary>
    ''' _handle is zero until EnsureOpen succeeds and zero again after Dispose2; CheckHandle relies
    ''' on that.
    ''' </summary>
    Private _handle As IntPtr
    Private _callback As NativeMethods2.NativeCallback
    Private _handler As AuthorizerHandler
    Private _handlerState As Object
    Private _disposed As Boolean
    Public Sub New(handle As ManagedHandle, flags As SQLiteConnectionFlags, databaseName As String)
        ' EnsureOpen must run after the base constructor, because it passes the base class's
        ' GetHandle() to the native open call.
        MyBase.New(handle, flags, True)
        _databaseName = databaseName
        EnsureOpen()
    End Sub
    Private Sub CheckHandle()
        If _handle = IntPtr.Zero Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107947220))
        End If
    End Sub
    Private Sub EnsureOpen()
        ' An already open handle is kept, so a second call opens nothing new.
        If _handle <> IntPtr.Zero Then
            Return
        End If
        Dim rc As ResultCode = NativeMethods2.mow(GetHandle(), Utf8Marshal.ToUtf8Bytes(_databaseName), _handle)
        If rc <> ResultCode.Ok Then
            Throw New SqliteException(rc, StringResolver.Lookup(-2107947258))
        End If
    End Sub
    ''' <summary>
    ''' Keeping the delegate in _callback holds a reference while native code keeps a pointer to it,
    ''' so the garbage collector cannot collect it while it is still in use. One instance is reused
    ''' across calls, and a Nothing handler clears it and returns Nothing.
    ''' </summary>
    Private Function CreateCallback(handler As AuthorizerHandler, state As Object) As NativeMethods2.NativeCallback
        _handler = handler
        _handlerState = state
        If handler Is Nothing Then
            If _callback IsNot Nothing Then
                _callback = Nothing
            End If
            Return Nothing
        End If
        If _callback Is Nothing Then
            _callback = New NativeMethods2.NativeCallback(AddressOf ProgressCallback)
        End If
        Return _callback
    End Function
    Private Sub EnsureConverter()
        If _converter IsNot Nothing Then
            Return
        End If
        _converter = New BlobConverter(GetFlags())
    End Sub
    Private Function CreateStreamIo(stream As Stream) As SqliteStreamIo
        EnsureConverter()
        Return _converter.gev(stream)
    End Function
    ''' <summary>
    ''' Exceptions must not cross back into native code, so any failure in the handler is caught. It
    ''' is logged only when the connection flags enable callback-exception logging, a failure while
    ''' logging is ignored, and the callback then returns 0, as for a False result.
    ''' </summary>
    Private Function ProgressCallback(source As IntPtr, text As IntPtr) As Integer
        Try
            Return If(_handler.Invoke(_handlerState, Utf8Marshal.PtrToString(text)), 1, 0)
        Catch e As Exception
            Try
                If DiagnosticsHelper.IsLogCallbackExceptionEnabled(GetFlags()) Then
                    SqliteLogging.Log(-2146233088, DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107960582), New Object() {StringResolver.Lookup(-2107960658), e}))
                End If
            Catch
            End Try
        End Try
        Return 0
    End Function
    Public Function GetLoadExtensionEnabled() As Boolean Implements IDatabaseHandle.GetLoadExtensionEnabled
        ' CheckDisposed runs first, so a disposed object, whose handle Dispose2 has zeroed,
        ' reports ObjectDisposedException rather than the missing-handle error.
        CheckDisposed()
        CheckHandle()
        ' The getters pass -1 and treat any nonzero return as True. The setters below pass 1 or 0
        ' and ignore the return value.
        Return NativeMethods2.moy(_handle, -1) <> 0
    End Function
    Public Sub __n83113a79a72b2fa0dbce401a() Implements IDatabaseHandle.__n83113a79a72b2fa0dbce401a
        CheckDisposed()
        CheckHandle()
        ' Passes 1 to the same native call to which DisableLoadExtension passes 0.
        NativeMethods2.moy(_handle, 1)
    End Sub
    Public Sub DisableLoadExtension() Implements IDatabaseHandle.DisableLoadExtension
        CheckDisposed()
        CheckHandle()
        NativeMethods2.moy(_handle, 0)
    End Sub
    Public Function GetDefensiveMode() As Boolean Implements IDatabaseHandle.GetDefensiveMode
        CheckDisposed()
        CheckHandle()
        Return NativeMethods2.moz(_handle, -1) <> 0
    End Function
    Public Sub EnableDefensiveMode() Implements IDatabaseHandle.EnableDefensiveMode
        CheckDisposed()
        CheckHandle()
        NativeMethods2.moz(_handle, 1)
    End Sub
    Public Sub DisableDefensiveMode() Implements IDatabaseHandle.DisableDefensiveMode
        CheckDisposed()
        CheckHandle()
        NativeMethods2.moz(_handle, 0)
    End Sub
    Public Function IsAutocommit() As Boolean Implements IDatabaseHandle.IsAutocommit
        CheckDisposed()
        CheckHandle()
        Return NativeMethods2.mpf(_handle) <> 0
    End Function
    Public Function GetLastInsertRowId() As Long Implements IDatabaseHandle.GetLastInsertRowId
        CheckDisposed()
        CheckHandle()
        Return NativeMethods2.mov(_handle)
    End Function
    Public Sub SetEncryptionKey(key As String) Implements IDatabaseHandle.SetEncryptionKey
        CheckDisposed()
        CheckHandle()
        ' The key is sent as UTF-8 bytes, and a non-Ok result raises a SqliteException carrying
        ' the code.
        Dim rc As ResultCode = NativeMethods2.mpa(_handle, Utf8Marshal.ToUtf8Bytes(key))
        If rc <> ResultCode.Ok Then
            Throw New SqliteException(rc, StringResolver.Lookup(-2107947238))
        End If
    End Sub
    Public Sub SetProgressHandler(handler As AuthorizerHandler, state As Object) Implements IDatabaseHandle.SetProgressHandler
        CheckDisposed()
        CheckHandle()
        ' Passing Nothing removes the handler, because CreateCallback then returns Nothing; the
        ' state argument is stored either way.
        NativeMethods2.mpb(_handle, CreateCallback(handler, state), IntPtr.Zero)
    End Sub
    Public Sub Serialize(ByRef data As Byte()) Implements IDatabaseHandle.Serialize
        CheckDisposed()
        CheckHandle()
        ' buffer starts at zero so the Finally block can tell whether the native call handed back
        ' memory.
        Dim buffer As IntPtr = IntPtr.Zero
        Try
            Dim size As Integer = 0
            Dim rc As ResultCode = NativeMethods2.mpc(_handle, size, buffer)
            If rc <> ResultCode.Ok Then
                Throw New SqliteException(rc, StringResolver.Lookup(-2107947010))
            End If
            ' size is returned by the native call and gives the number of bytes taken from buffer
            ' for the returned array.
            data = NativeBuffer.ixm(buffer, size)
        Finally
            ' The native buffer is released with NativeMemory.rtq whenever it was set, even when
            ' rc is an error or the conversion throws. It is then zeroed so it cannot be freed
            ' twice.
            If buffer <> IntPtr.Zero Then
                NativeMemory.rtq(buffer)
                buffer = IntPtr.Zero
            End If
        End Try
    End Sub
    Public Sub Serialize(stream As Stream) Implements IDatabaseHandle.Serialize
        CheckDisposed()
        CheckHandle()
        If stream Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107947043))
        End If
        ' The converter is created from the connection flags on first use, then shared by later
        ' Serialize and Restore calls until Dispose2 disposes it.
        Dim streamIo As SqliteStreamIo = CreateStreamIo(stream)
        If streamIo Is Nothing Then
            Throw New SqliteException(StringResolver.Lookup(-2107960795))
        End If
        ' The stream object supplies the write callback that the native call uses to move data.
        Dim rc As ResultCode = NativeMethods2.mqc(_handle, streamIo.GetWriteCallback(), IntPtr.Zero)
        If rc <> ResultCode.Ok Then
            Throw New SqliteException(rc, StringResolver.Lookup(-2107947104))
        End If
    End Sub
    Public Sub Backup(ByRef data As Byte()) Implements IDatabaseHandle.Backup
        CheckDisposed()
        CheckHandle()
        Dim buffer As IntPtr = IntPtr.Zero
        Try
            Dim size As Integer = 0
            ' This follows the same buffer rule as the byte-array Serialize: size and pointer come
            ' back together, and the pointer is freed in Finally.
            Dim rc As ResultCode = NativeMethods2.mpe(_handle, size, buffer)
            If rc <> ResultCode.Ok Then
                Throw New SqliteException(rc, StringResolver.Lookup(-2107947124))
            End If
            data = NativeBuffer.ixm(buffer, size)
        Finally
            If buffer <> IntPtr.Zero Then
                NativeMemory.rtq(buffer)
                buffer = IntPtr.Zero
            End If
        End Try
    End Sub
    Public Sub Restore(stream As Stream) Implements IDatabaseHandle.Restore
        CheckDisposed()
        CheckHandle()
        If stream Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107947422))
        End If
        Dim streamIo As SqliteStreamIo = CreateStreamIo(stream)
        If streamIo Is Nothing Then
            Throw New SqliteException(StringResolver.Lookup(-2107960795))
        End If
        Dim rc As ResultCode = NativeMethods2.mqd(_handle, streamIo.GetWriteCallback(), IntPtr.Zero)
        If rc <> ResultCode.Ok Then
            Throw New SqliteException(rc, StringResolver.Lookup(-2107947403))
        End If
    End Sub
    Public Sub ChangeEncryptionKey(oldKey As String, newKey As String) Implements IDatabaseHandle.ChangeEncryptionKey
        CheckDisposed()
        CheckHandle()
        ' Both keys are required, and Nothing for either is rejected before any native call.
        If oldKey Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107947440))
        End If
        If newKey Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107947429))
        End If
        Dim errorMessage As IntPtr = IntPtr.Zero
        Try
            Dim rc As ResultCode = NativeMethods2.mpd(_handle, Utf8Marshal.ToUtf8Bytes(oldKey), Utf8Marshal.ToUtf8Bytes(newKey), errorMessage)
            If rc <> ResultCode.Ok Then
                ' message stays Nothing when no native error text came back. Otherwise it is
                ' wrapped by a format string and then combined with a fixed text into the
                ' exception message.
                Dim message As String = Nothing
                If errorMessage <> IntPtr.Zero Then
                    message = Utf8Marshal.PtrToString(errorMessage)
                    If Not String.IsNullOrEmpty(message) Then
                        message = DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107947474), New Object() {message})
                    End If
                End If
                Throw New SqliteException(rc, DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2108095688), New Object() {StringResolver.Lookup(-2107947470), message}))
            End If
        Finally
            ' The native error string is freed here on every path, including after the exception
            ' above is thrown.
            If errorMessage <> IntPtr.Zero Then
                NativeMemory.rtq(errorMessage)
                errorMessage = IntPtr.Zero
            End If
        End Try
    End Sub
    Private Sub CheckDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(GetType(SqliteDatabaseConnection).Name)
        End If
    End Sub
    ''' <summary>
    ''' The managed parts, the callback delegate and the converter, are released only when disposing
    ''' is True. The native handle is closed on both the explicit and the finalizer path, and then
    ''' Close runs.
    ''' </summary>
    Protected Overrides Sub Dispose2(disposing As Boolean)
        Try
            If Not _disposed Then
                If disposing Then
                    If _callback IsNot Nothing Then
                        _callback = Nothing
                    End If
                    If _converter IsNot Nothing Then
                        _converter.Dispose()
                        _converter = Nothing
                    End If
                End If
                If _handle <> IntPtr.Zero Then
                    NativeMethods2.mox(_handle)
                    _handle = IntPtr.Zero
                End If
                Close()
            End If
        Finally
            ' Placed in Finally so the base class is always disposed and _disposed is set even if
            ' closing throws. A second call skips the body but still reaches the base Dispose2.
            MyBase.Dispose2(disposing)
            _disposed = True
        End Try
    End Sub
End Class
