' BlockMerger's Reset consumes the buffers queued in the host's slot (9)(0). It first checks each
' buffer in parallel, then, under _lockHandle, validates superblocks and parses leaf-node items
' for the buffers flagged in _levelFlags. Next it sorts and merges each collected extent record
' list, and finally drops geometries that hold no data before setting ReadyEvent. The other
' helpers work on block lists and geometries: LogExtentRanges traces a sorted block list with its
' stripes, MergeAdjacentRanges coalesces blocks in place, and BuildExtentSummary condenses a
' geometry's index into an IntervalSet2.
Partial Public NotInheritable Class BlockMerger
    Inherits Base
    Implements IScanner

    Friend Overrides Sub Reset()
        ' With nothing queued there is no parsing or pruning, but ReadyEvent is still set so
        ' anything waiting on it is released.
        If GetHost()._nextQueues(9)(0).Count = 0 Then
            ReadyEvent.Set()
            Return
        End If

        Dim i As Integer
        Dim spRef As TimeConversion.ScanBuffer

        Dim spType As TimeConversion.SignatureKind

        ' The whole check-and-parse pass runs under _lockHandle, so two calls cannot fill
        ' _levelFlags at the same time.
        SyncLock _lockHandle
            ' _started is set once, on the first geometry found with any blocks; each Blocks count
            ' is read under that geometry's SyncRoot, and Exit For also releases that lock.
            If Not _started Then
                For Each vp As KeyValuePair(Of Guid, ArrayGeometry) In _geometries
                    SyncLock vp.Value.SyncRoot
                        If vp.Value.Blocks.Count > 0 Then
                            TraceLog.LogMessage(StringResolver.Lookup(-2108096322), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            _started = True
                            Exit For
                        End If
                    End SyncLock
                Next
            End If


            ' The array only ever grows, so it may be longer than the queue; the loop below reads
            ' only indexes 0 to Count-1.
            If _levelFlags.Length < GetHost()._nextQueues(9)(0).Count Then
                ReDim _levelFlags(GetHost()._nextQueues(9)(0).Count - 1)
            End If

            ' Parallel.For calls VerifyBufferAt once for each index from 0 up to, but not
            ' including, Count.
            System.Threading.Tasks.Parallel.For(0, GetHost()._nextQueues(9)(0).Count, AddressOf VerifyBufferAt)

            ' Parsing is done sequentially in queue order, and only for buffers whose flag is set.
            For i = 0 To GetHost()._nextQueues(9)(0).Count - 1
                If _levelFlags(i) Then
                    spRef = GetHost()._nextQueues(9)(0)(i)
                    Try
                        spType = spRef.Kind
                        Select Case (spType)
                            Case TimeConversion.SignatureKind.BtrfsSuperblock
                                ValidateSuperblock(spRef)

                            Case TimeConversion.SignatureKind.BtrfsLeafNode
                                ParseItems(
                                spRef.Index,
                                spRef.Offset,
                                spRef.Data)

                            Case Else
                                ' Any kind other than superblock or leaf node raises
                                ' EngineException, which the catch below does not stop.
                                Throw New Helpers.EngineException()

                        End Select
                    Catch ignore As ArgumentOutOfRangeException
                    End Try
                End If
            Next

            If _extentRecordSets.Count > 0 Then
                ' Each list is sorted before merging so that neighbouring records are adjacent;
                ' the lists are independent, so each one can be processed by its own task.
                Dim startDelegate As Action(Of List(Of ExtentRecord)) =
                    Sub(a As List(Of ExtentRecord))
                        a.Sort()
                        MergeRanges(Of ExtentRecord)(a)
                    End Sub
                Parallel.ForEach(_extentRecordSets, startDelegate)
                ' The sets are cleared so the next Reset only merges records gathered after this
                ' one.
                _extentRecordSets.Clear()
            End If
        End SyncLock

        ' _deviceIds is reused as scratch space for the keys of empty geometries, which are
        ' removed after the scan.
        _deviceIds.Clear()

        For Each vp As KeyValuePair(Of Guid, ArrayGeometry) In _geometries
            Dim removeVp As Boolean = False
            With vp.Value

                ' A geometry is kept if any of its directory tables, index, inode tables or blocks
                ' is non-empty.
                If .DirTables.Count > 0 Then
                    removeVp = False
                ElseIf .Index.Count > 0 Then
                    removeVp = False
                ElseIf .InodeTables.Count > 0 Then
                    removeVp = False
                ElseIf .Blocks.Count > 0 Then
                    removeVp = False
                Else
                    removeVp = True
                End If

                If removeVp Then
                    _deviceIds.Add(vp.Key)
                End If

            End With
        Next

        Dim dummyFsTree As ArrayGeometry = Nothing

        Dim removeCounter As Integer
        For removeCounter = 0 To _deviceIds.Count - 1
            ' The removed value returned by TryRemove is not used.
            _geometries.TryRemove(_deviceIds(removeCounter), dummyFsTree)

        Next

        ReadyEvent.Set()
        Return
    End Sub

    ''' <summary>
    ''' The status argument is ignored; any report just marks this scanner idle.
    ''' </summary>
    Friend Overrides Sub ReportStatus(status As TimeConversion.ScanStatus)
        SetIdle(True)
    End Sub

    Private Sub LogExtentRanges(blockArrayTitle As String, blockArray As List(Of Block))
        TraceLog.WriteToFile(StringResolver.Lookup(-2108095646), blockArrayTitle, blockArray.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' This sorts the caller's list in place as a side effect of logging.
        blockArray.Sort()

        Dim arrayCounter As Integer
        For arrayCounter = 0 To blockArray.Count - 1
            Dim currentTreeBlock As Block = blockArray(arrayCounter)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108095688), String.Empty, currentTreeBlock, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' A block with no stripes gets a single trace line and nothing else.
            If (currentTreeBlock.Stripes Is Nothing OrElse currentTreeBlock.Stripes.Length = 0) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108095731), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Continue For
            Else
                Dim lastLogicalAddress As Int64
                Dim currentLogicalAddress As Int64
                Dim lastLength As Int64
                ComputeStripeGeometry(currentTreeBlock, lastLogicalAddress, currentLogicalAddress, lastLength, False)
                Dim teCount As Integer
                For teCount = 0 To currentTreeBlock.Stripes.Length - 1
                    ' Each stripe line logs its offset and its end; for example, offset 8192 with
                    ' lastLength 4096 logs 12288.
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108095714), currentTreeBlock.Stripes(teCount), lastLength, currentTreeBlock.Stripes(teCount).Offset + lastLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                Next
            End If
        Next

        TraceLog.WriteToFile(StringResolver.Lookup(-2108095494), blockArrayTitle, blockArray.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Sorts the blocks and merges adjacent ones into single ranges
    ''' </summary>
    Private Shared Sub MergeAdjacentRanges(ByVal treeBlocksAreSorted As List(Of Block))

        ' Sorting puts mergeable neighbours next to each other, so each block is only compared
        ' with the last merged entry.
        treeBlocksAreSorted.Sort()
        ' The capacity is set to the input count, since merging can only keep or reduce the number
        ' of entries.
        Dim mergedBlocks As New List(Of Block)(treeBlocksAreSorted.Count)
        Dim fTallyCounter As Integer
        For fTallyCounter = 0 To treeBlocksAreSorted.Count - 1
            Dim tb As Block = treeBlocksAreSorted(fTallyCounter)

            If mergedBlocks.Count > 0 AndAlso StripesMatch(mergedBlocks(mergedBlocks.Count - 1), tb) Then
                ' Block is a class, so this widens the Block object that is also held by the
                ' caller's list. For example, FileOffset 4096 and tb.End2 12288 give Length
                ' 8192.
                mergedBlocks(mergedBlocks.Count - 1).Length = tb.End2 - mergedBlocks(mergedBlocks.Count - 1).Begin2
                ' A merged length of zero or less trips the assertion.
                Trace.Assert(mergedBlocks(mergedBlocks.Count - 1).Length > 0)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108095600), mergedBlocks(mergedBlocks.Count - 1), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                mergedBlocks.Add(tb)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108095895), mergedBlocks(mergedBlocks.Count - 1), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            End If
        Next


        ' The merged result replaces the caller's list contents, so the caller sees the shorter
        ' list.
        Helpers.CopyListContents(Of Block)(mergedBlocks, treeBlocksAreSorted)

    End Sub
    Private Function BuildExtentSummary(ByVal tree As ArrayGeometry) As IntervalSet2

        Dim currentTree As New IntervalSet2()

        For Each indexEntry As KeyValuePair(Of Long, SplitDictionary(Of Long, List(Of ExtentRecord))) In tree.Index.Map

            For Each tbEntry As KeyValuePair(Of Long, List(Of ExtentRecord)) In indexEntry.Value
                Dim tbList As List(Of ExtentRecord) = tbEntry.Value
                Dim recordCounter As Integer
                For recordCounter = 0 To tbList.Count - 1
                    Dim treeBlock As ExtentRecord = tbList(recordCounter)
                    ' Only Regular records with a non-zero Offset are added to the summary.
                    If treeBlock.Type2 = BlockFlag.Regular AndAlso treeBlock.Offset <> 0 Then
                        ' Shifting right by 12 divides by 4096, so intervals are counted in
                        ' 4096-unit steps.
                        Dim offset As Int64 = treeBlock.Offset >> 12
                        Dim limit As Int64 = treeBlock.Mask >> 12
                        ' When Begin2 is 0, the physical position is added and Length replaces
                        ' Mask. For example, Offset 8192, Physical 40960 and Length 16384 give
                        ' offset 12 and limit 4.
                        If treeBlock.Begin2 = 0 Then
                            offset += treeBlock.Physical >> 12
                            limit = treeBlock.Length >> 12
                        End If
                        currentTree.AddInterval(offset, limit)
                    End If
                Next
            Next


        Next
        ' Normalize runs once, after all intervals have been added, rather than after each
        ' AddInterval call.
        currentTree.Normalize()

        TraceLog.LogMessage(StringResolver.Lookup(-2108095934), currentTree.GetIntervalCount(), tree.AllocatedSpace.GetIntervalCount(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Return currentTree
    End Function

End Class
