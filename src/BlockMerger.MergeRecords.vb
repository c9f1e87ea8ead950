' Builds the final block table for a volume from its existing blocks and extent items.
' MergeRecords groups extent items by start and seeds buf with the volume's blocks. It takes used
' space as allocated space intersected with an extent summary and sets each stripe's device index
' from the repair plan's map. In strict mode it adds blocks for still-uncovered used space through
' Defragment2, then ReduceUntilStable filters and merges the list. The sorted result is checked
' for overlap, gaps from address 0 are filled, and the list is stored as a MergeResult on the
' geometry.
Option Strict On

Partial Public NotInheritable Class BlockMerger
    Inherits Base
    Implements IScanner

    Private Sub MergeRecords(pStart As Integer, pStop As Integer, pVolumeSession As ArrayGeometry, buf As List(Of Block))

        ' buf must arrive empty because its final contents become the table.
        Trace.Assert(buf.Count = 0)

        TraceLog.WriteToFile(StringResolver.Lookup(-2108095943), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim runClusters As New Dictionary(Of Long, List(Of ExtentItem))(pVolumeSession.ExtentItems.Count)
        Dim geometry = pVolumeSession

        Dim TEST_DEFRAG_BREAK As Boolean = False
        ' Large extent lists are thinned before sorting and grouping.
        If TEST_DEFRAG_BREAK OrElse geometry.ExtentItems.Count >= 1000000 Then ThinExtentItems(geometry)


        ' Sorting first means each group in runClusters lists its items in sorted order.
        geometry.ExtentItems.Sort()

        For i = 0 To geometry.ExtentItems.Count - 1
            Dim cl = geometry.ExtentItems(i)
            Dim clusterItems As List(Of ExtentItem) = Nothing
            If runClusters.TryGetValue(cl.Start, clusterItems) = False Then
                clusterItems = New List(Of ExtentItem)
                runClusters.Add(cl.Start, clusterItems)
            End If
            clusterItems.Add(cl)
        Next


        buf.AddRange(geometry.Blocks)

        MergeRanges(buf)

        Dim usedBlocks As IntervalSet2


        usedBlocks = IntervalSet2.Intersect(geometry.AllocatedSpace, BuildExtentSummary(geometry))


        If _strictMode = True Then
            RemoveDamagedChunks(geometry, buf, usedBlocks)
        End If

        Dim ClusterMap As Dictionary(Of Guid, Integer) = Nothing
        Dim newUIDL As List(Of StorageDevice2) = Nothing
        BuildRepairPlan(geometry, buf, runClusters, ClusterMap, newUIDL)

        For Each Current In buf

            If Current.Stripes IsNot Nothing Then
                Dim stripes = Current.Stripes
                For stripeIndex = 0 To stripes.Length - 1
                    Dim f = stripes(stripeIndex)
                    ' TryGetValue writes the mapped index into f.DeviceIndex. A device that is
                    ' absent from the map is logged separately and has its index set to -1.
                    If ClusterMap.TryGetValue(f.DeviceId, f.DeviceIndex) Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108095981), f.DeviceId, f.DeviceIndex, Current, f, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Else
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108095802), f.DeviceId, Current, f, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        f.DeviceIndex = -1
                    End If
                Next
            End If
        Next

        buf.Sort()

        LogExtentRanges(StringResolver.Lookup(-2108095840), buf)

        If _strictMode Then
            If DefaultOptions.ClearSourceList Then
                buf.Clear()
            End If

            ' Space already covered by kept blocks is taken out, so Defragment2 only builds blocks
            ' for what remains.
            For Each b In buf
                usedBlocks.RemoveRange(b.Begin2 \ 4096L, b.Length \ 4096L)
            Next

            Defragment2(pStart, pStop, geometry, usedBlocks, buf)

            ReduceUntilStable(buf)
        End If

        ' The scan stops at the first overlap, which throws. Gaps are only found before a block,
        ' so free space after the last block stays unfilled.
        If buf.Count <> 0 Then
            Dim hasGaps As Boolean = False
            Dim hasOverlap As Boolean = False
            If buf(0).Begin2 > 0 Then
                hasGaps = True
            End If
            For i = 0 To buf.Count - 2
                If buf(i).End2 > buf(i + 1).Begin2 Then
                    hasOverlap = True
                    Exit For
                End If
                If buf(i).End2 < buf(i + 1).Begin2 Then
                    hasGaps = True
                End If
            Next
            If hasOverlap Then
                Throw New ArgumentException(StringResolver.Lookup(-2108092878))
            ElseIf hasGaps Then
                Dim filled As New List(Of Block)(buf.Count * 2)
                Dim gapStart As Long = 0
                For i = 0 To buf.Count - 1
                    If buf(i).Begin2 > gapStart Then
                        ' Each gap block is made through the first block's CreateGap and runs from
                        ' the previous end up to the next begin. With blocks at 0 to 100 and 150
                        ' to 200, one gap of length 50 starting at 100 is inserted.
                        filled.Add(DirectCast(buf(0).CreateGap(gapStart, buf(i).Begin2 - gapStart), Block))
                    End If
                    filled.Add(buf(i))
                    gapStart = buf(i).End2
                Next
                Helpers.CopyListContents(filled, buf)
            End If
        End If

        LogExtentRanges(StringResolver.Lookup(-2108095810), buf)

        geometry.Table = New MergeResult(geometry, newUIDL.ToArray(), buf.ToArray())

    End Sub


    ''' <summary>
    ''' Keeps only blocks of the RAID level with the largest summed length, plus all
    ''' filesystem-owned blocks, which are left out of the sums. With totals of 300 for one level
    ''' and 500 for another, only the blocks of the 500 level remain besides filesystem blocks.
    ''' </summary>
    Private Sub SortByGroupWeight(BufferList As List(Of Block))
        If BufferList.Count <> 0 Then
            Dim SizeBuf As New SortedList(Of RaidLevel, Long)
            For Each c In BufferList
                If c.OwnerKind = Block.ChunkOwnerKind.Filesystem Then
                Else
                    Dim level = c.Raid
                    Dim length = c.Length
                    Dim tot As Long = 0
                    SizeBuf.TryGetValue(level, tot)
                    SizeBuf.Item(level) = tot + length
                End If
            Next
            If SizeBuf.Count <> 0 Then
                Dim levels = SizeBuf.Keys.ToArray
                Dim sizes = SizeBuf.Values.ToArray()

                ' Sorting sizes with levels as the companion array, then reversing both, puts the
                ' heaviest level at index 0.
                Array.Sort(sizes, levels)
                Array.Reverse(sizes)
                Array.Reverse(levels)


                For i = 0 To sizes.Length - 1
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108095844), levels(i), SizeFormatter.FormatSize(sizes(i)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Next

                'Create New List
                Dim newList As New List(Of Block)(BufferList.Count)
                For Each r In BufferList
                    If r.Raid = levels(0) Or r.OwnerKind = Block.ChunkOwnerKind.Filesystem Then
                        newList.Add(r)
                    End If
                Next
                ' The result is copied back into the caller's list, so the caller's reference sees
                ' the filtered blocks.
                Helpers.CopyListContents(newList, BufferList)

            End If
        End If


    End Sub


    ''' <summary>
    ''' Filters by group weight, then repeats merging and pruning until a pass leaves the count
    ''' unchanged, and finally compacts the list.
    ''' </summary>
    Private Sub ReduceUntilStable(BufferList As List(Of Block))

        LogExtentRanges(StringResolver.Lookup(-2108095118), BufferList)

        SortByGroupWeight(BufferList)
        LogExtentRanges(StringResolver.Lookup(-2108095151), BufferList)
        Dim cnt2 As Integer = 0

        Do
            Dim s2 As Integer = BufferList.Count

            MergeAdjacentRanges(BufferList)

            PruneBadStripes(BufferList)

            cnt2 = cnt2 + 1
            TraceLog.WriteToFile(StringResolver.Lookup(-2108095174), cnt2, s2, BufferList.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Stability is judged by count alone, so a pass that changes blocks but not their
            ' number also ends the loop.
            If s2 = BufferList.Count Then

                Exit Do
            End If
        Loop

        CompactNodes(BufferList)
        LogExtentRanges(StringResolver.Lookup(-2108094981), BufferList)

    End Sub

End Class
