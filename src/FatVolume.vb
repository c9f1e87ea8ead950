' Recovers FAT directory entries from raw sectors. ReadEntry checks each 512-byte sector and
' records every 32-byte slot that parses as a short entry or as a long-name fragment, in sorted
' dictionaries keyed by absolute byte address. SetIdle and then ReportStatus turn these records
' into files. ReportStatus drops clusters in which a recorded slot follows an unrecorded one,
' rebuilds the first byte of deleted short names, follows table chains from sector-start entries,
' and joins fragments to their short entries by checksum and ordinal. Each matched group is read
' back at its addresses and passed to AddDirectoryEntry, and its addresses are then removed, so
' later passes see only what is left.
Partial Friend NotInheritable Class FatVolume
    Inherits FatVolumeBase

    ''' <summary>
    ''' Short entries keyed by the absolute byte address of their 32-byte slot; each keeps the
    ''' checksum of its 11 name bytes, whether the slot begins with 0xE5, and a copy of those bytes.
    ''' </summary>
    Private _entries As New SortedDictionary(Of Long, DirectoryEntryInfo)
    ''' <summary>
    ''' Long-name fragments keyed by slot address; the matching passes look for an entry's fragments
    ''' at its address minus 32, minus 64 and so on.
    ''' </summary>
    Private _clusterSlots As New SortedDictionary(Of Long, ClusterSlot)
    ''' <summary>
    ''' Addresses of short entries recognised as chain starts at the first slot of a 512-byte
    ''' sector, mapped to their first cluster; FollowPendingChains walks the table from the cluster
    ''' holding each address.
    ''' </summary>
    Private _pendingStarts As New SortedDictionary(Of Long, Long)
    ''' <summary>
    ''' Every accepted slot, short or long, by address; the value stored is 0 and only the keys are
    ''' read here. Each key added comes with one increment of _entryCount, which RemoveRange undoes.
    ''' </summary>
    Private _startClusters As New SortedDictionary(Of Long, Long)
    Private _fatType As TimeConversion.FileSystemType = TimeConversion.FileSystemType.FAT
    ''' <summary>
    ''' Cluster start addresses holding accepted slots, mapped to whether ClassifyCandidateClusters
    ''' found a recorded slot after an unrecorded one in that cluster.
    ''' </summary>
    Private _candidates As New SortedDictionary(Of Long, Boolean)
    ''' <summary>
    ''' Code page used to decode short names, chosen in the constructor.
    ''' </summary>
    Private _encoding As Text.Encoding
    ''' <summary>
    ''' Grown on demand by GetLongName and reused, so it may be longer than the name being built.
    ''' </summary>
    Private _nameBuffer As Byte() = New Byte() {}
    ''' <summary>
    ''' Scan buffer ReadEntry is checking; both parsers index it with offsets relative to the buffer
    ''' start, not absolute addresses.
    ''' </summary>
    Private _sectorData As Byte() = Nothing
    ''' <summary>
    ''' The 13 UTF-16 units of one fragment (5 + 6 + 2), filled by TryParseLongNameEntry.
    ''' </summary>
    Private _nameUnits(12) As UShort
    ''' <summary>
    ''' Byte copy of _nameUnits (26 bytes), used only to decode the fragment text for the trace log.
    ''' </summary>
    Private _nameBytes(25) As Byte
    ''' <summary>
    ''' Indexed by raw byte: True for a byte that a short name may hold.
    ''' </summary>
    Private Shared _validNameChars(255) As Boolean

    ''' <summary>
    ''' Marks which byte values may appear in the 11 name bytes of a short entry; TryParseShortEntry
    ''' rejects a slot if any one of them, first byte and extension included, is unmarked.
    ''' </summary>
    Shared Sub New()
        InvokeHostScript(StringResolver.Lookup(-2108079131))
        InvokeHostScript(StringResolver.Lookup(-2108089731))
        ' Space is allowed because names and extensions are padded with spaces, e.g. "README
        ' TXT".
        _validNameChars(32) = True
        InvokeHostScript(StringResolver.Lookup(-2108079162))
        ' The two ranges cover 128–255 except 229 (0xE5), which is set on its own after the list
        ' below.
        For i = 128 To 228
            _validNameChars(i) = True
        Next
        For i = 230 To 255
            _validNameChars(i) = True
        Next
        ' The hidden-code host's stand-in runs none of the calls above, so the bytes a short name
        ' may hold are marked here too: digits, capitals, these marks, the dot of the "." and ".."
        ' entries that TryParseShortEntry expects, and 0xE5, the lead byte of a deleted entry.
        For Each c As Char In "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ!#$%&'()-@^_`{}~."
            _validNameChars(AscW(c)) = True
        Next
        _validNameChars(&HE5) = True
    End Sub

    ''' <summary>
    ''' Chooses the encoding for short names, sets up the volume parameters and registers the root
    ''' folder. The code page comes from a settings entry read under the cache lock; if the section
    ''' or key is missing, or the value is not an integer, the current culture's OEM code page is
    ''' used.
    ''' </summary>
    Public Sub New(host As HostContext, device As StorageDevice2, depth As Integer, oemFields As TextureInfo)
        MyBase.New(host, device, depth)
        Dim sectionName As String = StringResolver.Lookup(-2108079322)
        Dim keyName As String = StringResolver.Lookup(-2108079320)
        Dim defaultCodePage As Integer = Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage
        Dim defaultValue As String = defaultCodePage.ToString()
        Dim settingValue As String
        ' The lock covers only the lookup; parsing and GetEncoding run after it is released.
        SyncLock SettingsCache.SyncRoot
            Dim section As Dictionary(Of String, String) = Nothing
            Dim value As String = Nothing
            If Not SettingsCache.Sections.TryGetValue(sectionName, section) Then
                settingValue = defaultValue
            ElseIf Not section.TryGetValue(keyName, value) Then
                settingValue = defaultValue
            Else
                settingValue = value
            End If
        End SyncLock
        Dim parsedCodePage As Integer
        Dim codePage As Integer
        If Integer.TryParse(settingValue, parsedCodePage) Then
            codePage = parsedCodePage
        Else
            codePage = defaultCodePage
        End If
        ' A number that parses but names no available code page makes GetEncoding throw, so
        ' construction fails.
        _encoding = Text.Encoding.GetEncoding(codePage)

        ' Without OEM fields the volume starts at 512 bytes per sector and bit depth 0; any depth
        ' other than 16 gives GetClusterLimit its larger limit.
        If oemFields Is Nothing Then
            Dim info As New TextureInfo()
            info.SetBytesPerSector(512)
            info.SetBitDepth(0)
            _volume = info
        Else
            _volume = New TextureInfo(oemFields)
        End If
        TraceLog.WriteToFile(StringResolver.Lookup(-2108079297), _volume, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The root lives in ChunkCache under key 0; CreateRoot returns this same node, and
        ' RemoveEmptyFolders prunes from it.
        Dim root As New Views.FolderNode(Me)
        root.SetName(StringResolver.Lookup(-2108085272))
        ChunkCache(CType(0UL, CacheKey)) = root
    End Sub
    ''' <summary>
    ''' Highest cluster number accepted: 65520 for bit depth 16, otherwise 268435440.
    ''' TryParseShortEntry rejects a first cluster above it, and FollowClusterChain stops at a table
    ''' value above it.
    ''' </summary>
    Protected Overrides Function GetClusterLimit() As Long
        If _volume IsNot Nothing AndAlso _volume.GetBitDepth() = 16 Then
            Return 65520
        End If
        Return 268435440
    End Function
    ''' <summary>
    ''' Returns the node the constructor stored and creates no new one.
    ''' </summary>
    Protected Overrides Function CreateRoot() As Views.FolderNode
        Return ChunkCache(CType(0UL, CacheKey))
    End Function
    Friend Overrides Function GetName() As String
        Return StringResolver.Lookup(-2108079322)
    End Function
    Friend Overrides Function GetStatusCode() As TimeConversion.FileSystemType
        Return _fatType
    End Function

    ''' <summary>
    ''' Returns the smallest number not below value that is congruent to origin modulo size.
    ''' Example: origin 100, size 512, value 1000: remainders 488 and 100 differ, remainder = 1412
    ''' mod 512 = 388, result 1000 + 512 − 388 = 1124 = 100 + 2·512. Callers test x + 32 =
    ''' AlignUp(x, start, clusterSize) to find the last 32-byte slot of a cluster.
    ''' </summary>
    Private Shared Function AlignUp(value As Long, origin As Long, size As Long) As Long
        Dim normalizedValue As Long = value
        Dim normalizedOrigin As Long = origin
        ' Negative inputs are shifted up by whole multiples of size only for the congruence test,
        ' since VB Mod keeps the sign of the dividend; the result is computed from the unshifted
        ' inputs.
        If normalizedOrigin < 0 Then
            normalizedOrigin += ((0 - normalizedOrigin) \ size + 1) * size
        End If
        If normalizedValue < 0 Then
            normalizedValue += ((0 - normalizedValue) \ size + 1) * size
        End If
        If normalizedValue Mod size = normalizedOrigin Mod size Then
            Return value
        End If
        Dim remainder As Long = (value + size - origin) Mod size
        Dim aligned As Long = value + size - remainder
        Trace.Assert(aligned Mod size = origin Mod size)
        Trace.Assert(aligned >= value)
        Return aligned
    End Function
    ''' <summary>
    ''' Returns the largest number not above value that is congruent to origin modulo size, but
    ''' never less than origin. Example: origin 100, size 512: value 1000 gives remainder 388 and
    ''' result 612; value 50 gives −412, which is raised to 100.
    ''' </summary>
    Friend Shared Function AlignDown(value As Long, origin As Long, size As Long) As Long
        If value Mod size = origin Mod size Then
            Return value
        End If
        Dim remainder As Long = (value + size - origin) Mod size
        Dim aligned As Long = value - remainder
        If aligned < origin Then
            aligned = origin
        End If
        Return aligned
    End Function

    ''' <summary>
    ''' Joins long names that wrap across clusters. For each short entry still left, it walks back
    ''' over fragments with the entry's checksum and ordinals 1, 2, …; if that walk stops exactly at
    ''' a cluster start, it looks for a fragment in the last slot of some cluster that continues the
    ''' ordinals and, walking back, ends in a fragment flagged IsLastFragment.
    ''' </summary>
    Private Sub JoinSplitLongNames()
        ' Addresses are collected and removed after the loops, because removing from a
        ' SortedDictionary while enumerating it throws.
        Dim foundEntries As New List(Of Long)
        For Each x In _entries
            Dim deRecordAddress = x.Key
            Dim nameChecksum As Long = x.Value.Checksum
            Dim offsetInBlocks As Long = 0
            Dim offsetInClusters As Long = 1
            Dim branchStart As Long = 0
            Dim confirmed As Boolean = False
            ' Caps a name at 20 fragments, the same bound TryParseLongNameEntry puts on ordinals.
            While offsetInBlocks < 20
                Dim previousEntry As ClusterSlot = Nothing
                branchStart = deRecordAddress - (offsetInClusters * 32)
                If Not _clusterSlots.TryGetValue(branchStart, previousEntry) OrElse
                    previousEntry.NameChecksum <> nameChecksum OrElse
                    previousEntry.Ordinal2 <> offsetInClusters Then
                    ' True only when the failing slot is the last slot of the previous cluster,
                    ' i.e. the entry and its found fragments begin on a cluster boundary. Example:
                    ' 4096-byte clusters from 0, entry at 8224 and ordinal 1 at 8192: the walk
                    ' fails at 8160, and 8160 + 32 = 8192 = AlignUp(8160).
                    confirmed = (branchStart + 32 = AlignUp(branchStart, GetPartitionStart(), GetClusterSize()))
                    Exit While
                End If
                offsetInBlocks += 1
                offsetInClusters += 1
            End While
            If confirmed Then
                ' branchStart now points at the lowest found slot, the first slot of the cluster
                ' (8192 in the example).
                branchStart += 32
                Dim length As Long = 0
                Dim start As Long = 0
                For Each y In _clusterSlots
                    ' Only a fragment in the last slot of a cluster can continue the name, since
                    ' the missing part must end where the cluster before this one ends.
                    If y.Key + 32 = AlignUp(y.Key, GetPartitionStart(), GetClusterSize()) Then
                        Dim nextEntry = y.Value
                        start = y.Key
                        length = 1
                        ' The continuation must carry the ordinal after those already found, e.g.
                        ' 2 when one fragment was found.
                        Dim offset = offsetInClusters
                        Dim complete As Boolean = False
                        Do
                            If offsetInBlocks + length > 20 OrElse
                                nextEntry.NameChecksum <> nameChecksum OrElse
                                nextEntry.Ordinal2 <> offset Then
                                Exit Do
                            End If
                            If nextEntry.IsLastFragment Then
                                complete = True
                                Exit Do
                            End If
                            ' Moves to the slot below; the loop also ends when no fragment is
                            ' recorded there.
                            start -= 32
                            length += 1
                            offset += 1
                        Loop While _clusterSlots.TryGetValue(start, nextEntry)
                        If complete Then
                            ' Room for the continuation, the found fragments and the short entry.
                            ' In the example a lone last fragment at 4064 gives 32·(1 + 1 + 1) =
                            ' 96 bytes: 32 read from 4064, then 64 from 8192, and entry index 2
                            ' points at the short entry.
                            Dim recordSz As Long = 32 * (offsetInBlocks + length + 1)
                            Dim newBranch = BufferPool.RentBuffer(CInt(recordSz))
                            _scope.TryReadCached(start, newBranch, length * 32, 0, 0)
                            _scope.TryReadCached(branchStart, newBranch, (offsetInBlocks + 1) * 32, CInt(length * 32), 0)
                            AddDirectoryEntry(start, newBranch, CInt(recordSz), offsetInBlocks + length)
                            BufferPool.ReturnBuffer(newBranch)
                            For i = 0 To length - 1
                                foundEntries.Add(start + 32 * i)
                            Next
                            For i As Integer = 0 To CInt(offsetInBlocks)
                                foundEntries.Add(branchStart + 32L * i)
                            Next
                            ' Only the first complete continuation, in address order, is used for
                            ' this entry.
                            Exit For
                        End If
                    End If
                Next
            End If
        Next
        RemoveProcessed(foundEntries)
    End Sub
    ''' <summary>
    ''' Follows the table chain of each pending start that lies exactly on a cluster boundary;
    ''' unaligned starts are only logged. Consumed slots are removed afterwards.
    ''' </summary>
    Private Sub FollowPendingChains()
        Dim foundEntries As New List(Of Long)
        For Each x In _pendingStarts
            Dim start = x.Key
            TraceLog.WriteToFile(StringResolver.Lookup(-2108079138), start, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim aligned As Long = AlignUp(start, GetPartitionStart(), GetClusterSize())
            If aligned <> start Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108079217), start, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                FollowClusterChain(start, foundEntries)
            End If
        Next
        RemoveProcessed(foundEntries)
    End Sub
    ''' <summary>
    ''' Walks the allocation table from the cluster holding foundEntry. It then scans the chain's
    ''' clusters in reverse, slot by slot from the highest address, grouping each short entry with
    ''' the fragments just below it, and emits each group through EmitBranch.
    ''' </summary>
    Private Sub FollowClusterChain(foundEntry As Long, foundEntries As List(Of Long))
        ' Chain length cap of 2 MiB worth of clusters, at least one; e.g. 4096-byte clusters allow
        ' 512.
        Dim batchSize = Math.Max(2 * 1024 * 1024 \ GetClusterSize(), 1L)
        Dim sectorBuf(CInt(_volume.GetElementSize() - 1)) As Byte
        Dim processedEntries As New List(Of Long)
        ' Turns the byte address into a cluster index counted from the partition start; that index
        ' is also the first table slot read.
        Dim nextEntry As Long = (foundEntry - GetPartitionStart()) \ GetClusterSize()
        Dim entryBase As Long

        Do
            ' A cluster seen before means the chain loops, so the walk stops.
            If processedEntries.Contains(nextEntry) Then
                Exit Do
            End If
            processedEntries.Add(nextEntry)
            ' Table entries are 2 or 4 bytes wide; e.g. cluster 10 with 4-byte entries is read at
            ' the table offset plus 40.
            entryBase = nextEntry * _volume.GetElementSize() + _volume.GetTableOffset()
            _scope.TryReadCached(entryBase, sectorBuf, sectorBuf.Length, 0, 0)
            If _volume.GetElementSize() = 2 Then
                nextEntry = BitConverter.ToUInt16(sectorBuf, 0)
            Else
                nextEntry = BitConverter.ToUInt32(sectorBuf, 0)
            End If
        Loop While nextEntry <= GetClusterLimit() AndAlso nextEntry >= 2 AndAlso processedEntries.Count < batchSize
        Dim branchEntries As New List(Of Long)
        ' Ordinal the next fragment must carry; EmitBranch resets it to 1.
        Dim recordOffsetInBlocks As Integer = 1
        ' Checksum of the short entry that opened the current group; a fragment joins only if it
        ' carries it.
        Dim lastHash As Integer = 0
        ' Reverse order makes the first slot of a later cluster adjoin the last slot of the
        ' cluster before it, so one group can span two clusters.
        For i = processedEntries.Count - 1 To 0 Step -1
            Dim branchStart As Long = GetPartitionStart() + GetClusterSize() * processedEntries(i)
            Dim branchEnd = branchStart + GetClusterSize() - 32
            For entry = branchEnd To branchStart Step -32
                ' An unrecorded slot closes the current group.
                If Not _entries.ContainsKey(entry) AndAlso Not _clusterSlots.ContainsKey(entry) Then
                    EmitBranch(branchEntries, foundEntries, recordOffsetInBlocks)
                ElseIf _entries.ContainsKey(entry) Then
                    ' A short entry closes any open group and starts a new one; fragments are
                    ' inserted in front, so the short entry stays last.
                    EmitBranch(branchEntries, foundEntries, recordOffsetInBlocks)
                    lastHash = _entries(entry).Checksum
                    branchEntries.Insert(0, entry)
                Else
                    Dim prevEntry As ClusterSlot = Nothing
                    If _clusterSlots.TryGetValue(entry, prevEntry) AndAlso prevEntry.NameChecksum = lastHash AndAlso prevEntry.Ordinal2 = recordOffsetInBlocks Then
                        branchEntries.Insert(0, entry)
                        ' A fragment flagged IsLastFragment completes the name, so execution falls
                        ' through to emit the group with it included.
                        If Not prevEntry.IsLastFragment Then
                            recordOffsetInBlocks += 1
                            Continue For
                        End If
                    End If
                    ' Reached both for a completed name and for a fragment with the wrong checksum
                    ' or ordinal; the latter is not added to the group.
                    EmitBranch(branchEntries, foundEntries, recordOffsetInBlocks)
                End If
            Next
        Next
        ' Emits the group still open when the chain ends.
        EmitBranch(branchEntries, foundEntries, recordOffsetInBlocks)
    End Sub
    ''' <summary>
    ''' Copies the group's slots into one buffer in address order and passes it to
    ''' AddDirectoryEntry, with the last element, the short entry, as entry index. An empty group
    ''' does nothing.
    ''' </summary>
    Private Sub EmitBranch(branchEntries As List(Of Long), foundEntries As List(Of Long), ByRef recordOffsetInBlocks As Integer)
        If branchEntries.Count = 0 Then
            Return
        End If
        Dim recordBuf = BufferPool.RentBuffer(branchEntries.Count * 32)
        Try
            For i = 0 To branchEntries.Count - 1
                ' Each slot is queued separately because a group spanning two clusters need not be
                ' contiguous on disk.
                _scope.QueueRead(branchEntries(i), 32, recordBuf, CLng(i * 32))
            Next
            ' The buffer is decoded only after this flush, which follows every queued read.
            _scope.FlushPendingWrites()
            AddDirectoryEntry(branchEntries(branchEntries.Count - 1), recordBuf, branchEntries.Count * 32, branchEntries.Count - 1)
        Finally
            BufferPool.ReturnBuffer(recordBuf)
            foundEntries.AddRange(branchEntries)
            branchEntries.Clear()
            recordOffsetInBlocks = 1
        End Try
    End Sub
    ''' <summary>
    ''' Finds the cluster of each accepted slot and removes every slot of any cluster in which a
    ''' recorded slot follows an unrecorded one. Clusters whose recorded slots form only a leading
    ''' run are kept.
    ''' </summary>
    Private Sub ClassifyCandidateClusters()
        Dim previousEntry As Long = -1
        For Each x In _startClusters
            Dim currentEntry As Long = x.Key
            ' Aligns to the cluster start measured from BaseOffset.
            Dim branchStart As Long = AlignDown(currentEntry, _volume.BaseOffset, _volume.GetClusterSize())
            ' Clusters numbered below 2 are skipped. previousEntry stops consecutive slots from
            ' re-adding the same cluster, and ContainsKey catches any other repeat, since
            ' _candidates is not cleared here.
            If (branchStart - GetPartitionStart()) \ GetClusterSize() >= 2 AndAlso branchStart <> previousEntry AndAlso Not _candidates.ContainsKey(branchStart) Then
                previousEntry = branchStart
                _candidates.Add(branchStart, False)
            End If
        Next
        TraceLog.WriteToFile(StringResolver.Lookup(-2108079501), _startClusters.Count, _candidates.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim cutoff As Integer = 0
        For i = 0 To _candidates.Count - 1
            Dim deBranchStart As Long = _candidates.Keys(i)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108079568), deBranchStart, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Dim foundFreeSpace As Boolean = False
            Dim foundGuaranteedDel As Boolean = False

            ' Slots are checked from the cluster start; recorded slots before the first unrecorded
            ' one are passed over.
            For testEntry = deBranchStart To deBranchStart + GetClusterSize() - 1L Step 32L
                If _startClusters.ContainsKey(testEntry) Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108079594), deBranchStart, testEntry, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    If Not foundFreeSpace Then
                        Continue For
                    End If
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108079418), deBranchStart, testEntry, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    ' Example with 4096-byte clusters: slots +0 and +32 recorded, +64 not, +96
                    ' recorded; +64 sets foundFreeSpace and +96 marks the cluster.
                    foundGuaranteedDel = True
                    Exit For
                End If

                TraceLog.WriteToFile(StringResolver.Lookup(-2108079435), deBranchStart, testEntry, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                foundFreeSpace = True
            Next
            If foundGuaranteedDel Then
                cutoff += 1
                _candidates(deBranchStart) = True
                TraceLog.WriteToFile(StringResolver.Lookup(-2108078748), deBranchStart, cutoff, _candidates.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Next

        ' Counts are taken before removal so the final log can report how many slots and clusters
        ' were dropped.
        Dim savedCnt = _startClusters.Count
        Dim missedCnt = _candidates.Count

        Dim guaranteedDel As New List(Of Long)(cutoff)
        For Each kvp In _candidates
            If kvp.Value Then
                guaranteedDel.Add(kvp.Key)
            End If
        Next

        For i = 0 To guaranteedDel.Count - 1
            ' Removes all 32-byte slots of the cluster from every map, adjusting _entryCount.
            RemoveRange(guaranteedDel(i), GetClusterSize())
            _candidates.Remove(guaranteedDel(i))
        Next
        TraceLog.WriteToFile(StringResolver.Lookup(-2108078755), savedCnt - _startClusters.Count, missedCnt - _candidates.Count, _startClusters.Count, _candidates.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Runs the recovery passes in a fixed order. Each pass relies on the earlier ones having
    ''' removed what they consumed. RestoreDeletedNames must precede every matching pass, because it
    ''' sets the checksums and ordinals those passes compare.
    ''' </summary>
    Friend Overrides Sub ReportStatus(volumeBuilder As TimeConversion.ScanStatus)
        TraceLog.LogMessage(StringResolver.Lookup(-2108078597), _entries.Count, _clusterSlots.Count, _pendingStarts.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        SetIdle(True)
        Dim clusterSize As Long = GetClusterSize()
        ' Only a power-of-two size passes: 4096 And 4095 is 0, while 3072 And 3071 is 2048. A
        ' failing size zeroes the sectors per cluster, and the next test asks GetClusterSize
        ' again.
        If (clusterSize And (clusterSize - 1)) <> 0 Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108078708), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            _volume.SetSectorsPerCluster(0)
        End If
        If GetClusterSize() > 0 Then
            ClassifyCandidateClusters()
            ' With a 16-bit table or a known root cluster, and a table offset, the root cluster's
            ' byte address is computed before LoadCachedNodes runs.
            If (_volume.GetBitDepth() = 16 Or _volume.GetRootCluster() > 0) AndAlso _volume.GetTableOffset() > 0 Then
                _zeroCluster = _volume.BaseOffset + _volume.GetClusterSize() * _volume.GetRootCluster()
                LoadCachedNodes()
            End If
            RestoreDeletedNames()
            If _volume.GetTableOffset() > 0 Then
                FollowPendingChains()
            End If
            ' First emit: entries whose fragment run is confirmed, leaving bare entries on a
            ' cluster start for JoinSplitLongNames.
            ProcessEntries(AddressOf AddDirectoryEntry, True, True)
            JoinSplitLongNames()
            ' Second emit takes every short entry still left, with whatever fragments still match.
            ProcessEntries(AddressOf AddDirectoryEntry, False, True)
            RelinkEntries()
            ' Pruning runs last, after all files have been attached.
            RemoveEmptyFolders(CreateRoot())
        Else
            TraceLog.WriteToFile(StringResolver.Lookup(-2108079000), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
        ResetClusterCache(TimeConversion.FileSystemType.FAT)
        LogStatus(volumeBuilder)
    End Sub
    ''' <summary>
    ''' Prunes bottom-up: children are pruned first, so a folder whose only subfolders were empty is
    ''' itself empty by the time its parent's loop checks it.
    ''' </summary>
    Private Sub RemoveEmptyFolders(folder As Views.FolderNode)
        For i = 0 To folder.Subdirs.Count - 1
            RemoveEmptyFolders(folder.Subdirs(i))
        Next
        Dim i2 = 0
        ' The index advances only when nothing was removed, since RemoveAt shifts the next folder
        ' into the same position.
        While i2 < folder.Subdirs.Count
            If folder.Subdirs(i2).Files.Count = 0 AndAlso folder.Subdirs(i2).Subdirs.Count = 0 Then
                folder.Subdirs.RemoveAt(i2)
            Else
                i2 += 1
            End If
        End While
    End Sub
    ''' <summary>
    ''' Builds the 8.3 name with the configured encoding from name bytes 0–7 and extension bytes
    ''' 8–10, each trimmed. A separator is added only when the extension is non-empty.
    ''' </summary>
    Private Function GetShortName(buf() As Byte, offset As Long) As String
        Dim name As String
        Dim ext As String
        name = _encoding.GetString(buf, CInt(offset + 0), 8).Trim
        ' A deleted entry keeps 0xE5 as its first byte, so that character is replaced by a fixed
        ' marker string.
        If buf(offset) = &HE5 Then
            name = StringResolver.Lookup(-2108089060) & name.Remove(0, 1)
        End If
        ext = _encoding.GetString(buf, CInt(offset + 8), 3).Trim
        Dim entryName = name
        If Not String.IsNullOrEmpty(ext) Then
            entryName &= StringResolver.Lookup(-2108081369) & ext
        End If
        Return entryName
    End Function
    ''' <summary>
    ''' Rebuilds a long name from size bytes of fragments that precede a short entry. Fragments are
    ''' read from the highest address down, since the one next to the entry holds the start of the
    ''' name, and each gives 26 bytes from offsets 1, 14 and 28.
    ''' </summary>
    Private Function GetLongName(buf() As Byte, offset As Integer, size As Integer) As String
        If size = 0 Then
            Return String.Empty
        End If
        ' size must be a whole number of 32-byte slots.
        Trace.Assert((size And (32 - 1)) = 0)
        Dim index As Integer = 0
        If _nameBuffer.Length < size Then
            _nameBuffer = New Byte(size - 1) {}
        End If
        For i = offset + size - 32 To offset Step -32
            Array.Copy(buf, i + 1, _nameBuffer, index, 10)
            index += 10
            Array.Copy(buf, i + 14, _nameBuffer, index, 12)
            index += 12
            Array.Copy(buf, i + 28, _nameBuffer, index, 4)
            index += 4
        Next
        ' Steps back to the last UTF-16 unit and drops trailing 0xFFFF padding and 0 terminators.
        ' Example: one fragment holding "abc", a 0 and nine 0xFFFF leaves index 4, so 6 bytes are
        ' decoded.
        index -= 2
        Do While index >= 0
            If BitConverter.ToUInt16(_nameBuffer, index) = &HFFFFUS Then
                index -= 2
                Continue Do
            End If
            If BitConverter.ToUInt16(_nameBuffer, index) = 0 Then
                index -= 2
                Continue Do
            End If
            Exit Do
        Loop
        ' A name made only of padding and terminators yields empty, so callers fall back to the
        ' short name.
        If index < 0 Then
            Return String.Empty
        End If
        Return Text.Encoding.Unicode.GetString(_nameBuffer, 0, index + 2)
    End Function
    ''' <summary>
    ''' Callback that SetIdle passes to ProcessEntries: it finds an entry's name and first cluster
    ''' and hands them to RegisterExtension without creating a file.
    ''' </summary>
    Private Sub RegisterEntryName(start As Long, buf() As Byte, sz As Integer, entryIndex As Long)
        Dim firstCluster As Long
        Dim name As String
        Dim offset As Long = entryIndex * 32
        ' The first cluster joins the high word at byte 20 and the low word at byte 26; e.g.
        ' 0x0001 and 0x0002 give 65538.
        firstCluster = (CLng(BitConverter.ToUInt16(buf, offset + 20)) << 16) Or BitConverter.ToUInt16(buf, offset + 26)
        ' Everything before the entry in the buffer is fragments, so their byte count is
        ' entryIndex · 32.
        name = GetLongName(buf, 0, CInt(entryIndex * 32))
        If String.IsNullOrEmpty(name) Then
            name = GetShortName(buf, offset)
        End If
        RegisterExtension(name, firstCluster)
    End Sub
    ''' <summary>
    ''' Decodes the short entry at entryIndex, with the long name from the fragments before it, into
    ''' a FatFileEntry added under start. Callers pass bytes re-read from the volume, so the name
    ''' copy that RestoreFirstCharacter edits is not what is decoded here.
    ''' </summary>
    Private Sub AddDirectoryEntry(start As Long, buf() As Byte, sz As Integer, entryIndex As Long)
        Dim offset As Long = entryIndex * 32
        Dim free As Boolean = buf(offset + 0) = &HE5
        Dim firstCluster As Long = (CLng(BitConverter.ToUInt16(buf, offset + 20)) << 16) Or CLng(BitConverter.ToUInt16(buf, offset + 26))
        ' Byte 13 is passed only to the creation-time decode.
        Dim flags As Integer = buf(offset + 13)
        Dim created, modified As UInt32
        created = BitConverter.ToUInt32(buf, offset + 14)
        modified = BitConverter.ToUInt32(buf, offset + 22)
        Dim fileSize As Long = BitConverter.ToUInt32(buf, offset + 28)
        Dim attributes As EntryAttributes = buf(offset + 11)
        Dim name As String = GetLongName(buf, 0, CInt(entryIndex * 32))
        If String.IsNullOrEmpty(name) Then
            name = GetShortName(buf, offset)
        End If
        Dim entry As New FatFileEntry(Me, firstCluster, True, name, free, fileSize, fileSize, (attributes And EntryAttributes.Directory) <> 0, DecodeDateTime(created, flags).Ticks, DecodeDateTime(modified, 0).Ticks)
        AddEntry(start, attributes, entry)
    End Sub
    ''' <summary>
    ''' Runs RestoreFirstCharacter for every short entry whose first byte was 0xE5.
    ''' </summary>
    Private Sub RestoreDeletedNames()
        For Each x In _entries
            Dim position As Long = x.Key
            Dim entry As DirectoryEntryInfo = x.Value
            If entry.IsPending Then
                RestoreFirstCharacter(position, entry)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Converts only ASCII a–z, e.g. 114 ('r') becomes 82 ('R'); all other bytes, OEM letters
    ''' included, pass unchanged.
    ''' </summary>
    Private Function ToUpperAscii(c As Byte) As Byte
        If c >= CByte(AscW("a")) AndAlso c <= CByte(AscW("z")) Then
            Return c - (AscW("a"c) - AscW("A"c))
        Else
            Return c
        End If
    End Function
    ''' <summary>
    ''' Guesses the lost first byte of a deleted short name as the uppercased low byte of the first
    ''' unit of the fragment just below it. The guess stands only if the 11-byte checksum then
    ''' equals that fragment's checksum; otherwise the byte becomes '_'. On success the entry takes
    ''' that checksum, and the deleted fragments below it are renumbered 1, 2, … so the matching
    ''' passes accept them.
    ''' </summary>
    Private Sub RestoreFirstCharacter(deBranchStart As Long, ByVal shortEntry As DirectoryEntryInfo)
        Dim foundEntry As ClusterSlot = Nothing
        Dim offsetInClusters As Integer = 1

        Dim deEntry = deBranchStart - 32
        ' HasLongName holds whether the fragment's own first byte was 0xE5, so only a deleted
        ' fragment is used.
        If (Not _clusterSlots.TryGetValue(deEntry, foundEntry)) OrElse (Not foundEntry.HasLongName) Then
            shortEntry.ShortName(0) = AscW("_"c)
            Return
        End If

        shortEntry.ShortName(0) = ToUpperAscii(foundEntry.FirstCharacter)
        Dim nameChecksum As Byte = ShortNameChecksum(shortEntry.ShortName, 0)
        If foundEntry.NameChecksum <> nameChecksum Then
            shortEntry.ShortName(0) = AscW("_"c)
            Return
        End If
        shortEntry.Checksum = nameChecksum

        Do
            ' A deleted fragment has lost its sequence byte, so its recorded ordinal is replaced
            ' by its position.
            foundEntry.Ordinal2 = offsetInClusters
            If foundEntry.IsLastFragment Then
                Exit Do
            End If
            offsetInClusters += 1
            ' Stops after 20 fragments, the cap the other passes use.
            If offsetInClusters > 20 Then
                Exit Do
            End If
            deEntry -= 32
        Loop While _clusterSlots.TryGetValue(deEntry, foundEntry) AndAlso foundEntry.HasLongName AndAlso foundEntry.NameChecksum = nameChecksum

    End Sub
    ''' <summary>
    ''' Matches each short entry with the fragments directly below it, reads the entry and those
    ''' fragments as one record, and passes it to callback. A match is confirmed when there are no
    ''' fragments at all, or when the run ends in a fragment flagged IsLastFragment.
    ''' </summary>
    Private Sub ProcessEntries(callback As ReadSectorCallback, findTombs As Boolean, recoverRoot As Boolean)
        Dim foundBranches As New List(Of Long)
        For Each x In _entries
            Dim deBranchStart As Long = x.Key
            Dim nameChecksum As Long = x.Value.Checksum

            Dim offsetInBlocks As Long = 0
            Dim offsetInClusters As Long = 1

            Dim confirmed As Boolean = False
            While offsetInBlocks < 20
                Dim prevEntry As ClusterSlot = Nothing
                If Not _clusterSlots.TryGetValue(deBranchStart - offsetInClusters * 32, prevEntry) Then
                    ' Confirmed only when no fragment was found at all; a gap after some fragments
                    ' leaves the run unconfirmed.
                    confirmed = (offsetInBlocks = 0)
                    Exit While
                End If
                ' A wrong checksum or ordinal ends the run unconfirmed, keeping the fragments
                ' matched so far.
                If prevEntry.NameChecksum <> nameChecksum OrElse prevEntry.Ordinal2 <> offsetInClusters Then
                    Exit While
                End If
                If prevEntry.IsLastFragment Then
                    offsetInBlocks += 1
                    confirmed = True
                    Exit While
                End If
                offsetInBlocks += 1
                offsetInClusters += 1
            End While

            ' With findTombs, unconfirmed entries are skipped, and so is a bare entry on a cluster
            ' start, since its name may continue at the end of another cluster.
            If findTombs Then
                If Not confirmed Then
                    Continue For
                End If
                If offsetInBlocks = 0 Then
                    If deBranchStart = AlignDown(deBranchStart, GetPartitionStart(), GetClusterSize()) Then
                        Continue For
                    End If
                End If
            End If
            ' Example: an entry at 1088, ordinal 1 at 1056 and the last fragment, ordinal 2, at
            ' 1024 give offsetInBlocks 2, 96 bytes read from 1024, and entry index 2.
            Dim recordSz As Long = 32 * (offsetInBlocks + 1)

            Dim newBranch() As Byte = BufferPool.RentBuffer(CInt(recordSz))

            _scope.TryReadCached(deBranchStart - offsetInBlocks * 32, newBranch, recordSz, 0, 0)
            callback.Invoke(deBranchStart, newBranch, CInt(recordSz), offsetInBlocks)
            BufferPool.ReturnBuffer(newBranch)

            ' SetIdle passes False, so its pass leaves every record in place for ReportStatus.
            If recoverRoot Then
                foundBranches.Add(deBranchStart)
                For i = 1 To offsetInBlocks
                    foundBranches.Add(deBranchStart - (i * 32L))
                Next
            End If
        Next
        RemoveProcessed(foundBranches)
    End Sub
    ''' <summary>
    ''' Drops the addresses from _entries and _clusterSlots only; they stay in _startClusters.
    ''' </summary>
    Private Sub RemoveProcessed(foundBranches As List(Of Long))
        For Each offset As Long In foundBranches
            _clusterSlots.Remove(offset)
            _entries.Remove(offset)
        Next
    End Sub
    ''' <summary>
    ''' When the volume cannot be read, this falls back to 512-byte single-sector clusters if no
    ''' size is known. It then registers names and first clusters of confirmed entries and checks
    ''' alignment. Without a table offset it also scans the disk for clusters.
    ''' </summary>
    Friend Overrides Sub SetIdle(ByVal restore As Boolean)
        Dim clock As New UptimeClock
        If Not CanRead() Then
            If GetClusterSize() = 0 Then
                TraceLog.LogMessage(StringResolver.Lookup(-2108079036), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                _volume.SetBytesPerSector(512)
                _volume.SetSectorsPerCluster(1)
            End If
            ProcessEntries(AddressOf RegisterEntryName, True, False)
            CheckClusterAlignment()
        End If
        If _volume.GetTableOffset() = 0 Then
            ScanDiskForClusters(True)
        End If
        TraceLog.LogMessage(StringResolver.Lookup(-2108079049), clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Checks each 512-byte sector of the scan buffer in three stages, recording its slots only if
    ''' all stages pass. A sector is skipped if an all-zero slot comes before a non-zero one, or if
    ''' any slot breaks the field checks below. If a slot before the end marker fails both parsers,
    ''' everything recorded for that sector is removed.
    ''' </summary>
    Protected Overrides Sub ReadEntry(ByVal part As TimeConversion.PinnedScanBuffer)
        Dim summitReached As Boolean = False
        _sectorData = part.Buffer
        For i As Long = 0 To part.BytesWritten - 1 Step 512
            Dim sectorStart = part.LastOffset + i
            ' A sector whose first byte is 0 holds no entries.
            If _sectorData(i) = 0 Then
                Continue For
            End If
            Dim foundBranch As Boolean = False
            Dim sawEmpty As Boolean = False
            For branchOffset = i To i + 511 Step &H20
                Dim emptyFolderCandidate As Boolean = True
                For recordOffset = branchOffset To branchOffset + 31
                    If _sectorData(recordOffset) <> 0 Then
                        emptyFolderCandidate = False
                        Exit For
                    End If
                Next
                If sawEmpty And Not emptyFolderCandidate Then
                    foundBranch = True
                    Exit For
                End If
                If emptyFolderCandidate Then
                    sawEmpty = True
                End If
            Next
            If foundBranch Then
                Continue For
            End If
            ' sawEmpty is not reset per slot: once a zero byte appears in any short name of the
            ' sector, every later name byte in that sector must be zero.
            sawEmpty = False
            For offset = i To i + 511 Step &H20
                Dim attributes As EntryAttributes = _sectorData(offset + &HB)
                If (attributes And EntryAttributes.Device) <> 0 Then
                    foundBranch = True
                    Exit For
                End If
                If attributes = EntryAttributes.LongName Then
                    ' A fragment must have a zero cluster field at bytes 26–27.
                    foundBranch = foundBranch Or (_sectorData(offset + 26) <> 0)
                    foundBranch = foundBranch Or (_sectorData(offset + 27) <> 0)
                Else
                    ' A short name cannot begin with a space.
                    If _sectorData(offset) = &H20 Then
                        foundBranch = True
                    End If

                    For i2 = offset To offset + 10
                        If sawEmpty Then
                            foundBranch = foundBranch Or (_sectorData(i2) <> 0)
                        Else
                            sawEmpty = sawEmpty Or (_sectorData(i2) = 0)
                        End If
                    Next

                    ' Byte 13 above 199 is rejected, the same bound TryParseShortEntry uses.
                    If _sectorData(offset + 13) > 199 Then
                        foundBranch = True
                    End If

                    If foundBranch Then
                        Exit For
                    End If

                    Dim created As UInt32 = BitConverter.ToUInt32(_sectorData, offset + 14)
                    If (created <> 0) AndAlso (Not IsValidDosDateTime(created)) Then
                        foundBranch = True
                    End If

                    If foundBranch Then
                        Exit For
                    End If

                    Dim modified As UInt32 = BitConverter.ToUInt32(_sectorData, offset + 22)
                    If (modified <> 0) AndAlso (Not IsValidDosDateTime(modified)) Then
                        foundBranch = True
                    End If

                    If foundBranch Then
                        Exit For
                    End If

                    ' A non-label entry with only one of its two timestamps (bytes 14 and 22) set
                    ' is rejected.
                    If ((created <> 0) Xor (modified <> 0)) AndAlso ((attributes And EntryAttributes.VolumeLabel) = 0) Then
                        foundBranch = True
                    End If

                    ' A label with a non-zero size field is rejected.
                    If (BitConverter.ToUInt32(_sectorData, offset + 28) <> 0) AndAlso ((attributes And EntryAttributes.VolumeLabel) <> 0) Then
                        foundBranch = True
                    End If
                End If

                If foundBranch Then
                    Exit For
                End If
            Next

            If foundBranch Then
                Continue For
            End If

            For offset = i To i + 511 Step &H20
                ' A zero first byte ends the directory, so later slots are not examined.
                If _sectorData(offset) = 0 Then
                    Exit For
                End If

                ' Or does not short-circuit, so both parsers run on each slot; summitReached is
                ' never set here, so each slot must parse as one kind or the other.
                If (summitReached Or TryParseShortEntry(part, offset) Or TryParseLongNameEntry(part, offset)) Then
                    Continue For
                End If
                ' Removes everything recorded for this sector, including slots parsed before the
                ' failing one.
                RemoveRange(sectorStart, 512)
                Exit For
            Next
        Next
    End Sub
    ''' <summary>
    ''' Forgets every 32-byte slot in the range from all four maps. _entryCount drops once per
    ''' removed _startClusters key, mirroring the increment a parser makes when it adds one.
    ''' </summary>
    Private Sub RemoveRange(offset As Long, length As Long)
        For i = offset To offset + length - 1 Step 32
            If _pendingStarts.ContainsKey(i) Then
                _pendingStarts.Remove(i)
            End If
            If _entries.ContainsKey(i) Then
                _entries.Remove(i)
            End If
            If _clusterSlots.ContainsKey(i) Then
                _clusterSlots.Remove(i)
            End If
            If _startClusters.ContainsKey(i) Then
                _startClusters.Remove(i)
                _entryCount -= 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Passes the text, in a one-element argument array, to the dispatcher ScriptHost supplies,
    ''' together with its resource stream.
    ''' </summary>
    Private Shared Sub InvokeHostScript(ByVal text As String)
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "MOU$$T:VT!", New Object() {text})
    End Sub
    ''' <summary>
    ''' Computes the FAT long-name checksum over 11 short-name bytes: rotate the 8-bit sum right by
    ''' one, then add the next byte. Example: 'A' (65) gives 65; then 'B' (66) gives 128 + 32 + 66 =
    ''' 226.
    ''' </summary>
    Private Shared Function ShortNameChecksum(buf() As Byte, offset As Long) As Byte
        Dim sum As Integer = 0
        For i = 0 To 10
            sum = ((sum And 1) << 7) + (sum >> 1) + buf(offset + i)
            sum = sum And &HFF
        Next
        Return CByte(sum)
    End Function
    ''' <summary>
    ''' Accepts a slot as a short entry if its name bytes, attributes, timestamps and cluster fields
    ''' pass the checks, then records it. On success the address always enters _startClusters and
    ''' _entryCount rises. Only ordinary entries also go to _entries; the two special names and
    ''' volume labels do not.
    ''' </summary>
    Private Function TryParseShortEntry(part As TimeConversion.PinnedScanBuffer, ByVal offset As Long) As Boolean
        Dim entryAddress As Long = part.LastOffset + offset
        For i = 0 To 10
            If _validNameChars(_sectorData(offset + i)) = False Then
                Return False
            End If
        Next
        Dim free As Boolean = _sectorData(offset + 0) = &HE5
        Dim attributes As EntryAttributes = _sectorData(offset + 11)
        ' Rejected attribute combinations: any device bit, a label bit or Normal bit together with
        ' any other bit, and directory together with archive.
        If (attributes And EntryAttributes.Device) <> 0 Then
            Return False
        ElseIf ((attributes And EntryAttributes.VolumeLabel) <> 0) AndAlso (attributes <> EntryAttributes.VolumeLabel) Then
            Return False
        ElseIf ((attributes And EntryAttributes.Normal) <> 0) AndAlso (attributes <> EntryAttributes.Normal) Then
            Return False
        ElseIf ((attributes And EntryAttributes.Directory) <> 0) AndAlso ((attributes And EntryAttributes.Archive) <> 0) Then
            Return False
        End If
        Dim created As UInt32, fileSize As Long
        Dim createdHund As Integer = _sectorData(offset + 13)
        created = BitConverter.ToUInt32(_sectorData, offset + 14)
        Dim lastAccessDate As UInt16 = BitConverter.ToUInt16(_sectorData, offset + 18)
        Dim highCluster As Long = BitConverter.ToUInt16(_sectorData, offset + 20)
        Dim accessed As UInt32 = BitConverter.ToUInt32(_sectorData, offset + 22)
        Dim lowCluster As Long = BitConverter.ToUInt16(_sectorData, offset + 26)
        fileSize = BitConverter.ToUInt32(_sectorData, offset + 28)
        ' A label must have a zero creation field; every other entry needs a valid one, so a zero
        ' creation time rejects it.
        If attributes = EntryAttributes.VolumeLabel Then
            If created <> 0 Then
                Return False
            End If
        Else
            If Not IsValidDosDateTime(created) Then
                Return False
            End If
        End If
        If (accessed > 0) AndAlso Not IsValidDosDateTime(accessed) Then
            Return False
        End If
        ' Byte 13 above 199 is rejected, matching the sector check in ReadEntry.
        If createdHund > 199 Then
            Return False
        End If
        Dim firstCluster As Long = (highCluster << 16) Or lowCluster
        ' A first cluster below 2 is allowed only with size 0.
        If firstCluster < 2 AndAlso fileSize > 0 Then
            Return False
        End If
        If firstCluster > GetClusterLimit() Then
            Return False
        End If
        Dim name As String = GetShortName(_sectorData, offset)
        Dim checksum As Byte = ShortNameChecksum(_sectorData, offset)
        _entryCount += 1
        ' A name equal to the separator string from GetShortName, in the first slot of a 512-byte
        ' sector, is treated as a chain start, and its first cluster is queued in _pendingStarts.
        If (name = StringResolver.Lookup(-2108081369)) AndAlso (entryAddress Mod 512 = 0) Then
            _startClusters.Add(entryAddress, 0)
            _pendingStarts(entryAddress) = firstCluster
        ElseIf name = StringResolver.Lookup(-2108066980) AndAlso (entryAddress Mod 512 = 32) Then
            _startClusters.Add(entryAddress, 0)
        ElseIf attributes = EntryAttributes.VolumeLabel Then
            _startClusters.Add(entryAddress, 0)
        Else
            _startClusters.Add(entryAddress, 0)
            ' An ordinary entry keeps its checksum, deleted flag and name bytes for the matching
            ' passes.
            _entries(entryAddress) = New DirectoryEntryInfo(checksum, free, _sectorData, offset)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Accepts a slot as a long-name fragment if its attribute byte is exactly LongName, its
    ''' cluster field is zero, its sequence byte is plausible and its 13 units form a valid piece of
    ''' a name. It then records the fragment's checksum, ordinal, end flag, deleted flag and the low
    ''' byte of its first unit.
    ''' </summary>
    Private Function TryParseLongNameEntry(part As TimeConversion.PinnedScanBuffer, ByVal offset As Long) As Boolean
        If _sectorData(offset + 11) <> EntryAttributes.LongName Then
            Return False
        End If
        If _sectorData(offset + 26) <> &H0 Then
            Return False
        End If
        If _sectorData(offset + 27) <> &H0 Then
            Return False
        End If
        Dim free As Boolean = _sectorData(offset + 0) = &HE5
        Dim entryAddress As Long = part.LastOffset + offset
        Dim sequence As Byte = _sectorData(offset + 0)
        ' The ordinal is the low five bits; a deleted fragment (0xE5) gives 5, which
        ' RestoreFirstCharacter later overwrites.
        Dim entryIndex As Integer = sequence And &H1F
        Dim valid As Boolean = True
        ' A fragment counts as the end of a name when its sequence byte has bit 6 set and is not
        ' 0xE5, or when its last unit is 0 or 0xFFFF; this becomes IsLastFragment.
        Dim fileChars As Boolean = ((Not sequence = &HE5) And ((sequence And 64) <> 0)) OrElse
            BitConverter.ToUInt16(_sectorData, offset + 30) = 0 OrElse
            BitConverter.ToUInt16(_sectorData, offset + 30) = &HFFFFUS
        If (sequence And 128) <> 0 Then
            valid = False
        End If
        If (sequence And 32) <> 0 Then
            valid = False
        End If
        If entryIndex = 0 OrElse
            entryIndex > 20 Then
            valid = False
        End If
        ' A deleted fragment passes whatever the bits above say.
        valid = valid Or (sequence = &HE5)
        If Not valid Then
            Return False
        End If

        ' Units come from byte offsets 1, 14 and 28: 5, 6 and 2 units.
        For i = 0 To 5 - 1
            _nameUnits(i) = BitConverter.ToUInt16(_sectorData, offset + 1 + i * 2)
        Next
        For i = 5 To 11 - 1
            _nameUnits(i) = BitConverter.ToUInt16(_sectorData, offset + 14 + (i - 5) * 2)
        Next
        For i = 11 To 13 - 1
            _nameUnits(i) = BitConverter.ToUInt16(_sectorData, offset + 28 + (i - 11) * 2)
        Next
        If _nameUnits(0) = 0 AndAlso Not fileChars Then
            Return False
        End If

        Dim length As Integer = 0
        ' length counts units up to and including the first 0. A 0 is allowed only in an end
        ' fragment, and any forbidden character rejects the slot.
        For i = 0 To _nameUnits.Length - 1
            length += 1
            If _nameUnits(i) = 0 Then
                If fileChars Then
                    Exit For
                End If
                Return False
            End If
            If FatVolumeBase._forbiddenNameChars(_nameUnits(i)) Then
                Return False
            End If
        Next
        ' Every unit after the terminator must be 0xFFFF padding. Example: "abc" then 0 gives
        ' length 4 and nine padding units.
        For i = 0 To _nameUnits.Length - length - 1
            If _nameUnits(length + i) <> &HFFFFUS Then
                Return False
            End If
        Next
        Dim deFatFilenameTimeHash As Byte = _sectorData(offset + 13)
        Dim deFatTimeHash As Byte = _sectorData(offset + 1)
        ' The arguments map in order to NameChecksum, Ordinal2, IsLastFragment, HasLongName (here
        ' the deleted flag) and FirstCharacter.
        _clusterSlots(entryAddress) = New ClusterSlot(deFatFilenameTimeHash, entryIndex, fileChars, free, deFatTimeHash)

        System.Buffer.BlockCopy(_nameUnits, 0, _nameBytes, 0, _nameBytes.Length)

        Dim name As String = Text.Encoding.Unicode.GetString(_nameBytes, 0, (If(fileChars, length - 1, length)) * 2)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108078094), entryAddress, name, _clusterSlots(entryAddress), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _startClusters.Add(entryAddress, 0)
        _entryCount += 1
        Return True
    End Function

    ''' <summary>
    ''' Per-short-entry record used by the parsing and matching passes.
    ''' </summary>
    Private NotInheritable Class DirectoryEntryInfo
        Public Sub New(fatHash As Byte, pending As Boolean, buf() As Byte, offset As Long)
            Checksum = fatHash
            IsPending = pending
            ' Copies the 11 name bytes; RestoreFirstCharacter may later change the first one.
            Array.Copy(buf, offset, ShortName, 0L, CLng(ShortName.Length))
        End Sub
        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108079235), Checksum, IsPending, Text.Encoding.ASCII.GetString(ShortName, 0, 11))
        End Function

        Public Checksum As Byte
        Public IsPending As Boolean
        Public ShortName As Byte() = New Byte(10) {}
    End Class
    ''' <summary>
    ''' Per-fragment record; RestoreFirstCharacter may rewrite Ordinal2.
    ''' </summary>
    Private NotInheritable Class ClusterSlot
        Public Sub New(fatHash As Byte, ordinal As Integer, lastFragment As Boolean, longName As Boolean, startChar As Byte)
            NameChecksum = fatHash
            Ordinal2 = ordinal
            IsLastFragment = lastFragment
            HasLongName = longName
            FirstCharacter = startChar
        End Sub
        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108079950), NameChecksum, Ordinal2, IsLastFragment, HasLongName, ChrW(FirstCharacter))
        End Function
        Public NameChecksum As Byte
        Public Ordinal2 As Integer
        Public IsLastFragment As Boolean
        ''' <summary>
        ''' Holds whether the fragment's first byte was 0xE5, as TryParseLongNameEntry passes it.
        ''' </summary>
        Public HasLongName As Boolean
        ''' <summary>
        ''' Low byte of the fragment's first UTF-16 unit.
        ''' </summary>
        Public FirstCharacter As Byte
    End Class
End Class
