' Finds APFS objects in scan buffers and passes what it finds to voting tallies, the I/O queue and
' container registration. Submit scans each raw buffer first. Then, for every digest whose extra
' is set and whose counter has reached the buffer's offset, it refills the shared _scanBuffer
' chunk by chunk in parallel and scans that copy under the digest's key. ScanTarget checks
' candidates every 512 bytes with a Fletcher-64 checksum, tallies block-size and start-offset
' votes, queues B-tree nodes and registers superblock extents. Reset later builds indexes from the
' queued nodes in parallel and then sets ReadyEvent.
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class ApfsScanner
    Inherits AnalysisBase
    Implements IScanner

    Friend Overrides Sub Submit(buffer As PinnedScanBuffer)
        Dim context As ScanContext = Nothing
        context = New ScanContext(context)
        context.Owner = Me
        context.Buffer = buffer
        ' The buffer as read is always scanned first, under the empty key, before any per-digest
        ' copy.
        ScanTarget(buffer, CacheKey.Empty)
        Dim entry As ContainerEntry = Nothing
        For index As Integer = 0 To _digests.Count - 1
            ' Each entry is constructed from the previous one, or from Nothing on the first pass.
            entry = New ContainerEntry(entry)
            entry.Context = context
            entry.Digest = _digests(index)
            ' Only digests whose counter has reached this buffer's LastOffset get a second scan;
            ' the others are skipped for this buffer.
            If entry.Digest.extra IsNot Nothing AndAlso entry.Digest.counter >= entry.Context.Buffer.LastOffset Then
                ' The buffer is created once, on the first digest that qualifies, and is then
                ' reused by every later digest and call.
                If _scanBuffer Is Nothing Then
                    _scanBuffer = New PinnedScanBuffer(entry.Context.Buffer.DeviceIndex, entry.Context.Buffer.Device)
                End If
                ' ScanTarget takes absolute positions from LastOffset and its loop bound from
                ' BytesWritten, so the copy must carry the source's values.
                _scanBuffer.LastOffset = entry.Context.Buffer.LastOffset
                _scanBuffer.BytesWritten = entry.Context.Buffer.BytesWritten
                _scanBuffer.IsDone = entry.Context.Buffer.IsDone
                _scanBuffer.BytesRead = entry.Context.Buffer.BytesRead
                ' Example: LastOffset 1,048,576, flags 0 and checksum 4096 give FirstChunk 256.
                entry.FirstChunk = (entry.Context.Buffer.LastOffset - entry.Digest.flags) \ entry.Digest.checksum
                ' With BytesWritten 65,536 and checksum 4096, ProcessChunk runs for indices 0 to
                ' 15. Integer division drops any trailing partial chunk. Parallel.For returns only
                ' after every index has finished.
                Parallel.For(0L, entry.Context.Buffer.BytesWritten \ entry.Digest.checksum, New Action(Of Long)(AddressOf entry.ProcessChunk))

                ScanTarget(_scanBuffer, entry.Digest.ComputeDigest())
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks for APFS objects in one buffer: the chunk as read (key CacheKey.Empty), or a
    ''' container's decrypted copy of it (its key record's digest).
    ''' </summary>
    Private Sub ScanTarget(target As PinnedScanBuffer, key As CacheKey)
        Dim offset As Long = 0
        Dim blockSize As Long = 0
        Dim data As Byte() = target.Buffer
        Dim foundSize As Long = 0
        Dim extents As ExtentResult = Nothing
        Dim checkedLength As Integer = 0
        Dim objectType As IndexFormat = Nothing
        ' Candidates sit on 512-byte boundaries up to the last written byte.
        Dim lastOffset As Long = target.BytesWritten - 1
        Dim storedChecksum As ULong = 0
        Dim sum1 As ULong = 0
        Dim sum2 As ULong = 0

        For offset = 0 To lastOffset Step 512
            Dim isHeader As Boolean = False
            Dim position As Integer = 0
            ' The 16-bit little-endian value at +24 is the object type. Only Superblock or the
            ' values 2 and 3 pass, and then only when the 8-byte values at +8 and +16 are both
            ' nonzero.
            Dim kind As IndexFormat = CType(BitConverter.ToUInt16(data, CInt(offset + 24)), IndexFormat)
            If kind = 0 Then
                isHeader = False
            ElseIf kind <> IndexFormat.Superblock AndAlso (kind < 2 OrElse kind > 3) Then
                isHeader = False
            Else
                position = CInt(offset + 8)
                If (CULng(data(position)) Or CULng(data(position + 1)) << 8 Or CULng(data(position + 2)) << 16 Or CULng(data(position + 3)) << 24 Or CULng(data(position + 4)) << 32 Or CULng(data(position + 5)) << 40 Or CULng(data(position + 6)) << 48 Or CULng(data(position + 7)) << 56) = 0 Then
                    isHeader = False
                Else
                    position = CInt(offset + 16)
                    If (CULng(data(position)) Or CULng(data(position + 1)) << 8 Or CULng(data(position + 2)) << 16 Or CULng(data(position + 3)) << 24 Or CULng(data(position + 4)) << 32 Or CULng(data(position + 5)) << 40 Or CULng(data(position + 6)) << 48 Or CULng(data(position + 7)) << 56) = 0 Then
                        isHeader = False
                    Else
                        isHeader = True
                    End If
                End If
            End If

            If isHeader Then
                position = CInt(offset)
                ' The first 8 bytes hold the stored checksum, so summing starts at byte 8.
                storedChecksum = CULng(data(position)) Or CULng(data(position + 1)) << 8 Or CULng(data(position + 2)) << 16 Or CULng(data(position + 3)) << 24 Or CULng(data(position + 4)) << 32 Or CULng(data(position + 5)) << 40 Or CULng(data(position + 6)) << 48 Or CULng(data(position + 7)) << 56
                foundSize = 0
                blockSize = 4096
                sum1 = 0
                sum2 = 0
                checkedLength = 8
                ' Tries 4096, 8192, 16384, 32768 and 65536 in turn. sum1 and sum2 carry over
                ' between tries, so each try adds only the new half: after 4096 fails, the next
                ' call sums bytes 4096 to 8191. If no size matches, foundSize stays 0 and the
                ' candidate is dropped.
                While blockSize <= 65536
                    If ScanHelpers.Fletcher64(data, CInt(offset + checkedLength), CInt(blockSize - checkedLength), sum1, sum2) = storedChecksum Then
                        foundSize = blockSize
                        Exit While
                    End If
                    checkedLength = CInt(blockSize)
                    blockSize *= 2
                End While

                If foundSize <> 0 Then
                    Dim handle As GCHandle = Nothing
                    Trace.Assert(data.Length >= offset + Marshal.SizeOf(_nodeState.Value.Header))
                    ' The array is pinned so its address stays fixed while PtrToStructure copies
                    ' the header out, and it is released right after.
                    handle = GCHandle.Alloc(data, GCHandleType.Pinned)
                    _nodeState.Value.Header = CType(Marshal.PtrToStructure(New IntPtr(handle.AddrOfPinnedObject().ToInt64() + offset), GetType(ObjectHeader)), ObjectHeader)
                    handle.Free()

                    ' An overflow abandons any vote not yet recorded, but the object is still
                    ' queued or registered below.
                    Try
                        ' Only physical objects vote. Each tally keeps a count per key in
                        ' _entries, the highest count in Timestamp, the leading key in Checksum
                        ' and the total vote count in Flags.
                        If (_nodeState.Value.Header.Flags And ObjectFlags.Physical) <> 0 Then
                            Dim votes As MapSerializer = _blockSizeVotes
                            Dim voteKey As Long = foundSize
                            Dim count As Long = 0
                            If Not votes._entries.TryGetValue(voteKey, count) Then
                                count = 0
                            End If
                            count += 1
                            If count > votes.Timestamp Then
                                votes.Timestamp = count
                                votes.Checksum = voteKey
                            End If
                            votes._entries(voteKey) = count
                            votes.Flags += 1

                            votes = _offsetVotes
                            ' Subtracting ObjectId blocks from the absolute position gives the
                            ' implied start. Example: LastOffset 1,048,576, offset 8192, ObjectId
                            ' 2 and size 4096 give 1,048,576.
                            voteKey = CLng(target.LastOffset + offset - _nodeState.Value.Header.ObjectId * foundSize)
                            count = 0
                            If Not votes._entries.TryGetValue(voteKey, count) Then
                                count = 0
                            End If
                            count += 1
                            If count > votes.Timestamp Then
                                votes.Timestamp = count
                                votes.Checksum = voteKey
                            End If
                            votes._entries(voteKey) = count
                            votes.Flags += 1
                        End If
                    Catch ex As OverflowException
                    End Try

                    objectType = _nodeState.Value.Header.ObjectType
                    If objectType <> IndexFormat.Superblock Then
                        ' Types 2 and 3 are queued at their verified size, together with the key
                        ' of the buffer they came from.
                        If objectType >= 2 AndAlso objectType <= 3 Then
                            QueueIo(target, SignatureKind.ApfsBtreeNode, offset, foundSize, key)
                        End If
                    Else
                        handle = Nothing
                        Trace.Assert(data.Length >= offset + Marshal.SizeOf(_nodeState.Value.Superblock))
                        handle = GCHandle.Alloc(data, GCHandleType.Pinned)
                        _nodeState.Value.Superblock = CType(Marshal.PtrToStructure(New IntPtr(handle.AddrOfPinnedObject().ToInt64() + offset), GetType(ContainerSuperblock)), ContainerSuperblock)
                        handle.Free()
                        ' Prints the superblock's fields to the trace log.
                        TraceLog.DumpObjectFields(StringResolver.Lookup(-2108084789), _nodeState.Value.Superblock)
                        extents = Nothing
                        ' A superblock with no blocks in its range is not read and not registered.
                        If _nodeState.Value.Superblock.Range.BlockCount > 0 Then
                            extents = ReadExtents(_nodeState.Value.Superblock.Range.Start, CLng(_nodeState.Value.Superblock.Range.BlockCount), _nodeState.Value.Superblock.BlockSize)
                        End If
                        If extents IsNot Nothing AndAlso extents.Items.Length > 0 Then
                            ' Registration uses the buffer's LastOffset, not the position of the
                            ' superblock inside the buffer.
                            RegisterContainer(target.LastOffset, extents)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    Friend Overrides Sub Reset()
        ' Each queued item at this depth is handled on its own worker.
        Parallel.For(0, GetHost()._nextQueues(4)(GetDepth()).Count,
            Sub(index As Integer)
                Dim item As ScanBuffer = GetHost()._nextQueues(4)(GetDepth())(index)
                Try
                    Select Case item.Kind
                        Case SignatureKind.ApfsBtreeNode
                            BuildIndex(item)
                        Case Else
                            ' Any kind other than a B-tree node is thrown out of the loop, where
                            ' Parallel.For wraps it in an AggregateException. An
                            ' ArgumentOutOfRangeException only skips that one item.
                            Throw New Helpers.EngineException()
                    End Select
                Catch ex As ArgumentOutOfRangeException
                End Try
            End Sub)
        ' Parallel.For has returned, so every queued item has been handled before waiters are
        ' released.
        ReadyEvent.Set()
    End Sub

End Class
