' Cleans up lists of striped blocks and spans, and drives the per-device checksum scrub. Sorted
' block lists lose small blocks that split an otherwise continuous stripe run. Overlapping spans
' are cut into pieces, and where two spans overlap the higher Generation wins. A submitted buffer
' is hashed with four 32-bit checksums per 512-byte position, either by the native DiskIo routine
' or by the parallel managed path. CalibrateScrub picks between the two once. Checksum hits are
' logged into each geometry, flagged sectors queue further reads, and geometries whose extent-item
' list has grown too large are thinned under _lockHandle.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Views

Partial Public NotInheritable Class BlockMerger
    Inherits Base
    Implements IScanner

    ''' <summary>
    ''' Sorts paths, then removes each interior block that splits one continuous stripe run. A block
    ''' is removed when it is not filesystem-owned, is at most 128 MiB, and has neighbours that are
    ''' each at least 2 GiB. It must also fail StripesMatch against both neighbours, while the two
    ''' neighbours match each other. The first and last blocks are never candidates.
    ''' </summary>
    Private Shared Sub PruneBadStripes(paths As List(Of Block))
        paths.Sort()
        Dim popped As New HashSet(Of Integer)
        ' The range 1 to Count-2 guarantees both neighbours exist; with fewer than three blocks
        ' the loop body never runs. Indexes refer to the sorted list, which stays unchanged until
        ' the loop ends.
        For index = 1 To paths.Count - 2
            ' Each test stores its reason here and leaves with Continue For; the Finally block
            ' still logs the reason for every index.
            Dim message As String = String.Empty
            Try
                If paths(index).OwnerKind = Block.ChunkOwnerKind.Filesystem Then
                    message = StringResolver.Lookup(-2108092583)
                    Continue For
                End If

                ' Example: a previous neighbour of 1 GiB is below 2147483648 bytes (2 GiB), so
                ' this index is kept.
                If paths(index - 1).Length < 2147483648L Then
                    message = String.Format(StringResolver.Lookup(-2108092662), SizeFormatter.FormatSize(paths(index - 1).Length), SizeFormatter.FormatSize(2147483648L))
                    Continue For
                End If

                If paths(index).Length > 134217728L Then
                    message = String.Format(StringResolver.Lookup(-2108092427), SizeFormatter.FormatSize(paths(index).Length), SizeFormatter.FormatSize(134217728L))
                    Continue For
                End If

                If paths(index + 1).Length < 2147483648L Then
                    message = String.Format(StringResolver.Lookup(-2108092458), SizeFormatter.FormatSize(paths(index + 1).Length), SizeFormatter.FormatSize(2147483648L))
                    Continue For
                End If

                ' A block that continues either neighbour's striping belongs to that run and must
                ' stay.
                If StripesMatch(paths(index - 1), paths(index)) Then
                    message = StringResolver.Lookup(-2108092496)
                    Continue For
                End If

                If StripesMatch(paths(index), paths(index + 1)) Then
                    message = StringResolver.Lookup(-2108092531)
                    Continue For
                End If

                ' Removal only makes sense when taking this block out leaves the two neighbours as
                ' one continuous stripe run.
                If Not StripesMatch(paths(index - 1), paths(index + 1)) Then
                    message = StringResolver.Lookup(-2108092519)
                    Continue For
                End If

                message = StringResolver.Lookup(-2108092812)
                ' Removal is deferred so that index-1 and index+1 keep pointing at the original
                ' neighbours for later iterations.
                popped.Add(index)

            Finally
                TraceLog.WriteToFile(StringResolver.Lookup(-2108092807), index, message, paths(index), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Try
        Next
        If popped.Count <> 0 Then
            TraceLog.LogMessage(StringResolver.Lookup(-2108092841), popped.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Rebuilds the list in its original sorted order, skipping the popped positions.
            Dim kept As New List(Of Block)(paths.Count - popped.Count)
            For position = 0 To paths.Count - 1
                If Not popped.Contains(position) Then
                    kept.Add(paths(position))
                End If
            Next
            ' paths is passed as the second argument so that the caller's own list carries the
            ' pruned result.
            Helpers.CopyListContents(kept, paths)
        End If
    End Sub

    ''' <summary>
    ''' Decides whether right lies on the same stripe layout as left, offset by whole rows.
    ''' Distances are counted in 4 KiB units (&gt;&gt;12), and 16 of these make one 64 KiB stripe
    ''' unit. The unit index splits into a data column and a row. The rotation must be 0, and each
    ''' device must match with its offset advanced by row * 65536. Example: RAID5 with 3 stripes has
    ''' dataCount 2. A distance of 96 units gives stripe 6, column 0 and row 3, so the rotation is
    ''' (3+0) Mod 3 = 0. Each right offset must then equal left offset + 196608.
    ''' </summary>
    Private Shared Function StripesMatch(left As Block, right As Block) As Boolean
        If left.Raid <> right.Raid Then Return False
        If left.OwnerKind <> right.OwnerKind Then Return False
        If left.Stripes.Length <> right.Stripes.Length Then Return False
        ' Two blocks with no stripes match once level and owner agree, since there is no layout to
        ' compare.
        If left.Stripes.Length = 0 Then Return True

        Dim parity As Integer
        Select Case left.Raid
            Case RaidLevel.Simple
                parity = 0
            Case RaidLevel.RAID0
                parity = 0
            Case RaidLevel.RAID5
                parity = 1
            Case RaidLevel.RAID6
                parity = 2
            Case Else
                ' Any other RAID level never matches.
                Return False
        End Select

        Dim first As Long = left.Begin2 >> 12
        Dim distance As Long = (right.Begin2 >> 12) - first
        ' Callers pass blocks in sorted order, so right is expected not to start before left.
        Trace.Assert(distance >= 0L)
        Dim count As Long = left.Stripes.Length
        Dim dataCount As Long = count - parity
        Dim stripe As Long = distance \ 16L
        Dim column As Long = stripe Mod dataCount
        Dim row As Long = stripe \ dataCount
        Dim rotation As Long
        Select Case parity
            Case 0
                rotation = column
            Case 1, 2
                ' For parity levels the parity position rotates by row, so a whole row boundary
                ' returns to rotation 0 only when (row + column) is a multiple of count.
                rotation = (row + column) Mod count
            Case Else
                Throw New Helpers.EngineException()
        End Select
        If rotation <> 0L Then Return False

        For index = 0 To left.Stripes.Length - 1
            Dim mine As ChunkRef = left.Stripes(index)
            Dim theirs As ChunkRef = right.Stripes(index)
            ' When both device ids are empty, the blocks are compared by DeviceIndex instead.
            If mine.DeviceId.Equals(Guid.Empty) AndAlso theirs.DeviceId.Equals(Guid.Empty) Then
                If mine.DeviceIndex <> theirs.DeviceIndex Then Return False
            ElseIf Not mine.DeviceId.Equals(theirs.DeviceId) Then
                Return False
            End If
            ' The same device must sit exactly row 64 KiB units further on for right to continue
            ' left.
            If mine.Offset + row * 65536L <> theirs.Offset Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sorts pages and classifies them as overlapping, sparse or contiguous. Sparse and contiguous
    ''' lists stay sorted but are otherwise unchanged. For overlapping lists, consecutive equal
    ''' spans are dropped, large lists are pre-merged in parallel batches, and the remaining
    ''' overlaps are split so that no two spans share a range.
    ''' </summary>
    Private Shared Sub MergeRanges(Of T As Span)(pages As List(Of T))
        Dim batches As ChunkedList(Of T) = Nothing
        If pages.Count >= 2 Then

            pages.Sort()

            Dim gaps As Boolean = False
            Dim overlaps As Boolean = False
            Dim kind As ChunkKind
            ' A first span that starts after 0 already counts as a gap.
            If pages(0).Begin2 > 0L Then gaps = True
            For index = 0 To pages.Count - 2
                ' One overlap decides the kind, so the scan stops there; overlap outranks gaps.
                If pages(index).End2 > pages(index + 1).Begin2 Then
                    overlaps = True
                    Exit For
                End If
                If pages(index).End2 < pages(index + 1).Begin2 Then gaps = True
            Next
            If overlaps Then
                kind = ChunkKind.Overlapping
            ElseIf gaps Then
                kind = ChunkKind.Sparse
            Else
                kind = ChunkKind.Contiguous
            End If

            Select Case kind
                Case ChunkKind.Overlapping

                    Dim paths As New List(Of T)(pages.Count)
                    ' Work is done on Clone results, so the Begin2, Physical and Length changes
                    ' below act on those objects and not on the entries of pages.
                    Dim last As T = DirectCast(pages(0).Clone(), T)
                    paths.Add(last)
                    For index = 1 To pages.Count - 1
                        ' Only consecutive duplicates are detected, which is enough because the
                        ' list is sorted.
                        If Not pages(index).Equals(last) Then
                            last = DirectCast(pages(index).Clone(), T)
                            paths.Add(last)
                        End If
                    Next
                    ' More than 1000 spans are cut into batches of 1000, and each batch is merged
                    ' by MergePart on its own thread. The batches are then joined and re-sorted.
                    ' The pairwise pass below still handles overlaps that cross batch boundaries.
                    If paths.Count > 1000 Then
                        batches = New ChunkedList(Of T)(batches)
                        batches.Batches = New List(Of List(Of T))
                        Dim temp = New List(Of T)(1000)
                        For index = 0 To paths.Count - 1
                            If temp.Count >= 1000 Then
                                batches.Batches.Add(temp)
                                temp = New List(Of T)(1000)
                            End If
                            temp.Add(paths(index))
                        Next
                        If temp.Count > 0 Then batches.Batches.Add(temp)
                        Parallel.For(0, batches.Batches.Count, AddressOf batches.MergePart)
                        paths.Clear()
                        For index = 0 To batches.Batches.Count - 1
                            paths.AddRange(batches.Batches(index))
                        Next
                        paths.Sort()
                    End If

                    ' Pivot walks adjacent pairs; an overlapping pair is split and the pivot is
                    ' not advanced, so the new pieces are rechecked. Example: current 0-100 with
                    ' gen 1 and following 60-160 with gen 2 give low 60 and high 100. Current
                    ' yields A 0-60 and B 60-100. Following yields Bn 60-100 and ABn 100-160. Bn
                    ' wins because its gen is higher, and the result is 0-60, 60-100, 100-160.
                    Dim pivot = 0
                    While pivot < paths.Count - 1
                        Dim current = paths(pivot + 0)
                        Dim following = paths(pivot + 1)
                        Dim low = Math.Max(current.Begin2, following.Begin2)
                        Dim high = Math.Min(current.End2, following.End2)
                        ' Spans that only touch or are disjoint need no split.
                        If (high <= low) Then
                            pivot += 1
                            Continue While
                        End If

                        Dim A As T = Nothing
                        Dim B As T = Nothing
                        Dim AB As T = Nothing
                        Dim An As T = Nothing
                        Dim Bn As T = Nothing
                        Dim ABn As T = Nothing
                        Dim head As Long
                        Dim body As Long
                        Dim tail As Long

                        Trace.Assert(low >= current.Begin2, StringResolver.Lookup(-2108092700))
                        Trace.Assert(high <= current.End2, StringResolver.Lookup(-2108092696))
                        A = Nothing
                        AB = Nothing
                        ' Head, body and tail are the parts of current before, inside and after
                        ' the shared range [low, high).
                        head = low - current.Begin2
                        body = high - low
                        tail = current.End2 - high
                        Trace.Assert(head >= 0L)
                        Trace.Assert(body > 0L)
                        Trace.Assert(tail >= 0L)
                        If head > 0L Then
                            A = DirectCast(current.Clone(), T)
                            A.Length = head
                        End If
                        B = DirectCast(current.Clone(), T)
                        B.Begin2 += head
                        ' Physical moves with Begin2 so that each piece still maps to the matching
                        ' physical location.
                        B.Physical += head
                        B.Length = body
                        If tail > 0L Then
                            AB = DirectCast(current.Clone(), T)
                            AB.Begin2 += head + body
                            AB.Physical += head + body
                            AB.Length = tail
                        End If

                        Trace.Assert(low >= following.Begin2, StringResolver.Lookup(-2108092700))
                        Trace.Assert(high <= following.End2, StringResolver.Lookup(-2108092696))
                        An = Nothing
                        ABn = Nothing
                        head = low - following.Begin2
                        body = high - low
                        tail = following.End2 - high
                        Trace.Assert(head >= 0L)
                        Trace.Assert(body > 0L)
                        Trace.Assert(tail >= 0L)
                        If head > 0L Then
                            An = DirectCast(following.Clone(), T)
                            An.Length = head
                        End If
                        Bn = DirectCast(following.Clone(), T)
                        Bn.Begin2 += head
                        Bn.Physical += head
                        Bn.Length = body
                        If tail > 0L Then
                            ABn = DirectCast(following.Clone(), T)
                            ABn.Begin2 += head + body
                            ABn.Physical += head + body
                            ABn.Length = tail
                        End If

                        paths.RemoveRange(pivot, 2)
                        If (Not AB Is Nothing AndAlso Not ABn Is Nothing) Then
                            paths.Insert(pivot, If(current.Generation >= following.Generation, AB, ABn))
                        Else
                            If Not AB Is Nothing Then paths.Insert(pivot, AB)
                            If Not ABn Is Nothing Then paths.Insert(pivot, ABn)
                        End If
                        ' The shared body comes from the span with the higher Generation, and ties
                        ' go to current.
                        paths.Insert(pivot, If(current.Generation >= following.Generation, B, Bn))
                        If (Not A Is Nothing AndAlso Not An Is Nothing) Then
                            paths.Insert(pivot, If(current.Generation >= following.Generation, A, An))
                        Else
                            If Not A Is Nothing Then paths.Insert(pivot, A)
                            If Not An Is Nothing Then paths.Insert(pivot, An)
                        End If
                        ' Re-sorting puts the new pieces in order before the same pivot is tested
                        ' again.
                        paths.Sort()
                    End While
                    ' The resolved spans are copied back into the caller's pages list.
                    Helpers.CopyListContents(paths, pages)
            End Select

        End If
    End Sub

    Protected Overrides Function CreateRoot() As FolderNode
        Return _rootFolder
    End Function

    Friend Overrides Function GetDeviceStatus() As Levels.ChunkMap
        Return _chunkMapLevel
    End Function

    Friend Overrides Function GetStatusCode() As TimeConversion.FileSystemType
        Return _fileSystemType
    End Function

    Friend Overrides Function GetName() As String
        Return _sectionName
    End Function

    Friend Overrides Function CanWrite() As Boolean
        ' Writing is reported as possible only once _started is set.
        Return _started
    End Function

    Friend Overrides Function GetRootContainer() As FolderNode
        ' Each call builds a new ReadCursor over this instance.
        Return New ReadCursor(Me)
    End Function

    Friend Overrides Function GetLeafItem() As ArchiveFolder
        Return New DeviceEntry(Me)
    End Function

    Friend Overrides Function GetItemInfo(folder As ArchiveFolder) As FileEntry
        Return New ChunkMapping(folder)
    End Function

    ''' <summary>
    ''' Managed hashing path: runs HashSector once per position from 0 to count-1 across the thread
    ''' pool. It reads request.Buffer and fills the device's shared Sectors and Pages arrays, which
    ''' VerifyStripe reads afterwards.
    ''' </summary>
    Private Sub RunParallelScrub(request As TimeConversion.PinnedScanBuffer, count As Long)
        Dim context As ParallelScrubContext = Nothing
        context = New ParallelScrubContext(context)
        Dim device As Integer = request.DeviceIndex
        context.Data = request.Buffer
        context.Sectors = _occupancy(device).Sectors
        context.Digests = _occupancy(device).Pages
        Parallel.For(0, CInt(count), AddressOf context.HashSector)
    End Sub

    ''' <summary>
    ''' Handles one buffer of 262144 positions for a device. RunVerify and RunScan run in parallel
    ''' on the thread pool, and this thread blocks until the device's Done signal. The leaf and
    ''' superblock flags they set then queue 64 KiB reads. Finally, any geometry that has grown too
    ''' large is thinned.
    ''' </summary>
    Friend Overrides Sub Submit(request As TimeConversion.PinnedScanBuffer)
        Dim work As ScrubWorkContext = Nothing
        work = New ScrubWorkContext(work)
        work.Owner = Me
        work.Stripe = request
        work.SectorCount = 262144L
        Dim index As Long
        Dim device As Integer = work.Stripe.DeviceIndex
        ' The flag arrays and Done belong to the device in _occupancy, so requests for the same
        ' device share them.
        work.LeafFlags = _occupancy(device).LeafFlags
        work.SuperblockFlags = _occupancy(device).SuperblockFlags
        work.Done = _occupancy(device).Done
        ' Reset comes before queueing, so that a signal left from an earlier request cannot
        ' release Wait early.
        work.Done.Reset()
        ThreadPool.QueueUserWorkItem(AddressOf work.RunVerify)
        ThreadPool.QueueUserWorkItem(AddressOf work.RunScan)
        ' The flags below are read only after the workers have signalled completion.
        work.Done.Wait()
        ' One sector can queue both a _extentTree read and a leaf read. The offset is index * 512
        ' within this request.
        For index = 0L To work.SectorCount - 1L
            If work.SuperblockFlags(CInt(index)) Then
                QueueIo(work.Stripe, TimeConversion.SignatureKind.BtrfsSuperblock, index * 512L, 65536L, Nothing)
            End If
            If work.LeafFlags(CInt(index)) Then
                QueueIo(work.Stripe, TimeConversion.SignatureKind.BtrfsLeafNode, index * 512L, 65536L, Nothing)
            End If
        Next
        SyncLock _lockHandle
            For Each pair In _geometries
                Dim geometry As ArrayGeometry = pair.Value
                ' A geometry is thinned once it reaches one million items. This runs under
                ' _lockHandle so that Items is replaced as a whole.
                If geometry.ExtentItems.Count >= 1000000 Then ThinExtentItems(geometry)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Thins the extent items found on the disks when they grow too many.
    ''' </summary>
    Private Shared Sub ThinExtentItems(geometry As ArrayGeometry)
        ' Groups items by Start and sorts the groups by size, smallest first. Groups are kept
        ' while the running total stays under 500000 and the group has fewer than 100 items; every
        ' other group is dropped entirely. Example: with groups of 3, 50 and 200, the 200 group is
        ' dropped because it is not under 100. The surviving items replace ExtentItems.
        TraceLog.WriteToFile(StringResolver.Lookup(-2108092118), geometry.ExtentItems.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim owners As New Dictionary(Of Long, Integer)
        For item = 0 To geometry.ExtentItems.Count - 1
            Dim hits As Integer = 0
            Dim owner As Long = geometry.ExtentItems(item).Start
            ' A missing key leaves hits at 0, so the first item of an owner stores 1.
            owners.TryGetValue(owner, hits)
            owners(owner) = hits + 1
        Next
        Dim keys As Long() = owners.Keys.ToArray()
        Dim totals As Integer() = owners.Values.ToArray()
        ' keys is reordered together with totals, so each count keeps its owner.
        Array.Sort(totals, keys)
        Dim dropped As New HashSet(Of Long)
        Dim kept As Integer = 0
        For position = 0 To totals.Length - 1
            Dim total As Integer = totals(position)
            If kept + total < 500000 AndAlso total < 100 Then
                kept += total
            Else
                dropped.Add(keys(position))
            End If
        Next
        TraceLog.WriteToFile(StringResolver.Lookup(-2108091935), kept, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim halve As Boolean = kept > 500000
        Dim picker As New Random()
        Dim filtered As New List(Of ExtentItem)(1100000)
        For item = 0 To geometry.ExtentItems.Count - 1
            Dim owner As Long = geometry.ExtentItems(item).Start
            If Not dropped.Contains(owner) Then
                ' When halve is set, each surviving item is kept only if picker.Next(2) returns
                ' nonzero.
                If Not halve OrElse picker.Next(2) <> 0 Then
                    filtered.Add(geometry.ExtentItems(item))
                End If
            End If
        Next
        TraceLog.WriteToFile(StringResolver.Lookup(-2108091940), filtered.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        geometry.ExtentItems = filtered
    End Sub

    ''' <summary>
    ''' Fills the device's Sectors with four 32-bit checksums per 512-byte position, each taken over
    ''' a 4096-byte window. Native mode cross-checks one sampled position against managed
    ''' implementations and falls back to Managed on mismatch. Every checksum is then looked up in
    ''' each geometry's Checksums, and with _trackChecksums the values are written to
    ''' _checksumRecords.
    ''' </summary>
    Private Sub VerifyStripe(request As TimeConversion.PinnedScanBuffer, count As Long)
        ' Runs first so that _scanMode is Native or Managed before the branches below.
        CalibrateScrub(request, count)
        Dim sample As Integer
        Dim sectors As ChecksumRecord()
        Dim failed As Boolean
        Dim records As ChecksumRecord()
        Dim geometry As ArrayGeometry
        Dim offset As Long
        Dim record As BlockRecord = Nothing
        Dim device As Integer = request.DeviceIndex
        records = _occupancy(device).Checksums
        sectors = _occupancy(device).Sectors
        If _scanMode = ScanMode.Native Then
            Dim attempts As Integer = 0
            Dim watch As New Stopwatch()
            watch.Start()
            Do
                attempts += 1
                failed = False
                ' A failed native call is retried once at once; only two failures in a row mark
                ' the attempt failed.
                If Not DiskIo.ComputeSectorHashes(request.Buffer, sectors, 262144) AndAlso Not DiskIo.ComputeSectorHashes(request.Buffer, sectors, 262144) Then
                    failed = True
                Else
                    ' Only one random position is checked, which keeps the cost low while still
                    ' catching a native routine that returns wrong values.
                    sample = CInt(Helpers.NextRandomLong(count))
                    failed = failed Or (sectors(sample).Crc32c <> NativeCrc.Crc32cAppend(0UI, request.Buffer, sample * 512, 4096))
                    failed = failed Or (sectors(sample).Hash64 <> Checksum64.Compute(request.Buffer, sample * 512, 4096))
                    ' SHA-256 and xxHash64 are cut to their low 32 bits so they compare with the
                    ' 32-bit stored fields.
                    failed = failed Or (sectors(sample).Sha256 <> CUInt(Sha256Native.SHA256LoLe(request.Buffer, CUInt(sample * 512), CUInt(4096)) And 4294967295UL))
                    failed = failed Or (sectors(sample).XxHash <> CUInt(NativeCrypto.Xxh64(request.Buffer, sample * 512, 4096, 0UL) And 4294967295UL))
                    If failed Then
                        TraceLog.LogMessage(StringResolver.Lookup(-2108092676), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108092760), sample, sectors(sample).Crc32c, NativeCrc.Crc32cAppend(0UI, request.Buffer, sample * 512, 4096), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108096147), sample, sectors(sample).Hash64, Checksum64.Compute(request.Buffer, sample * 512, 4096), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108096222), sample, sectors(sample).Sha256, CUInt(Sha256Native.SHA256LoLe(request.Buffer, CUInt(sample * 512), CUInt(4096)) And 4294967295UL), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108096025), sample, sectors(sample).XxHash, CUInt(NativeCrypto.Xxh64(request.Buffer, sample * 512, 4096, 0UL) And 4294967295UL), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        ' A mismatch switches the mode at once. The loop still repeats while
                        ' failed, for up to four attempts in all.
                        _scanMode = ScanMode.Managed
                    End If
                End If
            Loop While failed And attempts <= 3
            watch.Stop()
            TraceLog.WriteToFile(StringResolver.Lookup(-2108096092), watch.ElapsedMilliseconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            If failed Then
                _scanMode = ScanMode.Managed
                TraceLog.LogMessage(StringResolver.Lookup(-2108096079), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End If
        ' After a native fallback, this same request is rehashed by the managed path, so Sectors
        ' is filled before the lookups below.
        If _scanMode = ScanMode.Managed Then
            RunParallelScrub(request, count)
        End If
        For Each pair In _geometries
            geometry = pair.Value
            ' Each geometry is locked while one buffer is matched. All four checksum fields are
            ' tried against the same dictionary, so one position can log up to four entries.
            ' offset is position*512; position 3 adds 1536 to LastOffset.
            SyncLock geometry.SyncRoot
                For position As Long = 0L To count - 1L
                    offset = position << 9
                    If geometry.Checksums.TryGetValue(sectors(CInt(position)).XxHash, record) Then
                        geometry.LogEntry(record, request.DeviceIndex, request.LastOffset + offset)
                    End If
                    If geometry.Checksums.TryGetValue(sectors(CInt(position)).Hash64, record) Then
                        geometry.LogEntry(record, request.DeviceIndex, request.LastOffset + offset)
                    End If
                    If geometry.Checksums.TryGetValue(sectors(CInt(position)).Sha256, record) Then
                        geometry.LogEntry(record, request.DeviceIndex, request.LastOffset + offset)
                    End If
                    If geometry.Checksums.TryGetValue(sectors(CInt(position)).Crc32c, record) Then
                        geometry.LogEntry(record, request.DeviceIndex, request.LastOffset + offset)
                    End If
                Next
            End SyncLock
        Next
        ' Two specific values per checksum field are stored as 0 instead of their value; all other
        ' values are stored unchanged.
        If _trackChecksums Then
            For position As Long = 0L To count - 1L
                Dim crc As UInteger = sectors(CInt(position)).Crc32c
                If crc = 2566472073UI Or crc = 633470483UI Then
                    records(CInt(position)).Crc32c = 0UI
                Else
                    records(CInt(position)).Crc32c = crc
                End If
                Dim xx As UInteger = sectors(CInt(position)).XxHash
                If xx = 853064667UI Or xx = 1115828767UI Then
                    records(CInt(position)).XxHash = 0UI
                Else
                    records(CInt(position)).XxHash = xx
                End If
                Dim hash As UInteger = sectors(CInt(position)).Hash64
                If hash = 2464050792UI Or hash = 2496799518UI Then
                    records(CInt(position)).Hash64 = 0UI
                Else
                    records(CInt(position)).Hash64 = hash
                End If
                Dim sha As UInteger = sectors(CInt(position)).Sha256
                If sha = 2997649325UI Or sha = 3280894708UI Then
                    records(CInt(position)).Sha256 = 0UI
                Else
                    records(CInt(position)).Sha256 = sha
                End If
            Next
            ' Records go in at sector index LastOffset\512; a LastOffset of 1048576 writes from
            ' sector 2048.
            _checksumRecords(request.DeviceIndex).WriteRange(request.LastOffset \ 512L, records, count)
        End If
    End Sub

    ''' <summary>
    ''' Synchronized, so concurrent first calls wait. Together with the Undetermined check, the
    ''' calibration runs only once. The second native run is the one timed, and it is compared with
    ''' one managed run. Native wins only if it succeeded and was faster. Any exception selects
    ''' Managed.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Private Sub CalibrateScrub(request As TimeConversion.PinnedScanBuffer, count As Long)
        If _scanMode = ScanMode.Undetermined Then
            Try
                Dim device As Integer = request.DeviceIndex
                DiskIo.Warmup()
                Dim nativeWatch As New Stopwatch()
                Dim nativeOk As Boolean = DiskIo.ComputeSectorHashes(request.Buffer, _occupancy(device).Sectors, 262144)
                If nativeOk Then
                    nativeWatch.Start()
                    nativeOk = DiskIo.ComputeSectorHashes(request.Buffer, _occupancy(device).Sectors, 262144)
                    nativeWatch.Stop()
                End If
                Dim managedWatch As New Stopwatch()
                managedWatch.Start()
                RunParallelScrub(request, count)
                managedWatch.Stop()
                TraceLog.LogMessage(StringResolver.Lookup(-2108096407), nativeWatch.ElapsedMilliseconds, nativeOk, managedWatch.ElapsedMilliseconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                If nativeOk AndAlso nativeWatch.ElapsedMilliseconds < managedWatch.ElapsedMilliseconds Then
                    _scanMode = ScanMode.Native
                Else
                    _scanMode = ScanMode.Managed
                End If
            Catch ex As Exception
                TraceLog.LogMessage(StringResolver.Lookup(-2108096468), ex.Message, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                _scanMode = ScanMode.Managed
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies the raw bytes into _extentTree and accepts it only if Magic matches and the block
    ''' addresses and sizes are multiples of 256 (low 8 bits zero). Example: a Bytenr of 65536
    ''' passes, and 65600 fails because 65600 And 255 is 64. On success the geometry for FsId is
    ''' looked up through GetGeometry.
    ''' </summary>
    Private Sub ValidateSuperblock(scan As TimeConversion.ScanBuffer)
        Dim data As Byte() = scan.Data
        Dim valid As Boolean
        ' header is the same object as _extentTree, so its fields are overwritten from data before
        ' any check, whether or not they pass.
        Dim header As ExtentTree = _extentTree
        Dim handle As GCHandle
        ' The buffer must hold at least the marshalled size of the structure before it is read.
        Trace.Assert(data.Length >= Marshal.SizeOf(header))
        handle = GCHandle.Alloc(data, GCHandleType.Pinned)
        Marshal.PtrToStructure(handle.AddrOfPinnedObject(), header)
        ' The pin only lasts for the copy; header holds its own data afterwards.
        handle.Free()
        valid = False
        If header.Magic <> 5575266562640200287UL Then
            valid = False
        ElseIf (CLng(header.Bytenr) And 255L) <> 0L Then
            valid = False
        ElseIf (CLng(header.RootAddress) And 255L) <> 0L Then
            valid = False
        ElseIf (CLng(header.ChunkRootAddress) And 255L) <> 0L Then
            valid = False
        ElseIf (CLng(header.LogRootAddress) And 255L) <> 0L Then
            valid = False
        ElseIf (header.TotalBytes And 255UL) <> 0UL Then
            valid = False
        ElseIf (header.BytesUsed And 255UL) <> 0UL Then
            valid = False
        ElseIf (header.DeviceBytes And 255UL) <> 0UL Then
            valid = False
        Else
            valid = True
        End If
        If valid Then
            GetGeometry(_extentTree.FsId)
        End If
    End Sub

End Class
