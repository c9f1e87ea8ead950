' Holds a connection handle and a native lock that Open acquires and Close releases. _lockHandle
' being non-zero marks the lock as held, which makes repeated Open or Close calls do nothing.
' Dispose and the finalizer both go through Dispose2, which logs a still-held lock and tries to
' release it. After disposal, Open and Close throw.
Imports System.Data.SQLite
Imports System.Globalization

Friend MustInherit Class SQLiteConnectionBase
    Implements IDisposable

    Private _connection As ManagedHandle
    Private _flags As SQLiteConnectionFlags
    ''' <summary>
    ''' Non-zero exactly while the lock is held.
    ''' </summary>
    Private _lockHandle As IntPtr
    Private _disposed As Boolean

    ''' <summary>
    ''' With openNow set, a failure in Open propagates out of the constructor.
    ''' </summary>
    Public Sub New(ByVal connection As ManagedHandle, ByVal flags As SQLiteConnectionFlags, ByVal openNow As Boolean)
        _connection = connection
        _flags = flags
        If openNow Then
            Open()
        End If
    End Sub

    Protected Function GetConnection() As ManagedHandle
        Return _connection
    End Function

    Protected Function GetFlags() As SQLiteConnectionFlags
        Return _flags
    End Function

    Protected Function GetHandle() As IntPtr
        If _connection Is Nothing Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107940513))
        End If
        ' Goes through the connection's IntPtr conversion; a zero result is rejected as well as a
        ' missing connection.
        Dim handle As IntPtr = CType(_connection, IntPtr)
        If handle = IntPtr.Zero Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107940597))
        End If
        Return handle
    End Function

    Public Sub Open()
        VerifyNotDisposed()
        ' A lock that is already held makes Open a no-op.
        If _lockHandle <> IntPtr.Zero Then
            Return
        End If
        Dim namePointer As IntPtr = IntPtr.Zero
        Try
            Dim result As ResultCode
            Dim nameLength As Integer = 0
            ' The looked-up name is put in native memory with its length in nameLength, and the
            ' Finally block frees it on every path.
            namePointer = Utf8Marshal.StringToPtr(StringResolver.Lookup(-2107940401), nameLength)
            Dim operation As String
            Dim errorPointer As IntPtr = IntPtr.Zero
            Dim errorLength As Integer = 0
            operation = StringResolver.Lookup(-2107940385)
            result = NativeMethods2.LockDatabase(GetHandle(), namePointer, nameLength, _lockHandle, errorPointer, errorLength)
            If result <> ResultCode.Ok Then
                Throw New SqliteException(result, operation)
            End If
        Finally
            If namePointer <> IntPtr.Zero Then
                NativeMemory.Free(namePointer)
                namePointer = IntPtr.Zero
            End If
        End Try
    End Sub

    Public Sub Close()
        VerifyNotDisposed()
        If _lockHandle = IntPtr.Zero Then
            Return
        End If
        Dim operation As String = StringResolver.Lookup(-2107940419)
        ' A failed unlock throws and keeps _lockHandle set, so Close can be called again.
        Dim result As ResultCode = NativeMethods2.UnlockDatabase(_lockHandle)
        If result <> ResultCode.Ok Then
            Throw New SqliteException(result, operation)
        End If
        _lockHandle = IntPtr.Zero
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose2(True)
        ' Dispose2 has already run, so the finalizer is suppressed and does not repeat it.
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub VerifyNotDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(GetType(SQLiteConnectionBase).Name)
        End If
    End Sub

    ''' <summary>
    ''' Marks the current object instance as disposed.
    ''' </summary>
    ''' <param name="disposing">True during managed Dispose(), false if in a finalizer.</param>
    ''' <remarks>
    ''' Logs the disposal when a lock is still held and logging is enabled.
    ''' </remarks>
    Protected Overridable Sub Dispose2(ByVal disposing As Boolean)
        ' A held lock is logged and then released here; errors from the release are swallowed.
        Try
            ' Only the first disposal with a held lock does any work. _disposed is set in Finally
            ' even when that work fails.
            If Not _disposed AndAlso _lockHandle <> IntPtr.Zero Then
                Try
                    If DiagnosticsHelper.IsLogPrepareEnabled(GetFlags()) Then
                        ' The disposing flag chooses which of two looked-up strings goes into the
                        ' message.
                        SqliteLogging.Log(ResultCode.Misuse, DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107940452), New Object() {If(disposing, StringResolver.Lookup(-2107940828), StringResolver.Lookup(-2107940780)), _lockHandle}))
                    End If
                Catch
                End Try
                Try
                    ' A non-Ok result leaves the handle set. With _disposed then true, no method
                    ' here will try to release it again.
                    If NativeMethods2.UnlockDatabase(_lockHandle) = ResultCode.Ok Then
                        _lockHandle = IntPtr.Zero
                    End If
                Catch
                End Try
            End If
        Finally
            _disposed = True
        End Try
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Dispose2(False)
        Finally
            MyBase.Finalize()
        End Try
    End Sub
End Class
