' Recovers a volume's folder and file metadata from a raw disk image and rebuilds it as a
' browsable tree. Scan tests every 512-byte position for two kinds of header markers and queues a
' candidate for each hit. ProcessEntries then sends each candidate to ProcessV1Entry or
' ProcessV3Entry. These parse the 16384-byte block into index entries and file the file records,
' folder names, parent links and extent mappings into a VolumeContext shared by every block of the
' same volume. Each value is stamped with the block's generation, so a later generation replaces
' an earlier one. RebuildTree turns each context into nodes, and file contents are read back
' through the context's VolumeStream.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports App.DiskManagement.Views

Partial Friend NotInheritable Class RefsVolumeReader
    Inherits VolumeBase
    Implements IVolumeReader

    ''' <summary>
    ''' One context per (revision, number) pair. V1 contexts are keyed by the computed volume start
    ''' offset and V3 contexts by the volume number in the block header, so every block of one
    ''' volume lands in the same tables.
    ''' </summary>
    Private contexts As New Dictionary(Of VolumeKey, VolumeContext)()
    Private mode As MachineInfo.VolumeMode = MachineInfo.VolumeMode.Filesystem
    Private format As FeatureFlags.VolumeFormat = FeatureFlags.VolumeFormat.ReFS
    Private finished As Boolean = False
    ''' <summary>
    ''' Set from the current block before its records are processed and passed as the stamp to every
    ''' KeyedTable.Set and AddEntry call. This is shared mutable state, so entries must be processed
    ''' one at a time.
    ''' </summary>
    Private generation As ULong
    ''' <summary>
    ''' Block number read from the current block's header. It derives the volume start and is stored
    ''' as ExtentInfo.Base for each file version registered from this block.
    ''' </summary>
    Private blockNumber As Long
    ''' <summary>
    ''' Together with childLink and siblingLink, only filled for V3 blocks. ProcessV3Entry requires
    ''' them to equal blockNumber+1, +2 and +3 whenever parentLink is nonzero. V1 processing resets
    ''' all three to zero.
    ''' </summary>
    Private parentLink As Long
    Private childLink As Long
    Private siblingLink As Long
    Private root As ReportNode
    Private label As String
    Private image As Byte()

    ''' <summary>
    ''' The root uses a context that is never added to the contexts dictionary, so RebuildTree never
    ''' treats it as a volume; only the per-volume nodes are attached under it.
    ''' </summary>
    Public Sub New(source As ReadSource, device As DeviceNode, index As Integer)
        MyBase.New(source, device, index)
        Dim node As New ContainerNode(New VolumeContext(Me, VolumeRevision.V1, Long.MinValue))
        node.SetName(StringLookup.Resolve(750671395))
        Me.root = node
        Me.label = StringLookup.Resolve(750738521)
    End Sub

    ''' <summary>
    ''' Little-endian assembly of eight bytes, lowest byte first. For example, bytes 01 02 00 00 00
    ''' 00 00 00 give 0x0201 = 513. It throws IndexOutOfRangeException when fewer than eight bytes
    ''' remain after offset.
    ''' </summary>
    Private Shared Function ReadUInt64(buffer As Byte(), offset As Integer) As ULong
        Return CULng(buffer(offset + 0)) Or
            (CULng(buffer(offset + 1)) << 8) Or
            (CULng(buffer(offset + 2)) << 16) Or
            (CULng(buffer(offset + 3)) << 24) Or
            (CULng(buffer(offset + 4)) << 32) Or
            (CULng(buffer(offset + 5)) << 40) Or
            (CULng(buffer(offset + 6)) << 48) Or
            (CULng(buffer(offset + 7)) << 56)
    End Function

    ''' <summary>
    ''' Returns the existing context for the pair or creates and stores a new one, so repeated calls
    ''' with the same revision and number always share tables.
    ''' </summary>
    Private Function GetContext(revision As VolumeRevision, number As Long) As VolumeContext
        Dim context As VolumeContext = Nothing
        Dim key As VolumeKey
        key.Volume = revision
        key.Number = number
        If Me.contexts.TryGetValue(key, context) Then
            Return context
        Else
            context = New VolumeContext(Me, revision, number)
            Me.contexts.Add(key, context)
            Return context
        End If
    End Function

    ''' <summary>
    ''' Accepts a position only if the 64-bit fields at +0 and +8 are nonzero, the field at +32
    ''' equals 1 and the field at +40 is zero. A buffer too short for offset+48 throws, which Scan
    ''' swallows.
    ''' </summary>
    Friend Shared Function IsSuperblockA(buffer As Byte(), offset As Long) As Boolean
        If ReadUInt64(buffer, CInt(offset + 0)) = 0 Then
            Return False
        ElseIf ReadUInt64(buffer, CInt(offset + 8)) = 0 Then
            Return False
        ElseIf ReadUInt64(buffer, CInt(offset + 32)) <> 1 Then
            Return False
        ElseIf ReadUInt64(buffer, CInt(offset + 40)) <> 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' V1 blocks carry their block number at offset 0 and generation at offset 8. The volume start
    ''' is derived from where the block was found: an entry at offset 33554432 with block number
    ''' 1024 gives 33554432 - 1024*16384 = 16777216, which becomes the context key.
    ''' </summary>
    Friend Function ProcessV1Entry(entry As FeatureFlags.StorageEntry) As Boolean
        Dim data As Byte() = entry.Data
        Dim volumeStart As Long
        Me.blockNumber = BitConverter.ToInt64(data, 0)
        Me.parentLink = 0
        Me.childLink = 0
        Me.siblingLink = 0
        Me.generation = ReadUInt64(data, 8)
        Try
            ' Arithmetic overflow from a corrupt block number lands in the catch and rejects the
            ' candidate instead of creating a bogus context.
            volumeStart = entry.Offset - Me.blockNumber * 16384
            Telemetry.Log(StringLookup.Resolve(750738862), volumeStart)
        Catch ex As Exception
            Return False
        End Try
        Return Me.ProcessRecords(Me.GetContext(VolumeRevision.V1, volumeStart), data)
    End Function

    ''' <summary>
    ''' Compares four fixed bytes at offset and rejects on the first mismatch. It throws if the
    ''' buffer ends within four bytes of offset.
    ''' </summary>
    Friend Shared Function IsSignature(buffer As Byte(), offset As Long) As Boolean
        If buffer(CInt(offset + 0)) <> 77 Then
            Return False
        ElseIf buffer(CInt(offset + 1)) <> 83 Then
            Return False
        ElseIf buffer(CInt(offset + 2)) <> 66 Then
            Return False
        ElseIf buffer(CInt(offset + 3)) <> 43 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' V3 headers hold the block number at 32, three link fields at 40, 48 and 56, the volume
    ''' number as a 32-bit value at 12 and the generation at 16. The volume number selects the
    ''' context, so blocks from different volumes in one image stay apart.
    ''' </summary>
    Friend Function ProcessV3Entry(entry As FeatureFlags.StorageEntry) As Boolean
        Dim data As Byte() = entry.Data
        Dim context As VolumeContext
        Dim volumeNumber, blockIndex, remainder, unit, band, volumeStart As Long
        Me.blockNumber = BitConverter.ToInt64(data, 32)
        Me.parentLink = BitConverter.ToInt64(data, 40)
        Me.childLink = BitConverter.ToInt64(data, 48)
        Me.siblingLink = BitConverter.ToInt64(data, 56)
        Telemetry.Log(StringLookup.Resolve(750738818), Me.blockNumber)
        volumeNumber = BitConverter.ToUInt32(data, 12)
        context = Me.GetContext(VolumeRevision.V3, volumeNumber)
        Dim table As Common.RecordTable
        Dim clusterSize, count As Long
        ' Each block casts one vote for the volume's cluster size: 16384 if any link field is
        ' zero, 4096 otherwise. Or here evaluates all three comparisons.
        If Me.parentLink = 0 Or Me.childLink = 0 Or Me.siblingLink = 0 Then
            table = context.Records
            clusterSize = 16384
            count = 0
            If Not table.Counts.TryGetValue(clusterSize, count) Then
                count = 0
            End If
            count += 1
            ' Strict > means ties keep the earlier leader. If 16384 already has 2 votes, 4096
            ' reaching 2 changes nothing, and only its third vote makes it TopValue.
            If count > table.TopCount Then
                table.TopCount = count
                table.TopValue = clusterSize
            End If
            table.Counts(clusterSize) = count
            table.Total += 1
        Else
            table = context.Records
            clusterSize = 4096
            count = 0
            If Not table.Counts.TryGetValue(clusterSize, count) Then
                count = 0
            End If
            count += 1
            If count > table.TopCount Then
                table.TopCount = count
                table.TopValue = clusterSize
            End If
            table.Counts(clusterSize) = count
            table.Total += 1
        End If
        Me.generation = ReadUInt64(data, 16)
        Telemetry.Log(StringLookup.Resolve(750738925), Me.blockNumber, Me.parentLink, Me.childLink, Me.siblingLink)
        ' These derived positions are only logged. For example, an entry at offset 268435456 gives
        ' blockIndex 65536, and block number 131077 gives band 2 and remainder 5.
        unit = 4096
        blockIndex = entry.Offset \ unit
        Telemetry.Log(StringLookup.Resolve(750738880), blockIndex)
        band = Me.blockNumber \ 65536
        remainder = Me.blockNumber Mod 4096
        Telemetry.Log(StringLookup.Resolve(750738725), Me.blockNumber)
        Telemetry.Log(StringLookup.Resolve(750738698), band)
        Telemetry.Log(StringLookup.Resolve(750738799), remainder)
        Telemetry.Log(StringLookup.Resolve(750738804), blockIndex - remainder)
        Try
            ' ClusterSize for V3 comes from the votes collected so far, so this logged start can
            ' change as more blocks are counted. The context itself was already chosen by volume
            ' number, and overflow rejects the candidate.
            volumeStart = entry.Offset - Me.blockNumber * context.ClusterSize()
            Telemetry.Log(StringLookup.Resolve(750738862), volumeStart)
        Catch ex As Exception
            Telemetry.Log(StringLookup.Resolve(750738777))
            Return False
        End Try
        Telemetry.Log(StringLookup.Resolve(750739087), volumeNumber, Me.generation)
        ' When parentLink is nonzero the three links must run consecutively after the block
        ' number. Block 100 with 101, 102, 103 passes, while 101, 102, 104 is rejected. When
        ' parentLink is zero the check is skipped.
        If Me.parentLink <> 0 And (Not (Me.parentLink = Me.blockNumber + 1) Or Not (Me.childLink = Me.blockNumber + 2) Or Not (Me.siblingLink = Me.blockNumber + 3)) Then
            Telemetry.Log(StringLookup.Resolve(750739172))
            Return False
        Else
            Return Me.ProcessRecords(context, data)
        End If
    End Function

    ''' <summary>
    ''' The table offset is a 32-bit value stored just after the mode's header (48 bytes for V1, 80
    ''' for V3), relative to that header end. For example, HeaderSize 80 with a stored 40 gives
    ''' tableStart 120, and an index field of 32 gives indexStart 152. Any out-of-range read or
    ''' overflow returns Nothing.
    ''' </summary>
    Friend Shared Function ParseBlock(buffer As Byte(), context As VolumeContext) As RecordBlock
        Telemetry.Log(StringLookup.Resolve(750669599), Telemetry.HexDump(buffer, CInt(context.BlockSize())))
        Dim tableStart, indexStart, indexCount As Integer
        Try
            tableStart = CInt(BitConverter.ToUInt32(buffer, context.HeaderSize()) + context.HeaderSize())
            Dim freeStart As Integer = CInt(BitConverter.ToUInt32(buffer, tableStart + 0) + tableStart)
            Dim freeEnd As Integer = CInt(BitConverter.ToUInt32(buffer, tableStart + 4) + tableStart)
            indexStart = CInt(BitConverter.ToUInt32(buffer, tableStart + 16) + tableStart)
            indexCount = CInt(BitConverter.ToUInt32(buffer, tableStart + 20))
        Catch ex As Exception
            Return Nothing
        End Try
        ' Entries are bounded by BlockSize, so offsets beyond 16384 stop parsing instead of
        ' reading unrelated data.
        Return RecordBlock.ParseTable(buffer, tableStart, indexStart, indexCount, 0, context.BlockSize())
    End Function

    ''' <summary>
    ''' Parses one metadata block and dispatches each entry on the 32-bit type at the start of its
    ''' key. Type 65584 registers a file and 131120 a folder name. Type 16 with a key of exactly
    ''' four bytes is a parent link. Blocks that fail to parse or have no entries return False.
    ''' </summary>
    Private Function ProcessRecords(context As VolumeContext, data As Byte()) As Boolean
        Dim entry As IndexEntry
        Dim keyType As UInteger
        Dim block As RecordBlock = ParseBlock(data, context)
        If block Is Nothing Then
            Return False
        ElseIf block.Entries.Count = 0 Then
            Return False
        End If
        Dim parentId As Long = 0
        Dim folderName, fileName As String
        If context.Mode = VolumeRevision.V3 Then
            ' For V3 the 64-bit id at offset 72 of the block is the folder that owns its entries.
            ' It is used as the parent of files and as the folder id in ReadLinkV3.
            parentId = CLng(ReadUInt64(data, 72))
            Telemetry.Log(StringLookup.Resolve(750739146), parentId)
        End If
        ' V3 blocks made entirely of extent-shaped entries are consumed by ApplyMatches and not
        ' walked further. Extents found in a mixed block are still stored before its entries are
        ' processed as usual.
        If context.Mode > VolumeRevision.V1 AndAlso Me.ApplyMatches(context, block) Then
            Return True
        End If
        ' ItemsFound grows once per walked block here and once more per new file version in
        ' RegisterEntry.
        Me.ItemsFound += 1
        For i As Integer = 0 To block.Entries.Count - 1
            entry = block.Entries(i)
            ' Entries whose key is shorter than four bytes carry no type and are skipped without
            ' logging.
            If entry.Key2.Length >= 4 Then
                keyType = BitConverter.ToUInt32(entry.Key2, 0)
                Select Case keyType
                    Case 65584
                        fileName = Common.CleanString(Encoding.Unicode.GetString(entry.Key2, 4, entry.Key2.Length - 4))
                        Telemetry.Log(StringLookup.Resolve(750659537), fileName)
                        Me.RegisterEntry(context, entry, fileName, CULng(parentId))
                        Continue For
                    Case 131120
                        folderName = Common.CleanString(Encoding.Unicode.GetString(entry.Key2, 4, entry.Key2.Length - 4))
                        Telemetry.Log(StringLookup.Resolve(750659537), folderName)
                        Select Case context.Mode
                            Case VolumeRevision.V1
                                Me.RegisterTable(context, entry.Value, folderName)
                            Case VolumeRevision.V3
                                Me.RegisterBlock(context, entry.Value, folderName)
                            Case Else
                                Throw New Common.ExportException()
                        End Select
                        Continue For
                    Case 16
                        If entry.Key2.Length <> 4 Then
                            Continue For
                        End If
                        Select Case context.Mode
                            Case VolumeRevision.V1
                                Me.ReadLinkV1(context, entry)
                            Case VolumeRevision.V3
                                Me.ReadLinkV3(context, entry, CULng(parentId))
                            Case Else
                                Throw New Common.ExportException()
                        End Select
                        Continue For
                End Select
                ' Unrecognised types are only logged, both as hex and as text, so they never
                ' change the tables.
                If entry.Key2.Length > 4 Then
                    Telemetry.Log(StringLookup.Resolve(750739005), entry.Flags, keyType, BitConverter.ToString(entry.Key2, 4, entry.Key2.Length - 4))
                    Telemetry.Log(StringLookup.Resolve(750739005), entry.Flags, keyType, Common.CleanString(Encoding.Unicode.GetString(entry.Key2, 4, entry.Key2.Length - 4)))
                Else
                    Telemetry.Log(StringLookup.Resolve(750738975), entry.Flags, keyType)
                End If
            End If
        Next
        Telemetry.Log(StringLookup.Resolve(750739061))
        Return True
    End Function

    ''' <summary>
    ''' Treats an entry as an extent mapping when its 16-byte key equals the first 16 bytes of its
    ''' 160-byte value. The id at value offset 0, the start at 144 and the count at 152 are stored
    ''' under the id. The result is True only if every entry has this shape.
    ''' </summary>
    Private Function ApplyMatches(context As VolumeContext, block As RecordBlock) As Boolean
        Dim entry As IndexEntry
        Dim result As Boolean = True
        Dim matches As Boolean
        Dim extent As ExtentRange
        For index As Integer = 0 To block.Entries.Count - 1
            entry = block.Entries(index)
            If Not (entry.Key2.Length = 16) Or Not (entry.Value.Length = 160) Then
                result = False
            Else
                matches = True
                For i As Integer = 0 To 15
                    ' And evaluates every comparison, so all 16 bytes are always compared even
                    ' after a mismatch.
                    matches = matches And (entry.Key2(i) = entry.Value(i))
                Next
                If Not matches Then
                    result = False
                Else
                    extent.Id = BitConverter.ToInt64(entry.Value, 0)
                    extent.Start = BitConverter.ToInt64(entry.Value, 144)
                    extent.Count = BitConverter.ToInt64(entry.Value, 152)
                    ' ReadMapped later looks extents up by band number, so the id here is the
                    ' band. For example, id 2, start 5000, count 1 maps band 2 of the volume.
                    context.Extents.Set(extent.Id, extent, Me.generation)
                    Telemetry.Log(StringLookup.Resolve(750739388), extent, Me.generation)
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The entry value is itself a run of records. The first record's value is a header with the
    ''' created time at 0, the modified time at 8 and, for V1, the parent id at 40. Another record
    ''' holds the stream attribute with the allocated size at 52 and the file size at 60.
    ''' </summary>
    Private Sub RegisterEntry(context As VolumeContext, entry As IndexEntry, name As String, parentId As ULong)
        Dim streamData As Byte()
        Dim records As RecordBlock = RecordBlock.ParseRecords(entry.Value, 0, entry.Value.Length, CInt(entry.Position))
        records.Dump(StringLookup.Resolve(750739356))
        Dim file As RefsFile
        Dim attribute, item As IndexEntry
        Dim files As Dictionary(Of String, RefsFile)
        Dim header As Byte() = records.Entries(0).Value
        streamData = Nothing
        attribute = Nothing
        Dim key As StreamKey
        Dim entries As List(Of CacheEntry)
        Dim listMode As RefsFile.ExtentInfo.ListMode
        Dim fileSize As Long
        Dim modifiedTime As ULong
        Dim isNew As Boolean
        Dim existing As List(Of CacheEntry)
        Dim existingFile As RefsFile
        Dim extent As RefsFile.ExtentInfo
        Dim cacheEntry As CacheEntry
        For i As Integer = 0 To records.Entries.Count - 1
            item = records.Entries(i)
            ' BitConverter.ToString gives hyphen-separated hex, such as "10-00-00-00", so both key
            ' comparisons are exact string matches on the key bytes. The last matching record
            ' wins.
            Dim keyText As String = item.ToKeyString()
            If keyText = StringLookup.Resolve(750739435) Then
                streamData = item.Value
                attribute = item
                listMode = RefsFile.ExtentInfo.ListMode.NoList
            End If
            If keyText = StringLookup.Resolve(750739419) Then
                streamData = item.Value
                attribute = item
                listMode = RefsFile.ExtentInfo.ListMode.HasList
            End If
        Next
        ' Without a recognised stream key, a record list of exactly two is taken to be header plus
        ' stream. Any other count drops the file.
        If streamData Is Nothing Then
            If records.Entries.Count = 2 Then
                attribute = records.Entries(1)
                streamData = records.Entries(1).Value
                Telemetry.Log(StringLookup.Resolve(750739211))
            Else
                Telemetry.Log(StringLookup.Resolve(750739310))
                Return
            End If
        End If
        Dim allocatedSize As Long
        Dim createdTime As ULong
        allocatedSize = BitConverter.ToInt64(streamData, 52)
        fileSize = BitConverter.ToInt64(streamData, 60)
        ' A header shorter than 8 or 16 bytes leaves the corresponding time at zero rather than
        ' rejecting the file.
        Try
            createdTime = ReadUInt64(header, 0)
        Catch ex As Exception
        End Try
        Try
            modifiedTime = ReadUInt64(header, 8)
        Catch ex As Exception
        End Try
        If context.Mode = VolumeRevision.V1 Then
            ' V1 blocks do not carry an owning folder id, so the header's own parent field
            ' replaces the argument.
            parentId = CULng(BitConverter.ToInt64(header, 40))
        End If
        Telemetry.Log(StringLookup.Resolve(750739274), parentId, fileSize, allocatedSize)
        key = StreamKey.Empty
        ' The hash covers the whole attribute value. Two records count as the same version only if
        ' this hash matches and the name and parent id are equal too.
        FileHelper.ComputeHash(streamData, 0, streamData.Length, key.High, key.Low)
        isNew = True
        existing = Nothing
        If context.Cached.TryGetValue(key, existing) Then
            For j As Integer = 0 To existing.Count - 1
                existingFile = CType(existing(j).Owner, RefsFile)
                If existingFile.GetName() = name AndAlso existingFile.ParentId = parentId Then
                    isNew = False
                    Exit For
                End If
            Next
        End If
        If isNew Then
            file = Nothing
            files = Nothing
            ' Files are grouped first by parent id and then by name. Every later block with the
            ' same parent and name adds a version to the same RefsFile object.
            If Not context.Children.TryGetValue(parentId, files) Then
                files = New Dictionary(Of String, RefsFile)()
                context.Children.Add(parentId, files)
            End If
            If Not files.TryGetValue(name, file) Then
                file = New RefsFile(Me)
                file.SetName(name)
                file.ParentId = parentId
                files.Add(name, file)
            End If
            ' Position and length locate the attribute value inside the image, and the block
            ' number is kept as Base, so the version can be reread later.
            extent = New RefsFile.ExtentInfo(context, Me.blockNumber, attribute.Position, attribute.Value.Length)
            extent.Kind = listMode
            cacheEntry = New CacheEntry(file) With {.Extent = extent}
            cacheEntry.SetLength(fileSize)
            cacheEntry.SetCreated(CLng(createdTime))
            cacheEntry.SetModified(CLng(modifiedTime))
            ' AddEntry ignores a second version with the same generation and modified time.
            file.AddEntry(cacheEntry, modifiedTime, Me.generation)
            entries = Nothing
            If Not context.Cached.TryGetValue(key, entries) Then
                entries = New List(Of CacheEntry)()
                context.Cached.Add(key, entries)
            End If
            entries.Add(cacheEntry)
            Me.ItemsFound += 1
        End If
    End Sub

    ''' <summary>
    ''' V1 folder records keep the folder id at value offset 0. A folder counts as found only the
    ''' first time its id appears in either Links or Names.
    ''' </summary>
    Private Sub RegisterTable(context As VolumeContext, data As Byte(), name As String)
        Dim folderId As ULong
        Telemetry.Log(StringLookup.Resolve(750737586), ReadUInt64(data, 0), name)
        folderId = ReadUInt64(data, 0)
        If Not (context.Links.ContainsKey(folderId) Or context.Names.ContainsKey(folderId)) Then
            Me.DirectoriesFound += 1
        End If
        ' Names.Set keeps whichever name has the highest generation.
        context.Names.Set(folderId, name, Me.generation)
    End Sub

    ''' <summary>
    ''' V3 folder records keep the folder id at value offset 8 instead of 0.
    ''' </summary>
    Private Sub RegisterBlock(context As VolumeContext, data As Byte(), name As String)
        Dim folderId As ULong
        folderId = ReadUInt64(data, 8)
        Telemetry.Log(StringLookup.Resolve(750737586), folderId, name)
        Telemetry.Log(StringLookup.Resolve(750669599), Telemetry.HexDump(data))
        If Not (context.Links.ContainsKey(folderId) Or context.Names.ContainsKey(folderId)) Then
            Me.DirectoriesFound += 1
        End If
        context.Names.Set(folderId, name, Me.generation)
    End Sub

    ''' <summary>
    ''' Needs at least four nested records. Fewer throw ArgumentOutOfRangeException, an
    ''' ArgumentException that ProcessEntries catches, and the rest of that block is skipped.
    ''' </summary>
    Private Sub ReadLinkV1(context As VolumeContext, entry As IndexEntry)
        Dim records As RecordBlock = RecordBlock.ParseRecords(entry.Value, 0, entry.Value.Length, CInt(entry.Position))
        Telemetry.Log(StringLookup.Resolve(750737553))
        records.Dump(StringLookup.Resolve(750737615))
        Dim folderId, parentId As ULong
        ' The folder's own id comes from offset 40 of the first record and its parent from offset
        ' 12 of the fourth.
        folderId = CULng(BitConverter.ToInt64(records.Entries(0).Value, 40))
        parentId = CULng(BitConverter.ToInt64(records.Entries(3).Value, 12))
        Telemetry.Log(StringLookup.Resolve(750737630), folderId, parentId)
        If Not (context.Links.ContainsKey(folderId) Or context.Names.ContainsKey(folderId)) Then
            Me.DirectoriesFound += 1
        End If
        context.Links.Set(folderId, parentId, Me.generation)
    End Sub

    ''' <summary>
    ''' Here the folder id is the block's owning id passed in by ProcessRecords, and only the parent
    ''' is read, from offset 20 of the fourth nested record.
    ''' </summary>
    Private Sub ReadLinkV3(context As VolumeContext, entry As IndexEntry, folderId As ULong)
        Dim records As RecordBlock = RecordBlock.ParseRecords(entry.Value, 0, entry.Value.Length, CInt(entry.Position))
        Telemetry.Log(StringLookup.Resolve(750737553))
        records.Dump(StringLookup.Resolve(750737615))
        Dim parentId As ULong
        parentId = CULng(BitConverter.ToInt64(records.Entries(3).Value, 20))
        Telemetry.Log(StringLookup.Resolve(750737630), folderId, parentId)
        If Not (context.Links.ContainsKey(folderId) Or context.Names.ContainsKey(folderId)) Then
            Me.DirectoriesFound += 1
        End If
        context.Links.Set(folderId, parentId, Me.generation)
    End Sub

    Friend Overrides Function GetMode() As MachineInfo.VolumeMode
        Return Me.mode
    End Function

    Friend Overrides Function GetFormat() As FeatureFlags.VolumeFormat
        Return Me.format
    End Function

    Friend Overrides Function GetFinished() As Boolean
        Return Me.finished
    End Function

    Protected Overrides Function GetRoot() As ReportNode
        Return Me.root
    End Function

    Friend Overrides Function GetLabel() As String
        Return Me.label
    End Function

    ''' <summary>
    ''' The tree is rebuilt from whatever contexts already exist before Prepare runs.
    ''' </summary>
    Friend Overrides Sub Initialize(request As FeatureFlags.InitRequest)
        Me.RebuildTree(True)
        Me.Prepare(request)
    End Sub

    ''' <summary>
    ''' Logs version bytes 40 and 41 only when two four-byte ASCII fields, at +3 and +16, match the
    ''' resolved strings.
    ''' </summary>
    Private Sub LogSignature(buffer As Byte(), offset As Long)
        If Encoding.ASCII.GetString(buffer, CInt(offset + 3), 4) = StringLookup.Resolve(750738521) AndAlso Encoding.ASCII.GetString(buffer, CInt(offset + 16), 4) = StringLookup.Resolve(750737460) Then
            Dim major As Byte = buffer(CInt(offset + 40))
            Dim minor As Byte = buffer(CInt(offset + 41))
            Telemetry.Log(StringLookup.Resolve(750737417), major, minor)
        End If
    End Sub

    ''' <summary>
    ''' Steps through the buffer every 512 bytes and runs both tests at each position, so one
    ''' position can yield a candidate of each kind. For example, a length of 1024 tests positions 0
    ''' and 512.
    ''' </summary>
    Friend Overrides Sub Scan(request As FeatureFlags.ScanRequest)
        Me.image = request.Buffer
        Dim length As Long = request.Length
        If length <> 0 Then
            For position As Long = 0 To length - 1 Step 512
                Try
                    If IsSuperblockA(Me.image, position) Then
                        ' Every candidate is queued with a length of 65536 regardless of kind.
                        Me.AddCandidate(request, FeatureFlags.EntryKind.RefsV1, position, 65536, Nothing)
                    End If
                    If IsSignature(Me.image, position) Then
                        Me.AddCandidate(request, FeatureFlags.EntryKind.RefsV3, position, 65536, Nothing)
                    End If
                    Me.LogSignature(Me.image, position)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    Friend Overrides Sub ProcessEntries()
        ' Walks the candidate list at index 3 of the store for the current stage.
        For i As Integer = 0 To Me.GetStore().Lists(3)(Me.GetStage()).Count - 1
            Dim candidate As FeatureFlags.StorageEntry = Me.GetStore().Lists(3)(Me.GetStage())(i)
            ' Only ArgumentException, IndexOutOfRangeException and OverflowException are caught
            ' here; any other exception from a candidate propagates out of the loop.
            Try
                Select Case candidate.Kind
                    Case FeatureFlags.EntryKind.RefsV1
                        Me.ProcessV1Entry(candidate)
                    Case FeatureFlags.EntryKind.RefsV3
                        Me.ProcessV3Entry(candidate)
                    Case Else
                        Throw New Common.ExportException()
                End Select
            Catch ex As ArgumentException
            Catch ex As IndexOutOfRangeException
            Catch ex As OverflowException
            End Try
        Next
        ' Set only after the loop completes, so an exception escaping the loop leaves it unset.
        Me.ProcessedSignal.Set()
    End Sub

    ''' <summary>
    ''' Builds one volume node per context. Every id seen in Links (child or parent), Names or
    ''' Children becomes a folder node, except 1536, which is the volume node itself. Each folder
    ''' hangs under its linked parent or else under an orphans node. Files attach to the node of
    ''' their parent id.
    ''' </summary>
    Friend Overrides Sub RebuildTree(refresh As Boolean)
        Me.GetRoot().Children.Clear()
        Dim context As VolumeContext
        Dim volumeNode As ContainerNode
        Dim parentNode, orphans As ContainerNode
        Dim folders As Dictionary(Of ULong, ContainerNode)
        Dim folderNode, targetNode As ContainerNode
        Dim node As ContainerNode
        Dim parentId, ownerId As ULong
        Dim name As String
        Dim nodeId As ULong
        For Each pair As KeyValuePair(Of VolumeKey, VolumeContext) In Me.contexts
            Telemetry.Log(StringLookup.Resolve(750737506), pair.Key.Volume, pair.Key.Number)
            pair.Value.Dump()
        Next
        For Each pair As KeyValuePair(Of VolumeKey, VolumeContext) In Me.contexts
            Dim visited As HashSet(Of ULong)
            Telemetry.Log(StringLookup.Resolve(750737853), pair.Key.Volume, pair.Key.Number)
            context = pair.Value
            volumeNode = New ContainerNode(context)
            ' The number in the name is the count of volumes already added, so a skipped empty
            ' volume leaves no gap in the numbering.
            volumeNode.SetName(String.Format(StringLookup.Resolve(750680948), Me.GetRoot().Children.Count))
            orphans = New ContainerNode(context)
            orphans.SetName(StringLookup.Resolve(750668357))
            folders = New Dictionary(Of ULong, ContainerNode)()
            visited = New HashSet(Of ULong)()
            context.Links.ForEach(Sub(child As ULong, parent As ULong, stamp As ULong)
                                      visited.Add(child)
                                      visited.Add(parent)
                                  End Sub)
            context.Names.ForEach(Sub(child As ULong, text As String, stamp As ULong) visited.Add(child))
            For Each childKey As ULong In context.Children.Keys
                visited.Add(childKey)
            Next
            ' 1536 is removed so it never gets a folder node; links and files that point to it
            ' attach to volumeNode instead.
            visited.Remove(1536UL)
            For Each folderId As ULong In visited
                folderNode = New ContainerNode(context)
                name = Nothing
                If context.Names.TryGet(folderId, name) Then
                    folderNode.SetName(name)
                Else
                    ' Folders without a recorded name are named by their id, formatted with the
                    ' resolved format string.
                    folderNode.SetName(folderId.ToString(StringLookup.Resolve(750702078)))
                End If
                folders.Add(folderId, folderNode)
            Next
            For Each folder As KeyValuePair(Of ULong, ContainerNode) In folders
                nodeId = folder.Key
                node = folder.Value
                parentId = 0
                parentNode = Nothing
                ' A link to an id that has no folder node, or no link at all, sends the folder to
                ' orphans.
                If context.Links.TryGet(nodeId, parentId) Then
                    If parentId = 1536UL Then
                        parentNode = volumeNode
                    ElseIf Not folders.TryGetValue(parentId, parentNode) Then
                        parentNode = Nothing
                    End If
                End If
                If parentNode Is Nothing Then
                    parentNode = orphans
                End If
                node.SetParent(parentNode)
                parentNode.Children.Add(node)
            Next
            For Each group As KeyValuePair(Of ULong, Dictionary(Of String, RefsFile)) In context.Children
                ownerId = group.Key
                If ownerId = 1536UL Then
                    targetNode = volumeNode
                Else
                    ' Every Children key other than 1536 was added to visited, so this lookup
                    ' finds a node.
                    targetNode = folders(ownerId)
                End If
                For Each file As RefsFile In group.Value.Values
                    file.SetParent(targetNode)
                    targetNode.Links.Add(file)
                Next
            Next
            ' The orphans node and the volume node are attached only when they hold something, so
            ' empty volumes do not appear.
            If orphans.Children.Count > 0 Or orphans.Links.Count > 0 Then
                volumeNode.Children.Add(orphans)
                orphans.SetParent(volumeNode)
            End If
            If volumeNode.Children.Count > 0 Or volumeNode.Links.Count > 0 Then
                Me.GetRoot().Children.Add(volumeNode)
                volumeNode.SetParent(Me.GetRoot())
            End If
        Next
        Me.NotifyTreeChanged()
    End Sub

    Partial Friend NotInheritable Class RefsFile
        Inherits FileBase

        ''' <summary>
        ''' Folder id this file was registered under. RegisterEntry compares it with the name to
        ''' skip duplicate versions.
        ''' </summary>
        Friend ParentId As ULong
        ''' <summary>
        ''' Per open handle reading state. CloseNode sets it back to Nothing once the last handle
        ''' closes.
        ''' </summary>
        Private Nodes As Dictionary(Of Integer, TreeState) = Nothing

        Public Sub New(owner As FileOwner)
            MyBase.New(owner)
        End Sub

        ''' <summary>
        ''' Versions are keyed by (generation, modified time). A repeated pair is logged and
        ''' ignored, so the first version registered under it stays.
        ''' </summary>
        Friend Sub AddEntry(item As ReportItem, stamp As ULong, generation As ULong)
            Dim key As New StreamKey(generation, stamp)
            If Me.HasVersion(key) Then
                Telemetry.Log(StringLookup.Resolve(750735935), key)
                Return
            End If
            Telemetry.Log(StringLookup.Resolve(750735902), key)
            Me.AddVersion(key, item)
            Telemetry.Log(StringLookup.Resolve(750735991), Me.GetVersionCount())
        End Sub

        ''' <summary>
        ''' Walks the stored attribute records to collect block ranges into the handle's state, then
        ''' sorts and coalesces them for WriteNode. Both list modes are parsed the same way.
        ''' </summary>
        Protected Overrides Sub ReadNode(sender As Object, handle As Integer)
            Dim entry As CacheEntry = CType(Me.GetVersion(handle), CacheEntry)
            Telemetry.Log(StringLookup.Resolve(750735963), Me.GetName())
            entry.Extent.Owner.Mapper.CompleteRead()
            Dim state As TreeState = Me.Nodes(handle)
            If entry.Extent.Length > 0 Then
                Telemetry.Log(StringLookup.Resolve(750736292), Me.GetName(), entry.Extent.Kind, Telemetry.HexDump(state.Data, 0, CInt(entry.Extent.Length)))
                Dim records As RecordBlock
                Dim kind As ExtentInfo.ListMode
                Dim seen As New HashSet(Of Long)()
                kind = entry.Extent.Kind
                Select Case kind
                    Case ExtentInfo.ListMode.NoList
                        records = RecordBlock.ParseRecords(state.Data, 0, CInt(entry.Extent.Length), 0)
                    Case ExtentInfo.ListMode.HasList
                        records = RecordBlock.ParseRecords(state.Data, 0, CInt(entry.Extent.Length), 0)
                    Case Else
                        Throw New Common.ExportException()
                End Select
                records.Dump(StringLookup.Resolve(750736261))
                Me.WalkRecords(state, entry.Extent, records, seen, 0)
            End If
            state.Ranges.Sort()
            state.Ranges.Coalesce()
        End Sub

        ''' <summary>
        ''' The first record at depth 0 is skipped, and a top level with no more than one record
        ''' yields nothing. A 24-byte value points to a child block at offset 0, which is followed.
        ''' Values of 32 bytes, or 32 plus 8 per count, are ranges of offset, length and target.
        ''' Depth beyond 100 stops the walk.
        ''' </summary>
        Private Sub WalkRecords(state As TreeState, extent As ExtentInfo, records As RecordBlock, seen As HashSet(Of Long), depth As Integer)
            If records Is Nothing Then
                Telemetry.Log(StringLookup.Resolve(750736279))
                Return
            End If
            If depth > 100 Then
                Telemetry.Log(StringLookup.Resolve(750736379))
                Return
            End If
            If depth = 0 AndAlso records.Entries.Count <= 1 Then
                Telemetry.Log(StringLookup.Resolve(750736341))
                Return
            End If
            Dim skipFirst As Boolean = depth = 0
            Dim item As IndexEntry
            Dim blockIndex As Long
            Dim range As Blocks.BlockRange
            For index As Integer = If(skipFirst, 1, 0) To records.Entries.Count - 1
                item = records.Entries(index)
                item.Dump(String.Format(StringLookup.Resolve(750736135), index), True, True, True)
                If item.Value.Length < 24 Then
                    Telemetry.Log(StringLookup.Resolve(750736233))
                ElseIf item.Value.Length = item.Length Then
                    Telemetry.Log(StringLookup.Resolve(750736218))
                Else
                    ' The count at 8 is the same field later stored as the range length. With a
                    ' value of 1, both 32-byte and 40-byte values are accepted as ranges.
                    Dim count As ULong = ReadUInt64(item.Value, 8)
                    If item.Value.Length = 24 Then
                        Telemetry.Log(StringLookup.Resolve(750738563))
                        blockIndex = CLng(ReadUInt64(item.Value, 0))
                        Telemetry.Log(StringLookup.Resolve(750738662), blockIndex)
                        Me.FollowBlock(state, extent, blockIndex, seen, depth)
                    ElseIf item.Value.Length = 32 Or item.Value.Length = 32 + count * 8 Then
                        Dim newRange As New Blocks.BlockRange()
                        newRange.Offset = CLng(ReadUInt64(item.Value, 0))
                        newRange.SetLength(CLng(ReadUInt64(item.Value, 8)))
                        newRange.Target = CLng(ReadUInt64(item.Value, 16))
                        range = newRange
                        state.Ranges.Add(range)
                        Telemetry.Log(StringLookup.Resolve(750738636), index, range)
                    Else
                        Telemetry.Log(StringLookup.Resolve(750738495))
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reads BlockSize bytes at blockIndex times the cluster size through the context's mapper
        ''' and parses them. ReadEntry copies key, value and raw bytes into new arrays, so returned
        ''' entries do not refer to the pooled buffer after it is released.
        ''' </summary>
        Private Function ReadBlock(context As VolumeContext, blockIndex As Long) As RecordBlock
            Dim buffer As Byte() = ByteBufferPool.Rent(CInt(context.BlockSize()))
            context.Mapper.Read(blockIndex * context.ClusterSize(), buffer, context.BlockSize(), 0, 0)
            Dim records As RecordBlock = RefsVolumeReader.ParseBlock(buffer, context)
            Telemetry.Log(StringLookup.Resolve(750669599), Telemetry.HexDump(buffer, 0, CInt(context.BlockSize())))
            ByteBufferPool.Release(buffer)
            Return records
        End Function

        ''' <summary>
        ''' The seen set lives for one ReadNode call, so a block referenced twice, including in a
        ''' cycle, is read once. The depth limit in WalkRecords bounds long chains.
        ''' </summary>
        Private Sub FollowBlock(state As TreeState, extent As ExtentInfo, blockIndex As Long, seen As HashSet(Of Long), depth As Integer)
            If seen.Contains(blockIndex) Then
                Telemetry.Log(StringLookup.Resolve(750738434), blockIndex)
                Return
            End If
            seen.Add(blockIndex)
            Dim records As RecordBlock = Me.ReadBlock(extent.Owner, blockIndex)
            Me.WalkRecords(state, extent, records, seen, depth + 1)
        End Sub

        ''' <summary>
        ''' Fills the caller's buffer for a read of this file version: the request is clipped to the
        ''' version's length, then the handle's coalesced ranges and the volume mapper supply the
        ''' bytes.
        ''' </summary>
        Protected Overrides Sub WriteNode(sender As Object, offset As Long, length As Long, buffer As Byte(), bufferOffset As Long, handle As Integer)
            Dim entry As CacheEntry = CType(Me.GetVersion(handle), CacheEntry)
            Dim state As TreeState = Me.Nodes(handle)
            If Me.ClipRange(entry.GetLength(), offset, length, bufferOffset, buffer) Then
                With state
                    Dim reader As RefsVolumeReader = CType(sender, RefsVolumeReader)
                    ReportCell.ReadRanges(.Ranges, entry.Extent.Owner.Mapper, entry.Extent.Owner.ClusterSize(), 0, offset, length, buffer, bufferOffset, .Tail, Nothing)
                End With
            End If
        End Sub

        ''' <summary>
        ''' Synchronized so that concurrent closes do not modify Nodes at the same time. Pooled data
        ''' and the range list go back to their pools before the handle is dropped.
        ''' </summary>
        <MethodImpl(MethodImplOptions.Synchronized)>
        Protected Overrides Sub CloseNode(sender As Object, handle As Integer)
            Dim state As TreeState = Me.Nodes(handle)
            ByteBufferPool.Release(state.Data)
            Blocks.Pool.Release(state.Ranges)
            Me.Nodes.Remove(handle)
            If Me.Nodes.Count = 0 Then
                Me.Nodes = Nothing
            End If
        End Sub

        Partial Friend NotInheritable Class ExtentInfo
            Friend Owner As VolumeContext
            Friend Kind As ListMode
            Friend Base As Long
            Friend Flags As Long
            Friend First As Long
            Friend Last As Long
            Friend Position As Long
            Friend Length As Long

            Public Sub New(owner As VolumeContext, base As Long, position As Long, length As Long)
                Me.Owner = owner
                Me.Base = base
                Me.Flags = 0
                Me.First = 0
                Me.Last = 0
                Me.Position = position
                Me.Length = length
            End Sub
        End Class

        ''' <summary>
        ''' Per handle working data: the attribute bytes, the ranges rented from Blocks.Pool and
        ''' returned in CloseNode, and a tail range passed to ReportCell.ReadRanges.
        ''' </summary>
        Friend NotInheritable Class TreeState
            Friend Data As Byte()
            Friend Ranges As List(Of Blocks.BlockRange) = Blocks.Pool.Rent()
            Friend Tail As New Blocks.BlockRange()
        End Class
    End Class

    ''' <summary>
    ''' Holds everything gathered for one volume: cluster size votes, extents by band, folder parent
    ''' links and names stamped with generation, files grouped by parent id and name, and a hash
    ''' index of file versions for duplicate checks.
    ''' </summary>
    Friend NotInheritable Class VolumeContext
        Friend Owner As RefsVolumeReader
        Friend Mode As VolumeRevision
        Friend Mapper As VolumeStream
        Friend Offset As Long
        Friend Records As New Common.RecordTable()
        Friend Extents As New KeyedTable(Of Long, ExtentRange)()
        Friend Links As New KeyedTable(Of ULong, ULong)()
        Friend Names As New KeyedTable(Of ULong, String)()
        Friend Children As New LookupTable(Of ULong, Dictionary(Of String, RefsFile))()
        Friend Cached As New LookupTable(Of StreamKey, List(Of CacheEntry))()
        Friend Spare As New Common.RecordTable()

        Public Sub New(owner As RefsVolumeReader, mode As VolumeRevision, offset As Long)
            Me.Owner = owner
            Me.Mode = mode
            Me.Offset = offset
            Me.Mapper = New VolumeStream(Me)
        End Sub

        ''' <summary>
        ''' V3 cluster size is the value most often voted for in Records, so it can change while
        ''' entries are still being processed.
        ''' </summary>
        Friend Function ClusterSize() As Long
            Select Case Me.Mode
                Case VolumeRevision.V1
                    Return 16384
                Case VolumeRevision.V3
                    Return Me.Records.MostFrequent
                Case Else
                    Throw New Common.ExportException()
            End Select
        End Function

        Friend Function BlockSize() As Long
            Select Case Me.Mode
                Case VolumeRevision.V1
                    Return 16384
                Case VolumeRevision.V3
                    Return 16384
                Case Else
                    Throw New Common.ExportException()
            End Select
        End Function

        ''' <summary>
        ''' Only V1 contexts are keyed by a start offset. V3 contexts are keyed by volume number,
        ''' and their reads start from device offset 0.
        ''' </summary>
        Friend Function BaseOffset() As Long
            If Me.Mode = VolumeRevision.V1 Then
                Return Me.Offset
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Size of the block header that ParseBlock skips before reading the table offset.
        ''' </summary>
        Friend Function HeaderSize() As Integer
            Select Case Me.Mode
                Case VolumeRevision.V1
                    Return 48
                Case VolumeRevision.V3
                    Return 80
                Case Else
                    Throw New Common.ExportException()
            End Select
        End Function

        Friend Sub Dump()
            Telemetry.Log(StringLookup.Resolve(750735686), Me.BaseOffset())
            Telemetry.Log(StringLookup.Resolve(750736041), Me.ClusterSize())
            Telemetry.Log(StringLookup.Resolve(750736027), Me.BlockSize())
            Me.Extents.ForEach(Sub(id As Long, extent As ExtentRange, stamp As ULong)
                                   Telemetry.Log(StringLookup.Resolve(750736077), extent, stamp, extent.Count * Me.ClusterSize())
                               End Sub)
            Me.Links.ForEach(Sub(child As ULong, parent As ULong, stamp As ULong)
                                 Telemetry.Log(StringLookup.Resolve(750735655), child, parent, stamp)
                             End Sub)
            Me.Names.ForEach(Sub(child As ULong, text As String, stamp As ULong)
                                 Telemetry.Log(StringLookup.Resolve(750735634), child, text, stamp)
                             End Sub)
        End Sub
    End Class

    ''' <summary>
    ''' Dictionary key for contexts. Equals compares both fields, and CompareTo orders by revision
    ''' and then number.
    ''' </summary>
    Private Structure VolumeKey
        Public Volume As VolumeRevision
        Public Number As Long

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As VolumeKey = CType(obj, VolumeKey)
            Return Me.Volume = other.Volume And Me.Number = other.Number
        End Function

        Public Function CompareTo(other As VolumeKey) As Integer
            Dim result As Integer = Me.Volume.CompareTo(other.Volume)
            If result <> 0 Then
                Return result
            End If
            Return Me.Number.CompareTo(other.Number)
        End Function
    End Structure

    ''' <summary>
    ''' Holds a value with the generation it was stored under, so KeyedTable can reject older
    ''' updates.
    ''' </summary>
    Private NotInheritable Class Slot(Of T0)
        Public Value As T0
        Public Generation As ULong

        Public Sub New(value As T0, generation As ULong)
            Me.Value = value
            Me.Generation = generation
        End Sub
    End Class

    Friend NotInheritable Class ContainerNode
        Inherits ReportNode

        Public Sub New(context As VolumeContext)
            MyBase.New(context.Owner)
        End Sub
    End Class

    ''' <summary>
    ''' Key2 holds the key bytes, RawBytes the whole record, Position the absolute offset of the
    ''' value, and Length the record size.
    ''' </summary>
    Friend NotInheritable Class IndexEntry
        Friend Flags As RecordFlags
        Friend Key2 As Byte()
        Friend RawBytes As Byte()
        Friend Position As Long
        Friend Value As Byte()
        Friend Length As Integer

        Friend Function ToKeyString() As String
            Return BitConverter.ToString(Me.Key2)
        End Function

        Friend Function HasEmbeddedNode() As Boolean
            Return (Me.Flags And RecordFlags.ContainsEmbeddedNode) <> 0
        End Function

        Friend Sub Dump(title As String, showRaw As Boolean, showKey As Boolean, showValue As Boolean)
            Telemetry.Log(StringLookup.Resolve(750735796), title, Me.Flags, Me.Key2.Length, Me.Value.Length, Me.Length)
            If showRaw Then
                Telemetry.Log(StringLookup.Resolve(750735857), Telemetry.HexDump(Me.RawBytes))
            End If
            If showKey Then
                Telemetry.Log(StringLookup.Resolve(750735811), BitConverter.ToString(Me.Key2))
            End If
            If showValue Then
                Telemetry.Log(StringLookup.Resolve(750735829), Telemetry.HexDump(Me.Value))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Presents one recovered volume as a read-only virtual device on top of the scanned device. V1
    ''' reads are shifted by the base offset, and V3 reads are translated through ReadMapped.
    ''' </summary>
    Friend NotInheritable Class VolumeStream
        Inherits DeviceNode

        Public Overrides Property DisplayName As String = StringLookup.Resolve(750738555)
        Public Overrides Property DisplayModel As String = StringLookup.Resolve(750738555)
        Private Title As String = StringLookup.Resolve(750738555)
        Private IsReady As Boolean = False
        Private Mapper As DeviceNode.DevicePartition = DeviceNode.DevicePartition.RefsMapper
        Private IsWritable As Boolean = False
        Private ReadOnly Context As VolumeContext

        Public Sub New(context As VolumeContext)
            Me.Context = context
        End Sub

        Protected Overrides Function GetTitle() As String
            Return Me.Title
        End Function

        Friend Overrides Function GetDescription() As String
            Return StringLookup.Resolve(750738505) & StringLookup.Resolve(750656818) & Me.Context.Owner.Device.GetDescription()
        End Function

        Friend Overrides Function GetReady() As Boolean
            Return Me.IsReady
        End Function

        ''' <summary>
        ''' Both revisions report the underlying device size minus BaseOffset, so V3 reports the
        ''' full device size.
        ''' </summary>
        Friend Overrides Function GetSize() As Long
            Select Case Me.Context.Mode
                Case VolumeRevision.V1
                    Return Me.Context.Owner.Device.GetSize() - Me.Context.BaseOffset()
                Case VolumeRevision.V3
                    Return Me.Context.Owner.Device.GetSize() - Me.Context.BaseOffset()
                Case Else
                    Throw New Common.ExportException()
            End Select
        End Function

        Friend Overrides Function GetRawSize() As Long
            Return Me.Context.Owner.Device.GetSize()
        End Function

        Friend Overrides Function GetMapper() As DeviceNode.DevicePartition
            Return Me.Mapper
        End Function

        Friend Overrides Function GetWritable() As Boolean
            Return Me.IsWritable
        End Function

        Friend Overrides Sub StartWatching()
        End Sub

        Friend Overrides Sub StopWatching()
        End Sub

        ''' <summary>
        ''' Adds itself and then the underlying device's mappers, so the chain down to the physical
        ''' source is collected.
        ''' </summary>
        Friend Overrides Sub CollectMappers(devices As HashSet(Of DeviceNode))
            devices.Add(Me)
            Me.Context.Owner.Device.CollectMappers(devices)
        End Sub

        ''' <summary>
        ''' Prefills the destination with the fill pattern, or zeros, so unread bytes have a defined
        ''' value. Each pass then maps one cluster: bands 0 and 1 map straight to their low part,
        ''' and bands from 2 upward go through the band's extent. Each read is at most the rest of
        ''' that cluster.
        ''' </summary>
        Private Function ReadMapped(offset As Long, buffer As Byte(), length As Long, bufferOffset As Integer, flags As Integer) As Boolean
            Dim target As Byte() = buffer
            Dim start As Long = bufferOffset
            Dim clusterSize, remaining, chunk, inCluster, low, physical, available, position As Long
            Dim band As Long
            Dim extent As ExtentRange
            Dim count As Long = length
            Dim patternIndex As Integer = 0
            If DiskFactory.FillPattern.Length = 0 Then
                MemoryCompare.Clear(target, CInt(start), CInt(count))
            Else
                patternIndex = 0
                For index As Long = start To start + count - 1
                    target(CInt(index)) = DiskFactory.FillPattern(patternIndex)
                    patternIndex = (patternIndex + 1) Mod DiskFactory.FillPattern.Length
                Next
            End If
            clusterSize = Me.Context.ClusterSize()
            remaining = length
            While remaining > 0
                Dim cluster As Long = offset \ clusterSize
                inCluster = offset Mod clusterSize
                available = clusterSize - inCluster
                band = cluster \ 65536
                low = cluster And 65535
                ' Band 1 collapses to 0, so cluster 65540 (band 1, low 4) maps to physical cluster
                ' 4, the same as cluster 4.
                If band < 2 Then
                    If band = 1 Then
                        band = 0
                    End If
                    physical = band * 65536 + low
                Else
                    If Not Me.Context.Extents.TryGet(band, extent) Then
                        Me.Context.LoadExtent(band, extent)
                    End If
                    ' With cluster size 4096, cluster 131074 is band 2 and low 2. If extent 2
                    ' starts at 1000, physical = 1000 + 2 + 131072 = 132074, and an in-cluster
                    ' offset of 100 reads at 132074*4096 + 100.
                    physical = extent.Start + low + 131072
                End If
                position = physical * clusterSize + inCluster + Me.Context.BaseOffset()
                chunk = Math.Min(available, remaining)
                Me.Context.Owner.Device.Read(position, buffer, chunk, bufferOffset, flags)
                offset += chunk
                bufferOffset = CInt(bufferOffset + chunk)
                remaining -= chunk
            End While
            Return True
        End Function

        ''' <summary>
        ''' Serves this device's reads. V1 passes them to the underlying device shifted by the base
        ''' offset, and V3 goes through cluster mapping.
        ''' </summary>
        Protected Overrides Function WriteBytes(offset As Long, buffer As Byte(), length As Long, bufferOffset As Integer, flags As Integer) As Boolean
            Select Case Me.Context.Mode
                Case VolumeRevision.V1
                    Return Me.Context.Owner.Device.Read(offset + Me.Context.BaseOffset(), buffer, length, bufferOffset, flags)
                Case VolumeRevision.V3
                    Return Me.ReadMapped(offset, buffer, length, bufferOffset, flags)
                Case Else
                    Throw New Common.ExportException()
            End Select
        End Function

        Friend Overrides Function IsVirtual() As Boolean
            Return True
        End Function
    End Class

    Friend NotInheritable Class RecordBlock
        Friend Entries As New List(Of IndexEntry)()

        ''' <summary>
        ''' Record layout: a 32-bit size at 0, then 16-bit key offset, key length, flags, value
        ''' offset and value length at 4 to 12. Position advances by size even when parsing fails,
        ''' so the caller continues at the next record. A zero size leaves position unchanged.
        ''' </summary>
        Private Shared Function ReadEntry(buffer As Byte(), ByRef position As Integer, baseOffset As Integer) As IndexEntry
            Dim size As Integer
            Dim valueLength, keyLength As Integer
            Try
                Telemetry.Log(StringLookup.Resolve(750735374), Telemetry.HexDump(buffer, position, 60))
                Dim flags As RecordFlags
                Dim valueStart As Integer
                Dim key As Byte()
                Dim keyOffset, keyStart, valueOffset As Integer
                Dim value, raw As Byte()
                size = CInt(BitConverter.ToUInt32(buffer, position + 0))
                If size = 0 Then
                    Return Nothing
                End If
                keyOffset = BitConverter.ToUInt16(buffer, position + 4)
                keyStart = keyOffset + position
                keyLength = BitConverter.ToUInt16(buffer, position + 6)
                flags = CType(BitConverter.ToUInt16(buffer, position + 8), RecordFlags)
                If (flags And RecordFlags.EntryUnused) <> 0 Then
                    Return Nothing
                End If
                ' A key length of 1 marks a record with no key whose value runs from the key
                ' offset to the record end. For example, size 64 with key offset 16 gives a
                ' 48-byte value.
                If keyLength = 1 Then
                    valueStart = keyStart
                    valueLength = size - keyOffset
                    keyLength = 0
                Else
                    valueOffset = BitConverter.ToUInt16(buffer, position + 10)
                    valueStart = valueOffset + position
                    valueLength = BitConverter.ToUInt16(buffer, position + 12)
                    ' The value is clamped to the record. Size 64 with value offset 32 and a
                    ' stated length of 100 yields 32 bytes.
                    valueLength = Math.Min(valueLength, size - valueOffset)
                End If
                If valueLength < 0 Then
                    Return Nothing
                End If
                Telemetry.Log(StringLookup.Resolve(750735376), flags, keyLength, valueLength, size)
                key = New Byte() {}
                If (flags And RecordFlags.KeyNotPresent) = 0 Then
                    key = New Byte(keyLength - 1) {}
                    If keyLength > 0 Then
                        Array.Copy(buffer, keyStart, key, 0, keyLength)
                    End If
                End If
                value = New Byte(valueLength - 1) {}
                Array.Copy(buffer, valueStart, value, 0, valueLength)
                raw = New Byte(size - 1) {}
                Array.Copy(buffer, position, raw, 0, size)
                Return New IndexEntry() With {
                    .Key2 = key,
                    .Value = value,
                    .RawBytes = raw,
                    .Position = valueStart + baseOffset,
                    .Flags = flags,
                    .Length = size
                }
            Catch ex As Exception
                Return Nothing
            Finally
                position += size
            End Try
        End Function

        ''' <summary>
        ''' Reads records back to back from start. It stops at the end of the range or when a record
        ''' fails to advance the position, as with a zero size. Unused or failed records are skipped
        ''' but still stepped over.
        ''' </summary>
        Friend Shared Function ParseRecords(buffer As Byte(), start As Integer, length As Integer, baseOffset As Integer) As RecordBlock
            Dim block As New RecordBlock()
            Dim position As Integer = start
            While position < start + length
                Dim previous As Integer = position
                Dim entry As IndexEntry = ReadEntry(buffer, position, baseOffset)
                If entry IsNot Nothing Then
                    block.Entries.Add(entry)
                End If
                If position <= previous Then
                    Exit While
                End If
            End While
            Return block
        End Function

        ''' <summary>
        ''' Each 4-byte index slot gives a record offset in its low 16 bits, relative to tableStart.
        ''' A slot of 0x00010058 points to tableStart + 88. Slots or records beyond limit end the
        ''' parse, and any exception returns the entries read so far.
        ''' </summary>
        Friend Shared Function ParseTable(buffer As Byte(), tableStart As Integer, indexStart As Integer, count As Integer, baseOffset As Integer, limit As Long) As RecordBlock
            Dim block As New RecordBlock()
            Try
                Dim indexPosition As Integer
                Dim entry As IndexEntry
                For i As Integer = 0 To count - 1
                    indexPosition = indexStart + 4 * i
                    If indexPosition > limit Then
                        Return block
                    End If
                    Dim position As Integer = CInt(tableStart + (BitConverter.ToUInt32(buffer, indexPosition) And 65535))
                    If position > limit Then
                        Return block
                    End If
                    entry = ReadEntry(buffer, position, baseOffset)
                    If entry IsNot Nothing Then
                        block.Entries.Add(entry)
                    End If
                Next
            Catch ex As Exception
            End Try
            Return block
        End Function

        Public Sub Dump(title As String)
            Telemetry.Log(StringLookup.Resolve(750669599), title)
            For i As Integer = 0 To Me.Entries.Count - 1
                Me.Entries(i).Dump(String.Format(StringLookup.Resolve(750735784), title, i), True, True, True)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Generation-stamped map. Set(5,"a",3) followed by Set(5,"b",3) keeps "a" because the
    ''' generation must be strictly greater, and Set(5,"c",4) then replaces it with "c".
    ''' </summary>
    Friend NotInheritable Class KeyedTable(Of T0, T1)
        Private Map As New Dictionary(Of T0, Slot(Of T1))()

        Friend Sub [Set](key As T0, value As T1, generation As ULong)
            Dim current As Slot(Of T1) = Nothing
            If Me.Map.TryGetValue(key, current) Then
                If generation > current.Generation Then
                    current.Value = value
                    current.Generation = generation
                End If
            Else
                Me.Map.Add(key, New Slot(Of T1)(value, generation))
            End If
        End Sub

        Friend Sub ForEach(visitor As KeyedVisitor)
            For Each pair As KeyValuePair(Of T0, Slot(Of T1)) In Me.Map
                visitor.Invoke(pair.Key, pair.Value.Value, pair.Value.Generation)
            Next
        End Sub

        ''' <summary>
        ''' Returns the stored value regardless of its generation. On a miss, value is left at the
        ''' type's default.
        ''' </summary>
        Friend Function TryGet(key As T0, ByRef value As T1) As Boolean
            value = Nothing
            Dim current As Slot(Of T1) = Nothing
            If Me.Map.TryGetValue(key, current) Then
                value = current.Value
                Return True
            Else
                Return False
            End If
        End Function

        Friend Function ContainsKey(key As T0) As Boolean
            Return Me.Map.ContainsKey(key)
        End Function

        Friend Delegate Sub KeyedVisitor(key As T0, value As T1, generation As ULong)
    End Class

    ''' <summary>
    ''' Maps one band of a V3 volume: Id is the band, Start the physical cluster it begins at, and
    ''' Count its length in clusters, which VolumeContext.Dump multiplies by the cluster size.
    ''' </summary>
    Friend Structure ExtentRange
        Public Id As Long
        Public Start As Long
        Public Count As Long

        Public Overrides Function ToString() As String
            Return String.Format(StringLookup.Resolve(750735555), Me.Id, Me.Start, Me.Count)
        End Function
    End Structure
End Class
