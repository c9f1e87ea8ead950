' Holds the per-index worker routines that the scanner runs. Each nested context class carries the
' shared state for one job, has a constructor that takes its field values from another instance,
' and has methods that process one index or item. Scanning tests every 512-byte sector of a stripe
' buffer for a fixed eight-byte marker and for a plausible leaf header, and writes one flag per
' sector into the caller's arrays. Verifying and scanning each signal the shared Done object when
' they finish. Other workers find extent starts and superblock offsets inside a block, map stripe
' device ids to indices, merge range batches, prune empty mirror directories and compute several
' checksums per sector.
Partial Public NotInheritable Class BlockMerger
    Inherits Base
    Implements IScanner

    ''' <summary>
    ''' Whether the 512-byte sector at start of buffer can begin a leaf: a plausible node header and
    ''' item table.
    ''' </summary>
    Private Shared Function IsLeafSector(buffer As Byte(), start As Integer) As Boolean
        ' The header tests form one if-chain that sets headerOk only when every test passes; the
        ' first failing test ends the chain. All reads stay between start and start + 511, so the
        ' buffer must hold at least 512 bytes from start.
        Dim level As Integer
        Dim itemCount As Integer
        Dim headerOk As Boolean = False
        Dim bytenr As Long = 0L
        Dim zeroCount As Integer = 0
        ' Only a level byte of zero is accepted; any other value rejects the sector at once.
        level = buffer(start + 100)
        If level <> 0 Then
            headerOk = False
        ElseIf buffer(start + 63) > 3 Then
            headerOk = False
        Else
            ' The 64-bit value at offset 48 must exceed 65536 and be a multiple of 512, which is
            ' tested by masking the low nine bits. For example, 1048576 passes, while 1049000
            ' fails because 1049000 And 511 is 424.
            bytenr = System.BitConverter.ToInt64(buffer, start + 48)
            If bytenr <= 65536L Then
                headerOk = False
            ElseIf (bytenr And 511L) <> 0L Then
                headerOk = False
            Else
                ' The item count at offset 96 must lie in 1 to 2621, and the 64-bit values at
                ' offsets 80 and 88 must both be non-zero.
                itemCount = System.BitConverter.ToInt32(buffer, start + 96)
                If itemCount <= 0 Then
                    headerOk = False
                ElseIf itemCount > 2621 Then
                    headerOk = False
                ElseIf System.BitConverter.ToInt64(buffer, start + 80) = 0L Then
                    headerOk = False
                ElseIf System.BitConverter.ToInt64(buffer, start + 88) = 0L Then
                    headerOk = False
                Else
                    ' At most two of the five 16-bit words at offsets 32 to 41 may be zero; three
                    ' or more zero words reject the sector. The same rule is applied below to the
                    ' five words at offsets 64 to 73.
                    zeroCount = 0
                    If System.BitConverter.ToUInt16(buffer, start + 32 + 0) = 0 Then zeroCount += 1
                    If System.BitConverter.ToUInt16(buffer, start + 32 + 2) = 0 Then zeroCount += 1
                    If System.BitConverter.ToUInt16(buffer, start + 32 + 4) = 0 Then zeroCount += 1
                    If System.BitConverter.ToUInt16(buffer, start + 32 + 6) = 0 Then zeroCount += 1
                    If System.BitConverter.ToUInt16(buffer, start + 32 + 8) = 0 Then zeroCount += 1
                    If zeroCount > 2 Then
                        headerOk = False
                    Else
                        ' The count is reset here so the first group's tally does not carry into
                        ' the second group.
                        zeroCount = 0
                        If System.BitConverter.ToUInt16(buffer, start + 64 + 0) = 0 Then zeroCount += 1
                        If System.BitConverter.ToUInt16(buffer, start + 64 + 2) = 0 Then zeroCount += 1
                        If System.BitConverter.ToUInt16(buffer, start + 64 + 4) = 0 Then zeroCount += 1
                        If System.BitConverter.ToUInt16(buffer, start + 64 + 6) = 0 Then zeroCount += 1
                        If System.BitConverter.ToUInt16(buffer, start + 64 + 8) = 0 Then zeroCount += 1
                        If zeroCount > 2 Then
                            headerOk = False
                        Else
                            headerOk = True
                        End If
                    End If
                End If
            End If
        End If
        If headerOk AndAlso level = 0 Then
            Dim itemsOk As Boolean = True
            ' Items are 25 bytes each, starting at offset 101, and no item's data may start inside
            ' the item table. With itemCount 4, any dataOffset below 100 fails.
            Dim minDataOffset As Integer = 25 * itemCount
            For item As Integer = 0 To itemCount - 1
                Dim itemOffset As Integer = 101 + 25 * item
                ' Only items whose 25 bytes lie wholly inside this sector are checked. Item 16
                ' starts at 501 and 526 >= 512 ends the loop, so at most items 0 to 15 are
                ' inspected and later items are accepted unseen.
                If itemOffset + 8 + 17 >= 512 Then
                    Exit For
                End If
                Dim keyType As Byte = buffer(start + itemOffset + 8)
                ' The data offset and size are read 17 bytes into the item. Each of them and their
                ' sum must be at most 65536, and the first item that breaks a limit fails the
                ' whole sector.
                Dim dataOffset As Integer = System.BitConverter.ToInt32(buffer, start + itemOffset + 17 + 0)
                Dim dataSize As Integer = System.BitConverter.ToInt32(buffer, start + itemOffset + 17 + 4)
                If dataOffset < minDataOffset Then
                    itemsOk = False
                    Exit For
                ElseIf dataOffset > 65536L Then
                    itemsOk = False
                    Exit For
                ElseIf dataSize > 65536L Then
                    itemsOk = False
                    Exit For
                ElseIf dataOffset + dataSize > 65536L Then
                    itemsOk = False
                    Exit For
                End If
            Next
            ' Returns true when every inspected item passed, including when the loop stopped early
            ' at the sector boundary.
            Return itemsOk
        End If
        ' Reached only when a header test failed.
        Return False
    End Function

    Private Sub ShowResultsPanel()
        ' The results panel belongs to the UI, so the visibility change is marshalled onto the
        ' application dispatcher, and Invoke waits until it has run.
        System.Windows.Application.Current.Dispatcher.Invoke(Sub() GetHost().Descriptor.GetResultsPanel().Visibility = System.Windows.Visibility.Visible)
    End Sub

    Partial Friend NotInheritable Class ChunkedList(Of T As Span)
        ''' <summary>
        ''' Takes over the other instance's Batches; given Nothing, the new instance keeps its
        ''' default fields.
        ''' </summary>
        Public Sub New(other As ChunkedList(Of T))
            If other IsNot Nothing Then
                Batches = other.Batches
            End If
        End Sub

        ''' <summary>
        ''' Passes the batch at index to MergeRanges, so each batch is a separate unit of work
        ''' addressed by index.
        ''' </summary>
        Friend Sub MergePart(index As Integer)
            MergeRanges(Of T)(Batches(index))
        End Sub
    End Class

    Partial Friend NotInheritable Class ScanClosure
        Public Sub New(other As ScanClosure)
            If other IsNot Nothing Then
                Blocks = other.Blocks
                Tree = other.Tree
                SuperblockOffsets = other.SuperblockOffsets
                DeviceNumbers = other.DeviceNumbers
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the block's ExtentStarts from the sorted extent list and sets HasSuperblock
        ''' when a listed superblock offset falls in the block. The block is taken from Blocks by
        ''' index, so the work can be split per block.
        ''' </summary>
        Friend Sub CollectExtents(index As Integer)
            Dim pos As Integer
            Dim current As Block = Blocks(index)
            Dim extentStart As Long
            Dim blockEnd As Long
            Dim key As New ExtentItem(current.Begin2, 0, 0L)
            current.ExtentStarts.Clear()
            ' Tree.ExtentItems must be sorted by start. On a miss, BinarySearch returns the complement
            ' of the insertion point, and Not turns it back into an index.
            pos = Tree.ExtentItems.BinarySearch(key)
            If pos < 0 Then
                pos = Not pos
            End If
            If pos < 0 Then
                pos = 0
            End If
            ' Moves back over earlier entries whose start equals the block's begin, so the scan
            ' begins at the first of them.
            Do While pos > 1 AndAlso Tree.ExtentItems(pos - 1).Start = current.Begin2
                pos -= 1
            Loop
            ' Collects extent starts in the range Begin2 up to but not including Begin2 + Length.
            ' For Begin2 4096 and Length 8192, starts 4096 and 8191 are kept and 12288 ends the
            ' loop.
            blockEnd = current.Begin2 + current.Length
            Do While pos < Tree.ExtentItems.Count
                extentStart = Tree.ExtentItems(pos).Start
                If extentStart >= blockEnd Then
                    Exit Do
                End If
                ' Skips entries that start before the block.
                If extentStart >= current.Begin2 Then
                    current.ExtentStarts.Add(extentStart)
                End If
                pos += 1
            Loop
            ' SuperblockOffsets must be sorted for Array.BinarySearch. An exact hit at Begin2
            ' marks the block; otherwise the entry at the insertion point and the one after it are
            ' tested with Contains.
            pos = Array.BinarySearch(Of Long)(SuperblockOffsets, current.Begin2)
            If pos >= 0 Then
                current.HasSuperblock = True
            Else
                If pos < 0 Then
                    pos = Not pos
                End If
                If pos < 0 Then
                    pos = 0
                End If
                If pos < SuperblockOffsets.Length AndAlso current.Contains(SuperblockOffsets(pos)) Then
                    current.HasSuperblock = True
                End If
                If pos < SuperblockOffsets.Length - 1 AndAlso current.Contains(SuperblockOffsets(pos + 1)) Then
                    current.HasSuperblock = True
                End If
            End If
            ' Writes the processed block to the trace log.
            TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), current, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Empties the block's ExtentStarts, then looks up each stripe's device id in DeviceNumbers
        ''' and stores the found index in DeviceIndex. An unknown non-empty id gets -1 and is
        ''' logged, while an empty Guid is skipped.
        ''' </summary>
        Friend Sub ResolveDevices(index As Integer)
            Dim current As Block = Blocks(index)
            current.ExtentStarts.Clear()
            If current.Stripes IsNot Nothing Then
                For i As Integer = 0 To current.Stripes.Length - 1
                    Dim chunk As ChunkRef = current.Stripes(i)
                    If Not chunk.DeviceId.Equals(Guid.Empty) AndAlso Not DeviceNumbers.TryGetValue(chunk.DeviceId, chunk.DeviceIndex) Then
                        chunk.DeviceIndex = -1
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108090932), chunk.DeviceId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                Next
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class VerifyContext
        Public Sub New(other As VerifyContext)
            If other IsNot Nothing Then
                Source = other.Source
                Target = other.Target
                Options = other.Options
                Results = other.Results
                Progress = other.Progress
                Mirrors = other.Mirrors
                Stats = other.Stats
            End If
        End Sub

        ''' <summary>
        ''' Reduces duplicates in both the node and the mirror registered under the same key, then
        ''' removes the mirror from the node's Subdirs once it has no files and no subdirectories.
        ''' Mirrors is read with the indexer and no existence check, so pair.Key must be present.
        ''' </summary>
        Friend Sub ReducePair(pair As KeyValuePair(Of Long, ReadCursor))
            Dim node As ReadCursor = pair.Value
            Dim mirror As ReadCursor = Mirrors(pair.Key)
            Owner.ReduceDuplicateNodes(node)
            Owner.ReduceDuplicateNodes(mirror)
            If mirror.Files.Count = 0 AndAlso mirror.Subdirs.Count = 0 Then
                node.Subdirs.Remove(mirror)
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class ParallelScrubContext
        Public Sub New(other As ParallelScrubContext)
            If other IsNot Nothing Then
                Sectors = other.Sectors
                Data = other.Data
                Digests = other.Digests
            End If
        End Sub

        ''' <summary>
        ''' index counts 512-byte sectors, so offset is index times 512 (index 3 gives 1536), and
        ''' each call hashes 4096 bytes from there. XxHash and Sha256 keep only the low 32 bits of
        ''' their 64-bit results.
        ''' </summary>
        Friend Sub HashSector(index As Integer)
            Dim offset As Long = index << 9
            Dim hashes As ULong()
            Sectors(index).XxHash = CUInt(NativeCrypto.Xxh64(Data, CInt(offset), 4096, 0UL) And 4294967295UL)
            Sectors(index).Crc32c = NativeCrc.Crc32cAppend(0UI, Data, CInt(offset), 4096)
            Sectors(index).Hash64 = Checksum64.Compute(Data, CInt(offset), 4096)
            ' Only indices that are multiples of 8 run the eight-way SHA-256, which fills Sha256
            ' for this sector and the next seven. Sectors must therefore reach index + 7, and
            ' Digests(index) supplies the result array.
            If (index And 7) = 0 Then
                hashes = Digests(index)
                Sha256Native.Hash8Way(Data, CInt(offset), hashes)
                For i As Integer = 0 To 7
                    Sectors(index + i).Sha256 = CUInt(hashes(i) And 4294967295UL)
                Next
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class StripeTask
        Public Sub New(other As StripeTask)
            If other IsNot Nothing Then
                Context = other.Context
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class ScrubWorkContext
        Public Sub New(other As ScrubWorkContext)
            If other IsNot Nothing Then
                Stripe = other.Stripe
                SectorCount = other.SectorCount
                Done = other.Done
                SuperblockFlags = other.SuperblockFlags
                LeafFlags = other.LeafFlags
            End If
        End Sub

        Friend Sub RunVerify(state As Object)
            Verify()
        End Sub

        Friend Sub Verify()
            ' Verification runs only when checksum tracking or strict mode is on, but Done is
            ' signalled either way, so a waiter is released even when nothing was verified.
            If Owner._trackChecksums Or Owner._strictMode Then
                Owner.VerifyStripe(Stripe, SectorCount)
            End If
            Done.Signal()
        End Sub

        Friend Sub RunScan(state As Object)
            Scan()
        End Sub

        ''' <summary>
        ''' Parallel.For returns only after every iteration finishes, so Done is signalled after all
        ''' flags from 0 to SectorCount - 1 are written.
        ''' </summary>
        Friend Sub Scan()
            Dim first As Long = 0L
            Dim last As Long = SectorCount
            Parallel.For(first, last, New Action(Of Long)(AddressOf ScanSector))
            Done.Signal()
        End Sub

        Friend Sub ScanSector(index As Long)
            ' Each index works on its own 512-byte slice and its own slots in the two flag arrays,
            ' so parallel iterations never write the same element.
            Dim offset As Long = index << 9
            Dim buffer As Byte() = Stripe.Buffer
            Dim hasMagic As Boolean = False
            ' Compares the eight bytes at offsets 64 to 71 of the sector with a fixed marker, one
            ' byte at a time; the first mismatch clears the flag.
            If buffer(CInt(offset + 64L)) <> 95 Then
                hasMagic = False
            ElseIf buffer(CInt(offset + 65L)) <> 66 Then
                hasMagic = False
            ElseIf buffer(CInt(offset + 66L)) <> 72 Then
                hasMagic = False
            ElseIf buffer(CInt(offset + 67L)) <> 82 Then
                hasMagic = False
            ElseIf buffer(CInt(offset + 68L)) <> 102 Then
                hasMagic = False
            ElseIf buffer(CInt(offset + 69L)) <> 83 Then
                hasMagic = False
            ElseIf buffer(CInt(offset + 70L)) <> 95 Then
                hasMagic = False
            ElseIf buffer(CInt(offset + 71L)) <> 77 Then
                hasMagic = False
            Else
                hasMagic = True
            End If
            SuperblockFlags(CInt(index)) = hasMagic

            ' The leaf test reads only within this sector, so Stripe.Buffer must hold at least
            ' (index + 1) times 512 bytes.
            LeafFlags(CInt(index)) = IsLeafSector(buffer, CInt(offset))
        End Sub
    End Class

    Partial Friend NotInheritable Class BlockChunkWorker
        ''' <summary>
        ''' Takes over Batch from another instance, or keeps the default when given Nothing.
        ''' </summary>
        Public Sub New(other As BlockChunkWorker)
            If other IsNot Nothing Then
                Batch = other.Batch
            End If
        End Sub
    End Class
End Class
