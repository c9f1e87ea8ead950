Imports System.Runtime.InteropServices
Imports App.Ribbon

''' <summary>
''' loads record segments and registers their entries
''' </summary>
Partial Friend NotInheritable Class ChunkLoader
    Inherits CacheBase

    ''' <summary>
    ''' Reads one segment of fixed-size entries in a single read and skips it when it is wholly
    ''' zero. Each usable entry is registered as a reference operation or a data job under its id,
    ''' then linked to its target or to Root.
    ''' </summary>
    Private Sub LoadSegment(ByVal pass As Integer, ByVal segment As SegmentInfo, ByVal segmentOffset As Long, ByVal range As DataRange, ByVal segmentIndex As Long, ByVal generation As ULong)
        Dim entryId As Long
        Dim entry As BlockEntry
        Dim request As RequestState
        Dim position As Long
        Dim firstId As Long
        Dim segmentSize As Long = segment.EntrySize * segment.EntryCount
        Dim job As ChunkJob
        Dim blockPosition As Long
        Dim buffer As Byte() = New Byte(CInt(segmentSize - 1L)) {}
        SourceReader.ReadAt(segmentOffset, buffer, segmentSize, 0, 0)
        Dim blockBuffer As Byte()

        ' A segment of all-zero bytes is only logged; none of its entries is registered.
        If IsZeroRange(buffer, 0L, CInt(segmentSize)) Then
            Logger.Write(StringTable.Get(36949399), segmentIndex, generation, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If

        ' One BlockEntry object is filled in place for each entry in turn, pinning the buffer only
        ' for that copy.
        entry = New BlockEntry()
        ' Ids start at 1 and continue across segments: with 32 entries per segment, entry 3 of
        ' segment 2 gets 2 * 32 + 1 + 3 = 68.
        firstId = segmentIndex * segment.EntryCount + 1L
        For position = 0L To segmentSize - 1L Step segment.EntrySize
            Dim handle As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Marshal.PtrToStructure(New IntPtr(handle.AddrOfPinnedObject().ToInt64() + position), entry)
            handle.Free()

            entryId = firstId + position \ segment.EntrySize
            ' Deleted entries and entries with flag bit 0x200000 set are logged and skipped.
            If entry.IsDeleted Then
                Logger.Write(StringTable.Get(36949461), pass, entryId, segmentIndex, firstId, position \ segment.EntrySize, Nothing, Nothing, Nothing, Nothing, Nothing)
            ElseIf (CUInt(entry.Flags) And &H200000UI) <> 0UI Then
                Logger.Write(StringTable.Get(36949517), pass, entryId, segmentIndex, firstId, position \ segment.EntrySize, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                Dim sizeValid As Boolean
                ' Sizes of 2^60 or more, or below zero, are rejected for every entry. Data entries
                ' must also be at most 2^30 bytes and a multiple of 512, so a data size of 1000
                ' fails because 1000 mod 512 is 488.
                If entry.Size >= 1152921504606846976L Then
                    sizeValid = False
                ElseIf entry.Size < 0L Then
                    sizeValid = False
                ElseIf entry.IsData AndAlso entry.Size > 1073741824L Then
                    sizeValid = False
                ElseIf entry.IsData AndAlso entry.Size Mod 512L <> 0L Then
                    sizeValid = False
                Else
                    sizeValid = True
                End If

                If Not sizeValid Then
                    Logger.Write(StringTable.Get(36949570), pass, entryId, segmentIndex, firstId, position \ segment.EntrySize, Nothing, Nothing, Nothing, Nothing, Nothing)
                ElseIf Not entry.IsReference AndAlso Not entry.IsData Then
                    Logger.Write(StringTable.Get(36949692), pass, entryId, segmentIndex, firstId, position \ segment.EntrySize, Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    request = New RequestState(Me)
                    request.SetLength(entry.Size)
                    ' The request records the absolute source position of the entry itself, not of
                    ' its data.
                    Dim sourceOffset As ULong = CULng(segmentOffset + position)
                    request.Range = range
                    request.SourceOffset = sourceOffset
                    request.SetCreated(MakeTimestamp(entry.CreatedDate, entry.CreatedTime))
                    request.SetModified(MakeTimestamp(entry.ModifiedDate, entry.ModifiedTime))

                    If entry.IsReference Then
                        Operations(CType(CULng(entryId), SlotKey)) = CType(request, ChunkOperation)
                        SetOperationCount(GetOperationCount() + 1)
                        Dim slots As SlotCache = GetCacheSet().Slots(GetCacheIndex())
                        Dim tier As CacheTier = CType(3, CacheTier)

                        Dim firstBlock As Long = 0L
                        Dim hasExtents As Boolean = True
                        Dim firstOffset As Long
                        ' The first block comes from the first parsed extent when the entry has an
                        ' extent list, otherwise from the first four payload bytes read as an
                        ' unsigned 32-bit number. The pooled list is returned in Finally even if
                        ' parsing throws.
                        If entry.HasExtentList() Then
                            Dim extents As PooledList = PooledList.Pool.Acquire()
                            Try
                                RequestState.ParseExtents(entry.Payload, CLng(entry.Payload.Length), -1, Me, range, extents, True)
                                If extents.Count = 0 Then
                                    hasExtents = False
                                Else
                                    firstBlock = extents(0).Start
                                End If
                            Finally
                                PooledList.Pool.Release(extents)
                            End Try
                        Else
                            firstBlock = BitConverter.ToUInt32(entry.Payload, 0)
                        End If
                        ' No extents, or a first block of zero or less, leaves firstOffset at -1,
                        ' so nothing is added to the cache below.
                        If Not hasExtents Then
                            firstOffset = -1L
                        ElseIf firstBlock <= 0L Then
                            firstOffset = -1L
                        Else
                            firstOffset = range.ToPhysicalOffset(CULng(firstBlock))
                        End If

                        ' The physical offset of the first block is added to its bucket in tier 3
                        ' while that bucket's lock is held, so threads sharing the bucket do not
                        ' change the list at once.
                        If firstOffset > 0L Then
                            Dim bucket As Integer = CInt(SlotCache.GetBucket(firstOffset))
                            SyncLock slots.Locks(CInt(tier))(bucket)
                                slots.Buckets(CInt(tier))(bucket).Add(firstOffset)
                            End SyncLock
                        End If

                        ' A previously known error becomes the status; otherwise the status is a
                        ' new error naming the id, and the id is recorded in MissingIds.
                        If KnownErrors.ContainsKey(entryId) Then
                            Logger.Write(StringTable.Get(36949785), entryId, ErrorFactory.Describe(KnownErrors(entryId)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            request.SetStatus(KnownErrors(entryId))
                        Else
                            request.SetStatus(ErrorFactory.Create(String.Format(StringTable.Get(36949814), entryId)))
                            MissingIds.Add(entryId)
                        End If
                        Logger.Write(StringTable.Get(36949795), pass, entryId, segmentIndex, firstId, position \ segment.EntrySize, NumberNameCheck.FormatSize(entry.Size), Nothing, Nothing, Nothing, Nothing)
                    ElseIf entry.IsData Then
                        ' A job is created only once per id; a later pass with the same id reuses
                        ' it and only reads the blocks again.
                        If Not Jobs.ContainsKey(CType(CULng(entryId), SlotKey)) Then
                            job = New ChunkJob(Me)
                            SetJobCount(GetJobCount() + 1)
                            If KnownErrors.ContainsKey(entryId) Then
                                job.SetStatus(KnownErrors(entryId))
                                Logger.Write(StringTable.Get(36949907), entryId, ErrorFactory.Describe(job.GetStatus()), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Else
                                Logger.Write(StringTable.Get(36949976), entryId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                job.SetStatus(ErrorFactory.Create(String.Format(StringTable.Get(36949814), entryId)))
                            End If
                            Jobs(CType(CULng(entryId), SlotKey)) = job
                        End If
                        ' The data is read in BlockSize steps into one rented buffer, and each
                        ' block goes to ProcessBlock. The buffer is returned and the request
                        ' closed even if a read fails.
                        request.Open(Me, 0)
                        request.Prepare(Me, 0)
                        blockBuffer = ByteArrayPool.Rent(CInt(range.BlockSize))
                        Try
                            ' With a block size of 4096 and a length of 8192, the loop reads at 0
                            ' and 4096.
                            For blockPosition = 0L To request.GetLength() - 1L Step range.BlockSize
                                request.ReadBlock(Me, blockPosition, range.BlockSize, blockBuffer, 0L, 0)
                                ProcessBlock(entryId, blockBuffer, range.BlockSize)
                            Next
                        Finally
                            ByteArrayPool.Release(blockBuffer)
                            request.Close(Me, 0)
                        End Try
                    Else
                        Throw New ByteUtilities.UnexpectedStateException()
                    End If

                    ' Entry 2 is never linked. Other entries go to their target from LinkTargets
                    ' when one is listed. Otherwise references with a nonzero size and all data
                    ' entries are attached to Root.
                    If entryId <> 2L Then
                        If LinkTargets.ContainsKey(CInt(entryId)) Then
                            LinkEntries(CType(CULng(entryId), SlotKey), CType(CULng(LinkTargets(CInt(entryId))), SlotKey))
                        ElseIf entry.IsReference Then
                            If entry.Size > 0L Then
                                Root.LinkedOperations.Add(Operations(CType(CULng(entryId), SlotKey)))
                                Operations(CType(CULng(entryId), SlotKey)).AttachTo(Root)
                            End If
                        ElseIf entry.IsData Then
                            Root.LinkedJobs.Add(Jobs(CType(CULng(entryId), SlotKey)))
                            Jobs(CType(CULng(entryId), SlotKey)).AttachTo(Root)
                        Else
                            Throw New InvalidOperationException()
                        End If
                    End If
                End If
            End If
        Next
    End Sub

End Class
