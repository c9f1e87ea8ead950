' Rebuilds striped blocks from scattered block headers. It reads headers over the given intervals
' and keeps positions whose Sum fields pass a filler filter and a frequency filter. It groups
' those positions into 16-aligned candidate runs. Worker objects then match every disk's checksum
' records against shared group dictionaries, estimate a per-disk offset, apply it to the runs and
' prune empty ones; each phase finishes before the next starts, because all of them share the same
' runs list. Finally it scores a fixed family of layouts from each run onward, turns the best into
' a Block, trims it against known blocks and appends it to iNewBlocks.
Imports System.Threading

Partial Public NotInheritable Class BlockMerger
    Inherits Base
    Implements IScanner

    ''' <summary>
    ''' iExistingBlocks is only read, while iNewBlocks is both read and appended to; both feed the
    ''' occupancy check, so a block accepted earlier in this call also constrains later ones.
    ''' </summary>
    Private Sub RebuildStripes(ByVal iGeometry As ArrayGeometry, ByVal iIntervals As IntervalSet2, ByVal iExistingBlocks As List(Of Block), ByVal iNewBlocks As List(Of Block))

        Dim dTotalLength As Long = iIntervals.GetTotalLength()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108093116), iIntervals.GetIntervalCount(), iIntervals.GetTotalLength())
        ' With no header positions there is nothing to scan, so the method returns before
        ' allocating anything and iNewBlocks is left unchanged.
        If dTotalLength = 0 Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108093125))
            Return
        End If

        ' The same three dictionary objects are handed to the scan context and later to the
        ' reconstruct context, so both phases work on one set of groups.
        Dim dGroups1 As New Dictionary(Of UInteger, CountedList(Of Long))
        Dim dGroups2 As New Dictionary(Of UInteger, CountedList(Of Long))
        Dim dGroups3 As New Dictionary(Of UInteger, CountedList(Of Long))
        Dim dDiskCount As Long = Devices.Length
        Dim dRuns As New SortedList(Of Long, CandidateRun)

        'Scan the block headers and collect the positions of usable ones
        Dim dScan As New ScanContext(Nothing)
        dScan.Owner = Me
        dScan.Groups1 = dGroups1
        dScan.Groups2 = dGroups2
        dScan.Groups3 = dGroups3
        Dim dLastRunStart As Long = -1
        Dim dRun As CandidateRun = Nothing
        Dim dClock As New UptimeClock
        ' Each header adds at most one entry to each of the three arrays, so one slot per header
        ' position is enough and Count1 to Count3 cannot pass dHeaderCount; CInt throws
        ' OverflowException if the total exceeds Integer.MaxValue.
        Dim dHeaderCount As Integer = CInt(iIntervals.GetTotalLength())
        dScan.Positions1 = New Long(dHeaderCount - 1) {}
        dScan.Refs1 = New UInteger(dHeaderCount - 1) {}
        dScan.Positions2 = New Long(dHeaderCount - 1) {}
        dScan.Refs2 = New UInteger(dHeaderCount - 1) {}
        dScan.Positions3 = New Long(dHeaderCount - 1) {}
        dScan.Refs3 = New UInteger(dHeaderCount - 1) {}
        Dim dPositions As New HashSet(Of Long)

        Dim dReadWatch As New Stopwatch
        dReadWatch.Start()
        dScan.Count1 = 0
        dScan.Count2 = 0
        dScan.Count3 = 0
        ' The buffer holds 1,048,576 headers, the same cap used for dBatchSize, so every batch
        ' fits in it and is indexed from zero.
        Dim dHeaders(1048575) As BlockHeader
        For Each dRange As KeyValuePair(Of Long, Long) In iIntervals
            Dim dOffset As Long = dRange.Key
            Dim dRemaining As Long = dRange.Value
            While dRemaining > 0
                Dim dBatchSize As Long = Math.Min(dRemaining, 1048576L)
                iGeometry.HeaderStore.ReadRange(dOffset, dHeaders, dBatchSize)
                For dPosition As Long = dOffset To dOffset + dBatchSize - 1
                    ' Headers are indexed relative to the batch start, so dPosition - dOffset
                    ' stays in 0 to dBatchSize - 1.
                    Dim dHeader As BlockHeader = dHeaders(CInt(dPosition - dOffset))

                    'Skip empty headers and headers with known filler values
                    Dim dSkip As Boolean = False
                    ' A header is discarded if all three Gen fields are zero, or if any nonzero
                    ' Gen has a Sum that is zero or one of the listed values; one rejected Sum
                    ' discards the whole header, including its other Sums.
                    If dHeader.Gen4 = 0 AndAlso dHeader.Gen8 = 0 AndAlso dHeader.Gen32 = 0 Then
                        dSkip = True
                    Else
                        If dHeader.Gen4 > 0 Then
                            If dHeader.Sum4 = 0UI OrElse dHeader.Sum4 = 2566472073UI OrElse dHeader.Sum4 = 633470483UI Then dSkip = True
                        End If
                        If Not dSkip AndAlso dHeader.Gen8 > 0 Then
                            If dHeader.Sum8 = 0UI OrElse dHeader.Sum8 = 853064667UI OrElse dHeader.Sum8 = 1115828767UI Then dSkip = True
                        End If
                        If Not dSkip AndAlso dHeader.Gen32 > 0 Then
                            If dHeader.Sum32 = 0UI OrElse dHeader.Sum32 = 2464050792UI OrElse dHeader.Sum32 = 2496799518UI OrElse dHeader.Sum32 = 2997649325UI OrElse dHeader.Sum32 = 3280894708UI Then dSkip = True
                        End If
                    End If

                    If Not dSkip Then
                        ' A Sum is recorded only when its low four bits are zero, so a value of 48
                        ' is kept and 49 is not; the position and the value are written at the
                        ' same index, keeping each Positions/Refs pair aligned.
                        If dHeader.Gen4 <> 0 AndAlso (dHeader.Sum4 And 15UL) = 0 Then
                            dScan.Positions1(dScan.Count1) = dPosition
                            dScan.Refs1(dScan.Count1) = dHeader.Sum4
                            dScan.Count1 += 1
                        End If
                        If dHeader.Gen8 <> 0 AndAlso (dHeader.Sum8 And 15UL) = 0 Then
                            dScan.Positions2(dScan.Count2) = dPosition
                            dScan.Refs2(dScan.Count2) = dHeader.Sum8
                            dScan.Count2 += 1
                        End If
                        If dHeader.Gen32 <> 0 AndAlso (dHeader.Sum32 And 15UL) = 0 Then
                            dScan.Positions3(dScan.Count3) = dPosition
                            dScan.Refs3(dScan.Count3) = dHeader.Sum32
                            dScan.Count3 += 1
                        End If
                    End If
                Next
                dRemaining -= dBatchSize
                dOffset += dBatchSize
            End While
        Next
        dReadWatch.Stop()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108094020), dReadWatch.ElapsedMilliseconds, dScan.Count1, dScan.Count2, dScan.Count3)

        'Drop values that occur too often to be meaningful
        Dim dFilterWatch As New Stopwatch
        dFilterWatch.Start()
        Dim dOriginalCount1 As Integer = dScan.Count1
        Dim dOriginalCount2 As Integer = dScan.Count2
        Dim dOriginalCount3 As Integer = dScan.Count3
        Dim dCount1 As Integer = dScan.Count1
        Dim dCount2 As Integer = dScan.Count2
        Dim dCount3 As Integer = dScan.Count3

        ' Entries whose value repeats more often than the limit are removed; with fewer than 3
        ' entries the array is left as it is.
        If dCount1 >= 3 Then
            Dim dFrequency As New Dictionary(Of UInteger, Integer)
            For dItem As Integer = 0 To dCount1 - 1
                Dim dRef As UInteger = dScan.Refs1(dItem)
                Dim dHits As Integer = 0
                dFrequency.TryGetValue(dRef, dHits)
                dFrequency(dRef) = dHits + 1
            Next
            Dim dSortedHits As Integer() = dFrequency.Values.ToArray()
            Array.Sort(dSortedHits)
            Array.Reverse(dSortedHits)
            ' The counts are sorted in descending order and the one at index Length \ 100 sets the
            ' limit, floored at 3. With 250 distinct values and counts 50, 40, 7 and so on, index
            ' 2 gives a limit of 7, which drops the entries valued 50 and 40 times. With fewer
            ' than 100 distinct values, index 0 is the largest count, so nothing is dropped.
            Dim dLimit As Integer = Math.Max(dSortedHits(dSortedHits.Length \ 100), 3)
            Dim dKept As Integer = 0
            For dItem As Integer = 0 To dCount1 - 1
                ' Kept entries are compacted in place in their original order; this is sound
                ' because dKept never exceeds dItem.
                If dFrequency(dScan.Refs1(dItem)) <= dLimit Then
                    dScan.Positions1(dKept) = dScan.Positions1(dItem)
                    dScan.Refs1(dKept) = dScan.Refs1(dItem)
                    dKept += 1
                End If
            Next
            TraceLog.WriteToFile(StringResolver.Lookup(-2108094400), dCount1, dKept, dSortedHits(dSortedHits.Length \ 100), dLimit)
            dCount1 = dKept
        End If

        ' Same frequency filter, applied to the second array.
        If dCount2 >= 3 Then
            Dim dFrequency As New Dictionary(Of UInteger, Integer)
            For dItem As Integer = 0 To dCount2 - 1
                Dim dRef As UInteger = dScan.Refs2(dItem)
                Dim dHits As Integer = 0
                dFrequency.TryGetValue(dRef, dHits)
                dFrequency(dRef) = dHits + 1
            Next
            Dim dSortedHits As Integer() = dFrequency.Values.ToArray()
            Array.Sort(dSortedHits)
            Array.Reverse(dSortedHits)
            Dim dLimit As Integer = Math.Max(dSortedHits(dSortedHits.Length \ 100), 3)
            Dim dKept As Integer = 0
            For dItem As Integer = 0 To dCount2 - 1
                If dFrequency(dScan.Refs2(dItem)) <= dLimit Then
                    dScan.Positions2(dKept) = dScan.Positions2(dItem)
                    dScan.Refs2(dKept) = dScan.Refs2(dItem)
                    dKept += 1
                End If
            Next
            TraceLog.WriteToFile(StringResolver.Lookup(-2108094400), dCount2, dKept, dSortedHits(dSortedHits.Length \ 100), dLimit)
            dCount2 = dKept
        End If

        ' Same frequency filter, applied to the third array.
        If dCount3 >= 3 Then
            Dim dFrequency As New Dictionary(Of UInteger, Integer)
            For dItem As Integer = 0 To dCount3 - 1
                Dim dRef As UInteger = dScan.Refs3(dItem)
                Dim dHits As Integer = 0
                dFrequency.TryGetValue(dRef, dHits)
                dFrequency(dRef) = dHits + 1
            Next
            Dim dSortedHits As Integer() = dFrequency.Values.ToArray()
            Array.Sort(dSortedHits)
            Array.Reverse(dSortedHits)
            Dim dLimit As Integer = Math.Max(dSortedHits(dSortedHits.Length \ 100), 3)
            Dim dKept As Integer = 0
            For dItem As Integer = 0 To dCount3 - 1
                If dFrequency(dScan.Refs3(dItem)) <= dLimit Then
                    dScan.Positions3(dKept) = dScan.Positions3(dItem)
                    dScan.Refs3(dKept) = dScan.Refs3(dItem)
                    dKept += 1
                End If
            Next
            TraceLog.WriteToFile(StringResolver.Lookup(-2108094400), dCount3, dKept, dSortedHits(dSortedHits.Length \ 100), dLimit)
            dCount3 = dKept
        End If

        dScan.Count1 = dCount1
        dScan.Count2 = dCount2
        dScan.Count3 = dCount3
        ' The HashSet merges the surviving positions of all three arrays, so a position recorded
        ' in more than one array is counted once below.
        For dIndex As Integer = 0 To dScan.Count1 - 1
            dPositions.Add(dScan.Positions1(dIndex))
        Next
        For dIndex As Integer = 0 To dScan.Count2 - 1
            dPositions.Add(dScan.Positions2(dIndex))
        Next
        For dIndex As Integer = 0 To dScan.Count3 - 1
            dPositions.Add(dScan.Positions3(dIndex))
        Next
        dFilterWatch.Stop()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108094459), dFilterWatch.ElapsedMilliseconds, dOriginalCount1 - dScan.Count1, dOriginalCount2 - dScan.Count2, dOriginalCount3 - dScan.Count3)

        'Group the positions into runs of 16
        Dim dSortedPositions As Long() = dPositions.ToArray()
        ' Sorting puts positions of the same 16-aligned window next to each other, so comparing
        ' with dLastRunStart is enough to detect a new window; unsorted input could reach
        ' dRuns.Add with a key already present, which throws.
        Array.Sort(dSortedPositions)
        For dIndex As Integer = 0 To dSortedPositions.Length - 1
            Dim dRunStart As Long = SizeFormatter.AlignDown(dSortedPositions(dIndex), 16L)
            If dRunStart <> dLastRunStart Then
                dRun = CandidateRun.Pool.Rent()
                dRun.Position = dRunStart
                dRuns.Add(dRunStart, dRun)
                dLastRunStart = dRunStart
            End If
            ' HitCount is the number of distinct surviving positions in the window: positions 33,
            ' 40 and 47 give run 32 a count of 3, and 48 starts run 48.
            dRun.HitCount += 1
        Next

        ' The initial count of 3 matches the three queued items, and Wait blocks until the event
        ' has been signalled that many times, so the groups are complete before matching reads
        ' them.
        dScan.Done = New CountdownEvent(3)
        ThreadPool.QueueUserWorkItem(AddressOf dScan.BuildGroups1)
        ThreadPool.QueueUserWorkItem(AddressOf dScan.BuildGroups2)
        ThreadPool.QueueUserWorkItem(AddressOf dScan.BuildGroups3)
        dScan.Done.Wait()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108094263), dRuns.Count, dClock.ElapsedSeconds)

        'Match the checksum records of every disk against the groups
        Dim dContext As New ReconstructContext(Nothing)
        dContext.Owner = Me
        dContext.Groups1 = dGroups1
        dContext.Groups2 = dGroups2
        dContext.Groups3 = dGroups3
        dContext.Runs = dRuns
        Dim dChecksumWatch As New Stopwatch
        dChecksumWatch.Start()
        Dim dBatch As DiskChunkBatch = Nothing
        Dim dWorker As BlockChunkWorker = Nothing
        ' Each disk gets its own batch and 102,400-record buffer, and its records are read in
        ' chunks of that size.
        For dDiskIndex As Integer = 0 To _checksumRecords.Length - 1
            dBatch = New DiskChunkBatch(dBatch)
            dBatch.Context = dContext
            dBatch.Records = New ChecksumRecord(102399) {}
            ' Records run up to GetHighestIndex inclusive: a highest index of 250,000 gives
            ' 250,001 records, read at chunk starts 0, 102,400 and 204,800.
            Dim dLastRecord As Long = (_checksumRecords(dDiskIndex).GetHighestIndex() + 1)
            For dRecordIndex As Long = 0 To dLastRecord - 1 Step 102400
                dWorker = New BlockChunkWorker(dWorker)
                dWorker.Batch = dBatch
                _checksumRecords(dDiskIndex).ReadRange(dRecordIndex, dWorker.Batch.Records, 102400L)
                dWorker.DiskIndex = dDiskIndex
                dWorker.BaseIndex = dRecordIndex
                ' Parallel.For returns only after every index has run, which matters because the
                ' next ReadRange overwrites the same Records buffer.
                Parallel.For(0L, 102400L, AddressOf dWorker.ProcessRecord)
            Next
        Next
        dChecksumWatch.Stop()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108094008), dChecksumWatch.ElapsedMilliseconds)

        ' The lists go back to _listPool only after matching, because the reconstruct context
        ' reads these same dictionaries.
        For Each dList As CountedList(Of Long) In dGroups1.Values
            _listPool.Return(dList)
        Next
        For Each dList As CountedList(Of Long) In dGroups2.Values
            _listPool.Return(dList)
        Next
        For Each dList As CountedList(Of Long) In dGroups3.Values
            _listPool.Return(dList)
        Next
        dGroups1.Clear()
        dGroups2.Clear()
        dGroups3.Clear()

        'Estimate the offset of every disk
        Dim dDiskOffsets As Long() = New Long(CInt(dDiskCount - 1L)) {}
        Dim dSyndrome As New SyndromeWorker(Nothing)
        dSyndrome.Runs = dRuns
        Dim dSyndromeWatch As New Stopwatch
        dSyndromeWatch.Start()
        ' With VB upper bounds, the array has dDiskCount rows by 129 columns; only slots 0 to 127
        ' are read below.
        dSyndrome.Counts = New Long(CInt(dDiskCount - 1L), 128) {}
        Parallel.For(0, dSyndrome.Runs.Count, AddressOf dSyndrome.CountRun)
        For dDisk As Integer = 0 To CInt(dDiskCount - 1L)
            Dim dTable As New FrequencyTable(Of Long)
            For dSlot As Long = 0 To 127
                dTable.Add(dSlot, dSyndrome.Counts(dDisk, CInt(dSlot)))
            Next
            ' Each disk's offset is the slot that FrequencyTable.FirstKey selects among that
            ' disk's 128 slot counts.
            dDiskOffsets(dDisk) = dTable.FirstKey()
        Next
        dSyndromeWatch.Stop()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108093983), dSyndromeWatch.ElapsedMilliseconds)

        ' ApplyRun uses the offsets just estimated, so it must run after the syndrome phase.
        Dim dParity As New ParityWorker(Nothing)
        dParity.Runs = dRuns
        dParity.DiskOffsets = dDiskOffsets
        Dim dParityWatch As New Stopwatch
        dParityWatch.Start()
        Parallel.For(0, dParity.Runs.Count, AddressOf dParity.ApplyRun)
        dParityWatch.Stop()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108094148), dParityWatch.ElapsedMilliseconds)

        'Remove runs without hits or blocks
        Dim dPrune As New PruneWorker(Nothing)
        Dim dPruneWatch As New Stopwatch
        dPruneWatch.Start()
        dPrune.PrunedCount = 0
        Parallel.ForEach(Of CandidateRun)(dRuns.Values, AddressOf dPrune.PruneRun)
        ' The prune count only sizes the new list; the kept set is decided again here from
        ' HitCount and Locations. Runs dropped here go back to the pool at once, and only kept
        ' runs remain in dRuns for the final return.
        Dim dKeptRuns As New SortedList(Of Long, CandidateRun)(dRuns.Count - dPrune.PrunedCount)
        For dIndex As Integer = 0 To dRuns.Count - 1
            Dim dCandidate As CandidateRun = dRuns.Values(dIndex)
            If dCandidate.HitCount > 0 AndAlso dCandidate.Locations.Count > 0 Then
                dKeptRuns.Add(dRuns.Keys(dIndex), dRuns.Values(dIndex))
            Else
                CandidateRun.Pool.[Return](dCandidate)
            End If
        Next
        dPruneWatch.Stop()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108092547), dPruneWatch.ElapsedMilliseconds)
        dRuns = dKeptRuns

        'Build every layout that fits the number of disks
        Dim dDiskTotal As Integer = Devices.Length
        Dim dPlans As New List(Of CandidatePlan)
        ' The plans are a single-column plan, zero-parity plans for 2 to N columns, two variants
        ' for 3 to N+1 columns and three variants for 4 to N+4 columns, each with every rotation.
        ' With 3 disks this gives 1 + 5 + 14 + 66 = 86 plans.
        dPlans.Add(New CandidatePlan(1L, 0L, 0L, 0L))
        For dColumns As Integer = 2 To dDiskTotal
            For dRotation As Integer = 0 To dColumns - 1
                dPlans.Add(New CandidatePlan(dColumns, 0L, 0L, dRotation))
            Next
        Next
        For dColumns As Integer = 3 To dDiskTotal + 1
            For dRotation As Integer = 0 To dColumns - 1
                dPlans.Add(New CandidatePlan(dColumns, 1L, 0L, dRotation))
                dPlans.Add(New CandidatePlan(dColumns, 1L, 1L, dRotation))
            Next
        Next
        For dColumns As Integer = 4 To dDiskTotal + 4
            For dRotation As Integer = 0 To dColumns - 1
                dPlans.Add(New CandidatePlan(dColumns, 2L, 0L, dRotation))
                dPlans.Add(New CandidatePlan(dColumns, 2L, 1L, dRotation))
                dPlans.Add(New CandidatePlan(dColumns, 2L, 2L, dRotation))
            Next
        Next
        Dim dPlanArray As CandidatePlan() = dPlans.ToArray()

        Dim dRunList As New List(Of CandidateRun)(dRuns.Values)
        Dim dCovered As New IntervalSet
        Try
            Dim dRunIndex As Integer = 0
            ' Each pass starts at dRunIndex and advances it by at least one run, either past an
            ' unmatched run or past all runs the chosen plan matched.
            While dRunIndex < dRunList.Count
                Dim dFirstRunIndex As Integer = dRunIndex

                ' The plan objects are reused across passes, so their MatchCount and Score are
                ' reset before PlanLayout fills them again.
                For dPlanIndex As Integer = 0 To dPlanArray.Length - 1
                    dPlanArray(dPlanIndex).MatchCount = 0
                    dPlanArray(dPlanIndex).Score = 0
                Next
                For dPlanIndex As Integer = 0 To dPlanArray.Length - 1
                    PlanLayout(dPlanArray(dPlanIndex), dRunList, dRunIndex)
                Next

                'Pick the layout with the best score
                Dim dBestRuns As Integer = 0
                Dim dBestScore As Integer = 0
                Dim dBestPlan As Integer = 0
                For dPlanIndex As Integer = 0 To dPlanArray.Length - 1
                    ' A strict comparison means ties go to the earliest plan in the list, and a
                    ' pass where every score is zero picks nothing.
                    If dPlanArray(dPlanIndex).Score > dBestScore Then
                        dBestScore = dPlanArray(dPlanIndex).Score
                        dBestRuns = dPlanArray(dPlanIndex).MatchCount
                        dBestPlan = dPlanIndex
                    End If
                Next

                If dBestRuns = 0 Or dBestScore = 0 Then
                    dRunIndex += 1
                Else
                    Dim dPlan As CandidatePlan = dPlanArray(dBestPlan)
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108093661), dPlan)
                    Dim dBlock As New Block(0L, Block.ChunkOwnerKind.Reconstruction)
                    dBlock.Stripes = New ChunkRef(dPlan.DeviceMap.Length - 1) {}
                    For dColumn As Integer = 0 To dPlan.DeviceMap.Length - 1
                        Dim dDisk As Integer = CInt(dPlan.DeviceMap(dColumn))
                        Dim dDiskOffset As Long = dPlan.OffsetMap(dColumn)
                        If dDisk < 0 Then
                            dBlock.Stripes(dColumn) = New ChunkRef(-1, 0L)
                        Else
                            ' A negative disk in DeviceMap marks a column with no device;
                            ' otherwise the offset map value is shifted left by 9, so 100 becomes
                            ' byte offset 51,200.
                            dBlock.Stripes(dColumn) = New ChunkRef(dDisk, dDiskOffset << 9)
                        End If
                    Next

                    ' The RAID level follows ParityCount: 0 gives Simple for width 1 and RAID0
                    ' otherwise, 1 gives RAID5 and 2 gives RAID6; any other count throws.
                    Select Case dPlan.ParityCount
                        Case 0
                            If dPlan.Width = 1L Then
                                dBlock.Raid = RaidLevel.Simple
                            Else
                                dBlock.Raid = RaidLevel.RAID0
                            End If
                        Case 1
                            dBlock.Raid = RaidLevel.RAID5
                        Case 2
                            dBlock.Raid = RaidLevel.RAID6
                        Case Else
                            Throw New Helpers.EngineException()
                    End Select

                    Dim dDiskStride As Long = 0
                    Dim dStripeSize As Long = 0
                    Dim dUnitSize As Long = 0
                    ComputeStripeGeometry(dBlock, dDiskStride, dStripeSize, dUnitSize, False)
                    ' Positions are shifted left by 12, so a base of 10 and an end of 110 give
                    ' Begin2 40,960 and Length 409,600.
                    dBlock.Begin2 = dPlan.BasePosition << 12
                    dBlock.Length = (dPlan.EndPosition - dPlan.BasePosition) << 12
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108093688), dBlock)
                    ' The length is cut to whole stripes: with a stripe size of 196,608, a length
                    ' of 409,600 becomes 393,216. Geometry is then recomputed for the new length.
                    dBlock.Length = SizeFormatter.AlignDown(dBlock.Length, dStripeSize)
                    ComputeStripeGeometry(dBlock, dDiskStride, dStripeSize, dUnitSize, True)
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108093451), dBlock)

                    If dBlock.Length > 0 Then
                        'Check the new block against the blocks already known
                        Dim dOccupied As New IntervalSet2
                        For Each dExisting As Block In iExistingBlocks
                            dOccupied.AddInterval(dExisting.Begin2, dExisting.Length)
                        Next
                        For Each dExisting As Block In iNewBlocks
                            dOccupied.AddInterval(dExisting.Begin2, dExisting.Length)
                        Next
                        Dim dBlockStart As Long = dBlock.Begin2
                        Dim dBlockEnd As Long = dBlock.End2
                        Dim dHeadOverlap As Long = 0
                        Dim dTailOverlap As Long = 0
                        Dim dFullyCovered As Boolean = False
                        For Each dInterval As KeyValuePair(Of Long, Long) In dOccupied
                            Dim dIntervalStart As Long = dInterval.Key
                            Dim dIntervalLength As Long = dInterval.Value
                            Dim dIntervalEnd As Long = dIntervalStart + dIntervalLength
                            ' Only intervals that intersect the block matter. An interval
                            ' containing the whole block ends the scan, one covering the start
                            ' sets the head trim, and one covering the end sets the tail trim.
                            If dBlockStart < dIntervalEnd AndAlso dBlockEnd > dIntervalStart Then
                                If dBlockStart >= dIntervalStart AndAlso dBlockEnd <= dIntervalEnd Then
                                    dFullyCovered = True
                                    Exit For
                                End If
                                If dIntervalStart <= dBlockStart AndAlso dIntervalEnd > dBlockStart Then
                                    dHeadOverlap = Math.Max(dHeadOverlap, dIntervalEnd - dBlockStart)
                                End If
                                If dIntervalEnd >= dBlockEnd AndAlso dIntervalStart < dBlockEnd Then
                                    dTailOverlap = Math.Max(dTailOverlap, dBlockEnd - dIntervalStart)
                                End If
                                ' An interval lying strictly inside the block is charged to
                                ' whichever end needs the shorter trim, for example a block
                                ' spanning 0 to 100 with an interval from 10 to 20 adds a head
                                ' trim of 20 rather than a tail trim of 90.
                                If dIntervalStart > dBlockStart AndAlso dIntervalEnd < dBlockEnd Then
                                    If dIntervalEnd - dBlockStart <= dBlockEnd - dIntervalStart Then
                                        dHeadOverlap = Math.Max(dHeadOverlap, dIntervalEnd - dBlockStart)
                                    Else
                                        dTailOverlap = Math.Max(dTailOverlap, dBlockEnd - dIntervalStart)
                                    End If
                                End If
                            End If
                        Next
                        ' Trims are rounded up to whole stripes, so a head overlap of 70,000 with
                        ' a 65,536 stripe becomes 131,072.
                        dHeadOverlap = SizeFormatter.AlignUp(dHeadOverlap, dStripeSize)
                        dTailOverlap = SizeFormatter.AlignUp(dTailOverlap, dStripeSize)

                        ' The block is dropped when it lies inside one interval or when the
                        ' rounded trims would consume its whole length.
                        If dFullyCovered OrElse dHeadOverlap + dTailOverlap >= dBlock.Length Then
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108093486))
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108093558), dBlock)
                        ElseIf dHeadOverlap = 0 AndAlso dTailOverlap = 0 Then
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108093833), dBlock)
                            ComputeStripeGeometry(dBlock, dDiskStride, dStripeSize, dUnitSize, True)
                            iNewBlocks.Add(dBlock)
                        Else
                            'Trim the overlapping stripes at both ends
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108093860), dHeadOverlap, dTailOverlap)
                            ' Skipping k stripes at the head moves Begin2 by the head trim and
                            ' every column offset by k times dDiskStride; for example, a 131,072
                            ' trim over a 65,536 stripe moves each column by 2 strides. The tail
                            ' trim only shortens the length.
                            Dim dSkippedStripes As Long = dHeadOverlap \ dStripeSize
                            dBlock.Begin2 += dHeadOverlap
                            dBlock.Length -= dHeadOverlap
                            For dColumn As Integer = 0 To dBlock.Stripes.Length - 1
                                dBlock.Stripes(dColumn).Offset += dSkippedStripes * dDiskStride
                            Next
                            dBlock.Length -= dTailOverlap
                            If dBlock.Length > 0 Then
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108093947), dBlock)
                                ComputeStripeGeometry(dBlock, dDiskStride, dStripeSize, dUnitSize, True)
                                iNewBlocks.Add(dBlock)
                            Else
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108093726), dBlock)
                            End If
                        End If
                    End If

                    ' Runs matched by the accepted plan are consumed even if the block was dropped
                    ' for overlap, so they are not tried again.
                    dRunIndex += dBestRuns
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108093788), dFirstRunIndex, dRunIndex, dBestRuns)
                End If

                Trace.Assert(dRunIndex > dFirstRunIndex)
                ' Every run the pass stepped over is marked covered, including a run skipped for
                ' lack of a match, so dCovered grows by 16 per run visited.
                For dCoveredIndex As Integer = dFirstRunIndex To dRunIndex - 1
                    dCovered.AddRange(dRunList(dCoveredIndex).Position, 16L)
                Next
            End While
        Finally
            ' This runs even if the loop throws; because visited runs are all marked covered, the
            ' count is of runs the loop never reached.
            Dim dRemainingRuns As New List(Of CandidateRun)(dRunList.Count)
            For Each dCandidate As CandidateRun In dRunList
                If Not dCovered.Contains(dCandidate.Position) Then
                    dRemainingRuns.Add(dCandidate)
                End If
            Next
            TraceLog.WriteToFile(StringResolver.Lookup(-2108093803), dRemainingRuns.Count, dRunList.Count)
        End Try

        ' Only the kept runs remain in dRuns, because pruned runs went back to the pool earlier;
        ' each run is therefore returned exactly once.
        For Each dCandidate As CandidateRun In dRuns.Values
            CandidateRun.Pool.[Return](dCandidate)
        Next

    End Sub

End Class
