' Searches storage devices in parallel for two kinds of on-disk header records and logs what it
' finds. SendToHost resets the shared lists, casts each item to StorageDevice2, starts one thread
' per device with its list index, waits for all threads, then logs every collected ScanResult.
' Each thread runs ScanDevice, which reads the first 1048576 bytes of its device and, when the
' device is larger, its last 1048576 bytes. At each 512-byte step whose first byte is 252 or 169,
' it overlays both a FileEntryHeader and a VolumeHeader on the bytes there. Every header that
' reports itself valid is logged field by field and added to Results as a ScanResult under a lock.
' The lists are shared, so overlapping calls to SendToHost would clear each other's work.
Imports System.Runtime.InteropServices

''' <summary>
''' All members are Shared; the class holds no instance state.
''' </summary>
Public NotInheritable Class SectorScanner
#Region "Properties"
    ''' <summary>
    ''' Device i sits at the same index as thread i; SendToHost adds a device before starting its
    ''' thread, so the index each thread receives already exists in this list.
    ''' </summary>
    Private Shared Devices As List(Of StorageDevice2) = New List(Of StorageDevice2)
    Private Shared Threads As List(Of Threading.Thread) = New List(Of Threading.Thread)
    ''' <summary>
    ''' Written concurrently by all scanning threads, each Add under SyncLock Results; SendToHost
    ''' reads it only after every thread has joined.
    ''' </summary>
    Private Shared Results As List(Of ScanResult) = New List(Of ScanResult)
#End Region

#Region "Methods"
    ''' <summary>
    ''' Runs on a worker thread for the device at the given index of Devices.
    ''' </summary>
    Private Shared Sub ScanDevice(index As Integer)
        Dim buffer As Byte()

        Dim device As StorageDevice2 = Devices.Item(index)

        ' ReDim takes the upper bound, so the buffer holds 1048576 bytes.
        ReDim buffer(1024 * 1024 - 1)

        ' Fills the buffer from device offset 0; the head pass below scans only these bytes.
        device.TryReadCached(0, buffer, buffer.Length, 0, 0)

        ' Candidates start every 512 bytes at 0, 512, and so on up to 1044480, which is 2041
        ' positions. Every start keeps at least 4096 bytes after it, and the Trace.Assert calls
        ' below check that against each structure's marshalled size.
        For position = 0 To buffer.Length - 4096 Step 512

            Dim source As StorageDevice2 = device
            Dim data As Byte() = buffer
            ' baseOffset is the buffer's position on the device, 0 for this pass, so baseOffset +
            ' offset is the absolute byte offset that goes into logs and results.
            Dim baseOffset As Long = 0
            Dim offset As Long = position

            Dim header As FileEntryHeader = Nothing
            Dim volume As VolumeHeader = Nothing
            Dim result As ScanResult = Nothing
            Dim info As ScanResult = Nothing

            ' A first-byte filter: only these two values lead to parsing. Both structures are then
            ' read from the same start, so one position can produce two results.
            If data(CInt(offset)) = 252 OrElse data(CInt(offset)) = 169 Then

                header = New FileEntryHeader
                volume = New VolumeHeader

                Dim pinned As GCHandle = Nothing
                Dim address As IntPtr = Nothing
                ' Confirms the buffer holds a whole FileEntryHeader from offset onward before raw
                ' memory is read there.
                Trace.Assert(data.Length >= offset + Marshal.SizeOf(Of FileEntryHeader)(header))
                ' Pinning stops the garbage collector from moving the array while its raw address
                ' is in use. The handle is freed as soon as the copy is done and is pinned again
                ' for the second structure.
                pinned = GCHandle.Alloc(data, GCHandleType.Pinned)
                address = pinned.AddrOfPinnedObject()
                ' Copies the bytes at offset into the existing header instance rather than
                ' creating a new one.
                Marshal.PtrToStructure(Of FileEntryHeader)(New IntPtr(address.ToInt64() + offset), header)
                pinned.Free()

                pinned = Nothing
                address = Nothing
                Trace.Assert(data.Length >= offset + Marshal.SizeOf(Of VolumeHeader)(volume))
                pinned = GCHandle.Alloc(data, GCHandleType.Pinned)
                address = pinned.AddrOfPinnedObject()
                Marshal.PtrToStructure(Of VolumeHeader)(New IntPtr(address.ToInt64() + offset), volume)
                pinned.Free()

                Dim valid As Boolean = header.IsValid

                If valid Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108034670), source.DisplayName, baseOffset + offset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    With header
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034441), .MajorVersion, .MinorVersion, .PatchVersion, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034523), .SetId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034560), .CreationTime, .UpdateTime, .State, .Flags, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034321), .Level, .ChunkSize, .MemberCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034348), .SizeKb, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034385), .StartOffset, .Capacity, .Checksum, .Events, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108033685), .ActiveCount, .WorkingCount, .FailedCount, .Depth, .SpareCount, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End With
                    result = New ScanResult
                    result.Label = header.Label
                    result.Source = source
                    result.Kind = header.Level
                    result.StartOffset = header.StartOffset
                    result.Capacity = header.Capacity
                    result.Count = CInt(header.MemberCount)
                    result.Depth = CInt(header.Depth)
                    ' With SizeKb 0 the size falls back to the absolute offset of the header, so a
                    ' header found at 8192 gives 8192. Otherwise SizeKb is widened to Long before
                    ' multiplying, so 2048 gives 2097152 without Integer overflow.
                    result.Size = If(header.SizeKb = 0, baseOffset + offset, CLng(header.SizeKb) * 1024)
                    ' File entry headers carry no data shift, so Delta is 0 for every result from
                    ' this branch.
                    result.Delta = 0

                    SyncLock Results
                        Results.Add(result)
                    End SyncLock
                End If

                ' Checked whether or not the file entry header was valid, so one position can add
                ' two results.
                If volume.IsValid Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108034960), source.DisplayName, baseOffset + offset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    With volume
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034299), .Label, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034293), .Kind, .StartOffset, .MemberCount, .CapacitySectors, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034104), .HeaderSector, .DataOffset, .DataSize, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        ' MemberRoles is indexed by the header's own MemberIndex field.
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034169), .MemberIndex, .MemberRoles(CInt(.MemberIndex)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End With
                    info = New ScanResult
                    info.Label = volume.Label
                    info.Source = source
                    info.Kind = volume.Kind
                    info.StartOffset = volume.StartOffset
                    ' CapacitySectors is multiplied by 512, so 2000 becomes 1024000; DataSize
                    ' below is scaled the same way.
                    info.Capacity = volume.CapacitySectors * 512
                    info.Count = CInt(volume.MemberCount)
                    info.Depth = volume.Depth
                    info.Size = volume.DataSize * 512
                    ' Multiplications run first, then the subtraction and addition from left to
                    ' right. A header found at 8192 with HeaderSector 8 and DataOffset 2048 gives
                    ' 8192 - 4096 + 1048576 = 1052672.
                    info.Delta = baseOffset + offset - volume.HeaderSector * 512 + volume.DataOffset * 512

                    SyncLock Results
                        Results.Add(info)
                    End SyncLock
                End If
            End If
        Next

        ' The tail pass runs only when the device is larger than the buffer, so a device of at
        ' most 1048576 bytes is scanned once. For sizes between one and two buffers the windows
        ' overlap, and a header in the overlap is reported by both passes.
        If device.GetSize() > buffer.Length Then

            ' Refills the same buffer with the device's last 1048576 bytes, overwriting the
            ' head-pass data, which is no longer needed.
            device.TryReadCached(device.GetSize() - buffer.Length, buffer, buffer.Length, 0, 0)

            ' Mirrors the head-pass loop line for line except for baseOffset, so any change to
            ' parsing or result building must be made in both loops.
            For position = 0 To buffer.Length - 4096 Step 512
                Dim source As StorageDevice2 = device
                Dim data As Byte() = buffer
                ' For a 10485760-byte device baseOffset is 9437184, so a header at position 512 is
                ' reported at 9437696.
                Dim baseOffset As Long = device.GetSize() - buffer.Length
                Dim offset As Long = position

                Dim header As FileEntryHeader = Nothing
                Dim volume As VolumeHeader = Nothing
                Dim result As ScanResult = Nothing
                Dim info As ScanResult = Nothing

                If data(CInt(offset)) = 252 OrElse data(CInt(offset)) = 169 Then

                    header = New FileEntryHeader
                    volume = New VolumeHeader

                    Dim pinned As GCHandle = Nothing
                    Dim address As IntPtr = Nothing
                    Trace.Assert(data.Length >= offset + Marshal.SizeOf(Of FileEntryHeader)(header))
                    pinned = GCHandle.Alloc(data, GCHandleType.Pinned)
                    address = pinned.AddrOfPinnedObject()
                    Marshal.PtrToStructure(Of FileEntryHeader)(New IntPtr(address.ToInt64() + offset), header)
                    pinned.Free()

                    pinned = Nothing
                    address = Nothing
                    Trace.Assert(data.Length >= offset + Marshal.SizeOf(Of VolumeHeader)(volume))
                    pinned = GCHandle.Alloc(data, GCHandleType.Pinned)
                    address = pinned.AddrOfPinnedObject()
                    Marshal.PtrToStructure(Of VolumeHeader)(New IntPtr(address.ToInt64() + offset), volume)
                    pinned.Free()

                    Dim valid As Boolean = header.IsValid

                    If valid Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034670), source.DisplayName, baseOffset + offset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        With header
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108034441), .MajorVersion, .MinorVersion, .PatchVersion, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108034523), .SetId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108034560), .CreationTime, .UpdateTime, .State, .Flags, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108034321), .Level, .ChunkSize, .MemberCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108034348), .SizeKb, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108034385), .StartOffset, .Capacity, .Checksum, .Events, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108033685), .ActiveCount, .WorkingCount, .FailedCount, .Depth, .SpareCount, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End With
                        result = New ScanResult
                        result.Label = header.Label
                        result.Source = source
                        result.Kind = header.Level
                        result.StartOffset = header.StartOffset
                        result.Capacity = header.Capacity
                        result.Count = CInt(header.MemberCount)
                        result.Depth = CInt(header.Depth)
                        ' Same SizeKb fallback as the head pass, but the absolute offset now
                        ' includes the tail baseOffset.
                        result.Size = If(header.SizeKb = 0, baseOffset + offset, CLng(header.SizeKb) * 1024)
                        result.Delta = 0

                        SyncLock Results
                            Results.Add(result)
                        End SyncLock
                    End If

                    If volume.IsValid Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108034960), source.DisplayName, baseOffset + offset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        With volume
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108034299), .Label, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108034293), .Kind, .StartOffset, .MemberCount, .CapacitySectors, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108034104), .HeaderSector, .DataOffset, .DataSize, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108034169), .MemberIndex, .MemberRoles(CInt(.MemberIndex)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End With
                        info = New ScanResult
                        info.Label = volume.Label
                        info.Source = source
                        info.Kind = volume.Kind
                        info.StartOffset = volume.StartOffset
                        info.Capacity = volume.CapacitySectors * 512
                        info.Count = CInt(volume.MemberCount)
                        info.Depth = volume.Depth
                        info.Size = volume.DataSize * 512
                        ' Same delta rule as the head pass, using the tail-based absolute offset.
                        info.Delta = baseOffset + offset - volume.HeaderSector * 512 + volume.DataOffset * 512

                        SyncLock Results
                            Results.Add(info)
                        End SyncLock
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Scans every device on its own thread and logs each superblock found.
    ''' </summary>
    Friend Shared Sub SendToHost(items As List(Of Object))
        ' Clearing first keeps devices, threads and results from an earlier call out of this one.
        Devices.Clear()
        Threads.Clear()
        Results.Clear()
        For i As Integer = 0 To items.Count - 1
            ' DirectCast throws InvalidCastException for an item that is not a StorageDevice2; an
            ' empty list starts no threads and logs nothing.
            Devices.Add(DirectCast(items(i), StorageDevice2))
            ' RunScan matches ParameterizedThreadStart, which lets the index travel as the
            ' thread's start argument.
            Threads.Add(New Threading.Thread(AddressOf ThreadStartHolder.Instance.RunScan))
            ' i is boxed into the Object start argument, and each thread starts as soon as it is
            ' created, so scans run while later threads are still being set up.
            Threads(i).Start(i)
        Next
        ' Joining every thread before reading Results is what lets the unlocked loop below see all
        ' additions.
        For Each worker As Threading.Thread In Threads
            worker.Join()
        Next
        ' Results are in the order the threads added them, so entries of different devices may
        ' interleave; within one device, head-pass results precede tail-pass ones and offsets
        ' ascend.
        For Each result As ScanResult In Results
            TraceLog.WriteToFile(result.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next
    End Sub
#End Region

#Region "Nested Types"
    <Serializable>
    Friend NotInheritable Class ThreadStartHolder
        Public Shared ReadOnly Instance As New ThreadStartHolder

        Public Shared ThreadEntry As Threading.ParameterizedThreadStart

        ''' <summary>
        ''' CInt turns the boxed index back into an Integer; an argument CInt cannot convert throws.
        ''' </summary>
        Friend Sub RunScan(a As Object)
            SectorScanner.ScanDevice(CInt(a))
        End Sub
    End Class

    ''' <summary>
    ''' One header found by ScanDevice; both header branches fill the same fields.
    ''' </summary>
    Private NotInheritable Class ScanResult
        Friend Source As StorageDevice2

        Friend Label As String

        Friend Kind As Integer

        Friend StartOffset As Long

        Friend Count As Integer

        Friend Depth As Integer

        Friend Delta As Long

        Friend Size As Long

        Friend Capacity As Long

        Public Overrides Function ToString() As String
            ' Source is set on every result ScanDevice builds, so it is never Nothing here;
            ' Capacity and Size go through SizeFormatter.FormatSize, and the other fields are
            ' passed raw.
            Return String.Format(StringResolver.Lookup(-2108034808), Source.DisplayName, Label, Kind, StartOffset, Count, Depth, SizeFormatter.FormatSize(Capacity), Delta, SizeFormatter.FormatSize(Size))
        End Function
    End Class
#End Region

End Class
