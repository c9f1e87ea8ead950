' Base for disk devices backed by a file rather than hardware. It fixes the bus type to the
' file-backed virtual value, reports a fixed display model and reopens its device handle on
' request, using the Handle and _deviceId it inherits from NativeBuffer3.
Imports System.Runtime.InteropServices

Friend MustInherit Class FileBackedDiskBase
    Inherits NativeBuffer3

    Private mBusType As NativeMethods3.BusType
    Private mModel As String

    Protected Sub New()
        SetBusType(NativeMethods3.BusType.BusTypeFileBackedVirtual)
        mModel = Nothing
        ViewGroup = StringResolver.Lookup(-2108067966)
    End Sub

    ''' <summary>
    ''' Lists only itself as an owner.
    ''' </summary>
    Friend Overrides Sub CollectOwners(list As HashSet(Of StorageDevice2))
        list.Add(Me)
    End Sub

    ''' <summary>
    ''' Always returns the same looked-up name; assigning throws NotSupportedException.
    ''' </summary>
    Public Overrides Property DisplayModel As String
        Get
            Return StringResolver.Lookup(-2108067940)
        End Get
        Set(value As String)
            Throw New NotSupportedException()
        End Set
    End Property

    Friend Overrides Function GetBusType() As NativeMethods3.BusType
        Return mBusType
    End Function

    Friend Overrides Sub SetBusType(value As NativeMethods3.BusType)
        mBusType = value
    End Sub

    Public Overrides Property ViewGroup As String


    ''' <summary>
    ''' Closes any open handle and logs the device id, then opens the device path again. A nonzero
    ''' last error or an invalid handle is thrown, logged and turned into False with Handle left
    ''' invalid; on success the new handle is stored and True is returned.
    ''' </summary>
    Friend Overrides Function ReadRawUnreadableCheckEveryLevel() As Boolean
        If Handle <> NativeMethods3.InvalidHandleValue Then
            NativeMethods3.CloseHandle(Handle)
            Handle = NativeMethods3.InvalidHandleValue
            TraceLog.WriteToFile(StringResolver.Lookup(-2108068243), _deviceId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        Try
            Dim tempHandle = NativeMethods3.CreateFile(_deviceId, 2147483648UI, 3UI, IntPtr.Zero, 3UI, 1073741824UI, IntPtr.Zero)
            ' The last error is checked before the handle, so any nonzero code fails the call even
            ' when a valid handle came back.
            Dim er = Marshal.GetLastWin32Error()
            If er <> 0 Then Throw New Helpers.DataException(String.Format(StringResolver.Lookup(-2108068311), er))
            If tempHandle = NativeMethods3.InvalidHandleValue Then Throw New Helpers.DataException(StringResolver.Lookup(-2108068349))
            Handle = tempHandle
            Return True
        Catch ex As Exception
            TraceLog.WriteToFile(StringResolver.Lookup(-2108068120), _deviceId, ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Never detachable; the excluded set is not consulted.
    ''' </summary>
    Friend Overrides Function CanDetachWith(excluded As HashSet(Of String)) As Boolean
        Return False
    End Function

End Class
