' Reads and writes a device through an overlapped Win32 handle, using one request structure whose
' unmanaged copy is passed to ReadFile, WriteFile and DeviceIoControl, plus a pinned 4 MiB bounce
' buffer. ReadBlock splits a read into throttled chunks, and ReadChunk aligns each chunk to
' _alignment, reading straight into the caller's array when it can; TryReadRaw sends data through
' WriteAligned and WriteBlock. Each call waits on the request's event when the result is
' ERROR_IO_PENDING. Reads and writes hold _readBuffers because every call reuses the buffer and
' the request.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading

Friend MustInherit Class NativeBuffer3
    Inherits StorageDevice2
    Implements System.IDisposable

    Protected Handle As IntPtr = NativeMethods3.InvalidHandleValue
    Protected Position As Long
    ''' <summary>
    ''' New Byte(4194303) gives 4,194,304 bytes, which matches the 4 MiB cap on each aligned read in
    ''' ReadChunk.
    ''' </summary>
    Protected Buffer As Byte() = New Byte(4194303) {}
    ''' <summary>
    ''' Stays pinned for the object's lifetime so BufferAddress remains valid for native calls;
    ''' DisposeHandles releases the pin.
    ''' </summary>
    Protected Pin As GCHandle = GCHandle.Alloc(Buffer, GCHandleType.Pinned)
    Protected BufferAddress As IntPtr = Pin.AddrOfPinnedObject()
    Protected Request As NativeMethods3.NativeRequest = Nothing
    Protected RequestPtr As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Set in the constructor to point 16 bytes into the unmanaged request, where ReadChunk writes
    ''' the 64-bit offset.
    ''' </summary>
    Protected RequestSizePtr As IntPtr
    ''' <summary>
    ''' Shared by every instance; a nonzero value caps reads at that many MiB per second, enforced
    ''' by Throttle in 100 ms windows.
    ''' </summary>
    Private Shared _throttleMegabytes As Long = 0L
    ''' <summary>
    ''' Size of each piece that ReadBlock passes to ReadChunk: 2 MiB by default, or 64 KiB once
    ''' throttling is configured.
    ''' </summary>
    Private Shared _chunkSize As Long = 2097152L
    Private _windowStart As DateTime = Now
    Private _windowBytes As Long = 0L
    Private _pendingFlag As Boolean = False
    Private _emptyBuffer As Byte() = New Byte(-1) {}
    ''' <summary>
    ''' Keys of slow device calls that have already been logged; the set is shared across instances,
    ''' so each key is logged once per process.
    ''' </summary>
    Private Shared _slowCallKeys As New System.Collections.Generic.HashSet(Of String)
    Private _disposed As Boolean

    Friend Sub New()
        ' An auto-reset event that starts unsignalled and is signalled by the overlapped calls
        ' that receive RequestPtr.
        Request.EventHandle = NativeMethods3.CreateEvent(IntPtr.Zero, False, False, Nothing)
        RequestPtr = Marshal.AllocHGlobal(Marshal.SizeOf(Of NativeMethods3.NativeRequest)(Request))
        RequestSizePtr = IntPtr.Add(RequestPtr, 16)
        ' The native calls read this unmanaged copy, so any later change to Request must be
        ' written back into it.
        Marshal.StructureToPtr(Of NativeMethods3.NativeRequest)(Request, RequestPtr, False)
    End Sub

    Shared Sub New()
        Dim value As String = String.Empty

        ' When the throttle setting is present, it also shrinks chunks to 64 KiB so the limit is
        ' applied in small steps.
        If Configuration2.TryGetValue(StringResolver.Lookup(-2108140821), value) Then
            _throttleMegabytes = CInt(value)
            _chunkSize = 65536L
        End If
    End Sub

    Friend Overrides Function GetSize() As Long
        Return Position
    End Function

    ''' <summary>
    ''' Returns False on the first failed or short chunk, leaving the rest of the range unread;
    ''' ReadBlock then overwrites the whole range.
    ''' </summary>
    Private Function ReadChunk(ByVal offset As Long, ByVal data() As Byte, ByVal count As Long, ByVal dataOffset As Integer, ByVal timeout As Integer) As Boolean
        If offset < 0L Then
            ' Bytes before the device start are zero-filled instead of read; for example, offset
            ' -100 with count 300 clears 100 bytes and reads the other 200 from offset 0.
            Dim skip As Long = Math.Min(count, 0L - offset)
            offset += skip
            Array.Clear(data, dataOffset, CInt(skip))
            dataOffset = CInt(dataOffset + skip)
            count -= skip
        End If

        While count > 0L
            ' Worked example with _alignment 512, offset 1000 and count 3000: head is 488, length
            ' 3488 is rounded up to 3584, the read starts at 512, and 3000 bytes are copied from
            ' buffer index 488.
            Dim head As Long = offset Mod _alignment
            Dim length As Long = Math.Min(4194304L, count + head)
            Dim alignedOffset As Long = offset - head
            Dim tail As Long = length Mod _alignment

            If tail > 0L Then length += (_alignment - tail)

            Trace.Assert(length <= 4194304L, StringResolver.Lookup(-2108160711))
            Trace.Assert((length Mod _alignment) = 0L, StringResolver.Lookup(-2108140806))
            Trace.Assert((alignedOffset Mod _alignment) = 0L, StringResolver.Lookup(-2108140852))

            Dim sourceIndex As Long = head
            Dim copied As Long = Math.Min(count, length - head)
            Dim direct As Boolean = False
            Dim target As IntPtr = BufferAddress
            Dim started As DateTime
            Dim bytesRead As Integer
            Dim pinned As GCHandle = Nothing

            ' Only a chunk that starts aligned and needs its full rounded length is read straight
            ' into the pinned caller array, which skips the copy from Buffer.
            If sourceIndex = 0L AndAlso copied = length Then
                direct = True
                pinned = GCHandle.Alloc(data, GCHandleType.Pinned)
                target = IntPtr.Add(pinned.AddrOfPinnedObject(), dataOffset)
            End If

            started = DateTime.UtcNow
            Try
                Request.Offset = alignedOffset
                ' The native call receives RequestPtr, so the offset must be written into that
                ' unmanaged copy; updating Request.Offset alone would not change it.
                Marshal.WriteInt64(RequestSizePtr, alignedOffset)
                bytesRead = 0
                If Not NativeMethods3.ReadFile(Handle, target, CInt(length), bytesRead, RequestPtr) Then
                    Select Case Marshal.GetLastWin32Error()
                        ' A failed call whose last error is 0 is treated like a success.
                        Case 0
                        ' 997 is ERROR_IO_PENDING, the overlapped read is still in flight; a
                        ' nonzero WaitForSingleObject result, a failed GetOverlappedResult or a short transfer fails the chunk.
                        Case 997
                            If NativeMethods3.WaitForSingleObject(Request.EventHandle, timeout) <> 0UI Then
                                NativeMethods3.CancelIo(Handle)
                                Return False
                            End If
                            If Not NativeMethods3.GetOverlappedResult(Handle, RequestPtr, bytesRead, False) Then
                                Return False
                            End If
                            If bytesRead <> length Then
                                Return False
                            End If
                        Case Else
                            Return False
                    End Select
                End If

                ' Counts the full aligned length, including padding bytes that are not copied to
                ' the caller.
                Interlocked.Add(_bytesTransferred, length)
            Finally
                If direct Then
                    pinned.Free()
                End If
                ' Also runs on failure, so every attempt is timed and the pin on the caller's
                ' array is always released.
                RecordElapsed(DateTime.UtcNow.Subtract(started))
            End Try

            If Not direct Then
                ' On the bounce-buffer path, only the requested bytes from head onward are copied
                ' out.
                Array.Copy(Buffer, sourceIndex, data, CLng(dataOffset), copied)
            End If

            count -= copied
            dataOffset = CInt(dataOffset + copied)
            offset += copied
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sleeps only when this chunk would push the current 100 ms window over its byte limit; a
    ''' chunk larger than the limit still proceeds once a fresh window starts.
    ''' </summary>
    Private Sub Throttle(ByVal bytes As Long)
        If _throttleMegabytes <> 0L Then
            ' The window limit is a tenth of the megabyte setting. With a setting of 50 it is
            ' 5,242,880 bytes, so the 81st 64 KiB chunk in one window sleeps until 0.1 s have
            ' passed.
            If (_windowBytes + bytes) > (_throttleMegabytes * 1048576L \ 10L) Then
                While Now.Subtract(_windowStart).TotalSeconds <= 0.1R
                    Thread.Sleep(10)
                End While
            End If

            ' A new window starts once the old one is more than 0.1 s old, and the current chunk
            ' is then counted against the new window.
            If Now.Subtract(_windowStart).TotalSeconds > 0.1R Then
                _windowStart = Now
                _windowBytes = 0L
            End If
            _windowBytes += bytes
        End If
    End Sub

    ''' <summary>
    ''' On any failure the whole requested range, not just the failed chunk, is overwritten with
    ''' FillPattern.Pattern repeated from its first byte, or zeros when it is empty, and False is
    ''' returned.
    ''' </summary>
    Protected Function ReadBlock(ByVal offset As Long, ByVal data() As Byte, ByVal count As Long, ByVal dataOffset As Integer, ByVal timeout As Integer) As Boolean
        Dim chunk As Long
        Dim index As Integer
        Dim ok As Boolean
        Dim startIndex As Integer
        Dim total As Long
        Dim fillTarget As Byte()
        Dim fillStart As Long
        Dim fillLength As Long
        Dim patternIndex As Integer
        Dim fillEnd As Long
        Dim fillIndex As Long

        If count = 0L Then Return True

        ' When TryReadWindow returns False, no chunk is read and the fill happens at once.
        If Not TryReadWindow(offset, data, count, dataOffset, Nothing) Then
            fillTarget = data
            fillStart = dataOffset
            fillLength = count
            patternIndex = 0
            If FillPattern.Pattern.Length = 0 Then
                NativeCrypto.Zerofill(fillTarget, CInt(fillStart), CInt(fillLength))
            Else
                patternIndex = 0
                fillEnd = fillStart + fillLength - 1L
                For fillIndex = fillStart To fillEnd
                    fillTarget(CInt(fillIndex)) = FillPattern.Pattern(patternIndex)
                    patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                Next
            End If
            Return False
        End If

        ' A timeout of 0 selects the instance default _timeoutMs.
        If timeout = 0 Then timeout = _timeoutMs
        startIndex = dataOffset
        total = count
        ok = True
        ' Held across all chunks because ReadChunk reuses Buffer and Request for every read.
        SyncLock _readBuffers
            While count > 0L
                chunk = Math.Min(count, _chunkSize)
                Throttle(chunk)

                ' And, unlike AndAlso, still calls ReadChunk after a failure, so later chunks are
                ' read before the whole range is filled.
                ok = ok And ReadChunk(offset, data, chunk, dataOffset, timeout)
                offset += chunk
                dataOffset = CInt(dataOffset + chunk)
                count -= chunk
            End While
        End SyncLock

        If Not ok Then
            fillTarget = data
            fillStart = startIndex
            fillLength = total
            patternIndex = 0
            If FillPattern.Pattern.Length = 0 Then
                NativeCrypto.Zerofill(fillTarget, CInt(fillStart), CInt(fillLength))
            Else
                patternIndex = 0
                fillEnd = fillStart + fillLength - 1L
                For fillIndex = fillStart To fillEnd
                    fillTarget(CInt(fillIndex)) = FillPattern.Pattern(patternIndex)
                    patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                Next
            End If
        ElseIf FillPattern.InjectErrors Then
            ' When FillPattern.InjectErrors is set, bytes of a successful read get one random bit flipped
            ' wherever NextRandomLong(fxt) returns 0.
            For index = startIndex To CInt(startIndex + total - 1L)
                If Helpers.NextRandomLong(CLng(FillPattern.ErrorRate)) = 0L Then
                    data(index) = CByte(CLng(data(index)) Xor (1L << CInt(Helpers.NextRandomLong(8L))))
                End If
            Next
        End If

        Return ok
    End Function

    Protected Overrides Function TryReadAt(ByVal offset As Long, ByVal data() As Byte, ByVal count As Long, ByVal dataOffset As Integer, ByVal timeout As Integer) As Boolean
        Return ReadBlock(offset, data, count, dataOffset, timeout)
    End Function

    Private Function WriteAligned(ByVal offset As Long, ByVal source As IntPtr, ByVal length As Long, ByVal timeout As Integer) As Boolean
        Trace.Assert(offset Mod _alignment = 0L)
        Trace.Assert(length Mod _alignment = 0L)

        ' Every write drops the cached signature value.
        _signatureCache = Nothing

        Return WriteBlock(offset, source, length, timeout)
    End Function

    Protected Overridable Function HasPendingFlag() As Boolean
        Return _pendingFlag
    End Function

    Private Function WriteBlock(ByVal offset As Long, ByVal source As IntPtr, ByVal length As Long, ByVal timeout As Integer) As Boolean
        ' Unlike ReadChunk, this re-marshals the whole Request so the unmanaged copy receives the
        ' new offset.
        Request.Offset = offset
        Marshal.StructureToPtr(Of NativeMethods3.NativeRequest)(Request, RequestPtr, False)
        Dim written As Integer = 0
        If Not NativeMethods3.WriteFile(Handle, source, CInt(length), written, RequestPtr) Then
            Select Case Marshal.GetLastWin32Error()
                Case 0
                Case 997
                    If NativeMethods3.WaitForSingleObject(Request.EventHandle, timeout) <> 0UI Then
                        NativeMethods3.CancelIo(Handle)
                        Return False
                    End If
                    If Not NativeMethods3.GetOverlappedResult(Handle, RequestPtr, written, False) Then
                        Return False
                    End If
                    If written <> length Then
                        Return False
                    End If
                Case Else
                    Return False
            End Select
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes count bytes of data at offset through the bounce buffer, 4 MiB at a time. Every
    ''' chunk is written even after one fails.
    ''' </summary>
    Friend Overrides Function TryReadRaw(ByVal offset As Long, ByVal data() As Byte, ByVal count As Long, ByVal dataOffset As Integer, ByVal timeout As Integer) As Boolean
        If timeout = 0 Then timeout = _timeoutMs
        Dim ok As Boolean = True
        SyncLock _readBuffers
            While count > 0L
                ' WriteAligned asserts alignment, so offset and count must be multiples of
                ' _alignment; each chunk is at most Buffer.Length bytes.
                Dim chunk As Long = Math.Min(count, CLng(Buffer.Length))
                Array.Copy(data, CLng(dataOffset), Buffer, 0L, chunk)
                ok = ok And WriteAligned(offset, BufferAddress, chunk, timeout)
                offset += chunk
                dataOffset = CInt(dataOffset + chunk)
                count -= chunk
            End While
        End SyncLock
        Return ok
    End Function

    ''' <summary>
    ''' Sends the control code to this instance's own Handle.
    ''' </summary>
    Friend Function CallNative(ByVal code As Integer, ByRef input As Object, ByVal inputSize As Integer, ByRef output As Object, ByVal outputSize As Integer, ByRef returned As Integer, ByVal timeout As Integer) As Boolean
        Return CallNative(Handle, code, input, inputSize, output, outputSize, returned, timeout)
    End Function

    ''' <summary>
    ''' Synchronized locks the instance for the whole call, so two control calls on one instance
    ''' never share the Request and its event at the same time.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Function CallNative(ByVal device As IntPtr, ByVal code As Integer, ByRef input As Object, ByVal inputSize As Integer, ByRef output As Object, ByVal outputSize As Integer, ByRef returned As Integer, ByVal timeout As Integer) As Boolean
        Dim inputPin As GCHandle = Nothing
        Dim outputPin As GCHandle = Nothing
        Dim outputPtr As IntPtr
        Dim inputPtr As IntPtr
        Dim outputAllocated As Boolean
        Dim inputAllocated As Boolean
        Dim elapsed As Double
        Dim key As String
        Dim clock As New UptimeClock()
        Try
            If timeout = 0 Then
                ' A timeout of 0 waits at least as long as both the default timeout and the poll
                ' interval.
                timeout = Math.Max(_timeoutMs, _pollIntervalMs)
            End If

            ' Control calls use offset 0, which is written into the unmanaged request before the
            ' call.
            Request.Offset = 0L
            Marshal.StructureToPtr(Of NativeMethods3.NativeRequest)(Request, RequestPtr, False)
            inputPtr = IntPtr.Zero
            outputPtr = IntPtr.Zero
            inputAllocated = False
            outputAllocated = False

            If input IsNot Nothing Then
                Try
                    inputPin = GCHandle.Alloc(input, GCHandleType.Pinned)
                    inputPtr = inputPin.AddrOfPinnedObject()
                Catch ex As Exception
                    inputAllocated = True
                    inputPtr = Marshal.AllocHGlobal(inputSize)
                    Marshal.StructureToPtr(input, inputPtr, False)
                End Try
            End If

            If output IsNot Nothing Then
                Try
                    outputPin = GCHandle.Alloc(output, GCHandleType.Pinned)
                    outputPtr = outputPin.AddrOfPinnedObject()
                Catch ex As Exception
                    outputAllocated = True
                    outputPtr = Marshal.AllocHGlobal(outputSize)
                End Try
            End If

            Try
                If NativeMethods3.DeviceIoControl(device, CUInt(code), inputPtr, CUInt(inputSize), outputPtr, CUInt(outputSize), returned, RequestPtr) Then
                    ' Only the unmanaged fallback needs copying back; a pinned output was written
                    ' in place.
                    If outputAllocated Then
                        Marshal.PtrToStructure(outputPtr, output)
                    End If
                    Return True
                End If
                If Marshal.GetLastWin32Error() <> 997 Then
                    Return False
                End If
                ' When WaitForSingleObject returns nonzero, CancelIo is called on the device and False returned; the
                ' two log lines bracket that call.
                If NativeMethods3.WaitForSingleObject(Request.EventHandle, timeout) <> 0UL Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108140842), code, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    NativeMethods3.CancelIo(device)
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108140870), code, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return False
                End If
                Dim completed As Boolean = NativeMethods3.GetOverlappedResult(device, RequestPtr, returned, False)
                If completed And outputAllocated Then
                    Marshal.PtrToStructure(outputPtr, output)
                End If
                Return completed
            Finally
                ' Each buffer is released according to how it was obtained: unmanaged memory is
                ' freed and a pin is released.
                If inputAllocated Then
                    Marshal.FreeHGlobal(inputPtr)
                ElseIf input IsNot Nothing Then
                    inputPin.Free()
                End If
                If outputAllocated Then
                    Marshal.FreeHGlobal(outputPtr)
                ElseIf output IsNot Nothing Then
                    outputPin.Free()
                End If
            End Try
        Finally
            elapsed = clock.ElapsedSeconds
            ' Calls that take over five seconds are logged once per combination of code and buffer
            ' sizes, with the collapsed stack; HashSet.Add returns False for a repeat.
            If elapsed > 5.0R Then
                SyncLock _slowCallKeys
                    key = String.Format(StringResolver.Lookup(-2108140190), code, inputSize, outputSize)
                    Dim stackText As String = CollapseStackTrace(Environment.StackTrace)
                    If _slowCallKeys.Add(key) Then
                        TraceLog.LogMessage(StringResolver.Lookup(-2108140207), key, DisplayName, elapsed, stackText, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                End SyncLock
            End If
        End Try
    End Function

    ''' <summary>
    ''' Closes the device's handle once its reads or writes are done.
    ''' </summary>
    Friend Overrides Sub Initialize()
        If Handle <> NativeMethods3.InvalidHandleValue Then
            NativeMethods3.CloseHandle(Handle)
            Handle = NativeMethods3.InvalidHandleValue
        End If
    End Sub

    Protected Overridable Sub DisposeHandles(ByVal disposing As Boolean)
        ' The flag makes any later call do nothing, so the handle, the unmanaged request and the
        ' pin are released only once.
        If Not _disposed Then
            Refresh()
            If Handle <> NativeMethods3.InvalidHandleValue Then
                NativeMethods3.CloseHandle(Handle)
            End If
            Marshal.FreeHGlobal(Me.RequestPtr)
            Pin.Free()
            Request.Dispose()
            Handle = NativeMethods3.InvalidHandleValue
        End If
        _disposed = True
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        DisposeHandles(True)
        System.GC.SuppressFinalize(Me)
    End Sub

    Friend Overrides Function IsDamaged() As Boolean
        Return True
    End Function

    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()

        ' The device must be in PageGroups.PendingPages, and its position there is appended after
        ' the base header.
        Dim index As Integer = PageGroups.PendingPages.IndexOf(Me)
        Trace.Assert(index >= 0)

        Dim scratch As Byte() = BinaryIo.Buffer
        Dim start As Integer = 0
        ' The index is written little-endian, so index 258 becomes the bytes 2, 1, 0, 0.
        scratch(start + 0) = CByte(index And 255)
        scratch(start + 1) = CByte((index >> 8) And 255)
        scratch(start + 2) = CByte((index >> 16) And 255)
        scratch(start + 3) = CByte((index >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
    End Sub

    Friend Sub ResetState()
        Throw New System.InvalidOperationException
    End Sub
End Class
