' Rebuilds a FAT-style volume's layout and folder tree from directory entries found by a raw scan,
' and reads file data from it. ScanDiskForClusters votes for the allocation table's start and
' entry width, and CheckClusterAlignment votes for cluster size and BaseOffset; both write the
' results into _volume, which every position formula then reads. RegisterExtension records first
' clusters by file kind for that vote, and AddEntry files each entry under a folder keyed by the
' cluster-aligned position of its record, holding directory entries back in _pendingEntries and
' _clusterRemap. RelinkEntries must run after AddEntry: it turns each held-back directory into a
' folder, takes over placeholder folders lying on its cluster chain and nests folders by where
' their records lie. The nested FatFileEntry turns file offsets into disk positions, either by
' following the allocation-table chain or by assuming consecutive clusters.
Imports System.IO
Imports System.Threading
Imports Views

Partial Friend MustInherit Class FatVolumeBase
    Inherits ScopedBase
    Implements IScanner

    ''' <summary>
    ''' Returned by CanWrite; starts True and is not changed anywhere in this class.
    ''' </summary>
    Private _canWrite As Boolean = True
    ''' <summary>
    ''' Formatted into the message that DescribeState returns.
    ''' </summary>
    Protected _entryCount As Integer = 0
    ''' <summary>
    ''' Volume layout (cluster size, BaseOffset, table offset, bit depth, root cluster) that all
    ''' position arithmetic here reads; ReadHeader replaces it, and both voting passes may overwrite
    ''' parts of it.
    ''' </summary>
    Protected _volume As TextureInfo
    ''' <summary>
    ''' Maps a directory entry's first cluster to the snapped position of the record that named it;
    ''' AddEntry fills it and RelinkEntries uses it to pick each folder's parent.
    ''' </summary>
    Protected _clusterRemap As New Dictionary(Of Long, Long)
    ''' <summary>
    ''' _clusterNodes is keyed by byte position, not cluster number, and holds the folder that
    ''' collects records found there; _pendingEntries holds directory entries by first cluster until
    ''' RelinkEntries expands them.
    ''' </summary>
    Protected _clusterNodes As New Dictionary(Of Long, FolderNode), _pendingEntries As New Dictionary(Of Long, FatFileEntry)
    ''' <summary>
    ''' Records whose snapped position equals this go straight into CreateRoot() in AddEntry,
    ''' without a placeholder.
    ''' </summary>
    Protected _zeroCluster As Long
    ''' <summary>
    ''' One flag per UTF-16 code unit, filled once by the shared constructor.
    ''' </summary>
    Protected Shared _forbiddenNameChars As Boolean()
    ''' <summary>
    ''' _extensionCounts counts extensions that are not a known kind and is only logged;
    ''' _extensionClusters lists, per kind, the offsets passed to RegisterExtension, which
    ''' CheckClusterAlignment matches against found file positions.
    ''' </summary>
    Protected _extensionCounts As New Dictionary(Of String, Integer), _extensionClusters As New Dictionary(Of String, List(Of Long))
    ''' <summary>
    ''' Set by CheckClusterAlignment just before each parallel pass and read by every CollectMatches
    ''' worker, since CollectMatches is passed by AddressOf and takes no list arguments.
    ''' </summary>
    Private _currentOffsets As List(Of Long) = Nothing
    Private _currentPaths As List(Of Long) = Nothing

    ''' <summary>
    ''' Exclusive upper bound for a 32-bit table value to count as a cluster number in
    ''' ScanDiskForClusters, and the value at which LoadCore ends a chain for either width.
    ''' </summary>
    Protected MustOverride Function GetClusterLimit() As Long
    ''' <summary>
    ''' Receives every buffer given to Submit, unchanged.
    ''' </summary>
    Protected MustOverride Sub ReadEntry(buffer As TimeConversion.PinnedScanBuffer)

    Public Sub New(host As HostContext, device As StorageDevice2, depth As Integer)
        MyBase.New(host, device, depth)
    End Sub

    Friend Overrides Function CanWrite() As Boolean
        Return _canWrite
    End Function

    ''' <summary>
    ''' Only signals ReadyEvent; no dictionary or layout value is cleared.
    ''' </summary>
    Friend Overrides Sub Reset()
        ReadyEvent.Set()
    End Sub

    Friend Overrides Function GetDeviceStatus() As Levels.ChunkMap
        Return Levels.ChunkMap.Basic
    End Function

    Friend Overrides Function IsAllowed() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Each call builds a new object; nothing is cached here.
    ''' </summary>
    Friend Overrides Function GetRootContainer() As FolderNode
        Return New FolderNode(Me)
    End Function

    Friend Overrides Function GetLeafItem() As ArchiveFolder
        Return New FatFileEntry(Me)
    End Function

    Friend Overrides Function GetItemInfo(item As ArchiveFolder) As FileEntry
        Return New FileEntry(item)
    End Function

    ''' <summary>
    ''' The resolved text is used as a format string with _entryCount as its single argument.
    ''' </summary>
    Public Overrides Function DescribeState() As String
        Return String.Format(StringResolver.Lookup(-2108047626), _entryCount)
    End Function

    Protected Function GetClusterSize() As Long
        Return _volume.GetClusterSize()
    End Function
    ''' <summary>
    ''' BaseOffset is the position where cluster 0 would begin, as ReadCore's formula uses it.
    ''' </summary>
    Protected Function GetPartitionStart() As Long
        Return _volume.BaseOffset
    End Function
    ''' <summary>
    ''' Runs once before the class is first used; index 0 is left False, so NUL is not flagged.
    ''' </summary>
    Shared Sub New()
        'windows ei hyväksy nimessä kielletyjä :<>"/\|?* tai ascii-ohjausmerkkejä.
        _forbiddenNameChars = New Boolean(65535) {}
        For i = 1 To 31
            _forbiddenNameChars(i) = True
        Next
        _forbiddenNameChars(Asc(""""c)) = True
        _forbiddenNameChars(Asc("*"c)) = True
        _forbiddenNameChars(Asc("/"c)) = True
        _forbiddenNameChars(Asc(":"c)) = True
        _forbiddenNameChars(Asc("<"c)) = True
        _forbiddenNameChars(Asc(">"c)) = True
        _forbiddenNameChars(Asc("?"c)) = True
        _forbiddenNameChars(Asc("\"c)) = True
        _forbiddenNameChars(Asc("|"c)) = True
    End Sub

    Friend Overrides Sub Submit(buffer As TimeConversion.PinnedScanBuffer)
        ReadEntry(buffer)
    End Sub

    ''' <summary>
    ''' Fields are packed from the low bit up: 5 bits of half-seconds, 6 of minutes, 5 of hours, 5
    ''' of day, 4 of month, then 7 bits of years since 1980. Fields year 44, month 3, day 15, hour
    ''' 10, minute 30 and half-second 10 give 2024-03-15 10:30:20.
    ''' </summary>
    Protected Shared Function DecodeDateTime(dosDateTime As UInteger, centiseconds As Integer) As Date
        Dim result As Date
        Dim halfSeconds As Integer = dosDateTime And 31
        Dim minutes As Integer = (dosDateTime >> 5) And 63
        ' Hours up to 31 and minutes up to 63 fit their fields; values past 23 or 59 also make the
        ' Date constructor throw and give New Date(0).
        Dim hours As Integer = (dosDateTime >> 11) And 31
        Dim day As Integer = (dosDateTime >> 16) And 31
        Dim month As Integer = (dosDateTime >> 21) And 15
        Dim year As Integer = CInt(dosDateTime >> 25) + 1980
        Try
            ' centiseconds counts 10 ms steps added to the even second, so 150 adds 1.5 s. Month 0, day 0
            ' or a day past the month's end throws, and the result is then New Date(0).
            result = New Date(year, month, day, hours, minutes, halfSeconds * 2).AddMilliseconds(centiseconds * 10)
        Catch ex2 As ArgumentOutOfRangeException
            result = New Date(0)
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Checks field ranges without building a Date, so day is not compared to the month's length
    ''' and day 0 passes when the year and month are valid.
    ''' </summary>
    Protected Shared Function IsValidDosDateTime(dosDateTime As UInteger) As Boolean
        Dim halfSeconds As Integer = dosDateTime And 31
        Dim minutes As Integer = (dosDateTime >> 5) And 63
        Dim hours As Integer = (dosDateTime >> 11) And 31
        Dim day As Integer = (dosDateTime >> 16) And 31
        Dim month As Integer = (dosDateTime >> 21) And 15

        ' Whatever the other fields hold, a value whose year field is 0 always returns False: a
        ' nonzero field fails here, and all-zero fields fail the month check below.
        If (dosDateTime >> 25) = 0 Then
            If halfSeconds > 0 Then Return False
            If minutes > 0 Then Return False
            If hours > 0 Then Return False
            If day > 0 Then Return False
            If month > 0 Then Return False
        End If
        ' 29 half-seconds is 58 seconds, the largest even second.
        If halfSeconds > 29 Then Return False
        If minutes > 59 Then Return False
        If hours > 23 Then Return False
        If month = 0 OrElse month > 12 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Logs counts, then, for each kind found both in directory entries and in the raw stage's file
    ''' positions, runs CollectMatches over ThreadSlot.SlotCount slots and adds all slot results
    ''' into one vote table. The key with the most votes, if above 3, becomes the layout: 512-byte
    ''' sectors, the voted cluster size and BaseOffset, and table offset 0. When it already equals
    ''' the current layout, nothing changes.
    ''' </summary>
    Protected Sub CheckClusterAlignment()
        Dim clusterTotal As Long = 0
        Dim positionTotal As Long = 0
        For Each d In _extensionClusters.Values
            clusterTotal += d.Count
        Next
        For Each d In GetHost().RawStages(GetDepth()).PositionsByExtension.Values
            positionTotal += d.Count
        Next
        TraceLog.LogMessage(StringResolver.Lookup(-2108047651), positionTotal, clusterTotal, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim i As Integer = 0
        ' A nonzero Integer converts to True, so this runs only when some unknown extension was
        ' seen.
        If _extensionCounts.Count Then
            Dim extensions(_extensionCounts.Count - 1) As String
            Dim counts(_extensionCounts.Count - 1) As Integer
            Dim index As Integer = 0
            For Each kv In _extensionCounts
                extensions(index) = kv.Key
                counts(index) = kv.Value
                index += 1
            Next
            ' Sorting counts ascending carries the matching names along; reversing both puts the
            ' most common first, so counts {3, 9, 1} end as {9, 3, 1}. Ties keep no defined order.
            Array.Sort(counts, extensions)
            Array.Reverse(extensions)
            Array.Reverse(counts)
            ' Logs at most five extensions, fewer when fewer exist.
            For i2 = 0 To Math.Min(4, extensions.Length - 1)
                TraceLog.LogMessage(StringResolver.Lookup(-2108051084), extensions(i2), counts(i2), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
        End If

        Dim bestBaseOffset As Long
        Dim bestClusterSize As Long
        Dim matches As New SplitDictionary(Of CacheKey, Long)
        For Each extension As String In _extensionClusters.Keys
            If GetHost().RawStages(GetDepth()).PositionsByExtension.ContainsKey(extension) Then
                _currentOffsets = _extensionClusters(extension)
                _currentPaths = GetHost().RawStages(GetDepth()).PositionsByExtension(extension)
                If _currentOffsets.Count <> 0 AndAlso _currentPaths.Count <> 0 Then
                    ' Each slot index is one worker that starts with its own empty dictionary,
                    ' handled by CollectMatches, and merged by the last lambda.
                    Parallel.For(Of SplitDictionary(Of CacheKey, Long))(0, ThreadSlot.SlotCount,
                        Function()
                            Return New SplitDictionary(Of CacheKey, Long)
                        End Function,
                        AddressOf CollectMatches,
                        Sub(local As SplitDictionary(Of CacheKey, Long))
                            ' Merges may run at the same time, so the shared table is locked;
                            ' counts are added, so votes for one key add up across slots and
                            ' across kinds.
                            SyncLock matches
                                For Each entry In local
                                    Dim current As Long = 0
                                    matches.TryGetValue(entry.Key, current)
                                    matches(entry.Key) = current + entry.Value
                                Next
                            End SyncLock
                        End Sub)
                End If
            End If
        Next

        i = 0
        TraceLog.LogMessage(StringResolver.Lookup(-2108051136), matches.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        For Each match In matches
            ' Only places matched more than 3 times count. With none, the layout is left as it
            ' was: a boot sector's stays, since its table start is set (GetTableOffset above 0), and
            ' a guessed one is dropped by storing SetSectorsPerCluster(0).
            If match.Value > 3 Then

                i += 1
            End If
        Next

        If i = 0 Then
            TraceLog.LogMessage(StringResolver.Lookup(-2108051159), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            If _volume.GetTableOffset() = 0 Then _volume.SetSectorsPerCluster(0)
            Return
        End If
        ' i now holds the number of keys above 3 votes, which sizes both arrays.
        Dim matchKeys(i - 1) As CacheKey, matchVals(i - 1) As Long

        i = 0
        For Each match In matches
            If match.Value > 3 Then
                matchKeys(i) = match.Key
                matchVals(i) = match.Value
                i += 1
            End If
        Next

        ' After the sort and the reverses, index 0 holds the key with the most votes; among equal
        ' counts the order is not defined.
        Array.Sort(matchVals, matchKeys)
        Array.Reverse(matchVals)
        Array.Reverse(matchKeys)

        For i2 = 0 To Math.Min(matchKeys.Length - 1, 4)
            TraceLog.LogMessage(StringResolver.Lookup(-2108078929), matchKeys(i2).High, matchKeys(i2).Low, matchVals(i2), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next
        ' High is at most 33554432, so the conversion to Long cannot overflow.
        bestClusterSize = CLng(matchKeys(0).High)
        ' Low holds the origin's 64 bits unsigned; values above Long.MaxValue are negative
        ' origins. For -4096, Low is 18446744073709547520, Not gives 4095, and Not again gives
        ' -4096.
        bestBaseOffset = If(matchKeys(0).Low <= Long.MaxValue, CLng(matchKeys(0).Low), Not CLng(Not matchKeys(0).Low))
        If _volume.GetClusterSize() <> bestClusterSize OrElse _volume.BaseOffset <> bestBaseOffset Then
            TraceLog.LogMessage(StringResolver.Lookup(-2108051183), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            TraceLog.LogMessage(StringResolver.Lookup(-2108078260), bestClusterSize, _volume.GetClusterSize(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            TraceLog.LogMessage(StringResolver.Lookup(-2108078284), bestBaseOffset, _volume.BaseOffset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Sectors per cluster is the voted size over 512, so 32768-byte clusters give 64.
            ' Table offset 0 marks the layout as found here, which the no-match branch above
            ' tests.
            _volume.SetBytesPerSector(512)
            _volume.SetSectorsPerCluster(bestClusterSize \ 512)
            _volume.BaseOffset = bestBaseOffset
            _volume.SetTableOffset(0)
        Else
            TraceLog.LogMessage(StringResolver.Lookup(-2108050957), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Finds where the allocation table starts by voting. The scan covers BaseOffset plus two clusters,
    ''' but never more than 256 MiB (268435456) and never less than two clusters. For example, BaseOffset
    ''' 1048576 with 32768-byte clusters scans 1114112 bytes. The 16-bit pass runs only when includeFat16
    ''' is True.
    ''' </summary>
    Protected Sub ScanDiskForClusters(includeFat16 As Boolean)
        Dim clock = New UptimeClock
        Dim scanLength As Long = Math.Min(268435456L, Me._volume.BaseOffset + _volume.GetClusterSize() * 2)
        scanLength = Math.Max(scanLength, _volume.GetClusterSize() * 2)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108050991), scanLength, SizeFormatter.FormatSize(scanLength), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)


        ' Reads go in 131072-byte chunks; words32 gets 32768 entries and words16 65536, enough to
        ' view a whole chunk.
        Dim searchBufferSize = 128 * 1024
        Dim searchBuffer As Byte() = New Byte(searchBufferSize) {}
        Dim words32 As UInteger() = New UInteger(searchBuffer.Length \ 4 - 1) {}
        Dim words16 As UShort() = New UShort(searchBuffer.Length \ 2 - 1) {}
        Dim hits32 As New FrequencyTable(Of Long)
        Dim hits16 As New FrequencyTable(Of Long)
        Dim remaining As Long = scanLength
        Dim position As Long = 0

        While remaining > 0
            Dim chunk As Long = Math.Min(131072L, remaining)
            _scope.TryReadCached(position, searchBuffer, chunk, 0, 0)
            Dim offset As Long = position
            Dim count32 As Integer = CInt(chunk \ 4)
            ' Buffer.BlockCopy copies raw bytes, so on a little-endian host each word is read
            ' little-endian as a FAT table stores it. In a short last chunk, words past count32
            ' hold old data but are never visited.
            Buffer.BlockCopy(searchBuffer, 0, words32, 0, CInt(chunk))
            For k = 0 To count32 - 1
                Dim value As Long = words32(k)
                ' Values 0 to 2 are skipped. A table entry holding v is taken as the link from
                ' cluster v-1 to v, which lies 4*(v-1) bytes after the table start.
                If value > 2 AndAlso value < GetClusterLimit() Then
                    ' With the table at 16384, the entry for cluster 5 sits at 16404 and holds 6,
                    ' so 16404 - 4*5 gives 16384; every link in a consecutive chain votes for the
                    ' same start.
                    Dim start As Long = offset - 4 * (value - 1)
                    ' Only starts that are a multiple of GetBytesPerSector() are counted, so GetBytesPerSector() must not
                    ' return 0.
                    If start Mod _volume.GetBytesPerSector() = 0 Then
                        hits32.Add(start)
                    End If
                End If
                offset += 4
            Next
            If includeFat16 Then
                Dim offset16 As Long = position
                Dim count16 As Integer = CInt(chunk \ 2)
                Buffer.BlockCopy(searchBuffer, 0, words16, 0, CInt(chunk))
                For k = 0 To count16 - 1
                    Dim value As Long = words16(k)
                    ' Same vote with 2-byte entries and values up to but not including &HFF00.
                    If value > 2 AndAlso value < &HFF00L Then
                        Dim start As Long = offset16 - 2 * (value - 1)
                        If start Mod _volume.GetBytesPerSector() = 0 Then
                            hits16.Add(start)
                        End If
                    End If
                    offset16 += 2
                Next
            End If
            position += chunk
            remaining -= chunk
        End While

        TraceLog.WriteToFile(StringResolver.Lookup(-2108051051), hits16.FirstKey(), hits16.FirstCount(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108051344), hits32.FirstKey(), hits32.FirstCount(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim best As FrequencyTable(Of Long)
        Dim bits As Integer
        ' The table with the larger FirstCount wins; equal counts go to 16-bit.
        If hits32.FirstCount() > hits16.FirstCount() Then
            best = hits32
            bits = 32
        Else
            best = hits16
            bits = 16
        End If
        ' Below 101 votes the table offset and bit depth stay as they were.
        If best.FirstCount() > 100 Then
            Dim minValue As Long = best.FirstKey()
            ' When FirstCount equals LastCount, the smaller of the two keys is taken.
            If best.FirstCount() = best.LastCount() Then
                minValue = Math.Min(best.FirstKey(), best.LastKey())
            End If
            TraceLog.LogMessage(StringResolver.Lookup(-2108051373), minValue, bits, best.FirstCount(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            TraceLog.LogMessage(StringResolver.Lookup(-2108051446), _volume.GetTableOffset(), _volume.GetBitDepth(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Only the table offset and entry width change; cluster size and BaseOffset are left
            ' for CheckClusterAlignment.
            _volume.SetTableOffset(minValue)
            _volume.SetBitDepth(bits)
        End If
        TraceLog.LogMessage(StringResolver.Lookup(-2108051208), clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Votes for a layout: a directory entry's first cluster c and the position p of a found file
    ''' of the same kind agree on cluster size s and cluster-0 position p - c*s. Each power of two
    ''' from 512 bytes to 32 MiB is tried. Worker slot takes every SlotCount-th first cluster. The
    ''' key holds the cluster size in High and the position, as its 64 bits, in Low.
    ''' </summary>
    Private Function CollectMatches(slot As Integer, state As ParallelLoopState, local As SplitDictionary(Of CacheKey, Long)) As SplitDictionary(Of CacheKey, Long)
        For k As Integer = slot To _currentOffsets.Count - 1 Step ThreadSlot.SlotCount
            Dim cluster As Long = _currentOffsets(k)
            For Each position As Long In _currentPaths
                Dim size As Long = 512
                ' Tries 17 sizes, 2 to the 9th up to 2 to the 25th, so the work is clusters in
                ' this slot times positions times 17.
                While size <= 33554432
                    ' Cluster 10 found at 1052672 with 4096-byte clusters gives origin 1011712,
                    ' which is a multiple of 512 and gets a vote.
                    Dim origin As Long = position - cluster * size
                    ' Negative origins are kept when they are multiples of 512, since -4096 Mod
                    ' 512 is 0.
                    If origin Mod 512 = 0 Then
                        Dim key As New CacheKey(CULng(size), BitConverter.ToUInt64(BitConverter.GetBytes(origin), 0))
                        Dim votes As Long = 0
                        local.TryGetValue(key, votes)
                        local(key) = votes + 1
                    End If
                    size *= 2
                End While
            Next
        Next
        Return local
    End Function

    Protected Delegate Sub ReadSectorCallback(start As Long, buffer() As Byte, count As Integer, entryIndex As Long)
    ''' <summary>
    ''' Names are uppercased. A whole name listed in KindFileNames is its own key; otherwise an extension
    ''' listed in KindExtensions, with its dot (for example ".JPG"), becomes the key. Any other extension is
    ''' only counted, and names without one are ignored.
    ''' </summary>
    Protected Sub RegisterExtension(name As String, offset As Long)
        ' Null or empty names return before any counting.
        If String.IsNullOrEmpty(name) Then Return
        Dim fileName As String = name
        Dim kind As String = Nothing

        ' If any lookup raises ArgumentException, the name is dropped with kind still Nothing.
        Try
            fileName = fileName.ToUpperInvariant()
            If AgTable.KindFileNames.Contains(fileName) Then
                kind = fileName
            Else
                ' GetExtension takes only the part after the last dot, with the dot, so "A.TAR.GZ"
                ' gives ".GZ"; a name ending in a dot gives an empty extension and is ignored.
                Dim ext As String = Path.GetExtension(fileName)
                If String.IsNullOrWhiteSpace(ext) Then
                    kind = Nothing
                ElseIf AgTable.KindExtensions.Contains(ext) Then
                    kind = ext
                Else
                    Dim seen As Integer = 0
                    _extensionCounts.TryGetValue(ext, seen)
                    _extensionCounts(ext) = seen + 1
                End If
            End If
        Catch ex As ArgumentException
        End Try

        If Not String.IsNullOrEmpty(kind) Then
            Dim offsets As List(Of Long) = Nothing
            ' The list is made the first time a kind is seen; repeated offsets are appended again,
            ' each adding its own votes.
            If Not _extensionClusters.TryGetValue(kind, offsets) Then
                offsets = New List(Of Long)
                _extensionClusters.Add(kind, offsets)
            End If
            offsets.Add(offset)
        End If

    End Sub

    ''' <summary>
    ''' Files an entry under the folder for the cluster that holds its record. File entries join
    ''' that folder now; directory entries are held for RelinkEntries, keyed by their first cluster,
    ''' so a later entry with the same first cluster replaces the earlier one.
    ''' </summary>
    Protected Sub AddEntry(position As Long, attributes As EntryAttributes, entry As FatFileEntry)

        Dim RecordOffset As Long = position
        Dim baseOffset As Long = (_volume.BaseOffset)
        Dim clusterSize As Long = _volume.GetClusterSize()


        ' Snaps the sector back to the nearest position that lies a whole number of clusters from
        ' BaseOffset, but never below BaseOffset. With BaseOffset 1000 and 512-byte clusters, sector 3000 gives
        ' (3000+512-1000) Mod 512 = 464, so it maps to 2536.
        Dim remainder As Long = RecordOffset Mod clusterSize
        Dim baseRemainder As Long = (baseOffset Mod clusterSize)
        Dim excess As Long = 0
        Dim snapped As Long = 0
        Dim trueStartSector As Long = 0
        ' A position already a whole number of clusters from BaseOffset is kept as is.
        If remainder = baseRemainder Then
            trueStartSector = RecordOffset
        Else
            excess = (RecordOffset + clusterSize - baseOffset) Mod clusterSize
            snapped = RecordOffset - excess
            ' Positions less than one cluster past BaseOffset, or below it, snap to BaseOffset
            ' itself.
            If snapped < baseOffset Then snapped = baseOffset
            trueStartSector = snapped
        End If
        Dim clusterStart = trueStartSector
        Dim folder As FolderNode = Nothing
        If clusterStart = _zeroCluster Then
            folder = CreateRoot()
        ElseIf Not _clusterNodes.TryGetValue(clusterStart, folder) Then
            folder = New FolderNode(Me) : folder.SetName(clusterStart.ToString(StringResolver.Lookup(-2108051296)))
            TraceLog.WriteToFile(StringResolver.Lookup(-2108051286), clusterStart, position, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            _clusterNodes(clusterStart) = folder
            CreateRoot().Subdirs.Add(folder)
        End If
        ' A nonzero result converts to True, so any entry with the directory bit takes this
        ' branch.
        If CInt(attributes) And CInt(EntryAttributes.Directory) Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108050584), entry.GetName(), entry.GetFirstCluster(), clusterStart, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            _pendingEntries(entry.GetFirstCluster()) = entry : _clusterRemap(entry.GetFirstCluster()) = clusterStart
        Else
            TraceLog.WriteToFile(StringResolver.Lookup(-2108050646), entry.GetName(), folder.GetName(), clusterStart, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            folder.Files.Add(entry)
            ' The busy count grows once per file placed; directory entries do not add to it.
            SetBusyCount(GetBusyCount() + 1)
            entry.SetParent(folder)
        End If
    End Sub

    ''' <summary>
    ''' First pass: each held-back directory becomes a folder under the root, named and marked
    ''' deleted from its entry, and every cluster of its chain is mapped to that folder. Second
    ''' pass: each folder moves under the folder whose chain covers the record that named it.
    ''' Directories whose record lies in no chain stay under the root.
    ''' </summary>
    Protected Sub RelinkEntries()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108050444), GetName(), _pendingEntries.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim chainFolders As New Dictionary(Of Long, FolderNode)
        Dim firstClusterFolders As New Dictionary(Of Long, FolderNode)
        For Each item In _pendingEntries
            Dim pending = item.Value
            ' BeginRead and PrepareRead come before GetClusterList, which for chain-following
            ' entries asserts the chain that LoadCore fills.
            pending.BeginRead(Me, 0)
            pending.PrepareRead(Me, 0)
            Dim clusters = pending.GetClusterList(Me)
            pending.EndRead(Me, 0)

            Dim folder As New FolderNode(Me) : folder.SetDeleted(DirectCast(pending, VersionedItem).IsDeleted())
            ' Uses the same BaseOffset + n * cluster size formula as AddEntry's snapping, so
            ' placeholder keys and chain positions can match.
            Dim start = _volume.BaseOffset + pending.GetFirstCluster() * _volume.GetClusterSize()
            firstClusterFolders(start) = folder
            CreateRoot().Subdirs.Add(folder)
            folder.SetParent(CreateRoot())
            folder.SetName(pending.GetName())
            For i As Integer = 0 To clusters.Count - 1
                Dim placeholder As FolderNode = Nothing
                Dim clusterPosition = _volume.BaseOffset + clusters(i) * _volume.GetClusterSize()
                ' When two directories claim the same cluster, the one processed later owns it.
                chainFolders(clusterPosition) = folder
                ' A placeholder on this chain holds files whose records lie in this directory;
                ' they are moved in, and the placeholder leaves the root and the cache.
                If _clusterNodes.TryGetValue(clusterPosition, placeholder) Then
                    Dim file As FatFileEntry
                    For j = 0 To placeholder.Files.Count - 1
                        file = CType(placeholder.Files(j), FatFileEntry)
                        file.SetParent(folder)
                        folder.Files.Add(file)
                    Next

                    placeholder.Files.Clear()
                    CreateRoot().Subdirs.Remove(placeholder)
                    _clusterNodes.Remove(clusterPosition)
                End If

            Next
        Next

        For Each item In _clusterRemap
            Dim firstCluster = item.Key
            Dim sector = item.Value
            ' Position of the directory's own first cluster, which is the key used in
            ' firstClusterFolders.
            Dim firstClusterPosition = firstCluster * _volume.GetClusterSize() + _volume.BaseOffset

            Dim folder, parent As FolderNode, found As Boolean
            folder = Nothing
            parent = Nothing
            found = firstClusterFolders.TryGetValue(firstClusterPosition, folder)
            ' sector is the snapped record position from AddEntry; the parent is whichever
            ' folder's chain covers it.
            If found Then found = chainFolders.TryGetValue(sector, parent)
            ' Skips a folder whose own chain holds its record, so a folder is never made its own
            ' child.
            If found AndAlso Not parent.Equals(folder) Then
                folder.GetParent()?.Subdirs.Remove(folder)
                parent.Subdirs.Add(folder)

                folder.SetParent(parent)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Points _clusterNodes at the root folder for the root directory's positions, so AddEntry
    ''' files records found there into the folder CreateRoot returned rather than a placeholder.
    ''' Positions already present keep their folder.
    ''' </summary>
    Protected Sub LoadCachedNodes()
        Dim cluster As Long
        If _volume.GetBitDepth() = 32 Then


            ' A nonzero root cluster converts to True; with 0 nothing is seeded.
            If _volume.GetRootCluster() Then
                cluster = _volume.GetRootCluster()


                Dim visited As New HashSet(Of Long)
                Dim reads As Integer = 0
                Dim entryBytes(0 To 3) As Byte
                ' Follows the chain from GetRootCluster. The loop stops on a repeat, on a value below
                ' 2 or above &HFFFFFFF7, or after 100 reads. Each entry is 4 bytes from
                ' GetTableOffset, so with the table at 16384, cluster 2 is read at 16392.
                Do While cluster >= 2 AndAlso
        Not visited.Contains(cluster) AndAlso
        reads < 100
                    reads += 1
                    If cluster > &HFFFFFFF7UL Then Exit Do
                    visited.Add(cluster)
                    ' Each table entry is 4 bytes, so cluster 2 with the table at 16384 is read at
                    ' 16392.
                    Dim entryPosition As Long = (_volume.GetTableOffset() + cluster * 4)

                    Me._scope.TryReadCached(entryPosition, entryBytes, 4, 0, 0)
                    cluster = BitConverter.ToUInt32(entryBytes, 0)
                Loop

                ' The value that ended the loop is never added, so only clusters actually read are
                ' seeded.
                For Each visitedCluster In visited

                    Dim clusterPosition As Long = (_volume.BaseOffset + visitedCluster * _volume.GetClusterSize())

                    If Not _clusterNodes.ContainsKey(clusterPosition) Then
                        _clusterNodes.Add(clusterPosition, CreateRoot())
                    End If
                Next

            End If
        Else

            ' For other bit depths the stored values are used as byte positions directly, with no
            ' cluster arithmetic.
            If _volume.Values IsNot Nothing Then

                For Each p In _volume.Values
                    If Not _clusterNodes.ContainsKey(p) Then
                        _clusterNodes.Add(p, CreateRoot())
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the first-cluster position of every file in the tree to the claimed-position set for c.
    ''' Subfolders run in parallel and all finish before this folder's files are added.
    ''' </summary>
    Private Sub ClaimFileClusters(folder As FolderNode, c As TimeConversion.FileSystemType)
        Parallel.ForEach(folder.Subdirs, Sub(e) ClaimFileClusters(e, c))

        For Each file As FatFileEntry In folder.Files
            Dim table = GetHost().RawStages(GetDepth())
            Dim cluster As Long = _volume.BaseOffset + _volume.GetClusterSize() * file.GetFirstCluster()
            Dim clusterSet = table.ClaimedPositions(CInt(c))
            ' The position's hash masked with SlotMask picks the partition, and only that
            ' partition's lock is held while adding.
            Dim slot As Integer = CInt(cluster.GetHashCode() And CLng(ThreadSlot.SlotMask))
            Dim gate As Object = clusterSet._partitions(slot)
            Dim taken As Boolean = False
            Try
                ' taken stays False if the lock was not acquired, so Exit runs only for a lock
                ' actually held.
                Monitor.Enter(gate, taken)
                clusterSet._partitions(slot).Add(cluster)
            Finally
                If taken Then Monitor.Exit(gate)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Empties every partition of the claimed-position set for g, one lock at a time, then claims
    ''' again from the whole tree, so the set ends holding exactly this tree's first-cluster
    ''' positions.
    ''' </summary>
    Protected Sub ResetClusterCache(g As TimeConversion.FileSystemType)
        Dim taken As Boolean
        Dim clusterSet = GetHost().RawStages(GetDepth()).ClaimedPositions(CInt(g))
        Dim partitions = clusterSet._partitions
        Dim gate As Object

        For i2 = 0 To ThreadSlot.SlotCount - 1
            gate = partitions(i2)
            taken = False
            Try
                Monitor.Enter(gate, taken)
                clusterSet._partitions(i2).Clear()
            Finally
                If taken Then Monitor.Exit(gate)
            End Try
        Next

        ClaimFileClusters(CreateRoot(), g)
    End Sub

    ''' <summary>
    ''' The layout is written after the base header, and ReadHeader reads it back in the same order.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        _volume.Serialize()
    End Sub
    Friend Overrides Sub ReadHeader()
        MyBase.ReadHeader()
        ' A new layout object is built before reading, so any earlier layout is replaced.
        _volume = New TextureInfo : _volume.Deserialize()
    End Sub

    ''' <summary>
    ''' When IsContiguous is True, clusters come from the allocation-table chain built by
    ''' LoadCore. When it is False, they are taken as consecutive from the first cluster.
    ''' </summary>
    Friend NotInheritable Class FatFileEntry
        Inherits VersionedItem

        ''' <summary>
        ''' A cluster number, turned into a position with BaseOffset + n * cluster size.
        ''' </summary>
        Private _firstCluster As Long
        ''' <summary>
        ''' When True, LoadCore follows the allocation-table chain; when False, clusters are taken
        ''' as consecutive.
        ''' </summary>
        Private _isContiguous As Boolean
        ''' <summary>
        ''' Size in bytes; sets how many clusters LoadCore follows and where ReadCore stops
        ''' returning data.
        ''' </summary>
        Private _fileSize As Long
        ''' <summary>
        ''' When True, LoadCore keeps following the chain past the size's cluster count and never
        ''' pads a short chain.
        ''' </summary>
        Private _isMarked As Boolean
        ''' <summary>
        ''' Rented by LoadCore and given back by CloseCore; Nothing whenever the entry is not
        ''' loaded.
        ''' </summary>
        Private _chain As ClusterChainBuffer = Nothing

        Public Sub New(owner As StorageDevice, firstCluster As Long, contiguous As Boolean, name As String, active As Boolean, versionId As Long, fileSize As Long, marked As Boolean, stamp1 As Long, stamp2 As Long)
            MyBase.New(owner)
            _node = New FileEntry(Me)
            SetFirstCluster(firstCluster)
            SetContiguous(contiguous)
            SetName(name)
            ' The active argument is passed to SetDeleted as it is.
            DirectCast(Me, VersionedItem).SetDeleted(active)
            SetVersionId(versionId)
            SetFileSize(fileSize)
            SetMarked(marked)
            SetCreateTime(stamp1)
            SetModifyTime(stamp2)
        End Sub

        Public Sub New(owner As StorageDevice)
            MyBase.New(owner)
        End Sub

        Friend Function GetFirstCluster() As Long
            Return _firstCluster
        End Function

        Friend Sub SetFirstCluster(value As Long)
            _firstCluster = value
        End Sub

        Friend Function IsContiguous() As Boolean
            Return _isContiguous
        End Function

        Friend Sub SetContiguous(value As Boolean)
            _isContiguous = value
        End Sub

        Friend Function GetFileSize() As Long
            Return _fileSize
        End Function

        Friend Sub SetFileSize(value As Long)
            _fileSize = value
        End Sub

        Friend Function IsMarked() As Boolean
            Return _isMarked
        End Function

        Friend Sub SetMarked(value As Boolean)
            _isMarked = value
        End Sub

        ''' <summary>
        ''' After the base fields, writes 18 bytes: first cluster as 8 little-endian bytes, a 0/1
        ''' byte for IsContiguous, the size as 8 bytes and a 0/1 byte for IsMarked. First cluster
        ''' 258 is written as 02 01 followed by six zero bytes.
        ''' </summary>
        Friend Overrides Sub Serialize()
            MyBase.Serialize()
            Dim value As Long = GetFirstCluster()
            Dim data As Byte() = BinaryIo.Buffer
            data(0) = CByte(value And 255L)
            data(1) = CByte((value >> 8) And 255L)
            data(2) = CByte((value >> 16) And 255L)
            data(3) = CByte((value >> 24) And 255L)
            data(4) = CByte((value >> 32) And 255L)
            data(5) = CByte((value >> 40) And 255L)
            data(6) = CByte((value >> 48) And 255L)
            data(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            If IsContiguous() Then
                BinaryIo.Buffer(0) = 1
            Else
                BinaryIo.Buffer(0) = 0
            End If
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
            value = GetFileSize()
            data = BinaryIo.Buffer
            data(0) = CByte(value And 255L)
            data(1) = CByte((value >> 8) And 255L)
            data(2) = CByte((value >> 16) And 255L)
            data(3) = CByte((value >> 24) And 255L)
            data(4) = CByte((value >> 32) And 255L)
            data(5) = CByte((value >> 40) And 255L)
            data(6) = CByte((value >> 48) And 255L)
            data(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            If IsMarked() Then
                BinaryIo.Buffer(0) = 1
            Else
                BinaryIo.Buffer(0) = 0
            End If
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
        End Sub

        ''' <summary>
        ''' Reads the same 18 bytes in the order Serialize writes them. BitConverter.ToInt64 reads
        ''' in host byte order, which matches Serialize on little-endian hosts.
        ''' </summary>
        Friend Overrides Sub Deserialize(scanner As IScanner)
            MyBase.Deserialize(scanner)
            Dim flag As Boolean
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            SetFirstCluster(BitConverter.ToInt64(BinaryIo.Buffer, 0))
            flag = False
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
            ' Any flag byte other than 0 or 1 throws, so a damaged record stops loading instead of
            ' giving a wrong flag.
            If BinaryIo.Buffer(0) = 0 Then
                flag = False
            ElseIf BinaryIo.Buffer(0) = 1 Then
                flag = True
            Else
                Throw New InvalidOperationException(StringResolver.Lookup(-2108160375))
            End If
            SetContiguous(flag)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            SetFileSize(BitConverter.ToInt64(BinaryIo.Buffer, 0))
            flag = False
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
            If BinaryIo.Buffer(0) = 0 Then
                flag = False
            ElseIf BinaryIo.Buffer(0) = 1 Then
                flag = True
            Else
                Throw New InvalidOperationException(StringResolver.Lookup(-2108160375))
            End If
            SetMarked(flag)
        End Sub

        Protected Overrides Sub OpenCore(state As Object, index As Integer)
            Trace.Assert(index = 0)
        End Sub

        ''' <summary>
        ''' Builds the cluster list for chain-following entries. A size of 10000 with 4096-byte
        ''' clusters needs 3 clusters; the chain ends on a repeat, a value below 2 or at
        ''' GetClusterLimit, or when enough clusters are read and the entry is not marked.
        ''' </summary>
        Protected Overrides Sub LoadCore(state As Object, index As Integer)
            Trace.Assert(index = 0)
            Dim fat As FatVolumeBase = CType(state, FatVolumeBase)
            Dim info As TextureInfo = fat._volume
            ' A bit depth of 0 (not set) is read as 32, so entries are 2 or 4 bytes.
            Dim bits As Long = If(info.GetBitDepth() > 0, info.GetBitDepth(), 32)
            Dim entrySize As Long = bits \ 8
            If IsContiguous() Then
                _chain = ClusterChainBuffer.Pool.Rent()
                Dim chain As ClusterChainBuffer = _chain
                Dim cache As Byte() = BufferPool.RentBuffer(16384)
                ' Starting far below 0 forces a table read before the first entry.
                Dim cacheStart As Long = -32768
                Try
                    Dim remaining As Long = SizeFormatter.AlignUp(GetFileSize(), info.GetClusterSize()) \ info.GetClusterSize()
                    Dim cluster As Long = GetFirstCluster()
                    While remaining > 0 OrElse IsMarked()
                        If chain._seenClusters.Contains(cluster) Then
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108047867), cluster, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Exit While
                        End If
                        chain._clusterNumbers.Add(cluster)
                        chain._seenClusters.Add(cluster)
                        remaining -= 1
                        Dim position As Long = cluster * entrySize + info.GetTableOffset()
                        ' Refills the 16384-byte window when the entry would not lie fully inside
                        ' it, so any entry width fits.
                        If position < cacheStart Or position > cacheStart + 16384 - entrySize Then
                            fat._scope.TryReadCached(position, cache, 16384, 0, 0)
                            cacheStart = position
                        End If
                        Select Case bits
                            Case 16
                                cluster = BitConverter.ToUInt16(cache, CInt(position - cacheStart))
                            Case 32
                                cluster = BitConverter.ToUInt32(cache, CInt(position - cacheStart))
                            ' Any width other than 16 or 32 throws ArgumentException.
                            Case Else
                                Throw New ArgumentException()
                        End Select
                        If cluster < 2 OrElse cluster >= fat.GetClusterLimit() Then
                            Exit While
                        End If
                    End While
                    ' A chain shorter than the size is padded with numbers following its last
                    ' cluster: needing 5 with 3 found ending at 40 adds 41 and 42. The first loop
                    ' always adds the first cluster when any is needed, so the last element
                    ' exists.
                    If remaining > 0 AndAlso Not IsMarked() Then
                        chain._isTruncated = True
                        Do While remaining > 0
                            chain._clusterNumbers.Add(chain._clusterNumbers(chain._clusterNumbers.Count - 1) + 1)
                            remaining -= 1
                        Loop
                    End If
                Finally
                    BufferPool.ReturnBuffer(cache)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Bytes at or past GetVersionId are filled with FillPattern, or zeros when it is empty,
        ''' and bytes at or past the size are zeroed; only what is left comes from disk. Fills cover
        ''' the whole request first, then count shrinks, so real data overwrites the front.
        ''' </summary>
        Protected Overrides Sub ReadCore(state As Object, position As Long, count As Long, data As Byte(), dataOffset As Long, index As Integer)
            Trace.Assert(index = 0)
            Dim fat As FatVolumeBase = CType(state, FatVolumeBase)
            If count = 0 Then Return
            If position + count > GetVersionId() Then
                If FillPattern.Pattern.Length = 0 Then
                    NativeCrypto.Zerofill(data, CInt(dataOffset), CInt(count))
                Else
                    Dim patternIndex As Integer = 0
                    For k As Long = dataOffset To dataOffset + count - 1
                        data(CInt(k)) = FillPattern.Pattern(patternIndex)
                        patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                    Next
                End If
                count = GetVersionId() - position
                If count <= 0 Then Return
            End If
            If position >= GetFileSize() Then
                Array.Clear(data, CInt(dataOffset), CInt(count))
                Return
            End If
            ' With size 1000, reading 300 bytes at 900 clears all 300, then reads only 100.
            If position + count > GetFileSize() Then
                Array.Clear(data, CInt(dataOffset), CInt(count))
                count = GetFileSize() - position
            End If
            Trace.Assert(count > 0)
            Dim info As TextureInfo = fat._volume
            If IsContiguous() Then
                Trace.Assert(_chain IsNot Nothing)
                Dim segments As SegmentCollector = SegmentCollector.SegmentPool.Rent()
                Try
                    While count > 0
                        ' Splits at cluster boundaries: with 4096-byte clusters, position 5000 is
                        ' cluster index 1, 904 bytes in, and at most 3192 bytes come from that
                        ' cluster.
                        Dim clusterIndex As Long = position \ info.GetClusterSize()
                        Dim within As Long = position Mod info.GetClusterSize()
                        ' Cluster n is placed at BaseOffset + n * cluster size, with no shift for the two
                        ' reserved entries, so BaseOffset is where cluster 0 would begin. RelinkEntries,
                        ' LoadCachedNodes, ClaimFileClusters and the branch below use the same formula, so they
                        ' must change together.
                        Dim target As Long = _chain._clusterNumbers(CInt(clusterIndex)) * info.GetClusterSize() + info.BaseOffset + within
                        Dim length As Long = Math.Min(count, info.GetClusterSize() - within)
                        segments.AddSegment(target, dataOffset, length)
                        position += length
                        dataOffset += length
                        count -= length
                    End While
                    ' All pieces are collected first and handed over in one call with the scope
                    ' and the caller's buffer.
                    segments.WriteSegments(fat._scope, data, 0)
                Finally
                    SegmentCollector.SegmentPool.[Return](segments)
                End Try
            Else
                ' One read from the first cluster onward, since clusters are taken as consecutive.
                Dim start As Long = GetFirstCluster() * info.GetClusterSize() + info.BaseOffset + position
                fat._scope.TryReadCached(start, data, count, CInt(dataOffset), 0)
            End If
        End Sub

        ''' <summary>
        ''' Returns a new list each call; for chain-following entries the numbers are copied, so the
        ''' list still holds them after CloseCore returns the chain. Otherwise it counts up from the
        ''' first cluster for the size's cluster count, so size 0 gives an empty list.
        ''' </summary>
        Friend Function GetClusterList(owner As StorageDevice) As List(Of Long)
            Dim info As TextureInfo = DirectCast(owner, FatVolumeBase)._volume
            Dim clusters As New List(Of Long)
            If IsContiguous() Then
                Trace.Assert(_chain IsNot Nothing)
                clusters.AddRange(_chain._clusterNumbers)
            Else
                Dim total As Long = SizeFormatter.AlignUp(GetFileSize(), info.GetClusterSize()) \ info.GetClusterSize()
                clusters.Capacity = CInt(total)
                For k As Long = 0 To total - 1
                    clusters.Add(GetFirstCluster() + k)
                Next
            End If
            Return clusters
        End Function

        ''' <summary>
        ''' After the chain is returned to the pool, ReadCore and GetClusterList assert on
        ''' chain-following entries until LoadCore runs again.
        ''' </summary>
        Protected Overrides Sub CloseCore(state As Object, index As Integer)
            Trace.Assert(index = 0)
            ' _chain is cleared after returning it, so a second CloseCore does nothing.
            If _chain IsNot Nothing Then
                ClusterChainBuffer.Pool.[Return](_chain)
                _chain = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Pooled storage for one followed chain: numbers in chain order, a set of the same numbers
        ''' for loop detection, and a flag set when LoadCore padded a short chain.
        ''' </summary>
        Friend NotInheritable Class ClusterChainBuffer
            Implements IResettable, CacheItem

            Friend _clusterNumbers As New List(Of Long)
            Friend _seenClusters As New HashSet(Of Long)
            Friend _isTruncated As Boolean = False
            ''' <summary>
            ''' One pool shared by every FatFileEntry.
            ''' </summary>
            Friend Shared Pool As New ObjectPool(Of ClusterChainBuffer)(StringResolver.Lookup(-2108047824))

            ''' <summary>
            ''' Empties the list and the set and clears the flag, leaving the buffer as a new one
            ''' would be.
            ''' </summary>
            Private Sub ClearState() Implements IResettable.Reset
                _clusterNumbers.Clear()
                _seenClusters.Clear()
                _isTruncated = False
            End Sub

            Private Sub Touch() Implements IResettable.RefreshFromPool
            End Sub

            ''' <summary>
            ''' 40 fixed bytes, 8 per list slot of capacity and 16 per set member: capacity 1024
            ''' with 1000 members gives 24232.
            ''' </summary>
            Private Function EstimateSize() As Long Implements CacheItem.GetByteSize
                Return 40 + _clusterNumbers.Capacity * 8 + _seenClusters.Count * 2 * 8
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Values match the Windows file attribute flags; the low six bits are the FAT directory-entry
    ''' attribute bits.
    ''' </summary>
    <Flags>
    Protected Enum EntryAttributes As UInteger
        [ReadOnly] = 1
        Hidden = 2
        System = 4
        VolumeLabel = 8
        Directory = 16
        Archive = 32
        Device = 64
        Normal = 128
        Temporary = 256
        SparseFile = 512
        ReparsePoint = 1024
        Compressed = 2048
        Offline = 4096
        NotContentIndexed = 8192
        Encrypted = 16384
        IntegrityStream = 32768
        Virtual = 65536
        NoScrubData = 131072
        RecallOnOpen = 262144
        RecallOnDataAccess = 4194304
        ''' <summary>
        ''' 15, read-only, hidden, system and volume label together, is the attribute value FAT uses
        ''' to mark a long-name entry.
        ''' </summary>
        LongName = [ReadOnly] Or Hidden Or System Or VolumeLabel
    End Enum
End Class
