' Represents a physical disk that can be reopened by path and checked against the identity it was
' first recorded with. TryOpen does most of the work. It first releases any handle it holds, then
' opens the candidate path. It checks length, sector sizes, serial, vendor, product, revision and
' id against the stored values, and adopts the handle and path only when every check passes.
' Reopen retries the current DevicePath, while FindFreeSlot tries up to 256 numbered paths; most
' other queries and actions are forwarded to CommandRouter's invoker with this instance as the
' first argument.
Imports System.IO
Imports System.Runtime.InteropServices

Friend NotInheritable Class HardwareDevice
    Inherits DeviceBase

    Private _isLocked As Boolean = False
    ''' <summary>
    ''' TryOpen compares each identity field exactly, with no trimming or case folding, against what
    ''' the device reports, so any difference rejects the path.
    ''' </summary>
    Private _serial As String = StringLookup.GetString(750651320)
    Private _vendor As String = StringLookup.GetString(750651320)
    Private _product As String = StringLookup.GetString(750651320)
    Private _revision As String = StringLookup.GetString(750651320)
    Private _slotIndex As Integer = 0
    ''' <summary>
    ''' Compared against the identifier returned by QueryDeviceInfo; a mismatch makes TryOpen fail.
    ''' </summary>
    Private _deviceId As Long = 0
    Private _extraHandles As New List(Of IntPtr)

    ''' <summary>
    ''' The device adds itself as a single node; adding an instance already in the set leaves the
    ''' set unchanged.
    ''' </summary>
    Friend Overrides Sub CollectInto(nodes As HashSet(Of DeviceNode))
        nodes.Add(Me)
    End Sub

    ''' <summary>
    ''' The name is kept by RemovableDeviceNameProvider keyed on this instance, not in a field here.
    ''' </summary>
    Public Overrides Property DisplayName As String
        Get
            Return RemovableDeviceNameProvider.GetDisplayName(Me)
        End Get
        Set(value As String)
            RemovableDeviceNameProvider.SetDisplayName(Me, value)
        End Set
    End Property

    Protected Overrides ReadOnly Property Category As String
        Get
            Return StringLookup.GetString(750698116)
        End Get
    End Property

    ''' <summary>
    ''' The serial cannot be changed through this property, so _serial stays the value TryOpen
    ''' checks the device against.
    ''' </summary>
    Public Overrides Property Serial As String
        Get
            Return _serial
        End Get
        Set(value As String)
            Throw New InvalidOperationException
        End Set
    End Property

    Friend Overrides ReadOnly Property Title As String
        Get
            ' Built from DevicePath, so the title follows the path adopted by a successful
            ' TryOpen.
            Return String.Format(StringLookup.GetString(750698128), DevicePath)
        End Get
    End Property

    Public Overrides Property DisplayModel As String
        Get
            ' Vendor and product are trimmed only for display; TryOpen still compares the stored
            ' untrimmed values.
            Return String.Format(StringLookup.GetString(750667391), _vendor.Trim, _product.Trim).Trim
        End Get
        Set(value As String)
            Throw New NotSupportedException()
        End Set
    End Property

    Friend Overrides Sub AddToListView(lv As ListView)
        MyBase.AddToListView(lv)
    End Sub

    Friend Overrides Property ParentIcon As NativeMethods.BusType
        Get
            ' The invoker receives its arguments as an array whose first element is this instance;
            ' the setter adds the new value as the second element.
            Dim args As Object() = {Me}
            Return CType(CommandRouter.GetInvoker().InvokeFunction(CommandRouter.GetStream(), "", args), NativeMethods.BusType)
        End Get
        Set(value As NativeMethods.BusType)
            Dim args As Object() = {Me, value}
            CommandRouter.GetInvoker().InvokeSub(CommandRouter.GetStream(), ";1s[ZJ:W<_", args)
        End Set
    End Property

    Friend Overrides Sub RecordEvent(name As String, deviceEvent As DeviceNode.DeviceEvent, kind As DeviceNode.DeviceEventKind, size As Long, node As DeviceNode)
        ' All six parameters are passed in declaration order after the instance.
        Dim args As Object() = {Me, name, deviceEvent, kind, size, node}
        CommandRouter.GetInvoker().InvokeSub(CommandRouter.GetStream(), "l@anIJ:W=!", args)
    End Sub

    ''' <summary>
    ''' Retries the same path. Because TryOpen closes the current handle before trying, a failed
    ''' reopen leaves the device with no open handle.
    ''' </summary>
    Friend Overrides Function Reopen() As Boolean
        Return TryOpen(DevicePath)
    End Function

    Friend Overrides Function FindFreeSlot(usedPaths As HashSet(Of String)) As Boolean
        ' Tries indices 0 through 255 inclusive. For example, if usedPaths holds the candidates
        ' for 0 and 1, the first attempt is index 2, and the first candidate that passes TryOpen
        ' wins. Only the first attempt finds a handle to close; later attempts start from
        ' InvalidHandleValue.
        For i As Integer = 0 To 255
            Dim candidate = String.Format(StringLookup.GetString(750698471), i)
            If usedPaths.Contains(candidate) Then Continue For
            If TryOpen(candidate) Then Return True
        Next

        Return False
    End Function

    Private Function TryOpen(path As String) As Boolean
        ' Any held handle is released before the new open, and the log entry records the old path.
        If DeviceHandle <> NativeMethods.InvalidHandleValue Then
            NativeMethods.CloseHandle(DeviceHandle)
            DeviceHandle = NativeMethods.InvalidHandleValue
            Telemetry.Log(StringLookup.GetString(750698442), DevicePath, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        Dim handle As IntPtr = NativeMethods.InvalidHandleValue
        Try
            ' Opens the path with GENERIC_READ|GENERIC_WRITE, shared read/write, OPEN_EXISTING,
            ' and the no-buffering and overlapped flags.
            handle = NativeMethods.CreateFile(path, &HC0000000UI, 3UI, IntPtr.Zero, 3UI, &H60000000UI, IntPtr.Zero)
            ' A nonzero last error counts as failure even if a handle came back; the catch block
            ' then closes that handle.
            Dim lastError As Integer = Marshal.GetLastWin32Error()
            If lastError <> 0 Then
                Throw New Common.DeviceException(String.Format(StringLookup.GetString(750654434), lastError))
            End If
            If handle = NativeMethods.InvalidHandleValue Then
                Throw New Common.DeviceException(StringLookup.GetString(750654408))
            End If

            ' The reported length must equal DeviceLength exactly, so a disk of a different size
            ' at this path is rejected.
            Dim reportedLength As Long = ReadDiskLength(handle)
            If reportedLength <> DeviceLength Then
                Throw New Common.DeviceException(String.Format(StringLookup.GetString(750698250), DeviceLength, reportedLength))
            End If

            ' These defaults are passed by reference and overwritten with the values
            ' QueryDeviceInfo copies back.
            Dim reportedLogicalSize As Long = 512
            Dim reportedPhysicalSize As Long = 512
            Dim reportedSerial As String = String.Empty
            Dim reportedVendor As String = String.Empty
            Dim reportedProduct As String = String.Empty
            Dim reportedRevision As String = String.Empty
            Dim reportedBusType As Byte = 0
            Dim reportedId As Long = 0
            QueryDeviceInfo(handle, reportedLogicalSize, reportedPhysicalSize, reportedSerial, reportedVendor, reportedProduct, reportedRevision, reportedBusType, reportedId)

            ' Checks run in this order and the first mismatch throws, so the logged message names
            ' only the first field that differed.
            If reportedLogicalSize <> LogicalSectorSize Then
                Throw New Common.DeviceException(StringLookup.GetString(750698341))
            End If
            If PhysicalSectorSize <> reportedPhysicalSize Then
                Throw New Common.DeviceException(StringLookup.GetString(750698306))
            End If
            If _serial <> reportedSerial Then
                Throw New Common.DeviceException(StringLookup.GetString(750696638))
            End If
            If _vendor <> reportedVendor Then
                Throw New Common.DeviceException(StringLookup.GetString(750696577))
            End If
            If _product <> reportedProduct Then
                Throw New Common.DeviceException(StringLookup.GetString(750696678))
            End If
            If _revision <> reportedRevision Then
                Throw New Common.DeviceException(StringLookup.GetString(750696652))
            End If
            If _deviceId <> reportedId Then
                Throw New Common.DeviceException(StringLookup.GetString(750696660))
            End If

            ' Logged before assignment, so DevicePath still holds the old path while path holds
            ' the new one.
            Telemetry.Log(StringLookup.GetString(750696481), DevicePath, path, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' The handle and path are adopted only here, after every check has passed.
            DeviceHandle = handle
            DevicePath = path
            Return True
        Catch ex As Exception
            ' Closes the handle just opened so a rejected path does not keep it. DeviceHandle
            ' stays InvalidHandleValue, and the failure is logged and returned as False rather
            ' than rethrown.
            If handle <> NativeMethods.InvalidHandleValue Then NativeMethods.CloseHandle(handle)
            Telemetry.Log(StringLookup.GetString(750696474), DevicePath, path, ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return False
        End Try
    End Function

    Private Function ReadDiskLength(handle As IntPtr) As Long
        Dim args As Object() = {Me, handle}
        Return CLng(CommandRouter.GetInvoker().InvokeFunction(CommandRouter.GetStream(), "", args))
    End Function

    Friend Overrides ReadOnly Property TotalBytes As Long
        Get
            Dim args As Object() = {Me}
            Return CLng(CommandRouter.GetInvoker().InvokeFunction(CommandRouter.GetStream(), "", args))
        End Get
    End Property

    Friend Overrides ReadOnly Property Partition As DeviceNode.DevicePartition
        Get
            Dim args As Object() = {Me}
            Return CType(CommandRouter.GetInvoker().InvokeFunction(CommandRouter.GetStream(), "", args), DeviceNode.DevicePartition)
        End Get
    End Property

    Private Function DecodeString(data As Byte(), offset As Integer) As String
        Dim args As Object() = {Me, data, offset}
        Return CStr(CommandRouter.GetInvoker().InvokeFunction(CommandRouter.GetStream(), "", args))
    End Function

    Private Sub ParseIdentifyData(words As UShort(), ByRef totalSectors As Long, ByRef logicalSize As Long, ByRef physicalSize As Long)
        ' The ByRef values are placed in the argument array; the invoker can replace those
        ' elements, and Finally copies elements 2 to 4 back into the parameters even when the call
        ' throws.
        Dim args As Object() = {Me, words, totalSectors, logicalSize, physicalSize}
        Dim invoker As HostInvoker = CommandRouter.GetInvoker()
        Dim commandStream As Stream = CommandRouter.GetStream()
        Try
            invoker.InvokeSub(commandStream, "XG)CaJ:W;l", args)
        Finally
            totalSectors = CLng(args(2))
            logicalSize = CLng(args(3))
            physicalSize = CLng(args(4))
        End Try
    End Sub

    Private Sub QueryDeviceInfo(handle As IntPtr, ByRef logicalSize As Long, ByRef physicalSize As Long, ByRef serialNumber As String, ByRef vendorName As String, ByRef productName As String, ByRef revisionText As String, ByRef busKind As Byte, ByRef identifier As Long)
        ' Elements 2 to 9 map in order onto the eight ByRef parameters and are copied back in
        ' Finally, which is how TryOpen receives the reported sizes and identity.
        Dim args As Object() = {Me, handle, logicalSize, physicalSize, serialNumber, vendorName, productName, revisionText, busKind, identifier}
        Dim invoker As HostInvoker = CommandRouter.GetInvoker()
        Dim commandStream As Stream = CommandRouter.GetStream()
        Try
            invoker.InvokeSub(commandStream, "", args)
        Finally
            logicalSize = CLng(args(2))
            physicalSize = CLng(args(3))
            serialNumber = CStr(args(4))
            vendorName = CStr(args(5))
            productName = CStr(args(6))
            revisionText = CStr(args(7))
            busKind = CByte(args(8))
            identifier = CLng(args(9))
        End Try
    End Sub

    Private Sub QueryDeviceInfoFallback(handle As IntPtr, ByRef logicalSize As Long, ByRef physicalSize As Long, ByRef serialNumber As String, ByRef vendorName As String, ByRef productName As String, ByRef revisionText As String, ByRef busKind As Byte, ByRef identifier As Long)
        ' Uses the same argument layout and copy-back as QueryDeviceInfo.
        Dim args As Object() = {Me, handle, logicalSize, physicalSize, serialNumber, vendorName, productName, revisionText, busKind, identifier}
        Dim invoker As HostInvoker = CommandRouter.GetInvoker()
        Dim commandStream As Stream = CommandRouter.GetStream()
        Try
            invoker.InvokeSub(commandStream, "", args)
        Finally
            logicalSize = CLng(args(2))
            physicalSize = CLng(args(3))
            serialNumber = CStr(args(4))
            vendorName = CStr(args(5))
            productName = CStr(args(6))
            revisionText = CStr(args(7))
            busKind = CByte(args(8))
            identifier = CLng(args(9))
        End Try
    End Sub

    Friend Overrides Function CheckReady() As Boolean
        Dim args As Object() = {Me}
        Return CBool(CommandRouter.GetInvoker().InvokeFunction(CommandRouter.GetStream(), "", args))
    End Function

    Private Function HasMedia() As Boolean
        Dim args As Object() = {Me}
        Return CBool(CommandRouter.GetInvoker().InvokeFunction(CommandRouter.GetStream(), "", args))
    End Function

    Friend Overrides Sub Eject()
        Dim args As Object() = {Me}
        ' Forwards the eject request with only this instance as the argument.
        CommandRouter.GetInvoker().InvokeSub(CommandRouter.GetStream(), "fnG09J:W=/", args)
    End Sub

    Friend Overrides ReadOnly Property IsVirtual As Boolean
        Get
            ' Always False, marking this as a physical device.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Starts from a looked-up group name and can be reassigned.
    ''' </summary>
    Public Overrides Property ViewGroup As String = StringLookup.GetString(750682712)

    Protected Overrides Function ValidateBlock(offset As Long, buffer As Byte(), length As Long, start As Integer, count As Integer) As Boolean
        ' Defers block validation entirely to the base class.
        Return MyBase.ValidateBlock(offset, buffer, length, start, count)
    End Function

End Class
