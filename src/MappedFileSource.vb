' Opens a file path through CreateFile as a read source, records its size as the window size, and
' then lets the subclass finish setup in OnOpened. The display name is derived from the device id
' and cannot be set. Refresh does nothing, and readiness and format detection always report True.
Imports System.Runtime.InteropServices

Friend MustInherit Class MappedFileSource
    Inherits FileBackedDiskBase

    ''' <summary>
    ''' This size is read once when the file is attached and is not updated afterwards.
    ''' </summary>
    Private _windowSize As Long
    Protected _currentOffset As Long
    Protected _lastOffset As Long

    Protected MustOverride Sub OnOpened()

    Public Overrides Property DisplayName As String
        Get
            ' A looked-up prefix followed by _deviceId; the setter always throws.
            Return StringResolver.Lookup(-2108053008) & _deviceId
        End Get
        Set(ByVal value As String)
            Throw New InvalidOperationException(StringResolver.Lookup(-2108053052))
        End Set
    End Property

    Friend Overrides Function GetWindowSize() As Long
        Return _windowSize
    End Function

    Friend Overrides Sub AttachChild(ByVal path As String, ByVal mode As StorageDevice2.AccessMode, ByVal mode2 As StorageDevice2.AccessMode2, ByVal offset As Long, ByVal parent As StorageDevice2)
        ' Only access mode 0 is accepted.
        If mode <> 0 Then
            Throw New NotImplementedException()
        End If

        ' The log call comes before _deviceId is replaced, so it records the previous id.
        TraceLog.WriteToFile(StringResolver.Lookup(-2108053086), _deviceId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _deviceId = path
        ' On failure, the handle equals InvalidHandleValue and the last Win32 error code is
        ' appended to the exception message.
        Handle = NativeMethods3.CreateFile(_deviceId, &H80000000UI, 3UI, IntPtr.Zero, 3UI, &H40000000UI, IntPtr.Zero)
        _alignment = 1L
        If Handle = NativeMethods3.InvalidHandleValue Then
            Dim errorCode As Integer = Marshal.GetLastWin32Error()
            Throw New Helpers.DataException(StringResolver.Lookup(-2108053061) & errorCode)
        End If
        ' Position receives the file size, which becomes the window size.
        If Not NativeMethods3.GetFileSizeEx(Handle, Position) Then
            Dim errorCode As Integer = Marshal.GetLastWin32Error()
            Throw New Helpers.DataException(StringResolver.Lookup(-2108053398) & errorCode)
        End If
        _windowSize = Position
        ' The subclass hook runs only after the handle and size were obtained.
        OnOpened()
    End Sub

    Friend Overrides Sub Refresh()

    End Sub

    Friend Overrides Function IsReady() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Delegates to the base read unchanged.
    ''' </summary>
    Friend Overrides Function TryReadRaw(ByVal position As Long, ByVal buffer() As Byte, ByVal count As Long, ByVal expectedBytes As Integer, ByVal flags As Integer) As Boolean
        Return MyBase.TryReadRaw(position, buffer, count, expectedBytes, flags)
    End Function

    Friend Overrides Function IsFormatDetected() As Boolean
        Return True
    End Function

End Class
