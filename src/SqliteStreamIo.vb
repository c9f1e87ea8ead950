' Bridges a managed Stream to native read and write callbacks that work alongside
' System.Data.SQLite connection flags. GetReadCallback and GetWriteCallback create their delegates
' on first use and keep them in fields, so each call returns the same instance, which stays
' reachable while this object is referenced. ReadFromStream and WriteToStream copy bytes between
' the native buffer and the stream. They turn any exception into an I/O error code and log it only
' when the stored flags enable callback exception logging. Dispose drops the stream and delegates;
' after that the getters throw, and delegates already handed out return Misuse because the stream
' is gone.
Imports System.Data.SQLite
Imports System.Globalization

Friend NotInheritable Class SqliteStreamIo
    Implements IDisposable

    Private _stream As IO.Stream, _flags As SQLiteConnectionFlags, _readCallback As NativeMethods2.SqliteReadCallback, _writeCallback As NativeMethods2.SqliteWriteCallback,
        _disposed As Boolean

    ''' <summary>
    ''' The stream is not checked here; a Nothing stream makes both callbacks return Misuse.
    ''' </summary>
    Public Sub New(stream As IO.Stream, flags As SQLiteConnectionFlags)
        _stream = stream
        _flags = flags
    End Sub

    Private Function GetFlags() As SQLiteConnectionFlags
        Return _flags
    End Function

    Public Function GetReadCallback() As NativeMethods2.SqliteReadCallback
        CheckDisposed()
        ' Created once on first request; later calls return the cached delegate.
        If _readCallback Is Nothing Then
            _readCallback = New NativeMethods2.SqliteReadCallback(AddressOf ReadFromStream)
        End If
        Return _readCallback
    End Function

    Public Function GetWriteCallback() As NativeMethods2.SqliteWriteCallback
        CheckDisposed()
        If _writeCallback Is Nothing Then
            _writeCallback = New NativeMethods2.SqliteWriteCallback(AddressOf WriteToStream)
        End If
        Return _writeCallback
    End Function

    ''' <summary>
    ''' count is in-out: on entry the number of bytes wanted, on return the number read. Asking for
    ''' 4096 with 100 bytes left copies 100 and sets count to 100. At end of stream count becomes 0
    ''' and the result is still Ok; a count of zero or less is left unchanged.
    ''' </summary>
    Private Function ReadFromStream(context As IntPtr, buffer As IntPtr, ByRef count As Integer) As ResultCode
        Try

            ' Reading the field once means the null check and the later use see the same
            ' reference.
            Dim stream As IO.Stream = _stream

            If stream Is Nothing Then Return ResultCode.Misuse

            If count > 0 Then

                Dim bytes = New Byte(count - 1) {}
                Dim bytesRead = stream.Read(bytes, 0, count)
                ' With a zero buffer the bytes are still consumed from the stream and count is
                ' still updated, but nothing is copied.
                If bytesRead > 0 AndAlso buffer <> IntPtr.Zero Then Runtime.InteropServices.Marshal.Copy(bytes, 0, buffer, bytesRead)
                count = bytesRead
            End If
            Return ResultCode.Ok

        Catch ex As Exception
            ' The inner Try keeps a logging failure from escaping the callback; control then falls
            ' through to return IoErr_Read.
            Try
                If DiagnosticsHelper.IsLogCallbackExceptionEnabled(GetFlags()) Then
                    SqliteLogging.Log(-2146233088, DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107960582), New Object() {StringResolver.Lookup(-2107918027), ex}))
                End If
            Catch

            End Try
        End Try

        Return ResultCode.IoErr_Read
    End Function

    ''' <summary>
    ''' Copies count bytes from the native buffer into a managed array and writes them; with a zero
    ''' buffer, count zero bytes are written instead.
    ''' </summary>
    Private Function WriteToStream(context As IntPtr, buffer As IntPtr, count As Integer) As ResultCode
        Try

            Dim stream As IO.Stream = _stream

            If stream Is Nothing Then Return ResultCode.Misuse

            If count > 0 Then
                Dim bytes = New Byte(count - 1) {}
                If buffer <> IntPtr.Zero Then Runtime.InteropServices.Marshal.Copy(buffer, bytes, 0, count)

                stream.Write(bytes, 0, count)
            End If
            ' Flush runs on every successful call, even when count is zero or less, so data
            ' reaches the underlying stream before Ok is returned.
            stream.Flush()
            Return ResultCode.Ok

        Catch ex As Exception
            Try
                ' Same logging rule as the read callback, with a different lookup key for the
                ' operation name.
                If DiagnosticsHelper.IsLogCallbackExceptionEnabled(GetFlags()) Then
                    SqliteLogging.Log(-2146233088, DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107960582), New Object() {StringResolver.Lookup(-2107918079), ex}))
                End If
            Catch

            End Try
        End Try

        Return ResultCode.IoErr_Write

    End Function

    Public Sub Dispose() _
        Implements IDisposable.Dispose
        ReleaseResources(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub CheckDisposed()

        If _disposed Then Throw New ObjectDisposedException(GetType(SqliteStreamIo).Name)
    End Sub

    ''' <summary>
    ''' Fields are cleared only on the Dispose path; the finalizer path just marks the object
    ''' disposed. The Finally sets the flag on every call, so later calls find it already set.
    ''' </summary>
    Private Sub ReleaseResources(disposing As Boolean)
        Try

            If Not _disposed Then
                If disposing Then
                    If _readCallback IsNot Nothing Then
                        _readCallback = Nothing
                    End If
                    If _writeCallback IsNot Nothing Then _writeCallback = Nothing
                    If _stream IsNot Nothing Then _stream = Nothing
                End If
            End If
        Finally
            _disposed = True
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when Dispose was not called, since Dispose suppresses finalization.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Try
            ReleaseResources(False)
        Finally
            MyBase.Finalize()
        End Try
    End Sub
End Class
