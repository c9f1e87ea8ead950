' Estimates how data blocks are laid out across a set of disks by comparing per-sector statistics
' between neighbouring blocks. RunSolver reads 4 MiB chunks from every disk with double buffering.
' It turns each chunk that is not all zero into a Partition of per-sector entropy values per disk,
' plus entropy values of the XOR across disks. CollectLinks and SolveOrder take such samples and
' compare the value at the last sector of a block with the first sector of candidate neighbour
' blocks, voting for the closest cell as that block's successor. SolveOrder then follows the most
' frequent votes to rank every cell and logs either the grid of ranks or why it stopped. The scan
' callbacks read the Ready*, Current* and ParityBuffers fields that RunSolver fills before
' starting them.
Option Strict On
Imports System.Runtime.InteropServices

Namespace App.Ribbon
Partial Public NotInheritable Class ParallelSolver
    Inherits SolverBase

    ''' <summary>
    ''' Works on a size-by-size grid where the row is the block number modulo size, the column is a
    ''' disk, and a cell's flat index is row*size+col. Nothing happens unless ExtraDisks &lt;= 0 and
    ''' ParityDisks &lt;= 1, and every failed check only logs and returns.
    ''' </summary>
    Private Sub SolveOrder(sender As Object, request As BlockRequest, index As Integer)
        Dim bestCell As Long
        If request.ExtraDisks <= 0 AndAlso request.ParityDisks <= 1 Then
            ' Since ExtraDisks is at most zero here, size never exceeds Disks.Count; for example,
            ' 4 disks with ExtraDisks -1 give 3 rows, 3 columns and 9 cells.
            Dim size As Long = request.ExtraDisks + Disks.Count
            Dim cellCount As Long = size * size
            Dim links(CInt(cellCount - 1)) As LinkCell(Of Long)
            Dim sums As Double(,)
            Dim maxima As Boolean(,)
            Dim excluded As Boolean()
            Dim order() As Long
            Dim sample As Partition
            Dim position As Long
            Dim sector As Long
            Dim row As Long
            Dim cell As Long
            Dim candidate As Long
            Dim previousSector As Long
            Dim nextSector As Long
            Dim value As Single
            Dim distance As Single
            Dim bestDistance As Double
            Dim maximum As Double
            Dim maximumColumn As Integer
            Dim flatIndex As Integer
            Dim first As Long
            Dim successor As Long
            Dim current As Long
            Dim orderText As String

            For i As Integer = 0 To CInt(cellCount - 1)
                links(i) = New LinkCell(Of Long)
            Next
            sums = New Double(CInt(size - 1), CInt(size - 1)) {}
            maxima = New Boolean(CInt(size - 1), CInt(size - 1)) {}
            excluded = New Boolean(CInt(cellCount - 1)) {}
            ' With one parity disk, each row's column with the largest summed value is marked
            ' excluded, and excluded cells take no part in voting or ranking.
            If request.ParityDisks > 0 Then
                For s As Integer = 0 To Samples.Count - 1
                    sample = Samples(s)
                    ' The byte offset becomes a sector number, and a negative one is wrapped by
                    ' whole blocks; for example, Offset -1024 gives -2, and with BlockLength 128
                    ' that becomes 126.
                    position = sample.Offset \ 512
                    While position < 0
                        position += request.BlockLength
                    End While
                    sector = 0
                    Do
                        ' Integer division binds tighter than Mod, so this is (position \
                        ' BlockLength) Mod size; for example, position 300, BlockLength 128 and
                        ' size 3 give 2 Mod 3 = 2.
                        row = position \ request.BlockLength Mod size
                        For col As Integer = 0 To CInt(size - 1)
                            Dim entry As Single = sample.Values(col)(CInt(sector))
                            sums(CInt(row), col) += entry
                        Next
                        position += 1
                        sector += 1
                    Loop While sector < 4096 * 2
                Next
                For r As Integer = 0 To CInt(size - 1)
                    maximum = sums(r, 0)
                    maximumColumn = 0
                    For col As Integer = 1 To CInt(size - 1)
                        ' The strict comparison lets the earliest column win a tie, so exactly one
                        ' cell per row is marked.
                        If sums(r, col) > maximum Then
                            maximum = sums(r, col)
                            maximumColumn = col
                        End If
                    Next
                    maxima(r, maximumColumn) = True
                Next
                ' Flattens row-major so that excluded lines up with the cell = row*size + col
                ' indexing used below.
                flatIndex = 0
                For r As Integer = 0 To CInt(size - 1)
                    For col As Integer = 0 To CInt(size - 1)
                        excluded(flatIndex) = maxima(r, col)
                        flatIndex += 1
                    Next
                Next
            End If

            For s As Integer = 0 To Samples.Count - 1
                sample = Samples(s)
                position = sample.Offset \ 512
                While position < 0
                    position += request.BlockLength
                End While
                sector = 0
                Do
                    Try
                        row = position \ request.BlockLength Mod size
                        ' Only the last sector of a block triggers a vote; for example, with
                        ' BlockLength 128, position 255 gives 255 Mod 128 + 1 = 128.
                        ' previousSector is then the first sector of this block and nextSector the
                        ' first sector of the next one.
                        If (position Mod request.BlockLength) + 1 = request.BlockLength Then
                            previousSector = sector - request.BlockLength + 1
                            nextSector = sector + 1
                            ' Blocks that started before the sample began have no first sector in
                            ' it and are skipped.
                            If previousSector >= 0 Then
                                Diagnostics.Trace.Assert(nextSector <= 4096 * 2)
                                For col As Integer = 0 To CInt(size - 1)
                                    cell = row * size + col
                                    If Not excluded(CInt(cell)) Then
                                        value = sample.Values(col)(CInt(sector))
                                        ' Candidates are the other unexcluded columns of the same
                                        ' row at the block's first sector, then every unexcluded
                                        ' column of the next row at the next block's first sector.
                                        ' The next row wraps to row 0 after the last. The strict <
                                        ' keeps the earliest of equal distances, so same-row
                                        ' candidates win ties.
                                        bestDistance = Double.MaxValue
                                        For other As Integer = 0 To CInt(size - 1)
                                            If other <> col Then
                                                candidate = row * size + other
                                                If Not excluded(CInt(candidate)) Then
                                                    distance = Math.Abs(sample.Values(other)(CInt(previousSector)) - value)
                                                    If distance < bestDistance Then
                                                        bestDistance = distance
                                                        bestCell = candidate
                                                    End If
                                                End If
                                            End If
                                        Next
                                        For other As Integer = 0 To CInt(size - 1)
                                            candidate = ((row + 1) Mod size) * size + other
                                            If Not excluded(CInt(candidate)) Then
                                                distance = Math.Abs(sample.Values(other)(CInt(nextSector)) - value)
                                                If distance < bestDistance Then
                                                    bestDistance = distance
                                                    bestCell = candidate
                                                End If
                                            End If
                                        Next
                                        ' One vote per block end; MostFrequent later picks the
                                        ' winner among a cell's votes.
                                        links(CInt(cell)).Add(bestCell)
                                    End If
                                Next
                            End If
                        End If
                    Finally
                        ' The Finally keeps position stepping with sector for every iteration.
                        position += 1
                    End Try
                    sector += 1
                Loop While sector < 4096 * 2
            Next

            ' The order wraps where a last-row cell's most frequent successor lies in row 0 (index
            ' below size). Exactly one such cell is required: a second one aborts, and none aborts
            ' below.
            Dim lastRowStart As Long = cellCount - size
            first = -1
            For tail As Long = lastRowStart To cellCount - 1
                If Not excluded(CInt(tail)) Then
                    successor = links(CInt(tail)).MostFrequent()
                    If successor < size Then
                        If first >= 0 Then
                            AppStartup.Log(ResourceStrings.GetString(36875856), request, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Return
                        End If
                        first = successor
                    End If
                End If
            Next

            If first < 0 Then
                AppStartup.Log(ResourceStrings.GetString(36875893), request, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            ' Counts the cells that take part; for example, size 3 with one parity disk gives 3*2
            ' = 6, and without parity it gives 9.
            Dim chainLength As Long = size * (size - request.ParityDisks)
            ReDim order(CInt(cellCount - 1))
            For i As Integer = 0 To CInt(cellCount - 1)
                order(i) = -1
            Next
            ' Walks MostFrequent successors from the start cell, giving ranks 0, 1, 2 and so on.
            ' Reaching a ranked cell again before chainLength steps means a cycle and aborts, and
            ' unreached cells keep -1.
            current = first
            For rank As Long = 0 To chainLength - 1
                If order(CInt(current)) >= 0 Then
                    AppStartup.Log(ResourceStrings.GetString(36875913), request, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If
                order(CInt(current)) = rank
                current = links(CInt(current)).MostFrequent()
            Next
            ' Rejects the result when a cell's next rank sits directly below it in the same
            ' column; for example, with size 3, cell 1 ranked 4 and cell 4 ranked 5.
            For i As Integer = 0 To CInt(cellCount - size - 1)
                If order(i) >= 0 Then
                    If order(i) + 1 = order(CInt(i + size)) Then
                        AppStartup.Log(ResourceStrings.GetString(36875957), request, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return
                    End If
                End If
            Next
            flatIndex = 0
            orderText = String.Empty
            ' Writes the ranks row by row, with a separator between rows but none after the last.
            For r As Integer = 0 To CInt(size - 1)
                For col As Integer = 0 To CInt(size - 1)
                    orderText &= ResourceStrings.GetString(36933687) & order(flatIndex).ToString
                    flatIndex += 1
                Next
                If r <> size - 1 Then
                    orderText &= ResourceStrings.GetString(36875989)
                End If
            Next
            AppStartup.Log(ResourceStrings.GetString(36875983), request, orderText, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Rotates the sample and adds into the Tally selected by index. It accumulates per-disk,
    ''' per-stripe sums and counts over whole blocks, and votes for each block end's closest
    ''' neighbour in Links. Unlike SolveOrder, it uses BlockSize, BlockOffset and the layout's
    ''' stripe count, skips zero values and gives ties to the later candidate.
    ''' </summary>
    Private Sub CollectLinks(sender As Object, sample As Partition, index As Integer)
        Dim layout As ArrayLayout = GetLayout()
        Dim block As BlockData = sample.Rotate(RotationIndex)
        Dim totals As Tally = Tallies(index)
        Dim startSector As Long = block.Offset \ 512
        Dim stripe As Long = BlockSize
        Dim origin As Long = BlockOffset
        Dim normalizedStart As Long = startSector
        Dim normalizedOrigin As Long = origin
        ' VB's Mod keeps the dividend's sign, so both values are moved to non-negative ones first;
        ' for example, origin -3 with stripe 8 becomes -3 + (0+1)*8 = 5.
        If normalizedOrigin < 0 Then
            normalizedOrigin += ((0 - normalizedOrigin) \ stripe + 1) * stripe
        End If
        If normalizedStart < 0 Then
            normalizedStart += ((0 - normalizedStart) \ stripe + 1) * stripe
        End If
        Dim alignedStart As Long
        If normalizedStart Mod stripe = normalizedOrigin Mod stripe Then
            alignedStart = startSector
        Else
            ' Moves forward to the next sector sharing origin's residue; for example, startSector
            ' 10, stripe 8 and origin 3 give remainder 15 Mod 8 = 7 and candidate 11, and 11 Mod 8
            ' = 3.
            Dim remainder As Long = (startSector + stripe - origin) Mod stripe
            Dim candidate As Long = startSector + stripe - remainder
            Diagnostics.Trace.Assert(candidate Mod stripe = origin Mod stripe)
            Diagnostics.Trace.Assert(candidate >= startSector)
            alignedStart = candidate
        End If

        Dim stripeIndex As Long
        ' Only whole blocks that end inside the 8192-sector window are summed.
        For blockStart As Long = alignedStart To startSector + (4096 * 2) - BlockSize Step BlockSize
            ' Adding StripeCount before the second Mod maps a negative quotient into range; for
            ' example, -1 with 4 stripes gives -1 Mod 4 = -1, then 3 Mod 4 = 3.
            stripeIndex = ((blockStart - BlockOffset) \ BlockSize Mod layout.StripeCount + layout.StripeCount) Mod layout.StripeCount
            For d As Integer = 0 To CInt(layout.DiskCount() - 1)
                For s As Integer = 0 To CInt(BlockSize - 1)
                    ' Counts rise with Sums so that an average per disk and stripe can be formed
                    ' from the tally.
                    totals.Sums(d, CInt(stripeIndex)) += block.Values(d)(CInt(blockStart + s - startSector))
                    totals.Counts(d, CInt(stripeIndex)) += 1
                Next
            Next
        Next

        ' The three indexes are relative to the sample: the current block's first and last sector,
        ' and the next block's first sector.
        Dim firstSector As Long = alignedStart
        Dim lastSector As Long = alignedStart + (BlockSize - 1)
        Dim followingSector As Long = alignedStart + BlockSize
        Dim stripeRow As Long = ((firstSector - BlockOffset) \ BlockSize Mod layout.StripeCount + layout.StripeCount) Mod layout.StripeCount
        Dim nextRow As Long = (stripeRow + 1) Mod GetLayout().StripeCount
        Dim previousIndex As Long = firstSector - startSector
        Dim lastIndex As Long = lastSector - startSector
        Dim followingIndex As Long = followingSector - startSector
        Dim value As Single
        Dim best As Single
        Dim bestCell As Long
        Dim distance As Single
        ' Stops once the next block's first sector would lie beyond sector 8192 of the sample.
        While followingIndex <= 4096 * 2
            For d As Long = 0 To GetLayout().DiskCount() - 1
                Dim cell As Long = stripeRow * layout.DiskCount() + d
                value = block.Values(CInt(d))(CInt(lastIndex))
                If value <> 0.0F Then
                    best = Single.PositiveInfinity
                    bestCell = -1
                    For other As Long = 0 To layout.DiskCount() - 1
                        If other <> d Then
                            distance = Math.Abs(value - block.Values(CInt(other))(CInt(previousIndex)))
                            ' Not (distance > best) accepts equal distances, so the later
                            ' candidate wins a tie, and a next-row cell beats an equally close
                            ' same-row one.
                            If Not (distance > best) Then
                                best = distance
                                bestCell = stripeRow * layout.DiskCount() + other
                            End If
                        End If
                    Next
                    For other As Long = 0 To layout.DiskCount() - 1
                        distance = Math.Abs(value - block.Values(CInt(other))(CInt(followingIndex)))
                        If Not (distance > best) Then
                            best = distance
                            bestCell = nextRow * layout.DiskCount() + other
                        End If
                    Next
                    ' bestCell stays -1 only if no candidate was accepted.
                    If bestCell >= 0 Then
                        totals.Links(CInt(cell)).Add(bestCell, 1)
                    End If
                End If
            Next
            ' Each iteration moves one block forward, so both rows advance and wrap at
            ' StripeCount.
            stripeRow = (stripeRow + 1) Mod layout.StripeCount
            nextRow = (nextRow + 1) Mod layout.StripeCount
            previousIndex += BlockSize
            lastIndex += BlockSize
            followingIndex += BlockSize
        End While
    End Sub

    ''' <summary>
    ''' Runs the sampling loop until TargetSamples non-zero chunks are collected or cancellation,
    ''' then reports completion and calls OnSolveFinished on the UI dispatcher.
    ''' </summary>
    Friend Sub RunSolver()
        Dim chunkIndex As Long
        Dim chunkCount As Long
        Dim sample As Partition
        Dim progress As New Reporting.ProgressTracker(ResourceStrings.GetString(36874731), Disks)
        Try
            Dim visited As IndexList
            Dim allZero As Boolean
            Dim started As Date = Date.Now
            Samples.Clear()
            ' A chunk is 4096*1024 = 4194304 bytes, that is 8192 sectors, matching the sector
            ' window used by the analysis methods.
            chunkCount = DiskSize \ (4096 * 1024)
            SampleCount = 0
            visited = New IndexList
            ReadOffset = -1
            ReadyOffset = -1
            ' Events from a previous run are closed before the array is replaced.
            If ReadDone IsNot Nothing Then
                For i As Integer = 0 To ReadDone.Length - 1
                    If ReadDone(i) IsNot Nothing Then
                        ReadDone(i).Close()
                    End If
                Next
            End If
            ReDim ReadDone(Disks.Count - 1)
            For i As Integer = 0 To Disks.Count - 1
                ' Events start signalled so the first WaitOne passes while no read is outstanding.
                ReadDone(i) = New Threading.AutoResetEvent(True)
            Next
            ' ScanParitySector picks a scratch buffer by worker index, so each worker XORs into
            ' its own 512 bytes.
            ReDim ParityBuffers(FileStore.ThreadCount - 1)
            For i As Integer = 0 To FileStore.ThreadCount - 1
                Dim buffer As Byte() = New Byte(512 - 1) {}
                ParityBuffers(i) = buffer
            Next
            chunkIndex = -1
            While SampleCount < TargetSamples AndAlso Not CancelRequested
                Dim total As Long = TargetSamples
                ' Guards the division so that a TargetSamples of zero cannot divide by zero.
                If total = 0 Then
                    total = 1
                End If
                Dim fraction As Double = CDbl(SampleCount) / CDbl(total)
                If fraction <= 0.0 Then
                    fraction = 0.0
                ElseIf fraction >= 1.0 Then
                    fraction = 1.0
                End If
                progress.Report(fraction, String.Empty)
                ' Waits for every disk's read from the previous pass. After the swaps, the Ready
                ' fields hold finished data and the Read fields are free for the next read.
                For i As Integer = 0 To Disks.Count - 1
                    ReadDone(i).WaitOne()
                Next
                FileStore.Swap(ReadOffset, ReadyOffset)
                FileStore.Swap(ReadBuffers, ReadyBuffers)
                If ScanMode = ScanState.Random Then
                    Do
                        chunkIndex = FileStore.NextRandom(chunkCount)
                        Dim seen As Boolean
                        ' Ranges is a sorted list of start/end pairs. An exact hit is a boundary
                        ' and counts as seen; otherwise the complement gives the insertion index,
                        ' and an odd index lies inside a pair. For example, with [2,5,9,9], chunk
                        ' 3 gives index 1 (seen) and chunk 7 gives index 2 (unseen).
                        If visited.Ranges.Count = 0 Then
                            seen = False
                        Else
                            Dim found As Integer = visited.Ranges.BinarySearch(chunkIndex)
                            If found >= 0 Then
                                seen = True
                            Else
                                found = Not found
                                seen = (found Mod 2 = 1)
                            End If
                        End If
                        If Not seen Then
                            Exit Do
                        End If
                    Loop While Not CancelRequested
                ElseIf ScanMode = ScanState.Sequential Then
                    chunkIndex += 1
                Else
                    Throw New FileStore.StorageException()
                End If

                Dim count As Integer = visited.Ranges.Count
                Dim added As Boolean = False
                ' A chunk equal to the last end is already recorded, and one directly after it
                ' extends that range; LastLookup is reset whenever the end changes.
                If count > 0 Then
                    Dim lastEnd As Integer = CInt(visited.Ranges(count - 1))
                    If lastEnd = chunkIndex Then
                        added = True
                    ElseIf lastEnd + 1 = chunkIndex Then
                        visited.LastLookup = -1
                        visited.Ranges(count - 1) = chunkIndex
                        added = True
                    End If
                End If
                If Not added Then
                    visited.AddRange(chunkIndex, 1)
                End If

                ReadOffset = chunkIndex * (4096 * 1024)
                If chunkIndex <= chunkCount Then
                For i As Integer = 0 To Disks.Count - 1
                    ' The loop variable is copied and passed as the lambda's argument, so each
                    ' queued read uses its own disk index.
                    Dim disk As Integer = i
                    WorkerPool.Queue(ResourceStrings.GetString(36874783), Sub(diskIndex As Integer)
                                                                               If Not Disks(diskIndex).ReadAt(ReadOffset, ReadBuffers(diskIndex), ReadBuffers(diskIndex).Length, 0, 0) Then
                                                                                   AppStartup.Log(ResourceStrings.GetString(36875154), diskIndex, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                                               End If
                                                                               ' The event is set whether or not the read
                                                                               ' succeeded; a failed read is only logged.
                                                                               ReadDone(diskIndex).Set()
                                                                           End Sub, disk)
                Next
                End If
                ' On the first pass the swap moves the initial -1 into ReadyOffset, so nothing is
                ' analysed until one chunk has been read.
                If ReadyOffset >= 0 Then
                    allZero = True
                    For i As Integer = 0 To Disks.Count - 1
                        Dim buffer As Byte() = ReadyBuffers(i)
                        Dim length As Long = buffer.Length
                        Dim isZero As Boolean
                        Diagnostics.Trace.Assert(length <= buffer.Length)
                        If length = 0 Then
                            isZero = True
                        ElseIf buffer(0) <> 0 Then
                            isZero = False
                        ElseIf length = 1 Then
                            isZero = True
                        Else
                            ' With the first byte zero, comparing the buffer with itself shifted
                            ' one byte equal means every byte equals its neighbour, hence all are
                            ' zero. The buffer is pinned so its address stays fixed during the
                            ' native compare.
                            Dim handle As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
                            Dim first As IntPtr = handle.AddrOfPinnedObject()
                            Dim result As Integer = NativeMemory.Compare(first, New IntPtr(first.ToInt64() + 1), New IntPtr(length - 1))
                            handle.Free()
                            isZero = (result = 0)
                        End If
                        If Not isZero Then
                            allZero = False
                            Exit For
                        End If
                    Next
                    ' A chunk that reads as zero on every disk yields no sample.
                    If Not (allZero Or CancelRequested) Then
                        sample = New Partition(ReadyOffset, Disks.Count)
                        CurrentSample = sample
                        ' The parity scan runs over the whole chunk while the disks are scanned
                        ' one at a time. WaitFor comes before Add, so a sample is stored only once
                        ' its parity values are filled.
                        Dim parityPool As WorkerPool = WorkerPool.StartRange(ResourceStrings.GetString(36874808), 0, 8193, New WorkerPool.ChunkWorker(AddressOf ScanParitySector), WorkerPool.ChunkWorkerMode.Normal)
                        For d As Integer = 0 To Disks.Count - 1
                            ' ScanDiskSector reads these shared fields, which are reassigned for
                            ' every disk, so each disk's range works only on the values set for
                            ' it.
                            CurrentBuffer = ReadyBuffers(d)
                            CurrentValues = sample.Values(d)
                            CurrentDisk = d
                            WorkerPool.RunRange(ResourceStrings.GetString(36874790), 0, 8193, New WorkerPool.ChunkWorker(AddressOf ScanDiskSector), WorkerPool.ChunkWorkerMode.Normal)
                        Next
                        WorkerPool.WaitFor(parityPool)
                        Samples.Add(sample)
                        SampleCount += 1
                    End If
                End If
                ' The last sequential pass queues no read and only analyses the chunk read before.
                If chunkIndex > chunkCount Then
                    Exit While
                End If
            End While
            ' Reads queued in the last pass are still running when the loop ends by its condition.
            ' Exit While follows a pass that queued none, so no wait is needed then.
            If chunkIndex <= chunkCount Then
                For i As Integer = 0 To Disks.Count - 1
                    ReadDone(i).WaitOne()
                Next
            End If

            progress.Complete()

            AppStartup.Log(ResourceStrings.GetString(36874820), Disks.Count, ScanLabel, Date.Now.Subtract(started).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Invoke runs OnSolveFinished on the UI thread and blocks until it returns.
            System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf OnSolveFinished))
        Finally
            ' The Finally clears SolverTask even when the loop throws.
            SolverTask = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Processes one sector of the disk selected by the Current* fields: it counts the sector,
    ''' stores its entropy and counts it again in ZeroSectors if all 512 bytes are zero. The
    ''' Interlocked increments allow several workers to update the same disk's counters.
    ''' </summary>
    Private Sub ScanDiskSector(sector As Integer, worker As Integer)
        Threading.Interlocked.Increment(SectorsProcessed(CurrentDisk))
        CurrentValues(sector) = CSng(NativeMemory.Entropy(CurrentBuffer, sector * 512, 512))
        Dim buffer As Byte() = CurrentBuffer
        Dim offset As Long = sector * 512
        Dim length As Long = 512
        Dim isZero As Boolean
        Diagnostics.Trace.Assert(offset + length <= buffer.Length)
        ' Uses the same shifted self-compare test as RunSolver, limited to this sector's 512
        ' bytes.
        If buffer(CInt(offset)) <> 0 Then
            isZero = False
        Else
            Dim handle As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Dim first As New IntPtr(handle.AddrOfPinnedObject().ToInt64() + offset)
            Dim result As Integer = NativeMemory.Compare(first, New IntPtr(first.ToInt64() + 1), New IntPtr(length - 1))
            handle.Free()
            isZero = (result = 0)
        End If
        If isZero Then
            Threading.Interlocked.Increment(ZeroSectors(CurrentDisk))
        End If
    End Sub

    ''' <summary>
    ''' XORs the same sector of every disk into the worker's scratch buffer. A zero result, where
    ''' the disks cancel out, is counted in ZeroParitySectors, and the entropy of the XOR is stored
    ''' in the current sample's ParityValues.
    ''' </summary>
    Private Sub ScanParitySector(sector As Integer, worker As Integer)
        Dim byteOffset As Integer = sector * 512
        Dim parity As Byte() = ParityBuffers(worker)
        ' The scratch buffer is reused by the same worker for later sectors, so it must be cleared
        ' before XORing.
        NativeMemory.Clear(parity, 0, 512)

        For d As Integer = 0 To Disks.Count - 1
            NativeMemory.XorBlock(parity, ReadyBuffers(d), 0, byteOffset, 512)
        Next
        Dim length As Long = 512
        Dim isZero As Boolean
        Diagnostics.Trace.Assert(length <= parity.Length)
        If parity(0) <> 0 Then
            isZero = False
        Else
            Dim handle As GCHandle = GCHandle.Alloc(parity, GCHandleType.Pinned)
            Dim first As IntPtr = handle.AddrOfPinnedObject()
            Dim result As Integer = NativeMemory.Compare(first, New IntPtr(first.ToInt64() + 1), New IntPtr(length - 1))
            handle.Free()
            isZero = (result = 0)
        End If
        If isZero Then
            Threading.Interlocked.Increment(ZeroParitySectors)
        End If
        CurrentSample.ParityValues(sector) = CSng(NativeMemory.Entropy(parity, 0, 512))
    End Sub
End Class
End Namespace
