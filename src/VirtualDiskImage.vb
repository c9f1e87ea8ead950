' Serves a disk whose contents are spread through a backing file, using an index file that holds
' one 64-bit backing-file offset per 4096-byte block, with 0 marking a block that reads as zeros.
' AttachChild loads that index into _blockMap. TryReadAt splits each request into per-block
' pieces, zero-fills unmapped ones, and sorts the mapped ones by file offset. It then merges
' pieces that lie close together in the backing file into larger runs, so the reads are fewer and
' bigger. Runs are read by ReadRun, up to four at a time through ParallelCopyJob, each on its own
' SegmentReader stream. The run lists are shared instance state, reused under _lock and recycled
' through _freeRuns. Static counters and histograms record how reads were split and merged.
Option Strict Off
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Friend NotInheritable Class VirtualDiskImage
    Inherits StorageDevice2
    ''' <summary>Number of 4 KB blocks in the image.</summary>
    Private _blockCount As Int64
    ''' <summary>Image file offset of each block, or 0 where the block is not allocated.</summary>
    Private _blockMap As New SparseLongMap(Of Int64)
    ''' <summary>Readers for each parallel thread.</summary>
    Private _readers(3) As SegmentReader
    ''' <summary>Bus type of this disk.</summary>
    Private _busType As NativeMethods3.BusType
    ''' <summary>
    ''' Serializes TryReadAt, which reuses the shared run lists below for every call.
    ''' </summary>
    Private _lock As New SizeFormatter.LockHandle()
    ''' <summary>
    ''' _freeRuns recycles MergedRun objects between calls. _pendingRuns holds one run per mapped
    ''' block piece of the current request, and _mergedRuns the coalesced runs actually read; both
    ''' are empty between calls.
    ''' </summary>
    Private _freeRuns As New List(Of MergedRun)
    Private _pendingRuns As New List(Of MergedRun)
    Private _mergedRuns As New List(Of MergedRun)
    Private Shared s_pageReads As Int64
    Private Shared s_zeroPages As Int64
    Private Shared s_runReads As Int64
    Private Shared s_runReadBytes As Int64
    Private Shared s_readCalls As Int64
    Private Shared s_mappedPages As Int64
    Private Shared s_mergedRunCount As Int64
    ''' <summary>
    ''' Indexed by the smallest power-of-two exponent covering a run's length: e.g. a 4096-byte run
    ''' falls in bucket 12 and a 5000-byte run in bucket 13. Lengths above 2^62 go to bucket 63.
    ''' </summary>
    Private Shared s_singleRunHistogram(63) As Int64
    Private Shared s_mergedRunHistogram(63) As Int64
    Private Shared s_requestedBytes As Int64
    Private Shared s_mappedBytes As Int64
    Private Shared s_mergedBytes As Int64
    Private _lastReadEnd As Int64 = Int64.MinValue
    Private _clock As New UptimeClock()
    Shared Sub New()
        Trace.Assert(True)
    End Sub
    Friend Sub New()
        MyBase.New()
        ' Each SegmentReader opens its own stream, so the four parallel run reads do not share a
        ' file position.
        SetBusType(NativeMethods3.BusType.BusTypeFileBackedVirtual)
        For h As Int32 = 0 To 3
            _readers(h) = New SegmentReader()
        Next
    End Sub
    Friend Overrides Sub CollectOwners(owners As HashSet(Of StorageDevice2))
        owners.Add(Me)
    End Sub
    Public Overrides Property DisplayName As String
        Get
            Return String.Format("Image Disk {0}", _deviceId)
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property
    Public Overrides Property DisplayModel As String
        Get
            Return "Indexed"
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property
    Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
        Return "Indexed"
    End Function
    Friend Overrides Function GetDetectionKey() As String
        Return _deviceId
    End Function
    Friend Overrides Function IsFormatDetected() As Boolean
        Return True
    End Function
    Friend Overrides Function GetSize() As Int64
        ' Disk size in bytes is the block count times 4096.
        Return _blockCount << 12
    End Function
    Friend Overrides Function GetWindowSize() As Int64
        ' Matches the size of the index file loaded by AttachChild: an 8-byte header plus 8 bytes
        ' per block.
        Return _blockCount * 8 + 8
    End Function
    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return StorageDevice2.DiskKind.IndexedImage
    End Function
    Friend Overrides Function IsDamaged() As Boolean
        Return False
    End Function
    Friend Overrides Function GetBusType() As NativeMethods3.BusType
        Return _busType
    End Function
    Friend Overrides Sub SetBusType(a As NativeMethods3.BusType)
        _busType = a
    End Sub
    ''' <summary>
    ''' Loads the index file named by fileName. After the first 8 bytes, each Int64 is the
    ''' backing-file offset of the next block; _blockCount is the number of such entries.
    ''' </summary>
    Friend Overrides Sub AttachChild(fileName As String, mode As StorageDevice2.AccessMode, access As StorageDevice2.AccessMode2, offset As Int64, parent As StorageDevice2)
        Trace.Assert(mode = StorageDevice2.AccessMode.Normal)
        _deviceId = fileName
        Dim chunk As LoadBuffer
        Using fs As New FileStream(_deviceId, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' E.g. a 4,000,008-byte index gives 500,001 - 1 = 500,000 blocks.
            _blockCount = fs.Length \ 8 - 1
            Dim toread As Int64 = fs.Length - 8
            fs.Seek(8, SeekOrigin.Begin)
            chunk = New LoadBuffer()
            Do While (toread > 0)
                chunk.Count = CInt(Math.Min(1048576L, toread))
                ' The block number of a chunk's first entry comes from the stream position:
                ' position 8 is block 0, and position 8 + 1048576 is block 131072.
                chunk.PageIndex = CInt(fs.Position \ 8 - 1)
                Trace.Assert(fs.Read(chunk.Bytes, 0, chunk.Count) = chunk.Count)
                ' Each 1 MiB chunk holds 131072 entries; a trailing partial entry (Count not a
                ' multiple of 8) is ignored.
                For h As Int32 = 0 To chunk.Count \ 8 - 1
                    Dim u As Int64 = BitConverter.ToInt64(chunk.Bytes, h * 8)
                    _blockMap(chunk.PageIndex + h) = u
                Next
                toread -= chunk.Count
            Loop
        End Using
    End Sub
    Friend Overrides Sub Initialize()
    End Sub
    Friend Overrides Sub Refresh()
    End Sub
    ''' <summary>
    ''' Takes a run from the free list, or creates one, and sets it up to cover one block at
    ''' fileOffset with a single copy segment. The run length is always one full 4096-byte block,
    ''' whatever the segment length.
    ''' </summary>
    Private Function GetRun(fileOffset As Int64, pageOffset As Int64, bufferOffset As Int64, length As Int64) As MergedRun
        Dim count As Int32 = _freeRuns.Count
        Dim run As MergedRun
        If (count = 0) Then
            run = New MergedRun()
        Else
            run = _freeRuns(count - 1)
            _freeRuns.RemoveAt(count - 1)
        End If
        run.FileOffset = fileOffset
        run.Length = 4096
        run.Segments.Clear()
        run.Segments.Add(New CopySegment() With {.PageOffset = pageOffset, .BufferOffset = bufferOffset, .Length = length})
        Return run
    End Function
    Friend Shared Sub RegisterDisk()
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "es`""oT:VSX", Nothing)
    End Sub
    ''' <summary>
    ''' Returns True only when every block the range touches is mapped to 0; a block past the end of
    ''' the map, or a mapped block, ends the check with False. An empty range returns True.
    ''' </summary>
    Friend Overrides Function IsRangeUnreadable(offset As Int64, length As Int64) As Boolean
        While (length > 0)
            Dim pageIndex As Int64 = offset >> 12
            Dim pageStart As Int64 = pageIndex << 12
            Dim inPage As Int64 = offset - pageStart
            Dim available As Int64 = 4096 - inPage
            Dim chunk As Int64 = length
            If (available < chunk) Then chunk = available
            If (pageIndex >= _blockMap.GetCount()) Then Return False
            If (_blockMap(pageIndex) <> 0) Then Return False
            offset += chunk
            length -= chunk
        End While
        Return True
    End Function
    ''' <summary>
    ''' The base read is done first; when it succeeds, the requested bytes are then produced from
    ''' the block map into buffer.
    ''' </summary>
    Protected Overrides Function TryReadAt(offset As Int64, buffer As Byte(), count As Int64, bufferOffset As Int32, flags As Int32) As Boolean
        If (Not TryReadFull(offset, buffer, count, bufferOffset, StorageDevice2.AccessMode.Normal)) Then Return False
        Dim bufferStart As Int64 = bufferOffset
        Dim totalLength As Int64 = count
        Dim length As Int64
        SyncLock _lock
            Dim clock As New UptimeClock()
            _lastReadEnd = offset + count
            s_readCalls += 1
            s_requestedBytes += count
            ' The shared lists must be empty on entry; they are cleared at the end of every call
            ' while the lock is held.
            Trace.Assert(_pendingRuns.Count = 0)
            Trace.Assert(_mergedRuns.Count = 0)
            Dim pin As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            pin.AddrOfPinnedObject().ToInt64()

            While count > 0
                s_pageReads += 1
                Dim pageIndex As Int64 = offset >> 12
                Dim pageStart As Int64 = pageIndex << 12
                Dim inPage As Int64 = offset - pageStart
                Dim available As Int64 = 4096 - inPage
                length = count
                If (available < length) Then length = available
                Dim fileOffset As Int64 = _blockMap(pageIndex)
                ' Unmapped blocks are satisfied by zeroing their part of the buffer, with no file
                ' access.
                If (fileOffset = 0) Then
                    Array.Clear(buffer, bufferOffset, CInt(length))
                    s_zeroPages += 1
                Else
                    ' Each mapped piece records the block's file offset, where in the block the
                    ' data starts, where it goes in the buffer and how many bytes it covers.
                    _pendingRuns.Add(GetRun(fileOffset, inPage, bufferOffset, length))
                    s_mappedBytes += length
                End If

                offset += length
                bufferOffset = CInt(bufferOffset + length)
                count -= length
            End While

            If (_pendingRuns.Count > 0) Then
                s_mappedPages += _pendingRuns.Count
                ' Sorting by backing-file offset puts runs that are near each other in the file
                ' next to each other, so they can be merged in one pass.
                _pendingRuns.Sort()
                ' The first merged run is a fresh copy, so the pending runs' segment lists stay
                ' unchanged while merged runs gather segments.
                Dim current As MergedRun = GetRun(_pendingRuns(0).FileOffset, _pendingRuns(0).Segments(0).PageOffset, _pendingRuns(0).Segments(0).BufferOffset, _pendingRuns(0).Segments(0).Length)
                _mergedRuns.Add(current)

                For h As Int32 = 1 To _pendingRuns.Count - 1
                    Dim run As MergedRun = _pendingRuns(h)

                    ' Merging happens when the gap from the current run's end to this run's start
                    ' is at most 8192 bytes. E.g. current at 0x10000 with length 0x1000 and the
                    ' next at 0x12000: the gap is 0x1000, so the merged length becomes 0x13000 -
                    ' 0x10000 = 0x3000.
                    If (run.FileOffset - current.GetEnd()) <= 8192 Then
                        current.Length = run.GetEnd() - current.FileOffset
                        ' The segment's in-block offset is rebased to the start of the merged run;
                        ' in the example it gains a shift of 0x2000, so it indexes the run's read
                        ' buffer directly.
                        Dim shift As Int64 = run.FileOffset - current.FileOffset
                        Trace.Assert(shift >= 0)

                        For j As Int32 = 0 To run.Segments.Count - 1
                            Dim segment As CopySegment = run.Segments(j)
                            segment.PageOffset += shift
                            current.Segments.Add(segment)
                        Next
                    Else
                        current = GetRun(run.FileOffset, run.Segments(0).PageOffset, run.Segments(0).BufferOffset, run.Segments(0).Length)
                        _mergedRuns.Add(current)
                    End If
                Next

                If (_mergedRuns.Count > 0) Then
                    s_mergedRunCount += _mergedRuns.Count

                    For h As Int32 = 0 To _mergedRuns.Count - 1
                        Dim run As MergedRun = _mergedRuns(h)
                        s_mergedBytes += run.Length

                        If (run.Segments.Count = 1) Then
                            Dim runLength As Int64 = run.Length
                            Dim bucket As Int32 = 0
                            Dim bits As Int32 = 0
                            Trace.Assert(runLength > 0)

                            If (runLength > 4611686018427387904L) Then
                                bucket = 63
                            Else
                                bits = 0
                                While ((1L << bits) < runLength)
                                    bits += 1
                                End While

                                bucket = bits
                            End If

                            Dim index As Int32 = bucket
                            s_singleRunHistogram(index) += 1
                        Else
                            Dim runLength As Int64 = run.Length
                            Dim bucket As Int32 = 0
                            Dim bits As Int32 = 0
                            Trace.Assert(runLength > 0)

                            If (runLength > 4611686018427387904L) Then
                                bucket = 63
                            Else
                                bits = 0
                                While ((1L << bits) < runLength)
                                    bits += 1
                                End While

                                bucket = bits
                            End If

                            Dim index As Int32 = bucket
                            s_mergedRunHistogram(index) += 1
                        End If
                    Next

                    ' A single run is read on the calling thread; several runs are read in groups
                    ' of four, one parallel loop per group.
                    If (_mergedRuns.Count = 1) Then
                        ReadRun(0, buffer)
                    Else
                        For h As Int32 = 0 To _mergedRuns.Count - 1 Step 4
                            ReadRunsParallel(buffer, h)
                        Next
                    End If
                End If
            End If

            pin.Free()
            ' All run objects from this call go back to the free list for reuse by later calls.
            _freeRuns.AddRange(_pendingRuns)
            _freeRuns.AddRange(_mergedRuns)
            _pendingRuns.Clear()
            _mergedRuns.Clear()
            RecordElapsed(clock.Elapsed)
            _bytesTransferred += totalLength
        End SyncLock

        ' When error injection is on, each returned byte has a 1-in-ErrorRate chance of one random
        ' bit being flipped; this happens after the lock is released.
        If (FillPattern.InjectErrors) Then
            Dim random As New System.Random()

            For h As Int32 = CInt(bufferStart) To CInt(bufferStart + totalLength - 1)
                If (random.Next(FillPattern.ErrorRate) = 0) Then
                    buffer(h) = CByte(buffer(h) Xor (1L << random.Next(8)))
                End If
            Next
        End If

        Return True
    End Function
    ''' <summary>
    ''' Reads merged run index into buffer; an index past the list end does nothing, which lets the
    ''' last parallel group of four run over the list's end.
    ''' </summary>
    Private Sub ReadRun(index As Int32, buffer As Byte())
        If (index < _mergedRuns.Count) Then
            Dim run As MergedRun = _mergedRuns(index)
            Dim reader As SegmentReader
            Dim h As Int32
            ' Runs started together in one parallel group have consecutive indices from a multiple
            ' of four, so index And 3 gives each of them a different reader.
            Dim slot As Int32 = index And 3
            reader = _readers(slot)

            ' A single-segment run reads its bytes straight into the caller's buffer at the
            ' segment's offset within the block.
            If (run.Segments.Count = 1) Then
                reader.File.Seek(run.FileOffset + run.Segments(0).PageOffset, SeekOrigin.Begin)
                Trace.Assert(run.Segments(0).BufferOffset >= 0)
                Trace.Assert(run.Segments(0).BufferOffset + run.Segments(0).Length <= buffer.Length)
                Trace.Assert(reader.File.Read(buffer, CInt(run.Segments(0).BufferOffset), CInt(run.Segments(0).Length)) = run.Segments(0).Length)
            Else
                ' A merged run is read whole, gaps included, into the reader's buffer, and each
                ' segment is then copied to its place in the caller's buffer.
                reader.EnsureBuffer(CInt(run.Length))
                reader.File.Seek(run.FileOffset, SeekOrigin.Begin)
                Trace.Assert(reader.File.Read(reader._readBuffer, 0, CInt(run.Length)) = run.Length)

                For h = 0 To run.Segments.Count - 1
                    Array.Copy(reader._readBuffer, run.Segments(h).PageOffset, buffer, run.Segments(h).BufferOffset, run.Segments(h).Length)
                Next
            End If

            Interlocked.Increment(s_runReads)
            Interlocked.Add(s_runReadBytes, run.Length)
        End If
    End Sub
    ''' <summary>
    ''' Reads runs first through first + 3 concurrently; ReadRun ignores indices past the end of the
    ''' list.
    ''' </summary>
    Private Sub ReadRunsParallel(buffer As Byte(), first As Int32)
        Dim job As New ParallelCopyJob()
        job.Owner = Me
        job.CopyBuffer = buffer
        Parallel.For(first, first + 4, New Action(Of Int32)(AddressOf job.CopyRun))
    End Sub
    Friend Overrides Function TryReadRaw(offset As Int64, buffer As Byte(), count As Int64, bufferOffset As Int32, flags As Int32) As Boolean
        Throw New NotImplementedException()
    End Function
    Friend Overrides Function IsReady() As Boolean
        Return True
    End Function
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        ' The header field is this disk's position in PageGroups.PendingPages, written as four
        ' little-endian bytes, lowest byte first.
        Dim position As Int32 = PageGroups.PendingPages.IndexOf(Me)
        Trace.Assert(position >= 0)
        Dim value As Int32 = position
        Dim bytes As Byte() = BinaryIo.Buffer
        Dim start As Int32 = 0

        bytes(start + 0) = CByte(value And 255)
        bytes(start + 1) = CByte((value >> 8) And 255)
        bytes(start + 2) = CByte((value >> 16) And 255)
        bytes(start + 3) = CByte((value >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
    End Sub
    Friend Sub Reset()
        Throw New InvalidOperationException()
    End Sub
    ''' <summary>
    ''' Carries the destination buffer and owning disk into the Parallel.For delegate.
    ''' </summary>
    Friend NotInheritable Class ParallelCopyJob
        Public CopyBuffer As Byte()
        Public Owner As VirtualDiskImage
        Friend Sub CopyRun(index As Int32)
            Owner.ReadRun(index, CopyBuffer)
        End Sub
    End Class
    ''' <summary>
    ''' PageOffset is relative to the start of the run being read, BufferOffset is the destination
    ''' in the caller's buffer, and Length is the byte count to copy.
    ''' </summary>
    Private Structure CopySegment
        Friend PageOffset As Int64
        Friend BufferOffset As Int64
        Friend Length As Int64
        Public Overrides Function ToString() As String
            Return String.Format("buOffset=0x{0:X16} dataOffset=0x{1:X8} dataLen=0x{2:X8}", PageOffset, BufferOffset, Length)
        End Function
    End Structure
    ''' <summary>
    ''' A contiguous span of the backing file to read, with the segments that distribute its bytes
    ''' to the caller's buffer; runs sort by FileOffset.
    ''' </summary>
    Private NotInheritable Class MergedRun
        Implements IComparable(Of MergedRun)
        Friend FileOffset As Int64
        Friend Length As Int64
        Friend Segments As New List(Of CopySegment)
        Public Overrides Function ToString() As String
            Return String.Format("diskPos={0:X16} diskLen={1:X8} count={2}", FileOffset, Length, Segments.Count)
        End Function
        Public Function CompareTo(other As MergedRun) As Int32 Implements IComparable(Of MergedRun).CompareTo
            Return FileOffset.CompareTo(other.FileOffset)
        End Function
        Friend Function GetEnd() As Int64
            Return FileOffset + Length
        End Function
    End Class
    ''' <summary>
    ''' One independent read stream and scratch buffer, used by one parallel read slot at a time.
    ''' </summary>
    Private NotInheritable Class SegmentReader
        Friend File As FileStream
        Friend _readBuffer() As Byte = New Byte(4095) {}
        Friend Sub New()
            File = New FileStream("D:\VSX", FileMode.Open, FileAccess.Read, FileShare.Read, 4096)
        End Sub
        Friend Sub EnsureBuffer(length As Int32)
            ' The buffer only grows, and growing discards its contents, which is fine because each
            ' use refills it from the file.
            If (_readBuffer.Length < length) Then ReDim _readBuffer(length - 1)
        End Sub
    End Class
    ''' <summary>
    ''' Staging buffer for AttachChild: up to 1 MiB of index entries, with the block number of its
    ''' first entry.
    ''' </summary>
    Private NotInheritable Class LoadBuffer
        Friend Bytes(1048575) As Byte
        Friend Count As Int32
        Friend PageIndex As Int32
    End Class
End Class
