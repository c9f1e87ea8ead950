' Rebuilds an exFAT directory tree from raw disk bytes rather than by following the directory
' structure. ReadEntry classifies every 32-byte slot of each scanned buffer and records plausible
' file, stream-extension and file-name entries by absolute byte position. ReportStatus then
' consumes those maps. It first emits every entry set whose slots sit together and pass the set
' checksum. It then reads the slots at cluster starts and tries to stitch together sets that a
' cluster boundary split, joining the head before the boundary to a tail found at the start of
' another cluster. Removals from the two position maps are queued in lists and applied by
' ApplyRemovals only after each enumeration, because changing a Dictionary inside For Each throws.
Imports Views

Friend NotInheritable Class ExFatEntryIndexer
    Inherits FatVolumeBase

    Private fileSystemName As String = StringResolver.Lookup(-2108073853)
    Private kind As TimeConversion.FileSystemType = TimeConversion.FileSystemType.exFAT
    Private volumeBytes As Byte() = Nothing
    ''' <summary>
    ''' Keyed by absolute byte position (buffer offset plus scan.LastOffset); one state per accepted
    ''' 32-byte slot.
    ''' </summary>
    Private entryStates As New Dictionary(Of Long, EntryState)()
    ''' <summary>
    ''' Only file entries get a record here; its key is the start of a candidate entry set, and
    ''' SecondaryCount says how many 32-byte slots follow it.
    ''' </summary>
    Private chainInfos As New Dictionary(Of Long, ChainInfo)()
    ''' <summary>
    ''' Positions and chain starts queued for deletion; ApplyRemovals empties both lists after
    ''' deleting, so each pass starts from empty.
    ''' </summary>
    Private pendingRemovals As New List(Of Long)()
    Private completedChains As New List(Of Long)()
    ''' <summary>
    ''' Set by RebuildChain when it resolves a chain, which tells the repair loops in ReportStatus
    ''' to run another pass.
    ''' </summary>
    Private hasPendingWork As Boolean = False
    Private [syncLock] As New SizeFormatter.LockHandle()
    Private chainCount As Integer = 0
    ''' <summary>
    ''' These four values describe the chain RebuildChain is working on and are read by its
    ''' Parallel.For lambdas, so only one rebuild may run at a time.
    ''' </summary>
    Private lastChainStart As Long = 0L
    Private chainBytes As Long = 0L
    Private copyLength As Long = 0L
    Private remainderBytes As Long = 0L
    Private candidateChains As New List(Of Long)()
    ''' <summary>
    ''' 608 bytes is 19 slots of 32, which is one file entry plus the 18 secondaries that
    ''' TryParseFileEntry allows at most.
    ''' </summary>
    Private scanBuffer As Byte() = New Byte(607) {}
    Private chainBuffer As Byte() = New Byte(607) {}
    ''' <summary>
    ''' Filled by LoadClusterData with 608 bytes read at every cluster-aligned Name or Stream slot.
    ''' RebuildChain chooses candidates by the same two tests, so every candidate it indexes has a
    ''' buffer here.
    ''' </summary>
    Private clusterData As New Dictionary(Of Long, Byte())()

    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer, volume As TextureInfo)
        MyBase.New(host, device, index)

        ' With no volume supplied, geometry starts with only a 512-byte sector size; otherwise a
        ' new TextureInfo is built from the given one.
        If volume Is Nothing Then
            Dim info As New TextureInfo()
            info.SetBytesPerSector(512L)
            _volume = info
        Else
            _volume = New TextureInfo(volume)
        End If

        TraceLog.WriteToFile(StringResolver.Lookup(-2108073833), _volume, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim root As New FolderNode(Me)
        root.SetName(StringResolver.Lookup(-2108085272))
        ' The root folder is stored under cache key 0, which is where CreateRoot looks it up.
        ChunkCache(CType(0UL, CacheKey)) = root
    End Sub

    Protected Overrides Function CreateRoot() As FolderNode
        Return ChunkCache(CType(0UL, CacheKey))
    End Function

    Friend Overrides Function GetName() As String
        Return fileSystemName
    End Function

    Friend Overrides Function GetStatusCode() As TimeConversion.FileSystemType
        Return kind
    End Function

    Protected Overrides Function GetClusterLimit() As Long
        Return 4294967280L
    End Function

    ''' <summary>
    ''' Walks the chains that are already complete without removing them, registering each name with
    ''' its first cluster. It then checks cluster alignment and, when no table offset is known yet,
    ''' scans the disk for clusters. The force argument is not read.
    ''' </summary>
    Friend Overrides Sub SetIdle(force As Boolean)
        Dim started As Date = Now

        EnumerateChains(Sub(position As Long, data As Byte(), length As Integer, unused As Long)
                            Dim name As String = ReadFileName(data)
                            ' Byte 52 is offset 20 of the stream entry that follows the file entry
                            ' at 0, the same field ProcessEntrySet reads as the first cluster.
                            Dim firstCluster As Long = BitConverter.ToInt32(data, 52)
                            RegisterExtension(name, firstCluster)
                        End Sub, False)

        CheckClusterAlignment()

        If _volume.GetTableOffset() = 0L Then
            ScanDiskForClusters(False)
        End If

        TraceLog.LogMessage(StringResolver.Lookup(-2108073089), Now.Subtract(started).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Each 512-byte sector is checked slot by slot. A zero type byte ends only the current sector,
    ''' and the next sector is still scanned.
    ''' </summary>
    Protected Overrides Sub ReadEntry(scan As TimeConversion.PinnedScanBuffer)
        volumeBytes = scan.Buffer

        For sectorStart As Long = 0 To scan.BytesWritten - 1 Step 512
            Dim sectorHasEntries As Boolean = False

            For offset As Long = sectorStart To sectorStart + 511 Step 32
                Dim position As Long = offset + scan.LastOffset
                Dim rawType As Byte = volumeBytes(CInt(offset + 0))
                If rawType = 0 Then Exit For

                ' Masking off bit 7 (the in-use bit) lets deleted entries be classified alongside
                ' live ones.
                Dim entryKind As EntryType = CType(CByte(rawType And 127), EntryType)
                Dim invalid As Boolean = False

                Select Case entryKind
                    ' Volume metadata entries are accepted but not recorded, and they do not make
                    ' a sector invalid.
                    Case EntryType.AllocationBitmap, EntryType.UpcaseTable, EntryType.VolumeLabel, EntryType.VolumeGuid, EntryType.VendorExtension, EntryType.VendorAllocation

                    Case EntryType.File
                        Dim checksum As UShort = 0
                        Dim secondaryCount As Integer = 0
                        If TryParseFileEntry(volumeBytes, CInt(offset), checksum, secondaryCount) Then
                            ' Dictionary.Add throws on a repeated key, so each absolute position
                            ' must reach this method only once.
                            entryStates.Add(position, EntryState.File)
                            Dim info As New ChainInfo With {.SetChecksum = checksum, .SecondaryCount = secondaryCount}
                            chainInfos.Add(position, info)
                            _entryCount += 1
                            sectorHasEntries = True
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108073174), position, info, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Else
                            invalid = True
                        End If

                    Case EntryType.StreamExtension
                        If IsValidStreamEntry(volumeBytes, CInt(offset)) Then
                            entryStates.Add(position, EntryState.Stream)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108073206), position, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            sectorHasEntries = True
                        Else
                            invalid = True
                        End If

                    Case EntryType.FileName
                        Dim name As String = String.Empty
                        Dim flags As Byte = 0
                        If TryParseNameEntry(volumeBytes, CInt(offset), name, flags) Then
                            entryStates.Add(position, EntryState.Name)
                            sectorHasEntries = True
                        Else
                            invalid = True
                        End If

                    ' A filler slot counts as valid only when all 31 bytes after its type byte are
                    ' zero.
                    Case EntryType.Filler
                        Dim allZero As Boolean = True
                        For index As Long = offset + 1 To offset + 31
                            If volumeBytes(CInt(index)) <> 0 Then
                                allZero = False
                                Exit For
                            End If
                        Next
                        If Not allZero Then
                            invalid = True
                        End If

                    Case Else
                        invalid = True
                End Select

                ' A bad slot discards the whole sector only if the sector has already yielded
                ' entries; the recorded slots in it are removed and the rest of the sector is
                ' skipped. A bad slot that comes before any good one is just passed over.
                If invalid Then
                    If sectorHasEntries Then
                        For cleanup As Long = sectorStart To sectorStart + 511 Step 32
                            Dim key As Long = cleanup + scan.LastOffset
                            If entryStates.ContainsKey(key) Then
                                entryStates.Remove(key)
                            End If
                            If chainInfos.ContainsKey(key) Then
                                chainInfos.Remove(key)
                            End If
                        Next
                        Exit For
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Accepts a file entry only if its reserved fields are zero, its secondary count is between 2
    ''' and 18, and both timestamps and both 10 ms fields are in range. The checksum is set before
    ''' any test, so it is filled even when the entry is rejected.
    ''' </summary>
    Private Function TryParseFileEntry(data As Byte(), offset As Integer, ByRef checksum As UShort, ByRef secondaryCount As Integer) As Boolean
        checksum = BitConverter.ToUInt16(data, offset + 2)

        If CByte(data(offset) And 127) <> 5 Then Return False
        If BitConverter.ToUInt16(volumeBytes, offset + 6) <> 0 Then Return False
        If BitConverter.ToUInt32(volumeBytes, offset + 25) <> 0 Then Return False

        secondaryCount = volumeBytes(offset + 1)
        ' Every set needs at least a stream entry and one name entry, so a secondary count below 2
        ' cannot describe a valid set.
        If secondaryCount < 2 Then Return False
        If secondaryCount > 18 Then Return False

        Dim createdStamp As UInteger = BitConverter.ToUInt32(data, offset + 8)
        Dim modifiedStamp As UInteger = BitConverter.ToUInt32(data, offset + 12)
        Dim created10ms As Integer = data(offset + 20)
        Dim modified10ms As Integer = data(offset + 21)

        If Not FatVolumeBase.IsValidDosDateTime(createdStamp) Then Return False
        If Not FatVolumeBase.IsValidDosDateTime(modifiedStamp) Then Return False
        If created10ms > 199 Then Return False
        If modified10ms > 199 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Requires the stream type, zero reserved bytes, a nonzero name length, and 0 ≤ valid length ≤
    ''' data length.
    ''' </summary>
    Private Function IsValidStreamEntry(data As Byte(), offset As Integer) As Boolean
        If CByte(data(offset) And 127) <> 64 Then Return False
        If data(offset + 2) <> 0 Then Return False
        If BitConverter.ToUInt16(data, offset + 6) <> 0 Then Return False
        If BitConverter.ToUInt32(data, offset + 16) <> 0 Then Return False

        Dim nameLength As Byte = data(offset + 3)
        Dim validLength As Long = BitConverter.ToInt64(data, offset + 8)
        Dim firstCluster As Integer = BitConverter.ToInt32(data, offset + 20)
        Dim dataLength As Long = BitConverter.ToInt64(data, offset + 24)

        If nameLength = 0 Then Return False
        If validLength < 0L OrElse dataLength < 0L OrElse validLength > dataLength Then Return False

        Return True
    End Function

    ''' <summary>
    ''' A name slot holds 15 UTF-16 characters starting at byte 2. It is rejected if the first
    ''' character is zero, if any character is forbidden, or if a nonzero character follows a zero
    ''' one, so padding may appear only at the end.
    ''' </summary>
    Private Function TryParseNameEntry(data As Byte(), offset As Integer, ByRef name As String, ByRef flags As Byte) As Boolean
        If CByte(data(offset + 0) And 127) <> 65 Then Return False

        flags = data(offset + 1)
        If flags <> 0 Then Return False

        Dim chars(15) As UShort
        Buffer.BlockCopy(data, offset + 2, chars, 0, 30)
        If chars(0) = 0 Then Return False

        For i As Integer = 0 To chars.Length - 1
            If _forbiddenNameChars(chars(i)) Then Return False
        Next

        For i As Integer = 1 To 15
            If chars(i - 1) = 0 AndAlso chars(i) <> 0 Then Return False
        Next

        name = System.Text.Encoding.Unicode.GetString(data, offset + 2, 30)
        Return True
    End Function

    ''' <summary>
    ''' Expects data to hold a whole set: the file entry at 0, the stream entry at 32 and name
    ''' entries from 64. A set whose length disagrees with its name length, or whose lengths are out
    ''' of range, is only traced and skipped.
    ''' </summary>
    Private Sub ProcessEntrySet(position As Long, data As Byte(), length As Integer, unused As Long)
        ' The in-use bit is kept here, so a clear bit 7 marks the file as deleted.
        Dim isDeleted As Boolean = (data(0) And 128) = 0
        Dim attributes As FatVolumeBase.EntryAttributes = CType(BitConverter.ToUInt16(data, 4), FatVolumeBase.EntryAttributes)
        Dim primaryFlags As EntryFlags = CType(data(1), EntryFlags)
        Dim setChecksum As UShort = BitConverter.ToUInt16(data, 2)
        Dim createdStamp As UInteger = BitConverter.ToUInt32(data, 8)
        Dim modifiedStamp As UInteger = BitConverter.ToUInt32(data, 12)
        Dim created10ms As Integer = data(20)
        Dim modified10ms As Integer = data(21)
        Dim created As Date = FatVolumeBase.DecodeDateTime(createdStamp, created10ms)
        Dim modified As Date = FatVolumeBase.DecodeDateTime(modifiedStamp, modified10ms)

        Dim streamOffset As Integer = 32
        Dim streamType As Byte = CByte(data(streamOffset + 0) And 127)
        Dim streamFlags As EntryFlags = CType(data(streamOffset + 1), EntryFlags)
        Dim nameLength As Integer = data(streamOffset + 3)
        Dim validLength As Long = BitConverter.ToInt64(data, streamOffset + 8)
        Dim firstCluster As Long = BitConverter.ToInt32(data, streamOffset + 20)
        Dim dataLength As Long = BitConverter.ToInt64(data, streamOffset + 24)

        If nameLength = 0 Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108072972), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If

        ' The set needs the file and stream entries plus one name slot per 15 characters. For
        ' example, a name needing two name slots gives 4 × 32 = 128 bytes, and length must match
        ' that exactly.
        Dim entryCount As Integer = CInt(2L + SizeFormatter.AlignUp(nameLength, 15L) \ 15L)
        If entryCount * 32 <> length Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108073021), entryCount * 32, length, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If

        If validLength < 0L OrElse dataLength < 0L OrElse validLength > dataLength Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108073025), validLength, dataLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If

        Dim name As String = ReadFileName(data)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108073351), attributes, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108073389), dataLength, validLength, firstCluster, primaryFlags, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108073446), name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' The boolean after firstCluster is True when the stream's NoFatChain flag is clear.
        Dim entry As New FatVolumeBase.FatFileEntry(Me, firstCluster, (streamFlags And EntryFlags.NoFatChain) = 0, name, isDeleted, dataLength, validLength, False, created.Ticks, modified.Ticks)
        AddEntry(position, attributes, entry)
    End Sub

    ''' <summary>
    ''' Byte 35 is the stream entry's name length. Characters are taken 15 per slot from offset 64.
    ''' For example, a length of 20 reads 15 characters, then 5 from the next slot. A slot with the
    ''' wrong type ends the loop and returns the partial name.
    ''' </summary>
    Private Shared Function ReadFileName(data As Byte()) As String
        Dim name As String = String.Empty
        Dim offset As Integer = 64
        Dim remaining As Integer = data(35)

        Do While remaining > 0
            If CByte(data(offset + 0) And 127) <> 65 Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108073226), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return name
            End If
            Dim count As Integer = Math.Min(remaining, 15)
            name &= System.Text.Encoding.Unicode.GetString(data, offset + 2, count * 2)
            remaining -= count
            offset += 32
        Loop

        Return name
    End Function

    ''' <summary>
    ''' Handles sets whose file and stream entries are together but whose name slots were split off;
    ''' candidate tails must begin with a Name slot.
    ''' </summary>
    Private Sub RepairNameChain(start As Long)
        Dim info As ChainInfo = Nothing
        If chainInfos.TryGetValue(start, info) Then
            Dim nextState As EntryState = EntryState.File
            If entryStates.TryGetValue(start + 32L, nextState) AndAlso nextState = EntryState.Stream Then
                RebuildChain(start, EntryState.Name, info.SecondaryCount)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles file entries whose stream entry itself lies past the boundary; candidate tails begin
    ''' with a Stream slot.
    ''' </summary>
    Private Sub RepairStreamChain(start As Long)
        Dim info As ChainInfo = Nothing
        If chainInfos.TryGetValue(start, info) Then
            RebuildChain(start, EntryState.Stream, info.SecondaryCount)
        End If
    End Sub

    ''' <summary>
    ''' Finds the first position at or after start that lies on a cluster boundary of the heap
    ''' (congruent to BaseOffset modulo the cluster size). Bytes before that boundary are the head,
    ''' read from disk; the remaining set bytes must come from the start of some other cluster.
    ''' </summary>
    Private Sub RebuildChain(start As Long, state As EntryState, secondaryCount As Integer)
        chainBytes = (secondaryCount + 1) * 32

        Dim heapOffset As Long = _volume.BaseOffset
        Dim clusterSize As Long = _volume.GetClusterSize()
        Dim value As Long = start
        Dim reference As Long = heapOffset

        ' Both values are shifted up by whole clusters to be non-negative, so Mod compares true
        ' residues.
        If reference < 0L Then
            reference += ((0L - reference) \ clusterSize + 1L) * clusterSize
        End If
        If value < 0L Then
            value += ((0L - value) \ clusterSize + 1L) * clusterSize
        End If

        Dim aligned As Long
        If value Mod clusterSize = reference Mod clusterSize Then
            aligned = start
        Else
            ' Example: cluster 4096, BaseOffset 1024, start 5056. The distance is (5056+4096−1024)
            ' mod 4096 = 4032, so the candidate is 5120, which is 1024 mod 4096.
            Dim distance As Long = (start + clusterSize - heapOffset) Mod clusterSize
            Dim candidate As Long = start + clusterSize - distance
            Trace.Assert(candidate Mod clusterSize = heapOffset Mod clusterSize)
            Trace.Assert(candidate >= start)
            aligned = candidate
        End If

        Dim chainEnd As Long = aligned
        ' In that example, with a secondary count of 3, the set is 128 bytes. The head is 64 bytes
        ' (file and stream), so the remainder is 64 bytes, or two name slots.
        copyLength = chainEnd - start
        remainderBytes = chainBytes - copyLength
        Dim remainderEntries As Integer = CInt(remainderBytes \ 32L)

        ' A negative remainder means the set fits before the boundary, and zero means nothing is
        ' missing; in both cases no rebuild is tried.
        If remainderBytes >= 0L AndAlso remainderBytes <> 0L Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108073264), remainderBytes, remainderBytes \ 32L, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            candidateChains.Clear()
            For Each pair As KeyValuePair(Of Long, EntryState) In entryStates
                If pair.Value = state AndAlso pair.Key Mod _volume.GetClusterSize() = _volume.BaseOffset Mod _volume.GetClusterSize() Then
                    Dim matches As Boolean = True
                    ' The first tail slot must match state, and each following tail slot must be a
                    ' Name.
                    For i As Integer = 1 To remainderEntries - 1
                        Dim key As Long = pair.Key + i * 32
                        matches = matches AndAlso entryStates.ContainsKey(key) AndAlso entryStates(key) = EntryState.Name
                    Next
                    If matches Then
                        candidateChains.Add(pair.Key)
                    End If
                End If
            Next

            candidateChains.Sort()
            TraceLog.WriteToFile(StringResolver.Lookup(-2108073283), candidateChains.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Array.Clear(chainBuffer, 0, chainBuffer.Length)
            chainCount = 0
            lastChainStart = 0L
            ' The head bytes are read once into scanBuffer, and each worker copies them into its
            ' own rented buffer in the init function.
            _scope.TryReadCached(start, scanBuffer, copyLength, 0, 0)

            Parallel.For(Of Byte())(0, candidateChains.Count,
                Function()
                    Dim buffer As Byte() = BufferPool.RentBuffer(608)
                    Array.Copy(scanBuffer, buffer, copyLength)
                    Return buffer
                End Function,
                Function(index As Integer, loopState As ParallelLoopState, buffer As Byte()) As Byte()
                    Dim candidate As Long = candidateChains(index)
                    ' Only the tail region is overwritten for each candidate, so the head copied
                    ' at init stays valid across iterations on the same worker.
                    Array.Copy(clusterData(candidate), 0L, buffer, copyLength, remainderBytes)
                    Dim valid As Boolean = VerifyChecksum(buffer, CInt(chainBytes))
                    If valid Then
                        ' Valid sets that are byte-for-byte identical to the last accepted one are
                        ' not counted again. Each distinct valid set raises chainCount, so
                        ' ambiguity shows as a count above 1.
                        SyncLock [syncLock]
                            Dim same As Boolean = True
                            For i As Integer = 0 To CInt(chainBytes - 1L)
                                same = same AndAlso chainBuffer(i) = buffer(i)
                            Next
                            If same Then
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108071975), lastChainStart, candidate, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                Return buffer
                            End If
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108072047), index, candidateChains.Count, candidate, valid, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Array.Copy(buffer, chainBuffer, chainBytes)
                            chainCount += 1
                            lastChainStart = candidate
                        End SyncLock
                    End If
                    Return buffer
                End Function,
                Sub(buffer As Byte())
                    BufferPool.ReturnBuffer(buffer)
                End Sub)

            TraceLog.WriteToFile(StringResolver.Lookup(-2108072636), chainCount, lastChainStart, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' The set is used only when exactly one distinct tail passes the checksum. Zero or
            ' several matches leave the chain for a later pass or unresolved.
            If chainCount = 1 Then
                ProcessEntrySet(start, chainBuffer, CInt(chainBytes), 0L)
                completedChains.Add(start)
                ' Both the head slots and the borrowed tail slots are queued for removal, so no
                ' tail is reused by another chain.
                For headPosition As Long = start To chainEnd - 1 Step 32
                    pendingRemovals.Add(headPosition)
                Next
                For tailPosition As Long = lastChainStart To lastChainStart + remainderBytes - 1 Step 32
                    pendingRemovals.Add(tailPosition)
                Next
                hasPendingWork = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Computes the exFAT set checksum: rotate the 16-bit sum right by one bit, then add each byte,
    ''' skipping bytes 2 and 3, where the checksum itself is stored.
    ''' </summary>
    Private Function VerifyChecksum(data As Byte(), length As Integer) As Boolean
        Dim expected As UShort = BitConverter.ToUInt16(data, 2)
        Dim checksum As UShort = 0

        For i As UShort = 0 To CUShort(length - 1)
            Dim value As Byte = data(i)
            ' Bit 7 is forced on in every slot's type byte, so deleted sets are checked as if they
            ' were still in use.
            If i Mod 32 = 0 Then
                value = CByte(value Or 128)
            End If
            If i <> 2 AndAlso i <> 3 Then
                Dim high As UShort = 0
                If (checksum And 1) <> 0 Then
                    high = 32768
                End If
                Dim shifted As UShort = checksum >> 1
                Dim current As UShort = value
                checksum = CUShort((CULng(high) + shifted + current) And 65535UL)
            End If
        Next

        If checksum <> expected Then Return False

        Dim nameLength As Integer = data(35)
        ' Counts unused character slots in the last name entry. For example, a name length of 20
        ' gives 15 − 5 = 10, and a length of 30 gives 0.
        Dim padding As Integer = 15 - nameLength Mod 15
        If padding = 15 Then
            padding = 0
        End If

        Dim position As Integer = 66
        Do While nameLength > 0
            If BitConverter.ToUInt16(data, position) = 0 Then Return False
            position += 2
            If position > length Then Return False
            ' When the position reaches a slot boundary, it skips that slot's type and flags bytes
            ' so it lands on the next character.
            If position Mod 32 = 0 Then
                position += 2
            End If
            nameLength -= 1
        Loop

        ' The trailing padding characters, counted back from the end of the set, must all be zero.
        For i As Integer = 1 To padding
            If BitConverter.ToUInt16(data, length - 2 * i) <> 0 Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Reads 608 bytes at every cluster-aligned Name or Stream slot, enough for the longest
    ''' possible tail.
    ''' </summary>
    Private Sub LoadClusterData()
        For Each pair As KeyValuePair(Of Long, EntryState) In entryStates
            If pair.Key Mod _volume.GetClusterSize() = _volume.BaseOffset Mod _volume.GetClusterSize() Then
                If pair.Value = EntryState.Name OrElse pair.Value = EntryState.Stream Then
                    Dim data(607) As Byte
                    clusterData.Add(pair.Key, data)
                    _scope.QueueRead(pair.Key, CLng(data.Length), data, 0L)
                End If
            End If
        Next
        _scope.FlushPendingWrites()
    End Sub

    ''' <summary>
    ''' Runs the full recovery. It prepares geometry, drops anything before the heap start, emits
    ''' intact sets, then repeats the boundary repairs until a pass resolves nothing.
    ''' </summary>
    Friend Overrides Sub ReportStatus(status As TimeConversion.ScanStatus)
        TraceLog.LogMessage(StringResolver.Lookup(-2108072659), entryStates.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        SetIdle(True)

        If _volume.GetRootCluster() > 0L AndAlso _volume.GetTableOffset() > 0L Then
            ' The root directory's byte position is the heap base plus rootCluster whole clusters.
            _zeroCluster = _volume.BaseOffset + _volume.GetClusterSize() * _volume.GetRootCluster()
            LoadCachedNodes()
        End If

        TraceLog.LogMessage(StringResolver.Lookup(-2108072693), _volume, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Every later step divides or takes Mod by the cluster size, so a zero size stops here.
        If _volume.GetClusterSize() = 0L Then
            TraceLog.LogMessage(StringResolver.Lookup(-2108072459), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If

        ' Chains and slots before BaseOffset are discarded. Keys are collected first and removed
        ' after each loop, because the maps are being enumerated.
        For Each key As Long In chainInfos.Keys
            If key < _volume.BaseOffset Then
                completedChains.Add(key)
            End If
        Next
        ApplyRemovals()

        For Each key As Long In entryStates.Keys
            If key < _volume.BaseOffset Then
                pendingRemovals.Add(key)
            End If
        Next
        ApplyRemovals()

        TraceLog.WriteToFile(StringResolver.Lookup(-2108072544), chainInfos.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' This pass removes every set it can verify in place, so the repairs below see only the
        ' leftovers.
        EnumerateChains(AddressOf ProcessEntrySet, True)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108072561), chainInfos.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim clock As New UptimeClock()
        LoadClusterData()

        ' Name repairs repeat while any chain was resolved. A resolved chain frees its tail slots,
        ' which can leave only one candidate for another chain.
        Do
            hasPendingWork = False
            For Each pair As KeyValuePair(Of Long, ChainInfo) In chainInfos
                RepairNameChain(pair.Key)
            Next
            ApplyRemovals()
        Loop While hasPendingWork

        TraceLog.WriteToFile(StringResolver.Lookup(-2108072884), chainInfos.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Do
            hasPendingWork = False
            For Each pair As KeyValuePair(Of Long, ChainInfo) In chainInfos
                RepairStreamChain(pair.Key)
            Next
            ApplyRemovals()
        Loop While hasPendingWork

        TraceLog.WriteToFile(StringResolver.Lookup(-2108072900), chainInfos.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108072724), clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' The cluster buffers are released once both repair loops have finished.
        clusterData = Nothing
        RelinkEntries()
        ResetClusterCache(TimeConversion.FileSystemType.exFAT)
        LogStatus(status)
    End Sub

    ''' <summary>
    ''' For each recorded chain whose next slot is a Stream, reads the whole set from disk and
    ''' checks its checksum. If it passes, the callback receives the start, the buffer and the set
    ''' length. With removeProcessed, the set's slots and start are queued and removed at the end.
    ''' </summary>
    Private Sub EnumerateChains(callback As FatVolumeBase.ReadSectorCallback, removeProcessed As Boolean)
        pendingRemovals.Clear()
        completedChains.Clear()

        For Each pair As KeyValuePair(Of Long, ChainInfo) In chainInfos
            Dim start As Long = pair.Key
            TraceLog.WriteToFile(StringResolver.Lookup(-2108072749), start, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Dim info As ChainInfo = Nothing
            If Not chainInfos.TryGetValue(start, info) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108072819), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                Dim state As EntryState = EntryState.File
                If Not entryStates.TryGetValue(start + 32L, state) Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108072087), start + 32L, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ElseIf state <> EntryState.Stream Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108072098), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    Dim complete As Boolean = True
                    ' Only a recorded slot with a non-Name state blocks a set; positions that were
                    ' never recorded do not.
                    For i As Integer = 2 To info.SecondaryCount
                        If entryStates.TryGetValue(start + i * 32, state) AndAlso state <> EntryState.Name Then
                            complete = False
                            Exit For
                        End If
                    Next

                    If complete Then
                        Dim size As Integer = (info.SecondaryCount + 1) * 32
                        ' The rented buffer may be longer than size, so size is what gets passed
                        ' to the checks and the callback. It is returned in Finally even if the
                        ' callback throws.
                        Dim data As Byte() = BufferPool.RentBuffer(size)
                        Try
                            _scope.TryReadCached(start, data, size, 0, 0)
                            If VerifyChecksum(data, size) Then
                                callback.Invoke(start, data, size, 0L)
                                If removeProcessed Then
                                    TraceLog.WriteToFile(StringResolver.Lookup(-2108072186), info.SecondaryCount, start, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    For i As Integer = 0 To info.SecondaryCount
                                        pendingRemovals.Add(start + i * 32)
                                    Next
                                    completedChains.Add(start)
                                End If
                            Else
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108071951), start, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            End If
                        Finally
                            BufferPool.ReturnBuffer(data)
                        End Try
                    End If
                End If
            End If
        Next

        If removeProcessed Then
            ApplyRemovals()
        End If
    End Sub

    ''' <summary>
    ''' Applies the queued deletions and then clears both queues; removing a key that is already
    ''' gone does nothing.
    ''' </summary>
    Private Sub ApplyRemovals()
        For i As Integer = 0 To pendingRemovals.Count - 1
            entryStates.Remove(pendingRemovals(i))
        Next
        For i As Integer = 0 To completedChains.Count - 1
            chainInfos.Remove(completedChains(i))
        Next
        pendingRemovals.Clear()
        completedChains.Clear()
    End Sub

    ''' <summary>
    ''' Holds the set checksum and secondary count taken from a file entry during ReadEntry.
    ''' </summary>
    Private NotInheritable Class ChainInfo
        Public SetChecksum As UShort
        Public SecondaryCount As Integer

        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108073766), SecondaryCount, SetChecksum)
        End Function
    End Class

    Private Enum EntryState
        File = 0
        Stream = 1
        Name = 2
    End Enum

    ''' <summary>
    ''' Bits of the stream entry's flags byte; ProcessEntrySet reads NoFatChain.
    ''' </summary>
    <Flags>
    Private Enum EntryFlags As Byte
        AllocationPossible = 1
        NoFatChain = 2
    End Enum

    ''' <summary>
    ''' Entry type codes with bit 7 removed, as produced by the And 127 mask in ReadEntry.
    ''' </summary>
    Private Enum EntryType As Byte
        AllocationBitmap = 1
        UpcaseTable = 2
        VolumeLabel = 3
        File = 5
        VolumeGuid = 32
        StreamExtension = 64
        FileName = 65
        VendorExtension = 96
        VendorAllocation = 97
        Filler = 127
    End Enum

End Class
