' Wraps a file-backed disk image so that reads can be made to fail on chosen blocks. Two shared
' settings choose which reads fail: a random rate and a fixed byte interval, both read once in the
' shared constructor. A read that is picked fills the caller's buffer with FillPattern, or with
' zeros, and returns False without reaching the base class. AttachChild either creates a file at a
' given size or opens an existing one and stores its length in Position. IsRangeUnreadable asks
' the file system for allocated ranges under a lock, and several members pass Me to the script
' dispatcher.
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class ByteMaskFilter
    Inherits FileBackedDiskBase

    ''' <summary>
    ''' Starts True in the constructor and is what HasPendingFlag reports.
    ''' </summary>
    Private _pendingFlag As Boolean
    ''' <summary>
    ''' Gates IsRangeUnreadable: while False, that method answers False without querying the file
    ''' system. It starts False in the constructor.
    ''' </summary>
    Private _allocatedRangesSupported As Boolean
    ''' <summary>
    ''' Taken by IsRangeUnreadable, so only one allocated-range query runs on this instance at a
    ''' time.
    ''' </summary>
    Private _ioLock As SizeFormatter.LockHandle

    Sub New()
        MyBase.New
        Me._pendingFlag = True
        Me._allocatedRangesSupported = False
        Me._ioLock = New SizeFormatter.LockHandle()
    End Sub

    ''' <summary>
    ''' Zero disables random failures. The shared constructor sets it from configuration.
    ''' </summary>
    Private Shared _randomBadSectorRate As Integer = 0
    ''' <summary>
    ''' Holds an interval in bytes, not sectors. Zero disables interval failures.
    ''' </summary>
    Private Shared _badSectorInterval As Long = 0

    Shared Sub New()
        Dim sectorsOptions As String = String.Empty

        ' sectorsOptions is reused for both settings, and a blank value keeps the default of zero.
        ' Integer.Parse throws on non-numeric text, which surfaces as a type initialization
        ' failure for the class.
        If Configuration2.TryGetValue(StringResolver.Lookup(-2108148371), sectorsOptions) Then
            If Not String.IsNullOrWhiteSpace(sectorsOptions) Then
                _randomBadSectorRate = Integer.Parse(sectorsOptions)
                Call TraceLog.LogMessage(StringResolver.Lookup(-2108148416), _randomBadSectorRate, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End If

        If Configuration2.TryGetValue(StringResolver.Lookup(-2108148480), sectorsOptions) Then
            If Not String.IsNullOrWhiteSpace(sectorsOptions) Then
                ' Shifting left by 9 multiplies by 512, turning a sector count into bytes: a
                ' setting of 8 gives 4096.
                _badSectorInterval = Long.Parse(sectorsOptions) << 9
                Call TraceLog.LogMessage(StringResolver.Lookup(-2108148252), _badSectorInterval, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End If
    End Sub

    Protected Overrides Function TryReadAt(ByVal sourceLocation As Long, ByVal buffer() As Byte, ByVal length As Long, ByVal bufferOffset As Integer, ByVal bytesCopied As Integer) As Boolean
        Dim patternIndex As Integer
        Dim lastIndex As Long
        Dim index As Long

        ' This check runs before the interval rule, so a read can fail here even at an offset the
        ' interval would pass. Returning False skips the base read, so bytesCopied is never passed
        ' on.
        If (_randomBadSectorRate > 0) AndAlso (Helpers.NextRandomLong(_randomBadSectorRate) = 0) Then
            ' Simulate an unreadable block at random
            If FillPattern.Pattern.Length = 0 Then
                Call NativeCrypto.Zerofill(buffer, bufferOffset, CInt(length))
            Else
                patternIndex = 0
                lastIndex = bufferOffset + length - 1
                ' The pattern repeats cyclically over exactly length bytes from bufferOffset: a
                ' 3-byte pattern over 5 bytes writes p0 p1 p2 p0 p1. A length of 0 leaves the
                ' buffer untouched.
                For index = bufferOffset To lastIndex
                    buffer(CInt(index)) = FillPattern.Pattern(patternIndex)
                    patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                Next
            End If
            Return False
        End If

        ' Only the read's start offset is tested, so offset 0 always fails. With a 4096-byte
        ' interval, a read at 8192 fails, while one at 8704 passes even though it spans 12288.
        If (_badSectorInterval > 0) AndAlso (sourceLocation Mod _badSectorInterval = 0) Then
            ' Simulate an unreadable block at every configured interval
            If FillPattern.Pattern.Length = 0 Then
                Call NativeCrypto.Zerofill(buffer, bufferOffset, CInt(length))
            Else
                patternIndex = 0
                lastIndex = bufferOffset + length - 1
                For index = bufferOffset To lastIndex
                    buffer(CInt(index)) = FillPattern.Pattern(patternIndex)
                    patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                Next
            End If
            Return False
        End If

        ' Reads picked by neither rule go to the base class unchanged.
        Return MyBase.TryReadAt(sourceLocation, buffer, length, bufferOffset, bytesCopied)
    End Function

    Protected Overrides Function HasPendingFlag() As Boolean
        Return Me._pendingFlag
    End Function

    Friend Overrides Function IsReady() As Boolean
        ' A successful attach leaves a valid handle, because the open paths throw instead of
        ' keeping an invalid one.
        Return Handle <> NativeMethods3.InvalidHandleValue
    End Function

    Friend Overrides Sub Refresh()
        Dim args As Object() = New Object(0) {}
        args(0) = Me
        ' Passes this instance as the only argument, and the key string selects the dispatched
        ' routine.
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "qO<n?T:VTa", args)
    End Sub

    Friend Overrides Function GetDetectionKey() As String
        Return String.Format(StringResolver.Lookup(-2108148315), Me._deviceId)
    End Function

    Friend Overrides Function GetWindowSize() As Long
        ' Position holds the image length set by AttachImage or UpdateSize, so the window covers
        ' the whole file.
        Return Position
    End Function

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return StorageDevice2.DiskKind.RawImage
    End Function

    Friend Overrides Sub PopulateListView(ByVal listView As System.Windows.Forms.ListView)
        Dim args As Object() = New Object(1) {}
        args(0) = Me
        args(1) = listView
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "Gab%fT:VVR", args)
    End Sub

    Public Overrides Property DisplayName As String
        Get
            Return _deviceId
        End Get
        Set(ByVal value As String)
            Dim args As Object() = New Object(1) {}
            args(0) = Me
            args(1) = value
            ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "DOQu\T:VVA", args)
        End Set
    End Property

    ''' <summary>
    ''' Opens the image file for reading; any offset can be read.
    ''' </summary>
    Private Sub AttachImage(ByVal iso As String)
        _deviceId = iso
        _alignment = 1L
        ' A failed open throws with the path as the message. On success, the file's byte length is
        ' stored in Position.
        If Not ReadRawUnreadableCheckEveryLevel() Then
            Throw New Helpers.DataException(iso)
        End If
        If Not NativeMethods3.GetFileSizeEx(Handle, Position) Then
            Throw New Helpers.DataException(StringResolver.Lookup(-2108053398) & Marshal.GetLastWin32Error())
        End If
    End Sub

    Private Sub AttachImageAtCluster(ByVal deviceName As String, ByVal cluster As Long)
        Dim args As Object() = New Object(2) {}
        args(0) = Me
        args(1) = deviceName
        args(2) = cluster
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "4.;S)T:VSa", args)
    End Sub

    ''' <summary>
    ''' Creates the image file for writing, replacing any file of that name, at its full size.
    ''' </summary>
    Private Sub AttachImageWithSize(ByVal deviceName As String, ByVal sizeInBytes As Long)
        _deviceId = deviceName
        _alignment = 1L
        ' Win32 values: read and write access, shared read/write, create always, overlapped I/O.
        Handle = NativeMethods3.CreateFile(deviceName, &HC0000000UI, 3UI, IntPtr.Zero, 2UI, &H40000000UI, IntPtr.Zero)
        If Handle = NativeMethods3.InvalidHandleValue Then
            Throw New Helpers.DataException(StringResolver.Lookup(-2108053061) & Marshal.GetLastWin32Error())
        End If
        ' Sizing right after CreateFile gives the new file its full length before any write.
        UpdateSize(sizeInBytes)
    End Sub

    Friend Overrides Sub AttachChild(ByVal name As String, ByVal accessMode As StorageDevice2.AccessMode, ByVal accessMode2 As StorageDevice2.AccessMode2, ByVal length As Long, ByVal parentDevice As StorageDevice2)
        ' Only Write creates the file, and every other access mode opens an existing image.
        If accessMode = StorageDevice2.AccessMode.Write Then
            AttachImageWithSize(name, length)
        Else
            AttachImage(name)
        End If
    End Sub

    Friend Overrides ReadOnly Property IsMounted As Boolean
        Get
            Dim args As Object() = New Object(0) {}
            args(0) = Me
            Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "/t88rT:VTa", args), Boolean)
        End Get
    End Property

    Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
        Return StringResolver.Lookup(-2108148731)
    End Function

    ''' <summary>
    ''' Sets the image file's length and the device size to value.
    ''' </summary>
    Friend Overrides Sub UpdateSize(ByVal value As Long)
        Dim newPosition As Long = 0
        ' Move method 0 measures from the start of the file, so value is an absolute length.
        ' SetEndOfFile then truncates or extends the file to that point: 1048576 leaves a file of
        ' exactly 1 MiB.
        NativeMethods3.SetFilePointerEx(Handle, value, newPosition, 0UI)
        NativeMethods3.SetEndOfFile(Handle)
        Position = value
    End Sub

    Friend Overrides Function IsFormatDetected() As Boolean
        ' Every file is accepted as a raw image without probing its contents.
        Return True
    End Function

    Friend Overrides Function IsRangeUnreadable(ByVal rangeOffset As Long, ByVal rangeLength As Long) As Boolean
        Dim result As Boolean
        Dim inBuffer As IntPtr
        Dim inBufferSize As Integer
        Dim outBuffer As IntPtr
        Dim outBufferSize As Integer
        Dim lastError As Integer

        If Not Me._allocatedRangesSupported Then
            result = False
        Else
            ' FSCTL_QUERY_ALLOCATED_RANGES
            Dim ioctlControlCode As UInteger = 606415UI

            SyncLock Me._ioLock
                Dim bytesReturned As UInteger
                Dim req As IoControlRequest
                req = Nothing
                req.FileOffset = rangeOffset
                req.Length = rangeLength

                ' The request is two 64-bit fields, 16 bytes, copied into unmanaged memory because
                ' DeviceIoControl takes raw pointers.
                inBufferSize = Marshal.SizeOf(Of IoControlRequest)()
                inBuffer = Marshal.AllocHGlobal(inBufferSize)
                Marshal.StructureToPtr(Of IoControlRequest)(req, inBuffer, False)

                ' This holds up to 256 returned ranges of 16 bytes each. If more overlap the
                ' request, the call fails with the more-data error handled below.
                outBufferSize = 4096
                outBuffer = Marshal.AllocHGlobal(outBufferSize)

                Try
                    bytesReturned = 0UI

                    If NativeMethods3.DeviceIoControl(Me.Handle, ioctlControlCode, inBuffer, CUInt(inBufferSize), outBuffer, CUInt(outBufferSize), bytesReturned, IntPtr.Zero) Then
                        ' Zero bytes back means no allocated range overlaps the request, so the
                        ' range holds no stored data and counts as unreadable.
                        If bytesReturned = 0 Then
                            ' No allocated data in the range
                            result = True
                        Else
                            result = False
                        End If

                        ' Exit Try still runs the Finally block, so both buffers are freed on
                        ' every path, including the throw below.
                        Exit Try
                    End If

                    lastError = Marshal.GetLastWin32Error()

                    If lastError = 234 Then
                        ' More data: allocated ranges exist in the range
                        result = False
                        Exit Try
                    End If

                    ' Any other error is raised with its Win32 code appended to the message.
                    Throw New Helpers.DataException(StringResolver.Lookup(-2108148499) & lastError)
                Finally
                    Call Marshal.FreeHGlobal(inBuffer)
                    Call Marshal.FreeHGlobal(outBuffer)
                End Try
            End SyncLock
        End If

        Return result
    End Function

    ''' <summary>
    ''' The range that FSCTL_QUERY_ALLOCATED_RANGES asks about: offset and length in bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure IoControlRequest
        ''' <summary>
        ''' Sequential layout keeps FileOffset before Length with no reordering, matching the Win32
        ''' input structure this control code reads.
        ''' </summary>
        Friend FileOffset As Long
        Friend Length As Long
    End Structure

End Class
