Imports System.Runtime.InteropServices

Friend NotInheritable Class MemoryPressureMonitor
    ''' <summary>
    ''' Guards _caches and the tick-based cache scan. RegisterCache, UnregisterCache, LogCacheSizes
    ''' and both cache passes in MonitorLoop take it, so the list never changes while it is being
    ''' iterated.
    ''' </summary>
    Private Shared _lock As New SizeFormatter.LockHandle
    Private Shared _totalMemory As Long
    Private Shared _lowThreshold As Long
    Private Shared _highThreshold As Long
    Private Shared _availableTarget As Long
    Private Shared _criticalLimit As Long
    Private Shared _emergencyLimit As Long
    Private Shared _heapTarget As Long
    ''' <summary>
    ''' Starts as Expand and is overwritten only by MonitorLoop when its once-per-second evaluation
    ''' picks a different mode. GetCurrentMode reads it without taking _lock.
    ''' </summary>
    Private Shared _mode As MemoryMode = MemoryMode.Expand

    ''' <summary>
    ''' Advances by one on each monitor pass, about once per second. Caches stamp it through
    ''' RecordUsage, and idleness is measured in these ticks, not in wall time.
    ''' </summary>
    Private Shared _tick As Long
    Private Shared _caches As New List(Of ICacheStatistics)
    ''' <summary>
    ''' Starts at construction time, so the first Reduce back-off cannot run until more than 60
    ''' seconds after the class is first used.
    ''' </summary>
    Private Shared _lastBackoff As Date = Date.UtcNow

    ''' <summary>
    ''' Runs once, before the first use of any shared member. It derives all limits from total
    ''' physical memory and then starts the monitor. Example with 16 GiB: low 1.6 GiB, high 3.2 GiB,
    ''' critical 14.4 GiB, emergency 12.8 GiB.
    ''' </summary>
    Shared Sub New()
        _totalMemory = CLng(SystemInformation.GetComputer().Info.TotalPhysicalMemory)
        _lowThreshold = _totalMemory \ 10
        _highThreshold = _totalMemory \ 5
        _criticalLimit = _totalMemory - _lowThreshold
        _emergencyLimit = _totalMemory - _highThreshold

        Dim s As String = String.Empty
        Dim l As Long
        ' A configured whole number of GiB replaces both heap limits. For example, 10 gives a
        ' critical limit of 10 GiB and an emergency limit of 9 GiB. The available-memory
        ' thresholds still come from physical RAM, and a value that fails to parse is ignored.
        If Configuration2.TryGetValue("Tortanix.Memory.UpperLimitGB", s) Then
            If Long.TryParse(s, l) Then
                _criticalLimit = l * 1073741824
                _emergencyLimit = (l * 1073741824 * 9) \ 10
            End If
        End If

        ' These targets are the midpoints between each pair of limits. A Reduce back-off aims for
        ' them rather than for the limits themselves, so memory is not pushed straight back to a
        ' boundary. With 16 GiB and no setting, the targets are 2.4 GiB available and 13.6 GiB of
        ' heap.
        _availableTarget = (_lowThreshold + _highThreshold) \ 2
        _heapTarget = (_criticalLimit + _emergencyLimit) \ 2

        Dim monitor As New Threading.Thread(AddressOf MonitorLoop)
        ' As a background thread, the endless loop does not keep the process alive at shutdown.
        monitor.IsBackground = True
        monitor.Start()
    End Sub

    Friend Shared Function GetCurrentMode() As MemoryMode
        Return _mode
    End Function

    Friend Shared Sub RegisterCache(ByVal cache As ICacheStatistics)
        SyncLock _lock
            _caches.Add(cache)
        End SyncLock
    End Sub

    Friend Shared Sub UnregisterCache(ByVal cache As ICacheStatistics)
        SyncLock _lock
            _caches.Remove(cache)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each pass first expires idle caches, then classifies memory pressure, and finally, under
    ''' Reduce, asks caches to shed bytes. The loop repeats only while Helpers.TraceEnabled is
    ''' False.
    ''' </summary>
    Private Shared Sub MonitorLoop()
        TraceLog.WriteToFile("Memory Allocation: LowTH={0}, HighTH={1}, Emergency={2}, Critical={3}",
                SizeFormatter.FormatSize(_lowThreshold), SizeFormatter.FormatSize(_highThreshold), SizeFormatter.FormatSize(_emergencyLimit), SizeFormatter.FormatSize(_criticalLimit),
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Do
            Threading.Thread.Sleep(1000)
            Dim released As Boolean = False

            Dim i As Integer
            SyncLock _lock
                For i = 0 To _caches.Count - 1
                    _caches(i).RecordUsage(_tick)
                    ' A cache untouched for more than 300 ticks and still holding bytes is emptied
                    ' completely, not trimmed. Only caches with a positive byte count take part,
                    ' so empty idle caches do not trigger a collection.
                    If _tick - _caches(i).GetLastUsage() > 300 Then
                        Dim queued As Long = _caches(i).GetCachedBytes()
                        If queued > 0 Then
                            TraceLog.WriteToFile("{0}: QueuedBytes={1}",
                                    _caches(i).GetStatusText(), SizeFormatter.FormatSize(queued),
                                    Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            _caches(i).Clear()
                            released = True
                        End If
                    End If
                Next
                _tick += 1
            End SyncLock

            ' After an idle-cache clear, the pass collects garbage and skips pressure evaluation.
            ' The next sample is then taken on the reduced heap instead of on memory that is only
            ' waiting to be collected.
            If released Then
                CollectGarbage()
                Continue Do
            End If

            ' The mode rules leave a gap between thresholds, which acts as hysteresis. Reduce wins
            ' if the heap exceeds the critical limit or available memory drops below the low
            ' threshold. Expand needs both a heap below the emergency limit and available memory
            ' above the high threshold. Anything in between is Steady.
            Dim mode As MemoryMode = MemoryMode.Steady
            Dim heapSize As Long = GC.GetTotalMemory(False)
            Dim available As Long = CLng(SystemInformation.GetComputer().Info.AvailablePhysicalMemory)
            If heapSize > _criticalLimit OrElse available < _lowThreshold Then
                mode = MemoryMode.Reduce
            ElseIf heapSize < _emergencyLimit AndAlso available > _highThreshold Then
                mode = MemoryMode.Expand
            End If

            ' A change is logged and stored only when the newly computed mode differs from the
            ' current one, so staying in the same mode produces no log lines.
            If mode <> GetCurrentMode() Then
                TraceLog.LogMessage("Memory Pressure Changed: {0} -> {1}", GetCurrentMode(), mode,
                        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                _mode = mode
            End If

            If mode = MemoryMode.Reduce Then
                ' Back-off runs at most once per 60 seconds. In the meantime the mode can stay
                ' Reduce without repeatedly draining caches.
                If Date.UtcNow.Subtract(_lastBackoff).TotalSeconds > 60 Then

                    Dim availableShortfall As Long = _availableTarget - available
                    Dim heapExcess As Long = heapSize - _heapTarget
                    ' The larger of the two gaps decides how much to release, and the result is
                    ' floored at zero. Example: 1 GiB available against a 2.4 GiB target is a 1.4
                    ' GiB shortfall. A 5 GiB heap against a 13.6 GiB target is negative, so 1.4
                    ' GiB is requested.
                    Dim toRelease As Long = Math.Max(0, Math.Max(availableShortfall, heapExcess))
                    Dim clock As New UptimeClock
                    TraceLog.WriteToFile("backing off at a total: {0}", SizeFormatter.FormatSize(CLng(SystemInformation.GetComputer().Info.AvailablePhysicalMemory)),
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    SyncLock _lock
                        Dim totalReleased As Long = 0
                        Dim activeCount As Integer = 0
                        For i = 0 To _caches.Count - 1
                            If _caches(i).GetCachedBytes() > 0 Then
                                activeCount += 1
                            End If
                        Next
                        ' The request is split evenly by the number of caches currently holding
                        ' bytes, and that share is passed to every registered cache. With 1.4 GiB
                        ' and two non-empty caches, each ReleaseMemory call asks for 0.7 GiB. When
                        ' no cache holds bytes, nothing is requested.
                        If activeCount > 0 Then
                            For i = 0 To _caches.Count - 1
                                Dim releasedBytes As Long = _caches(i).ReleaseMemory(toRelease \ activeCount)
                                totalReleased += releasedBytes
                                TraceLog.WriteToFile("queue {0} with {1} bytes", SizeFormatter.FormatSize(releasedBytes), _caches(i).GetStatusText(),
                                        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Next
                        End If

                        ' The back-off time is stamped inside the lock and before the collection,
                        ' so the 60-second window counts from this attempt whatever was actually
                        ' freed.
                        _lastBackoff = Date.UtcNow
                        CollectGarbage()
                        TraceLog.WriteToFile("backed off {0} bytes ({1} queued bytes)", SizeFormatter.FormatSize(toRelease), SizeFormatter.FormatSize(totalReleased),
                                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End SyncLock
                End If
            End If

        Loop While Not Helpers.TraceEnabled

    End Sub

    ''' <summary>
    ''' Runs two rounds of waiting for finalizers and then collecting. Objects made unreachable by
    ''' finalizers from the first round can be reclaimed in the second round. Before and after heap
    ''' sizes are logged in whole MiB.
    ''' </summary>
    Private Shared Sub CollectGarbage()
        Dim clock As New UptimeClock
        Dim beforeMb As Long = GC.GetTotalMemory(False) \ 1048576
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        Dim afterMb As Long = GC.GetTotalMemory(False) \ 1048576
        TraceLog.WriteToFile("Collecting garbage:{0}MB->{1}MB", beforeMb, afterMb, clock.ElapsedSeconds,
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Friend Shared Sub LogCacheSizes()
        SyncLock _lock
            For i As Integer = 0 To _caches.Count - 1
                If _caches(i).GetCachedBytes() > 0 Then
                    ' For each cache that holds bytes, the second value written is the number of
                    ' ticks since that cache last recorded usage.
                    TraceLog.WriteToFile("{0}: QueuedBytes={1}", _caches(i).GetStatusText(), _tick - _caches(i).GetLastUsage(),
                            Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' If total physical memory is below the fixed threshold, it shows an error dialog and logs the
    ''' reason. It then closes the current device window, setting CloseWithoutAsking before Close is
    ''' called.
    ''' </summary>
    Friend Shared Sub CheckMinimumMemory()
        If CLng(SystemInformation.GetComputer().Info.TotalPhysicalMemory) < 8283750400L Then
            Dialogs.CreateMessage(StringResolver.Lookup(-2108033165), StringResolver.Lookup(-2108033240), System.Windows.MessageBoxImage.Hand)
            TraceLog.LogMessage("must have at least 8GB of RAM to operate",
                    Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            DisplayHelpers._currentDevice.CloseWithoutAsking = True
            DisplayHelpers._currentDevice.Close()
        End If
    End Sub

    Friend Shared Function HasEnoughMemory() As Boolean
        ' This threshold is independent of the one in CheckMinimumMemory, and the comparison is
        ' inclusive.
        Return SystemInformation.GetComputer().Info.TotalPhysicalMemory >= 15728640000L
    End Function

    ''' <summary>
    ''' MonitorLoop is the only writer of the current mode. Reduce also enables the timed back-off.
    ''' </summary>
    Friend Enum MemoryMode
        Expand = 0
        Steady = 1
        Reduce = 2
    End Enum

End Class

''' <summary>
''' Reads a sparse disk image by mapping each fixed-size grain of the virtual disk to a byte offset
''' in the backing file. The map is built once in OnOpened, and TryReadAt and IsRangeUnreadable both
''' depend on it.
''' </summary>
Friend NotInheritable Class SparseImageStream
    Inherits MappedFileSource

    Private _displayName As String = "SFTP Disk"
    Private _diskKind As StorageDevice2.DiskKind = StorageDevice2.DiskKind.VmdkKdmv
    ''' <summary>
    ''' Indexed by grain number, it holds each grain's byte offset in the backing source, where 0
    ''' means the grain is unallocated. It stays empty until OnOpened fills it.
    ''' </summary>
    Protected _grainOffsets As Long() = New Long() {}

    Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
        Return _displayName
    End Function

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return _diskKind
    End Function

    Friend Overrides Function GetDetectionKey() As String
        Return $"VMWARE CAPHD {_deviceId}B"
    End Function

    ''' <summary>
    ''' Loads the header from offset 0 and validates it. It then reads the grain directory and every
    ''' grain table into _grainOffsets. Any invalid field or failed read throws
    ''' InvalidOperationException, so a stream that opens successfully always has a complete map.
    ''' </summary>
    Protected Overrides Sub OnOpened()

        Dim header As New SparseExtentHeader
        Dim chunkLength As Long
        Dim tableCount As Long
        Dim entryIndex As Integer
        Dim entryBytes() As Byte
        Dim writeOffset As Long
        Dim chunkStart As Long
        Dim tableIndex As Integer
        ' The buffer is sized to the marshalled size of the explicit-layout header, so exactly the
        ' bytes the structure maps are read.
        Dim headerBytes(Marshal.SizeOf(header) - 1) As Byte

        ReadBlock(0, headerBytes, headerBytes.Length, 0, 0)

        Dim source As Byte() = headerBytes
        Dim sourceOffset As Long = 0
        Dim tableBytes() As Byte
        Dim directory() As UInteger
        Dim entries() As UInteger
        Dim tableOffset As Long
        Dim target As SparseExtentHeader = header

        Dim pinned As GCHandle = Nothing
        Dim pointer As IntPtr = Nothing
        Trace.Assert(source.Length >= sourceOffset + Marshal.SizeOf(target))
        ' The array is pinned so its address stays fixed while PtrToStructure copies from it.
        ' Because target and header are the same object, the fields land in header. The handle is
        ' freed immediately afterwards.
        pinned = GCHandle.Alloc(source, GCHandleType.Pinned)
        pointer = pinned.AddrOfPinnedObject()
        Marshal.PtrToStructure(New IntPtr(pointer.ToInt64() + sourceOffset), target)
        pinned.Free()

        TraceLog.WriteToFile(StringResolver.Lookup(-2108122115), header.ToString(),
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        If header._magicNumber <> &H564D444BUI Then
            Throw New InvalidOperationException("invalid magic id")

        ElseIf (header._flags And &HFFFFFFFFFFFFFFFCUL) <> 0UL Then
            Throw New InvalidOperationException("unknown flags (&h" & header._flags.ToString("x"))
        End If
        ' The upper bound keeps grain size times 512 from overflowing a Long. _currentOffset then
        ' holds the grain size in bytes, for example 128 sectors giving 65536.
        If header._grainSizeSectors <= 0 OrElse header._grainSizeSectors > Long.MaxValue \ 512 Then
            Throw New InvalidOperationException("invalid grain size.")
        End If
        _currentOffset = header._grainSizeSectors * 512
        If header._grainTableCoverage <> 512 Then
            Throw New InvalidOperationException("invalid sector size.")
        End If
        Position = header._descriptorOffsetSectors * 512
        ' _lastOffset counts whole grains in the source. Example: a 10 MiB source with 64 KiB
        ' grains gives 160. The upper bound keeps grain count times 4 within an Integer array
        ' length, which the table buffers below rely on.
        _lastOffset = GetSize() \ _currentOffset
        If _lastOffset <= 0 OrElse _lastOffset > Integer.MaxValue \ 4 Then
            Throw New InvalidOperationException("invalid grain count.")
        End If
        If header._gdOffsetSectors < 0 OrElse header._gdOffsetSectors > Long.MaxValue \ 512 Then
            Throw New InvalidOperationException("invalid grain directory offset.")
        End If

        ReDim _grainOffsets(CInt(_lastOffset - 1))

        ' This is the number of grain tables, rounded up because each table covers 512 grains.
        ' Example: 1000 grains needs one full table plus a partial one, giving 2 tables.
        tableCount = _lastOffset \ header._grainTableCoverage
        If _lastOffset Mod header._grainTableCoverage <> 0 Then
            tableCount += 1
        End If
        TraceLog.WriteToFile("Total Count: {0}, primary table size: {1}, blocks gtroup offset: {2}",
                _lastOffset, tableCount, header._gdOffsetSectors * 512,
                Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ReDim tableBytes(CInt(tableCount * 4 - 1))
        ReDim directory(CInt(tableCount - 1))
        If Not ReadBlock(header._gdOffsetSectors * 512, tableBytes, tableBytes.Length, 0, 0) Then
            Throw New InvalidOperationException("grain directory read failed.")
        End If
        ' Directory entries are raw 32-bit sector numbers, copied byte-for-byte out of the read
        ' buffer.
        System.Buffer.BlockCopy(tableBytes, 0, directory, 0, CInt(tableCount * 4))

        ReDim entryBytes(CInt(_lastOffset * 4 - 1))
        ReDim entries(CInt(_lastOffset - 1))

        ' Tables that sit back to back in the source are merged into a single read. Example with
        ' 2048-byte tables: directory sectors 100, 104 and 200 start a chunk at 100. Sector 104
        ' lies exactly at its end, so the chunk grows to 4096 bytes. Sector 200 does not, so the
        ' 4096 bytes are read and a new chunk starts.
        writeOffset = 0
        chunkStart = CLng(directory(0)) * 512
        chunkLength = header._grainTableCoverage * 4
        For tableIndex = 1 To CInt(tableCount - 1)
            tableOffset = CLng(directory(tableIndex)) * 512
            If tableOffset <> chunkStart + chunkLength Then
                ' Each read is capped at the space left in entryBytes. That way the last table,
                ' which may cover fewer than 512 grains, does not write past the entry buffer.
                If Not ReadBlock(chunkStart, entryBytes, Math.Min(chunkLength, entryBytes.Length - writeOffset), CInt(writeOffset), 0) Then
                    Throw New InvalidOperationException("grain table read failed.")
                End If
                writeOffset += chunkLength
                chunkStart = tableOffset
                chunkLength = header._grainTableCoverage * 4
            Else
                chunkLength += header._grainTableCoverage * 4
            End If
        Next

        ' The chunk still open when the loop ends is read here, unless the buffer is already full.
        If chunkLength > 0 AndAlso writeOffset < entryBytes.Length Then
            If Not ReadBlock(chunkStart, entryBytes, Math.Min(chunkLength, entryBytes.Length - writeOffset), CInt(writeOffset), 0) Then
                Throw New InvalidOperationException("grain table read failed.")
            End If
        End If

        System.Buffer.BlockCopy(entryBytes, 0, entries, 0, entryBytes.Length)

        For entryIndex = 0 To CInt(_lastOffset - 1)
            ' Entry values 0 and 1 both map to 0, meaning unallocated. Any other value is a sector
            ' number and becomes a byte offset when multiplied by 512.
            If entries(entryIndex) < 2 Then
                _grainOffsets(entryIndex) = 0
            Else
                _grainOffsets(entryIndex) = CLng(entries(entryIndex)) * 512
            End If
        Next

    End Sub

    ''' <summary>
    ''' First checks the request through TryReadFull. It then copies the request grain by grain,
    ''' with unallocated grains read as zeros. On any failure, the whole requested span is
    ''' overwritten with FillPattern (or zeros when the pattern is empty) and False is returned.
    ''' </summary>
    Protected Overrides Function TryReadAt(offset As Long, buffer() As Byte, count As Long, bufferOffset As Integer, timeout As Integer) As Boolean
        Dim chunk As Long
        Dim distance As Long
        Dim grain As Long
        Dim inGrain As Long
        Dim startOffset As Integer
        Dim totalCount As Long
        Dim sourceOffset As Long
        Dim clock As UptimeClock
        Dim patternIndex As Integer
        Dim index As Long

        If Not TryReadFull(offset, buffer, count, bufferOffset, StorageDevice2.AccessMode.Normal) Then
            patternIndex = 0
            If FillPattern.Pattern.Length = 0 Then
                NativeCrypto.Zerofill(buffer, bufferOffset, CInt(count))
            Else
                patternIndex = 0
                For index = bufferOffset To bufferOffset + count - 1
                    buffer(CInt(index)) = FillPattern.Pattern(patternIndex)
                    patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                Next
            End If
            Return False
        End If

        ' A timeout of 0 means the instance default, _timeoutMs.
        If timeout = 0 Then
            timeout = _timeoutMs
        End If

        SyncLock _readBuffers
            ' Statistics are kept under the _readBuffers lock. A read that does not start where
            ' the previous one ended increments _queuedBytesPeak and adds the jump distance to
            ' _slowOperations. _elapsedBase then marks the end of this read.
            distance = Math.Abs(offset - _elapsedBase)
            If distance <> 0 Then
                _queuedBytesPeak += 1
            End If
            _slowOperations += distance
            _elapsedBase = offset + count

            startOffset = bufferOffset
            totalCount = count
            clock = New UptimeClock
            ' Each chunk ends at the request end or the grain boundary, whichever comes first.
            ' Example with 65536-byte grains, offset 70000 and count 100000: grain 1 gets 61072
            ' bytes from in-grain offset 4464, then grain 2 gets the remaining 38928.
            While count > 0
                inGrain = offset Mod _currentOffset
                chunk = Math.Min(count, _currentOffset - inGrain)
                grain = offset \ _currentOffset
                ' A grain beyond the map fails the whole request. The fill starts at startOffset,
                ' so chunks already copied are overwritten as well.
                If grain >= _grainOffsets.Length Then
                    patternIndex = 0
                    If FillPattern.Pattern.Length = 0 Then
                        NativeCrypto.Zerofill(buffer, startOffset, CInt(totalCount))
                    Else
                        patternIndex = 0
                        For index = startOffset To startOffset + totalCount - 1
                            buffer(CInt(index)) = FillPattern.Pattern(patternIndex)
                            patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                        Next
                    End If
                    Return False
                End If

                ' An unallocated grain is served as zeros, with no read from the source.
                If _grainOffsets(CInt(grain)) = 0 Then
                    Array.Clear(buffer, bufferOffset, CInt(chunk))
                Else
                    sourceOffset = _grainOffsets(CInt(grain)) + inGrain

                    If Not ReadBlock(sourceOffset, buffer, chunk, bufferOffset, timeout) Then
                        patternIndex = 0
                        If FillPattern.Pattern.Length = 0 Then
                            NativeCrypto.Zerofill(buffer, startOffset, CInt(totalCount))
                        Else
                            patternIndex = 0
                            For index = startOffset To startOffset + totalCount - 1
                                buffer(CInt(index)) = FillPattern.Pattern(patternIndex)
                                patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                            Next
                        End If
                        Return False
                    End If
                End If

                offset += chunk
                count -= chunk
                bufferOffset = CInt(bufferOffset + chunk)
            End While
            ' Bytes and elapsed time are recorded only for fully successful reads. Every failure
            ' path returns before reaching this point.
            Threading.Interlocked.Add(_bytesTransferred, totalCount)
            RecordElapsed(clock.Elapsed)
        End SyncLock

        Return True

    End Function

    ''' <summary>
    ''' Returns True only if every grain touched by the range lies beyond the map or is unallocated.
    ''' It stops at the first allocated grain it finds. A zero or negative length returns True
    ''' without checking any grain.
    ''' </summary>
    Friend Overrides Function IsRangeUnreadable(offset As Long, length As Long) As Boolean
        Dim inGrain As Long
        Dim chunk As Long
        Dim grain As Long

        While length > 0
            inGrain = offset Mod _currentOffset
            chunk = Math.Min(length, _currentOffset - inGrain)
            grain = offset \ _currentOffset

            If grain < _grainOffsets.Length AndAlso _grainOffsets(CInt(grain)) <> 0 Then
                Return False
            End If

            offset += chunk
            length -= chunk

        End While

        Return True
    End Function

    ''' <summary>
    ''' Fields sit at the fixed byte offsets given in the attributes, with no padding. Longs that
    ''' start at offsets such as 12 and 20 therefore map exactly onto the packed on-disk header
    ''' bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private NotInheritable Class SparseExtentHeader
        <FieldOffset(0)> Friend _magicNumber As UInteger
        <FieldOffset(4)> Friend _versionNumber As UInteger
        <FieldOffset(8)> Friend _flags As UInteger
        <FieldOffset(12)> Friend _descriptorOffsetSectors As Long
        <FieldOffset(20)> Friend _grainSizeSectors As Long
        <FieldOffset(28)> Friend _descriptorSize As Long
        <FieldOffset(36)> Friend _capacity As Long
        <FieldOffset(44)> Friend _grainTableCoverage As Integer
        <FieldOffset(48)> Friend _redundantGdOffset As Long
        <FieldOffset(56)> Friend _gdOffsetSectors As Long

        ''' <summary>
        ''' Joins each field with its label from StringResolver. Most numbers use a format string
        ''' from the same lookup, while the magic, version, flags and capacity use hex.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return StringResolver.Lookup(-2108122259) & StringResolver.Lookup(-2108122675) & _magicNumber.ToString("x") & StringResolver.Lookup(-2108082850) &
                   StringResolver.Lookup(-2108122659) & _versionNumber.ToString("x") & StringResolver.Lookup(-2108082850) &
                   StringResolver.Lookup(-2108122707) & _flags.ToString("x") & StringResolver.Lookup(-2108082850) &
                   StringResolver.Lookup(-2108122696) & _descriptorOffsetSectors.ToString(StringResolver.Lookup(-2108051296)) & StringResolver.Lookup(-2108082850) &
                   StringResolver.Lookup(-2108122741) & _grainSizeSectors.ToString(StringResolver.Lookup(-2108051296)) & StringResolver.Lookup(-2108082850) &
                   StringResolver.Lookup(-2108123034) & _descriptorSize.ToString(StringResolver.Lookup(-2108051296)) & StringResolver.Lookup(-2108082850) &
                   StringResolver.Lookup(-2108122245) & _capacity.ToString("x") & StringResolver.Lookup(-2108082850) &
                   StringResolver.Lookup(-2108122275) & _grainTableCoverage.ToString(StringResolver.Lookup(-2108051296)) & StringResolver.Lookup(-2108082850) &
                   StringResolver.Lookup(-2108122327) & _redundantGdOffset.ToString(StringResolver.Lookup(-2108051296)) & StringResolver.Lookup(-2108082850) &
                   StringResolver.Lookup(-2108122363) & _gdOffsetSectors.ToString(StringResolver.Lookup(-2108051296)) & StringResolver.Lookup(-2108082850)
        End Function

    End Class

End Class
