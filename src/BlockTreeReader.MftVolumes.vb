Partial Public NotInheritable Class BlockTreeReader
    Inherits ScopedBase
    Implements IScanner

    Private Sub ReadVolumeBlocks(ByVal iInMftOffset As Long)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108037980))
        TraceLog.WriteToFile(StringResolver.Lookup(-2108037997), iInMftOffset)
        Dim alColDiskSectors As New EntryList
        Dim alColMirrorDiskSector As New EntryList
        Dim alColVolumeSectors As New EntryList
        Dim iFoundHeadMftOffset, lReadLength As Long
        Dim bFirstRecord() As Byte
        lReadLength = 65536
        ReDim bFirstRecord(lReadLength - 1)
        _scope.TryReadCached(iInMftOffset, bFirstRecord, lReadLength, 0, 0)
        Dim bsFirstRecord As BlockHeader = ParseRecord(bFirstRecord, lReadLength, iInMftOffset, iFoundHeadMftOffset)
        If bsFirstRecord Is Nothing Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108037249))
            Exit Sub
        End If

        DecodeRuns(bFirstRecord, bsFirstRecord.DataStart, alColDiskSectors, bsFirstRecord.DataEnd)
        _scope.TryReadCached(iInMftOffset + iFoundHeadMftOffset, bFirstRecord, lReadLength, 0, 0)
        Dim lRecordSpacing As Long
        Dim bsMirrorMftRecord As BlockHeader = ParseRecord(bFirstRecord, lReadLength, iInMftOffset + iFoundHeadMftOffset, lRecordSpacing)
        If bsMirrorMftRecord Is Nothing Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108037329))
            Exit Sub
        End If
        If lRecordSpacing <> iFoundHeadMftOffset Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108037345))
            Exit Sub
        End If
        DecodeRuns(bFirstRecord, bsMirrorMftRecord.DataStart, alColMirrorDiskSector, bsMirrorMftRecord.DataEnd)

        _scope.TryReadCached(iInMftOffset + 2 * iFoundHeadMftOffset, bFirstRecord, lReadLength, 0, 0)
        Dim bsVolumeRecord As BlockHeader = ParseRecord(bFirstRecord, lReadLength, iInMftOffset + 2 * iFoundHeadMftOffset, lRecordSpacing)
        If bsVolumeRecord Is Nothing Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108037167))
            Exit Sub
        End If
        If lRecordSpacing <> iFoundHeadMftOffset Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108037247))
            Exit Sub
        End If
        DecodeRuns(bFirstRecord, bsVolumeRecord.DataStart, alColVolumeSectors, bsVolumeRecord.DataEnd)

        TraceLog.WriteToFile(StringResolver.Lookup(-2108037509), bsFirstRecord)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108037580), bsMirrorMftRecord)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108037403), bsVolumeRecord)

        Dim iFirstRecMftOffset As Long = bsVolumeRecord.DataSize \ (bsVolumeRecord.LastCluster + 1)
        Dim iMirrorRecMftOffset As Long = bsMirrorMftRecord.DataSize \ (bsMirrorMftRecord.LastCluster + 1)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108037418), iFirstRecMftOffset, iMirrorRecMftOffset)
        If iFirstRecMftOffset <> iMirrorRecMftOffset Then
            TraceLog.LogMessage(StringResolver.Lookup(-2108037489), iFirstRecMftOffset, iMirrorRecMftOffset)
            Exit Sub
        End If
        For iIndex As Integer = 0 To alColDiskSectors.Count - 1 'index print
            TraceLog.WriteToFile(StringResolver.Lookup(-2108040890), iIndex, alColDiskSectors(iIndex))
        Next
        For iIndex As Integer = 0 To alColMirrorDiskSector.Count - 1 'index print
            TraceLog.WriteToFile(StringResolver.Lookup(-2108040872), iIndex, alColMirrorDiskSector(iIndex))
        Next
        For iIndex As Integer = 0 To alColVolumeSectors.Count - 1 'index print
            TraceLog.WriteToFile(StringResolver.Lookup(-2108040899), iIndex, alColVolumeSectors(iIndex))
        Next
        If alColMirrorDiskSector.Count = 0 OrElse alColMirrorDiskSector(0).Offset <> 0 Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108040937))
            Exit Sub
        End If

        If alColDiskSectors.Count = 0 OrElse alColDiskSectors(0).Offset <> 0 Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108040716))
            Exit Sub
        End If

        If alColVolumeSectors.Count = 0 OrElse alColVolumeSectors(0).Offset <> 0 Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108040754))
            Exit Sub
        End If

        Dim iMFTHeadOffset As Long = alColDiskSectors(0).Address
        Dim iOffsetMir As Long = iInMftOffset - iMFTHeadOffset * iMirrorRecMftOffset
        TraceLog.WriteToFile(StringResolver.Lookup(-2108040788), iOffsetMir)
        Dim iMirrorHeadMftOffset As Long = alColMirrorDiskSector(0).Address
        Dim iOffsetMirr As Long = iInMftOffset - iMirrorHeadMftOffset * iMirrorRecMftOffset
        TraceLog.WriteToFile(StringResolver.Lookup(-2108040820), iOffsetMirr)
        Dim iMftcheck_Point As Long = alColDiskSectors(0).Address * iMirrorRecMftOffset + iOffsetMir
        Dim iMirrcheck_Point As Long = alColMirrorDiskSector(0).Address * iMirrorRecMftOffset + iOffsetMir
        Dim iVolumecheck_Point As Long = alColVolumeSectors(0).Address * iMirrorRecMftOffset + iOffsetMir
        Dim iMftcheck_PointMir As Long = alColDiskSectors(0).Address * iMirrorRecMftOffset + iOffsetMirr
        Dim iMirrcheck_PointMir As Long = alColMirrorDiskSector(0).Address * iMirrorRecMftOffset + iOffsetMirr
        Dim iVolumecheck_PointMir As Long = alColVolumeSectors(0).Address * iMirrorRecMftOffset + iOffsetMirr

        Dim bBufferVolumeRecord(3) As Byte
        Dim bBufferVolumeRecordMirr(3) As Byte
        _scope.TryReadCached(iVolumecheck_Point, bBufferVolumeRecord, 4, 0, 0)
        _scope.TryReadCached(iVolumecheck_PointMir, bBufferVolumeRecordMirr, 4, 0, 0)

        Dim bImage As BlockHeader = Nothing
        Dim bImageMir As BlockHeader = Nothing

        Dim bVolumeMirr As Boolean = recordStore.TryGetValue2(iMftcheck_Point, bImage) AndAlso recordStore.TryGetValue2(iMirrcheck_Point, bImageMir) AndAlso bImage.RecordNumber = 0 AndAlso bImage.BaseRecord = 0 AndAlso bImage.GetName() = StringResolver.Lookup(-2108041105) AndAlso bImageMir.RecordNumber = 0 AndAlso bImageMir.BaseRecord = 0 AndAlso bImageMir.GetName() = StringResolver.Lookup(-2108041105)
        Dim bVolume As Boolean = recordStore.TryGetValue2(iMftcheck_PointMir, bImage) AndAlso recordStore.TryGetValue2(iMirrcheck_PointMir, bImageMir) AndAlso bImage.RecordNumber = 0 AndAlso bImage.BaseRecord = 0 AndAlso bImage.GetName() = StringResolver.Lookup(-2108041105) AndAlso bImageMir.RecordNumber = 0 AndAlso bImageMir.BaseRecord = 0 AndAlso bImageMir.GetName() = StringResolver.Lookup(-2108041105)

        If bVolumeMirr And bVolume Then
            TraceLog.LogMessage(StringResolver.Lookup(-2108041102))
            Exit Sub
        ElseIf Not (bVolumeMirr Or bVolume) Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108041166))
            Exit Sub
        End If
        If bVolumeMirr Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108041190), iMirrorRecMftOffset, iOffsetMir)
            IndexEntryBlock(iMirrorRecMftOffset, iOffsetMir, iMFTHeadOffset, iMirrorHeadMftOffset, iFoundHeadMftOffset)
        ElseIf bVolume Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108040994), iMirrorRecMftOffset, iOffsetMirr)
            IndexEntryBlock(iMirrorRecMftOffset, iOffsetMirr, iMFTHeadOffset, iMirrorHeadMftOffset, iFoundHeadMftOffset)
        Else
            Throw New Helpers.EngineException()
        End If
    End Sub

    Private Sub IndexEntryBlock(ByVal lClusterSize As Long, ByVal lPartitionOffset As Long, ByVal iMFTHeadOffset As Long, ByVal iMirrorHeadMftOffset As Long, ByVal lRecordSize As Long)
        Dim mftRecord(lRecordSize - 1) As Byte
        Dim mirrorRecord(lRecordSize - 1) As Byte
        Dim MftSectorOffset As Long = lPartitionOffset + lClusterSize * iMFTHeadOffset
        Dim MirrorSectorOffset As Long = lPartitionOffset + lClusterSize * iMirrorHeadMftOffset

        'Read from both the MFT Record and MFTMIRROR Record
        _scope.TryReadCached(MftSectorOffset, mftRecord, lRecordSize, 0, 0) 'Mft True Record
        _scope.TryReadCached(MirrorSectorOffset, mirrorRecord, lRecordSize, 0, 0) 'Mftmirror True Record
        If NativeCrypto.Compare(mftRecord, mirrorRecord, New IntPtr(lRecordSize)) <> 0 Then 'Records differ
            TraceLog.LogMessage(StringResolver.Lookup(-2108041070))
        End If
        Dim sVolumeKey As String = String.Format(StringResolver.Lookup(-2108040323), lClusterSize, lPartitionOffset, iMFTHeadOffset, iMirrorHeadMftOffset, lRecordSize)
        If Not names.Add(sVolumeKey) Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108040415), sVolumeKey)
            Exit Sub
        End If
        TraceLog.WriteToFile(StringResolver.Lookup(-2108040446), sVolumeKey)
        Dim bsVolumeBoot As BlockHeader = ParseRecord(mftRecord, lRecordSize, MftSectorOffset, 0)

        If bsVolumeBoot IsNot Nothing Then
            Dim iDiffDataOffset As New List(Of Long) From {0}
            If bsVolumeBoot.HasSegments() Then
                Dim bData() As Byte = {}
                If bsVolumeBoot.CurrentSegment() IsNot Nothing Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108040219), bsVolumeBoot.CurrentSegmentSize())
                    ReDim bData(bsVolumeBoot.CurrentSegmentSize() - 1)
                    Views.ArchiveFolder.CopyRanges(bsVolumeBoot.CurrentSegment(), _scope, lClusterSize, lPartitionOffset, 0, bsVolumeBoot.CurrentSegmentSize(), bData, 0, New EntryList.RangeEntry(), Nothing)
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), TraceLog.HexDump(bData))
                End If
                Dim iPosition As Integer = 0
                Try
                    While iPosition < bData.Length
                        Dim lAttType As UInt32 = BitConverter.ToUInt32(bData, iPosition)
                        Dim iLength As UInt16 = BitConverter.ToUInt16(bData, iPosition + 4)
                        If iLength = 0 Then Exit While
                        Dim bResident As Integer = bData(iPosition + 6)
                        If lAttType = 0 Then Exit While
                        Dim lRunOffset As UInt32 = BitConverter.ToUInt32(bData, iPosition + 16)
                        If lAttType = &H80 Then
                            If bResident = 0 Then
                                If iDiffDataOffset.Contains(lRunOffset) = False Then
                                    iDiffDataOffset.Add(lRunOffset)
                                End If
                            End If
                        End If
                        iPosition += iLength
                    End While
                Catch
                End Try
            End If
            For i As Integer = 0 To iDiffDataOffset.Count - 1
                TraceLog.WriteToFile(StringResolver.Lookup(-2108040254), iDiffDataOffset(i))
            Next
            Dim bsMftParse As New NodeWriter(Me)
            Dim bsMftOwner As BlockTreeReader = DirectCast(bsMftParse.GetTag(), BlockTreeReader)
            If bsMftOwner.trees(bsMftOwner.nextId).Low = lPartitionOffset AndAlso bsMftOwner.trees(bsMftOwner.nextId).High = lClusterSize Then
                bsMftParse.TreeIndex = bsMftOwner.nextId
            Else
                Dim bKnownTree As Boolean = False
                For iTree As Integer = 0 To bsMftOwner.trees.Count - 1
                    If bsMftOwner.trees(iTree).Low = lPartitionOffset AndAlso bsMftOwner.trees(iTree).High = lClusterSize Then
                        bsMftOwner.nextId = iTree
                        bsMftParse.TreeIndex = iTree
                        bKnownTree = True
                        Exit For
                    End If
                Next
                If Not bKnownTree Then
                    bsMftOwner.nextId = bsMftOwner.trees.Count
                    bsMftParse.TreeIndex = bsMftOwner.trees.Count
                    bsMftOwner.trees.Add(New CacheKey With {.Low = lPartitionOffset, .High = lClusterSize})
                End If
            End If

            If bsVolumeBoot.HasData() Then
                bsMftParse.AddRecord(0, bsVolumeBoot.IsResident(), MftSectorOffset, lRecordSize, bsVolumeBoot.DataStart, bsVolumeBoot.DataLength)
            End If

            If bsVolumeBoot.DataSize > 0 Then
                bsMftParse.SetVersionId(bsVolumeBoot.DataSize)
            End If

            For iIndexDiffOffset As Integer = 1 To iDiffDataOffset.Count - 1
                bsMftParse.BeginRead(Me, 0)
                bsMftParse.PrepareRead(Me, 0)
                Dim lPrevMetadataFileRecordOffset As Long = bsMftParse.FindRecordOffset(lRecordSize * iDiffDataOffset(iIndexDiffOffset))
                Dim ptrBufferMetadataFile(lRecordSize - 1) As Byte
                bsMftParse.ReadData(Me, lRecordSize * iDiffDataOffset(iIndexDiffOffset), lRecordSize, ptrBufferMetadataFile, 0, 0)
                bsMftParse.EndRead(Me, 0)
                If lPrevMetadataFileRecordOffset < 0 Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108040281), iDiffDataOffset(iIndexDiffOffset))
                    Continue For
                End If
                Dim bsMetadataFileRecord As BlockHeader = ParseRecord(ptrBufferMetadataFile, lRecordSize, lPrevMetadataFileRecordOffset, 0)
                If bsMetadataFileRecord Is Nothing Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108040303), iDiffDataOffset(iIndexDiffOffset))
                    Continue For
                End If
                If bsMetadataFileRecord.RecordNumber <> iDiffDataOffset(iIndexDiffOffset) Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108040582), iDiffDataOffset(iIndexDiffOffset), bsMetadataFileRecord.RecordNumber)
                    Continue For
                End If
                If bsMetadataFileRecord.HasData() = False Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108040641), iDiffDataOffset(iIndexDiffOffset))
                    Continue For
                End If
                bsMftParse.AddRecord(bsMetadataFileRecord.RecordNumber, bsMetadataFileRecord.IsResident(), lPrevMetadataFileRecordOffset, lRecordSize, bsMetadataFileRecord.DataStart, bsMetadataFileRecord.DataLength)
                If bsMetadataFileRecord.DataSize > bsMftParse.GetVersionId() Then
                    bsMftParse.SetVersionId(bsMetadataFileRecord.DataSize)
                End If
            Next

            bsMftParse.BeginRead(Me, 0)
            bsMftParse.PrepareRead(Me, 0)
            Dim bsContext As New AttributeRecord With {.PartitionOffset = lPartitionOffset, .ClusterSize = lClusterSize, .RecordSize = lRecordSize, .Key = sVolumeKey}
            For iIndexAttrData As Integer = 0 To bsMftParse.DataMap.Ranges.Count - 1
                Dim bsTDiskToAttrData As EntryList.RangeEntry = bsMftParse.DataMap.Ranges(iIndexAttrData)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108040477), iIndexAttrData, bsTDiskToAttrData)
                Dim i64DiskSector As Long = bsTDiskToAttrData.Address * lClusterSize + lPartitionOffset
                Dim iSectorCount As Long = bsTDiskToAttrData.Offset * lClusterSize \ lRecordSize
                Dim bsExtent As New Extent(i64DiskSector, iSectorCount, lRecordSize, bsTDiskToAttrData.GetLength() * lClusterSize)
                bsContext.Extents.Add(bsExtent)
                bsContext.Extents.Sort()
                For Each iRecordId As UInteger In bsExtent.RecordIds
                    bsContext.RecordIds.Add(iRecordId)
                Next
                For Each iParentId As UInteger In bsExtent.ParentIds
                    bsContext.ParentIds.Add(iParentId)
                Next
                bsContext.RecordRanges.AddRange(bsExtent.FirstRecord, bsExtent.RecordCount)
            Next
            bsMftParse.EndRead(Me, 0)
            attributes.Add(bsContext)
        End If
    End Sub

    Private Function BuildNodeGraph(bsContext As AttributeRecord, nDiskMp As Integer) As Boolean
        Dim bIsChanged As Boolean = False
        Dim bReadOperators As New PartitionedHashSet(Of Long)
        Dim iiFirstRecordToRead As Long
        Dim alNotResidentAttrData As New SplitDictionary(Of Long, Views.FolderNode)()
        Dim alResidentAttrData As New SplitDictionary(Of Long, NodeWriter)()
        Dim bsRootRecord As New Views.FolderNode(Me)
        bsRootRecord.SetName(String.Format(StringResolver.Lookup(-2108094785), nDiskMp + 1))

        Try
            alNotResidentAttrData(5) = bsRootRecord
            Dim nTotalWork As Long = 0
            Dim bsTDiskToAttrData As Extent
            For iIndexAttrData As Integer = 0 To bsContext.Extents.Count - 1
                bsTDiskToAttrData = bsContext.Extents(iIndexAttrData)
                If bsTDiskToAttrData.Address <> -1 Then
                    nTotalWork += bsTDiskToAttrData.GetLength() \ bsContext.RecordSize
                End If
            Next
            Dim nTotalComplete As Long = 0
            Dim bsFileRecord As BlockHeader
            For iIndexAttrData As Integer = 0 To bsContext.Extents.Count - 1
                bsTDiskToAttrData = bsContext.Extents(iIndexAttrData)
                If bsTDiskToAttrData.Address <> -1 Then
                    Dim lTemp As Long = bsTDiskToAttrData.Address
                    Dim lAttrDiskOffset As Long = bsTDiskToAttrData.FirstRecord
                    For nDiskOffset As Long = lTemp To lTemp + bsTDiskToAttrData.GetLength() - 1 Step bsContext.RecordSize
                        nTotalComplete += 1
                        If (nTotalComplete And 65535) = 0 Then
                            RecordMetric(StringResolver.Lookup(-2108049343), String.Format(StringResolver.Lookup(-2108040491), nDiskMp), nTotalComplete / nTotalWork)
                        End If

                        iiFirstRecordToRead = nDiskOffset
                        bsFileRecord = Nothing
                        Try
                            If recordStore.TryGetValue2(iiFirstRecordToRead, bsFileRecord) Then
                                If bsFileRecord.RecordNumber <> lAttrDiskOffset Then
                                    TraceLog.WriteToFile(StringResolver.Lookup(-2108040526), iiFirstRecordToRead, lAttrDiskOffset, bsFileRecord.RecordNumber)
                                    Continue For
                                End If
                                Dim bIsEmptyRecord As Boolean = Not (bsFileRecord.HasData() OrElse bsFileRecord.HasAttributeList() OrElse bsFileRecord.IsFolder() OrElse bsFileRecord.DataSize > 0 OrElse bsFileRecord.HasTimes() OrElse Not String.IsNullOrEmpty(bsFileRecord.GetName()))
                                If bIsEmptyRecord Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber < 11 Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 11 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039868) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 24 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039862) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 25 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039841) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 26 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039892) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 27 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039885) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 28 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039923) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 29 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039917) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 30 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039710) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 31 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039696) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 32 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039685) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 33 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039729) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 34 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039719) Then
                                    Continue For
                                End If
                                If bsFileRecord.RecordNumber = 35 AndAlso bsFileRecord.GetName() = StringResolver.Lookup(-2108039796) Then
                                    Continue For
                                End If
                                Dim bsResidentAttrData As Views.GroupNode = Nothing
                                Dim bsMainResidentAttrData As Views.FolderNode = Nothing
                                Dim bsMainNotResidentRecord As NodeWriter = Nothing

                                If bsFileRecord.IsFolder() Then
                                    If alNotResidentAttrData.TryGetValue(bsFileRecord.BaseRecord, bsMainResidentAttrData) = False Then
                                        bsMainResidentAttrData = New Views.FolderNode(Me)
                                        alNotResidentAttrData.Add(bsFileRecord.BaseRecord, bsMainResidentAttrData)
                                    End If
                                    bsResidentAttrData = bsMainResidentAttrData
                                Else
                                    If alResidentAttrData.TryGetValue(bsFileRecord.BaseRecord, bsMainNotResidentRecord) = False Then
                                        bsMainNotResidentRecord = New NodeWriter(Me)
                                        alResidentAttrData.Add(bsFileRecord.BaseRecord, bsMainNotResidentRecord)

                                        Dim bsRecordOwner As BlockTreeReader = DirectCast(bsMainNotResidentRecord.GetTag(), BlockTreeReader)
                                        If bsRecordOwner.trees(bsRecordOwner.nextId).Low = bsContext.PartitionOffset AndAlso bsRecordOwner.trees(bsRecordOwner.nextId).High = bsContext.ClusterSize Then
                                            bsMainNotResidentRecord.TreeIndex = bsRecordOwner.nextId
                                        Else
                                            Dim bKnownTree As Boolean = False
                                            For iTree As Integer = 0 To bsRecordOwner.trees.Count - 1
                                                If bsRecordOwner.trees(iTree).Low = bsContext.PartitionOffset AndAlso bsRecordOwner.trees(iTree).High = bsContext.ClusterSize Then
                                                    bsRecordOwner.nextId = iTree
                                                    bsMainNotResidentRecord.TreeIndex = iTree
                                                    bKnownTree = True
                                                    Exit For
                                                End If
                                            Next
                                            If Not bKnownTree Then
                                                bsRecordOwner.nextId = bsRecordOwner.trees.Count
                                                bsMainNotResidentRecord.TreeIndex = bsRecordOwner.trees.Count
                                                bsRecordOwner.trees.Add(New CacheKey With {.Low = bsContext.PartitionOffset, .High = bsContext.ClusterSize})
                                            End If
                                        End If
                                    End If
                                    If bsFileRecord.DataSize > 0 Then
                                        bsMainNotResidentRecord.SetVersionId(bsFileRecord.DataSize)
                                    End If
                                    If bsFileRecord.HasData() Then
                                        bsMainNotResidentRecord.AddRecord(bsFileRecord.RecordNumber, bsFileRecord.IsResident(), iiFirstRecordToRead, bsContext.RecordSize, bsFileRecord.DataStart, bsFileRecord.DataLength)
                                        If bsFileRecord.ChangedTicks > 0 Then
                                            Dim lChangedUtc As Long = bsFileRecord.ChangedTicks
                                            Dim iSlot As Integer = CInt(lChangedUtc.GetHashCode() And ThreadSlot.SlotMask)
                                            SyncLock bReadOperators._partitions(iSlot)
                                                bReadOperators._partitions(iSlot).Add(lChangedUtc)
                                            End SyncLock
                                        End If
                                    End If
                                    If bsFileRecord.HasTimes() Then
                                        bsMainNotResidentRecord.SetCreateTime(bsFileRecord.CreatedTicks)
                                        bsMainNotResidentRecord.SetModifyTime(bsFileRecord.ModifiedTicks)
                                    End If
                                    bsResidentAttrData = bsMainNotResidentRecord
                                End If
                                If bsFileRecord.NameIndex >= 0 Then
                                    bsResidentAttrData.SetName(bsFileRecord.GetName())
                                    TraceLog.WriteToFile(StringResolver.Lookup(-2108040073), bsFileRecord.RecordNumber, bsFileRecord.GetName())
                                End If
                                bsResidentAttrData.SetDeleted(bsFileRecord.IsDeleted())
                                If bsFileRecord.ParentRecord > 0 Then
                                    Dim bsDirectory As Views.FolderNode = Nothing
                                    If alNotResidentAttrData.TryGetValue(bsFileRecord.ParentRecord, bsDirectory) = False Then
                                        bsDirectory = New Views.FolderNode(Me)
                                        bsDirectory.SetName(String.Format(StringResolver.Lookup(-2108040117), bsFileRecord.ParentRecord))
                                        alNotResidentAttrData.Add(bsFileRecord.ParentRecord, bsDirectory)
                                    End If
                                    If bsFileRecord.IsFolder() Then
                                        If bsMainResidentAttrData.GetParent() IsNot Nothing Then
                                            bsMainResidentAttrData.GetParent().Subdirs.Remove(bsMainResidentAttrData)
                                        End If
                                        bsDirectory.Subdirs.Add(bsMainResidentAttrData)
                                    Else
                                        If bsMainNotResidentRecord.GetParent() IsNot Nothing Then
                                            bsMainNotResidentRecord.GetParent().Files.Remove(DirectCast(bsMainNotResidentRecord, Views.ArchiveFolder))
                                        End If
                                        bsDirectory.Files.Add(DirectCast(bsMainNotResidentRecord, Views.ArchiveFolder))
                                    End If
                                    bsResidentAttrData.SetParent(bsDirectory)
                                End If
                            End If
                        Finally
                            lAttrDiskOffset += 1
                        End Try
                    Next
                End If
            Next
            Dim bsOrphain As New Views.FolderNode(Me)
            bsOrphain.SetName(StringResolver.Lookup(-2108082290))
            For Each bsPair As KeyValuePair(Of Long, Views.FolderNode) In alNotResidentAttrData
                If bsPair.Value.GetParent() Is Nothing Then
                    If bsPair.Key <> 5 Then
                        bsPair.Value.SetParent(bsOrphain)
                        If String.IsNullOrEmpty(bsPair.Value.GetName()) Then
                            bsPair.Value.SetName(String.Format(StringResolver.Lookup(-2108040117), bsPair.Key))
                        End If
                        bsOrphain.Subdirs.Add(bsPair.Value)
                    End If
                End If
            Next
            If bsOrphain.Subdirs.Count > 0 Then
                bsOrphain.SetParent(bsRootRecord)
                bsRootRecord.Subdirs.Add(bsOrphain)
            End If
        Finally
            If alResidentAttrData.Count > 0 Then
                Dim bIsEntry As Boolean = False
                For Each bsFilePair As KeyValuePair(Of Long, NodeWriter) In alResidentAttrData
                    If bsFilePair.Value.GetVersionId() > 0 Then
                        bIsEntry = True
                        Exit For
                    End If
                Next
                If bIsEntry Then
                    bsRootRecord.SetParent(GetRoot())
                    GetRoot().Subdirs.Add(bsRootRecord)
                    bIsChanged = True
                    Parallel.ForEach(bReadOperators,
                                     Sub(lStreamId As Long)
                                         Dim zbStream As NodeWriter = Nothing
                                         If alResidentAttrData.TryGetValue(lStreamId, zbStream) Then
                                             If zbStream.GetVersionId() = 0 Then
                                                 Dim bsContextBitmap As New AttributeRecord With {.PartitionOffset = bsContext.PartitionOffset, .ClusterSize = bsContext.ClusterSize, .RecordSize = bsContext.RecordSize, .Key = bsContext.Key}
                                                 zbStream.SetCreateTime(bsContext.PartitionOffset)
                                                 zbStream.SetModifyTime(bsContext.ClusterSize)

                                                 Dim bsBitmapParse As New NodeWriter(Me)
                                                 Dim bsBitmapOwner As BlockTreeReader = DirectCast(bsBitmapParse.GetTag(), BlockTreeReader)
                                                 If bsBitmapOwner.trees(bsBitmapOwner.nextId).Low = bsContext.PartitionOffset AndAlso bsBitmapOwner.trees(bsBitmapOwner.nextId).High = bsContext.ClusterSize Then
                                                     bsBitmapParse.TreeIndex = bsBitmapOwner.nextId
                                                 Else
                                                     Dim bKnownTree As Boolean = False
                                                     For iTree As Integer = 0 To bsBitmapOwner.trees.Count - 1
                                                         If bsBitmapOwner.trees(iTree).Low = bsContext.PartitionOffset AndAlso bsBitmapOwner.trees(iTree).High = bsContext.ClusterSize Then
                                                             bsBitmapOwner.nextId = iTree
                                                             bsBitmapParse.TreeIndex = iTree
                                                             bKnownTree = True
                                                             Exit For
                                                         End If
                                                     Next
                                                     If Not bKnownTree Then
                                                         bsBitmapOwner.nextId = bsBitmapOwner.trees.Count
                                                         bsBitmapParse.TreeIndex = bsBitmapOwner.trees.Count
                                                         bsBitmapOwner.trees.Add(New CacheKey With {.Low = bsContext.PartitionOffset, .High = bsContext.ClusterSize})
                                                     End If
                                                 End If
                                                 bsBitmapParse.SelectAttribute(8, 0, 0)

                                                 For iIndexAttrData As Integer = 0 To bsBitmapParse.DataMap.Ranges.Count - 1
                                                     Dim bsRange As EntryList.RangeEntry = bsBitmapParse.DataMap.Ranges(iIndexAttrData)
                                                     TraceLog.WriteToFile(StringResolver.Lookup(-2108040477), iIndexAttrData, bsRange)
                                                     Dim i64DiskSector As Long = bsRange.Address * bsContext.ClusterSize + bsContext.PartitionOffset
                                                     Dim iSectorCount As Long = bsRange.Offset * bsContext.ClusterSize \ bsContext.RecordSize
                                                     Dim bsExtent As New Extent(i64DiskSector, iSectorCount, bsContext.RecordSize, bsRange.GetLength() * bsContext.ClusterSize)
                                                     bsContextBitmap.Extents.Add(bsExtent)
                                                     bsContextBitmap.Extents.Sort()
                                                     For Each iRecordId As UInteger In bsExtent.RecordIds
                                                         bsContextBitmap.RecordIds.Add(iRecordId)
                                                     Next
                                                     For Each iParentId As UInteger In bsExtent.ParentIds
                                                         bsContextBitmap.ParentIds.Add(iParentId)
                                                     Next
                                                     bsContextBitmap.RecordRanges.AddRange(bsExtent.FirstRecord, bsExtent.RecordCount)
                                                 Next
                                                 bsBitmapParse.Release(0)
                                             End If
                                         End If
                                     End Sub)
                End If
            End If
        End Try

        Return bIsChanged
    End Function

    Private Sub AddExtent(ByVal extents As List(Of Extent), ByVal lAddress As Long, ByVal lSectorCount As Long, ByVal lRecordSize As Long)
        Dim lastExtent As Extent
        Dim iCount As Integer
        Dim bsRecord As BlockHeader = Nothing
        If recordStore.TryGetValue2(lAddress, bsRecord) Then
            bsRecord.UseCount += 1
            If extents.Count = 0 Then
                extents.Add(New Extent(lAddress, lSectorCount, lRecordSize, lRecordSize))
                Exit Sub
            End If
            lastExtent = extents(extents.Count - 1)
            If lRecordSize = lastExtent.RecordSize AndAlso lastExtent.GetEndAddress() = lAddress AndAlso lSectorCount = lastExtent.FirstRecord Then
                lastExtent.SetLength(lastExtent.GetLength() + lRecordSize)
            Else
                iCount = extents.Count
                If iCount > 0 AndAlso extents(iCount - 1).GetLength() \ extents(iCount - 1).RecordSize < 33 Then
                    extents.RemoveAt(iCount - 1)
                End If
                extents.Add(New Extent(lAddress, lSectorCount, lRecordSize, lRecordSize))
            End If
        End If
    End Sub

End Class
