' Finds volume checkpoint records in raw device data and rebuilds files and folders from them.
' Submit scans each buffer in 512-byte steps and queues a 65536-byte read wherever one of two
' record signatures matches. Reset later replays those records through RecoverV1Record or
' RecoverV3Record, which pick a VolumeContext and parse the record's row table into versioned maps
' of names, parent links, object extents and file bindings. SetIdle turns each context's maps into
' a folder tree under the root. File data is read on demand through ObjectBinding, which walks
' extent rows into sorted ranges, and VolumeFile, which maps V3 logical blocks to physical ones.
Imports System.Runtime.CompilerServices
Imports System.Text

Partial Friend NotInheritable Class RefsScanner
    Inherits ScopedBase
    Implements IScanner

    ''' <summary>
    ''' One context per distinct (kind, offset) pair, filled by GetContext. SetIdle builds one
    ''' volume folder per entry, in dictionary enumeration order.
    ''' </summary>
    Private contextMap As New Dictionary(Of TableKey, VolumeContext)()
    ''' <summary>
    ''' Generation of the record being parsed, set by RecoverV1Record or RecoverV3Record before
    ''' ParseCheckpoint runs. Every Put into nameMap, objectMap and recordMap, and every BindExtent,
    ''' is stamped with it, so a value from a newer record replaces an older one whatever order the
    ''' records are replayed in.
    ''' </summary>
    Private generation As ULong
    ''' <summary>
    ''' Block number the current record gives for itself. RecoverV1Record uses it to derive the
    ''' volume start, and AddFileEntry stores it as the block that holds a file's stream row.
    ''' </summary>
    Private baseBlock As Long
    ''' <summary>
    ''' sliceOne to sliceThree are read only by RecoverV3Record (bytes 40, 48 and 56) and are reset
    ''' to zero for V1 records. They decide the block-size vote and must follow baseBlock as +1, +2
    ''' and +3 unless sliceOne is zero.
    ''' </summary>
    Private sliceOne As Long
    Private sliceTwo As Long
    Private sliceThree As Long
    ''' <summary>
    ''' These three values are set here and only returned by the overrides below; nothing in this
    ''' class changes them.
    ''' </summary>
    Private mediaKind As Levels.ChunkMap = Levels.ChunkMap.Ready
    Private fileSystem As TimeConversion.FileSystemType = TimeConversion.FileSystemType.ReFS
    Private isReadOnly As Boolean = False
    ''' <summary>
    ''' Returned by CreateRoot. SetIdle clears and refills its Subdirs on every call.
    ''' </summary>
    Private rootNode As ObjectNode
    Private label As String
    ''' <summary>
    ''' Holds the last buffer given to Submit.
    ''' </summary>
    Private blockBuffer As Byte()

    ''' <summary>
    ''' Also used as the first half of the context key, so a V1 and a V3 context at the same offset
    ''' stay separate.
    ''' </summary>
    Friend Enum VolumeVersion As ULong
        V1 = 0
        V3 = 1
    End Enum

    ''' <summary>
    ''' The root is built on a V1 context with offset Long.MinValue that is created directly and
    ''' never added to contextMap, so SetIdle never turns it into a volume folder.
    ''' </summary>
    Public Sub New(host As HostContext, device As StorageDevice2, depth As Integer)
        MyBase.New(host, device, depth)
        Dim root As New ObjectNode(New VolumeContext(Me, VolumeVersion.V1, Long.MinValue))
        root.SetName(StringResolver.Lookup(-2108085272))
        rootNode = root
        label = StringResolver.Lookup(-2108153843)
    End Sub

    ''' <summary>
    ''' Returns the same context for repeated (kind, offset) pairs. All records that agree on where
    ''' their volume lies therefore fill one set of maps, and a duplicate pair never adds a second
    ''' entry.
    ''' </summary>
    Private Function GetContext(kind As VolumeVersion, offset As Long) As VolumeContext
        Dim context As VolumeContext = Nothing
        Dim key As TableKey
        key.contextKind = kind
        key.offset = offset
        If contextMap.TryGetValue(key, context) Then
            Return context
        Else
            context = New VolumeContext(Me, kind, offset)
            contextMap.Add(key, context)
            Return context
        End If
    End Function

    ''' <summary>
    ''' Reads four little-endian 64-bit values at offset+0, +8, +32 and +40. The first two must be
    ''' nonzero, the third exactly 1 and the fourth 0. Data ending less than 48 bytes after offset
    ''' throws IndexOutOfRangeException, which Submit catches.
    ''' </summary>
    Friend Shared Function IsValidCheckpoint(data As Byte(), offset As Long) As Boolean
        Dim index As Integer = CInt(offset + 0)
        If (CULng(data(index)) Or CULng(data(index + 1)) << 8 Or CULng(data(index + 2)) << 16 Or CULng(data(index + 3)) << 24 Or CULng(data(index + 4)) << 32 Or CULng(data(index + 5)) << 40 Or CULng(data(index + 6)) << 48 Or CULng(data(index + 7)) << 56) = 0 Then
            Return False
        End If
        index = CInt(offset + 8)
        If (CULng(data(index)) Or CULng(data(index + 1)) << 8 Or CULng(data(index + 2)) << 16 Or CULng(data(index + 3)) << 24 Or CULng(data(index + 4)) << 32 Or CULng(data(index + 5)) << 40 Or CULng(data(index + 6)) << 48 Or CULng(data(index + 7)) << 56) = 0 Then
            Return False
        End If
        index = CInt(offset + 32)
        If (CULng(data(index)) Or CULng(data(index + 1)) << 8 Or CULng(data(index + 2)) << 16 Or CULng(data(index + 3)) << 24 Or CULng(data(index + 4)) << 32 Or CULng(data(index + 5)) << 40 Or CULng(data(index + 6)) << 48 Or CULng(data(index + 7)) << 56) <> 1 Then
            Return False
        End If
        index = CInt(offset + 40)
        If (CULng(data(index)) Or CULng(data(index + 1)) << 8 Or CULng(data(index + 2)) << 16 Or CULng(data(index + 3)) << 24 Or CULng(data(index + 4)) << 32 Or CULng(data(index + 5)) << 40 Or CULng(data(index + 6)) << 48 Or CULng(data(index + 7)) << 56) <> 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Treats bytes 0..7 as the record's own block number and bytes 8..15 as its generation. It
    ''' derives the volume start from a fixed 16384-byte block and parses the record into that
    ''' volume's context. The return value is ignored by Reset.
    ''' </summary>
    Friend Function RecoverV1Record(record As TimeConversion.ScanBuffer) As Boolean
        Dim data As Byte() = record.Data
        baseBlock = BitConverter.ToInt64(data, 0)
        sliceOne = 0
        sliceTwo = 0
        sliceThree = 0
        generation = CULng(data(8)) Or CULng(data(9)) << 8 Or CULng(data(10)) << 16 Or CULng(data(11)) << 24 Or CULng(data(12)) << 32 Or CULng(data(13)) << 40 Or CULng(data(14)) << 48 Or CULng(data(15)) << 56
        Dim location As Long
        Try
            ' Example: a record found at offset 11010048 that names block 32 gives 11010048 -
            ' 32*16384 = 10485760, the volume start. If the product overflows a Long, VB throws
            ' OverflowException and the record is rejected by the Catch.
            location = record.Offset - baseBlock * 16384
            TraceLog.WriteToFile(StringResolver.Lookup(-2108153840), location, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Catch ex As Exception
            Return False
        End Try

        ' The location becomes the context key, so every V1 record that resolves to the same start
        ' shares one context.
        Return ParseCheckpoint(GetContext(VolumeVersion.V1, location), data)
    End Function

    ''' <summary>
    ''' Checks four fixed bytes at offset. Fewer than four remaining bytes throws
    ''' IndexOutOfRangeException, which Submit catches.
    ''' </summary>
    Friend Shared Function HasMagicSignature(data As Byte(), offset As Long) As Boolean
        If data(offset + 0) <> &H4D OrElse
            data(offset + 1) <> &H53 OrElse
            data(offset + 2) <> &H42 OrElse
            data(offset + 3) <> &H2B Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads the record's block number and three following block numbers from bytes 32..63, casts a
    ''' vote for the volume's block size and reads the generation from bytes 16..23. The record is
    ''' parsed only if its slice numbers are consecutive after baseBlock or sliceOne is zero. Unlike
    ''' V1, the context is keyed by the 32-bit value at byte 12, not by a derived volume start.
    ''' </summary>
    Friend Function RecoverV3Record(record As TimeConversion.ScanBuffer) As Boolean
        Dim data As Byte() = record.Data
        baseBlock = BitConverter.ToInt64(data, 32)
        sliceOne = BitConverter.ToInt64(data, 40)
        sliceTwo = BitConverter.ToInt64(data, 48)
        sliceThree = BitConverter.ToInt64(data, 56)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108153660), baseBlock, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Every V3 record with the same value here shares one context. GetBaseOffset returns 0 for
        ' V3, so this key never shifts reads.
        Dim sectionSize As Long = BitConverter.ToUInt32(data, 12)
        Dim context As VolumeContext = GetContext(VolumeVersion.V3, sectionSize)
        ' Votes 16384 when any slice is zero and 4096 otherwise. _entries counts votes per size,
        ' Timestamp holds the highest count, Checksum the size that reached it first and Flags the
        ' total votes. Example: a zero-slice record, then two nonzero ones: 16384 leads 1 to 0, a
        ' 1 to 1 tie keeps 16384 because the test is strict, and the third record moves Checksum
        ' to 4096 with count 2.
        If sliceOne = 0 Or sliceTwo = 0 Or sliceThree = 0 Then
            Dim votes As Long = 0
            If Not context.extentTable._entries.TryGetValue(16384L, votes) Then votes = 0
            votes += 1
            If votes > context.extentTable.Timestamp Then
                context.extentTable.Timestamp = votes
                context.extentTable.Checksum = 16384L
            End If
            context.extentTable._entries(16384L) = votes
            context.extentTable.Flags += 1
        Else
            Dim votes As Long = 0
            If Not context.extentTable._entries.TryGetValue(4096L, votes) Then votes = 0
            votes += 1
            If votes > context.extentTable.Timestamp Then
                context.extentTable.Timestamp = votes
                context.extentTable.Checksum = 4096L
            End If
            context.extentTable._entries(4096L) = votes
            context.extentTable.Flags += 1
        End If

        ' Stored in the shared field before ParseCheckpoint, so all maps written for this record
        ' carry this value.
        generation = CULng(data(16)) Or CULng(data(17)) << 8 Or CULng(data(18)) << 16 Or CULng(data(19)) << 24 Or CULng(data(20)) << 32 Or CULng(data(21)) << 40 Or CULng(data(22)) << 48 Or CULng(data(23)) << 56
        TraceLog.WriteToFile(StringResolver.Lookup(-2108153647), baseBlock, sliceOne, sliceTwo, sliceThree, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Only blockIndex, region and remainder are derived here, and they are only logged;
        ' nothing below reads them.
        Dim blockSize As Long = 4096
        Dim blockIndex As Long = record.Offset \ blockSize
        TraceLog.WriteToFile(StringResolver.Lookup(-2108153722), blockIndex, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim region As Long = baseBlock \ 65536
        Dim remainder As Long = baseBlock Mod 4096
        TraceLog.WriteToFile(StringResolver.Lookup(-2108153703), baseBlock, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108152964), region, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108153001), remainder, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108153046), blockIndex - remainder, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim location As Long
        Try
            ' Uses the block size voted so far, which can still change as later records are
            ' replayed. The result is only logged for V3. The Catch turns an overflowing product
            ' into a rejected record.
            location = record.Offset - baseBlock * context.GetBlockSize()
            TraceLog.WriteToFile(StringResolver.Lookup(-2108153840), location, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Catch ex As Exception
            TraceLog.WriteToFile(StringResolver.Lookup(-2108153075), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return False
        End Try
        TraceLog.WriteToFile(StringResolver.Lookup(-2108152841), sectionSize, generation, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Example: baseBlock 500 passes with slices 501, 502 and 503 and fails with 501, 502 and
        ' 600. A zero sliceOne passes whatever the other two hold.
        If sliceOne <> 0 And (sliceOne <> baseBlock + 1 Or sliceTwo <> baseBlock + 2 Or sliceThree <> baseBlock + 3) Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108152870), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return False
        Else
            Return ParseCheckpoint(context, data)
        End If
    End Function

    ''' <summary>
    ''' Locates and reads the row index of a 16384-byte checkpoint record. After the kind's header
    ''' (48 or 80 bytes), a 32-bit offset relative to that header gives tableStart. The index start
    ''' and row count sit at tableStart+16 and +20. ReadTable also uses this for child blocks.
    ''' </summary>
    Friend Shared Function ParseEntryTable(data As Byte(), context As VolumeContext) As EntryTable
        TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), TraceLog.HexDump(data, CInt(context.GetRecordSize())), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim tableStart, indexStart, indexCount As Integer
        Try
            ' Example for V3: a value of 40 at byte 80 gives tableStart 120. A value of 200 at
            ' byte 136 then gives indexStart 320. A sum too large for an Integer throws
            ' OverflowException, and any read past the buffer is caught here, so Nothing is
            ' returned.
            tableStart = CInt(BitConverter.ToUInt32(data, context.GetHeaderSize()) + context.GetHeaderSize())
            Dim dataStart As Integer = CInt(BitConverter.ToUInt32(data, tableStart + 0) + tableStart)
            Dim dataEnd As Integer = CInt(BitConverter.ToUInt32(data, tableStart + 4) + tableStart)
            indexStart = CInt(BitConverter.ToUInt32(data, tableStart + 16) + tableStart)
            indexCount = CInt(BitConverter.ToUInt32(data, tableStart + 20))
        Catch ex As Exception
            Return Nothing
        End Try
        ' The record size is the limit, so no index slot or row position past 16384 is followed.
        Return EntryTable.ReadIndexEntries(data, tableStart, indexStart, indexCount, 0, context.GetRecordSize())
    End Function

    ''' <summary>
    ''' Parses one checkpoint into the context. It returns False only when no row could be read; the
    ''' result does not depend on the rows below. V3 checkpoints whose rows all look like object
    ''' records feed recordMap. Otherwise each row is sorted by the 32-bit type at the start of its
    ''' key.
    ''' </summary>
    Private Function ParseCheckpoint(context As VolumeContext, data As Byte()) As Boolean
        Dim entry As RawEntry
        Dim keyType As UInteger
        Dim table As EntryTable = ParseEntryTable(data, context)
        If table Is Nothing Then
            Return False
        ElseIf table.entries.Count = 0 Then
            Return False
        Else
            Dim parentId As Long = 0
            If context.kind = VolumeVersion.V3 Then
                ' Bytes 72..79 sit inside the 80-byte V3 header. They are the object id that
                ' AddFileEntry and AddParentV3 attach this checkpoint's rows to. V1 leaves it 0,
                ' and AddFileEntry reads its own parent instead.
                parentId = CLng(CULng(data(72)) Or CULng(data(73)) << 8 Or CULng(data(74)) << 16 Or CULng(data(75)) << 24 Or CULng(data(76)) << 32 Or CULng(data(77)) << 40 Or CULng(data(78)) << 48 Or CULng(data(79)) << 56)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108152900), parentId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
            ' AndAlso keeps V1 checkpoints out of ParseObjectTable. A False result can still leave
            ' some rows already put into recordMap, and the row loop below then runs over the same
            ' table.
            If context.kind >= VolumeVersion.V3 AndAlso ParseObjectTable(context, table) Then
                Return True
            Else
                ' Counts each checkpoint that reaches the row loop.
                SetBusyCount(GetBusyCount() + 1)
                For i As Integer = 0 To table.entries.Count - 1
                    entry = table.entries(i)
                    ' Keys shorter than four bytes have no type and are skipped.
                    If entry.keyBytes.Length >= 4 Then
                        keyType = BitConverter.ToUInt32(entry.keyBytes, 0)
                        Select Case keyType
                            ' Type 65584 rows carry a UTF-16 name after the four type bytes, and
                            ' their value holds the file's nested rows.
                            Case 65584
                                Dim fileName As String = Helpers.SanitizeFileName(Encoding.Unicode.GetString(entry.keyBytes, 4, entry.keyBytes.Length - 4))
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108073446), fileName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                AddFileEntry(context, entry, fileName, CULng(parentId))
                            ' Type 131120 rows carry a name for the object id held in the value;
                            ' where the id sits depends on the kind.
                            Case 131120
                                Dim folderName As String = Helpers.SanitizeFileName(Encoding.Unicode.GetString(entry.keyBytes, 4, entry.keyBytes.Length - 4))
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108073446), folderName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                Select Case context.kind
                                    Case VolumeVersion.V1
                                        AddNameV1(context, entry.valueBytes, folderName)
                                    Case VolumeVersion.V3
                                        AddNameV3(context, entry.valueBytes, folderName)
                                    Case Else
                                        Throw New Helpers.EngineException()
                                End Select
                            ' A type 16 row is a parent link only when the key is exactly the four
                            ' type bytes.
                            Case 16
                                If entry.keyBytes.Length = 4 Then
                                    Select Case context.kind
                                        Case VolumeVersion.V1
                                            AddParentV1(context, entry)
                                        Case VolumeVersion.V3
                                            AddParentV3(context, entry, CULng(parentId))
                                        Case Else
                                            Throw New Helpers.EngineException()
                                    End Select
                                End If
                            ' Other types are only logged, once as hex and once as text.
                            Case Else
                                If entry.keyBytes.Length > 4 Then
                                    TraceLog.WriteToFile(StringResolver.Lookup(-2108153247), entry.entryFlags, keyType, BitConverter.ToString(entry.keyBytes, 4, entry.keyBytes.Length - 4), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    TraceLog.WriteToFile(StringResolver.Lookup(-2108153247), entry.entryFlags, keyType, Helpers.SanitizeFileName(Encoding.Unicode.GetString(entry.keyBytes, 4, entry.keyBytes.Length - 4)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                Else
                                    TraceLog.WriteToFile(StringResolver.Lookup(-2108153273), entry.entryFlags, keyType, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                End If
                        End Select
                    End If
                Next
                TraceLog.WriteToFile(StringResolver.Lookup(-2108153303), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Accepts only rows with a 16-byte key and a 160-byte value whose first 16 bytes repeat the
    ''' key. Each accepted row goes into recordMap under its first 8 bytes. It returns True only if
    ''' every row passed, but accepted rows are stored even when it returns False.
    ''' </summary>
    Private Function ParseObjectTable(context As VolumeContext, table As EntryTable) As Boolean
        Dim entry As RawEntry
        Dim i, j As Integer
        Dim result As Boolean = True
        Dim keysMatch As Boolean
        Dim record As NodeRecord
        For i = 0 To table.entries.Count - 1
            entry = table.entries(i)
            If entry.keyBytes.Length <> 16 Or entry.valueBytes.Length <> 160 Then
                result = False
            Else
                keysMatch = True
                ' Compares all 16 bytes without stopping early; a single differing byte rejects
                ' the row.
                For j = 0 To 15
                    keysMatch = keysMatch And (entry.keyBytes(j) = entry.valueBytes(j))
                Next
                If Not keysMatch Then
                    result = False
                Else
                    ' extentStart (byte 144) is what ReadMapped adds to a block's slot for bands
                    ' of 2 and above. extentCount (byte 152) is only logged.
                    record.objectKey = BitConverter.ToInt64(entry.valueBytes, 0)
                    record.extentStart = BitConverter.ToInt64(entry.valueBytes, 144)
                    record.extentCount = BitConverter.ToInt64(entry.valueBytes, 152)
                    context.recordMap.Put(record.objectKey, record, generation)
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108153118), record, generation, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Turns one file row into a versioned binding. It parses the row's value into nested rows,
    ''' takes times from the first, finds the stream row, and reads the size from bytes 52..67 of
    ''' the stream row. The stream bytes are hashed so an identical stream with the same name and
    ''' owner is not bound twice. A new binding gets a ProxyWrapper whose extent points back at the
    ''' stream row.
    ''' </summary>
    Private Sub AddFileEntry(context As VolumeContext, entry As RawEntry, name As String, parentId As ULong)
        Dim streamData As Byte()
        ' Passing the row's own valueOffset as the base keeps each nested row's valueOffset
        ' relative to the checkpoint record, which the extent below needs.
        Dim table As EntryTable = EntryTable.ReadEntries(entry.valueBytes, 0, entry.valueBytes.Length, CInt(entry.valueOffset))
        table.LogEntries(StringResolver.Lookup(-2108153150))
        Dim binding As ObjectBinding
        Dim candidate, item As RawEntry
        Dim bindings As Dictionary(Of String, ObjectBinding)
        ' Throws ArgumentOutOfRangeException when no nested row was read; Reset catches it as an
        ' ArgumentException and drops the record.
        Dim header As Byte() = table.entries(0).valueBytes
        streamData = Nothing
        candidate = Nothing
        Dim streamKey As CacheKey
        Dim targets As List(Of ProxyWrapper)
        Dim listKind As ObjectBinding.ExtentInfo.ListType
        Dim fileSize As Long
        Dim modifyTime As ULong
        Dim isNew As Boolean
        Dim existing As List(Of ProxyWrapper)
        Dim other As ObjectBinding
        Dim extent As ObjectBinding.ExtentInfo
        Dim proxy As ProxyWrapper
        ' Both key strings are tested on every row without stopping, so when several rows match,
        ' the last one sets the stream and the list kind.
        For i As Integer = 0 To table.entries.Count - 1
            item = table.entries(i)
            Dim hexKey As String = item.GetHexKey()
            If hexKey = StringResolver.Lookup(-2108153133) Then
                streamData = item.valueBytes
                candidate = item
                listKind = ObjectBinding.ExtentInfo.ListType.NoList
            End If
            If hexKey = StringResolver.Lookup(-2108153213) Then
                streamData = item.valueBytes
                candidate = item
                listKind = ObjectBinding.ExtentInfo.ListType.HasList
            End If
        Next
        ' With no matching key, a table of exactly two rows uses its second row as the stream, and
        ' listKind keeps its default, NoList. Any other count drops the file.
        If streamData Is Nothing Then
            If table.entries.Count = 2 Then
                candidate = table.entries(1)
                streamData = table.entries(1).valueBytes
                TraceLog.WriteToFile(StringResolver.Lookup(-2108152461), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                TraceLog.WriteToFile(StringResolver.Lookup(-2108152496), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
        End If
        Dim allocated As Long
        Dim createTime As ULong
        ' 68 bytes are needed for the two 64-bit reads at 52 and 60.
        If streamData.Length < 68 Then
            Return
        End If
        allocated = BitConverter.ToInt64(streamData, 52)
        fileSize = BitConverter.ToInt64(streamData, 60)
        ' A header shorter than 8 or 16 bytes throws inside these Try blocks and leaves the time
        ' at 0 instead of dropping the file.
        Try
            createTime = CULng(header(0)) Or CULng(header(1)) << 8 Or CULng(header(2)) << 16 Or CULng(header(3)) << 24 Or CULng(header(4)) << 32 Or CULng(header(5)) << 40 Or CULng(header(6)) << 48 Or CULng(header(7)) << 56
        Catch ex As Exception
        End Try
        Try
            modifyTime = CULng(header(8)) Or CULng(header(9)) << 8 Or CULng(header(10)) << 16 Or CULng(header(11)) << 24 Or CULng(header(12)) << 32 Or CULng(header(13)) << 40 Or CULng(header(14)) << 48 Or CULng(header(15)) << 56
        Catch ex As Exception
        End Try
        ' V1 checkpoints carry the parent in the file's own header at byte 40, which replaces the
        ' 0 passed in.
        If context.kind = VolumeVersion.V1 Then
            If header.Length < 48 Then
                Return
            End If
            parentId = CULng(BitConverter.ToInt64(header, 40))
        End If
        TraceLog.WriteToFile(StringResolver.Lookup(-2108152516), parentId, fileSize, allocated, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        streamKey = CacheKey.Empty
        ' The key is a hash of the full stream row, so the same stream bytes found in several
        ' checkpoints give the same key.
        ChecksumSelfTest.NativeHash(streamData, 0, streamData.Length, streamKey.Low, streamKey.High)
        isNew = True
        existing = Nothing
        ' A match needs the same stream hash, name and owner. The same name and owner with a
        ' different stream falls through and adds another version to the existing binding.
        If context.pendingBinds.TryGetValue(streamKey, existing) Then
            For k As Integer = 0 To existing.Count - 1
                other = DirectCast(existing(k)._group, ObjectBinding)
                If other.GetName() = name AndAlso other.ownerId = parentId Then
                    isNew = False
                    Exit For
                End If
            Next
        End If
        If isNew Then
            binding = Nothing
            bindings = Nothing
            ' Bindings are grouped by owner id and then by name. SetIdle later attaches each group
            ' to the folder node for that id.
            If Not context.bindingsByObject.TryGetValue(parentId, bindings) Then
                bindings = New Dictionary(Of String, ObjectBinding)()
                context.bindingsByObject.Add(parentId, bindings)
            End If
            If Not bindings.TryGetValue(name, binding) Then
                binding = New ObjectBinding(Me)
                binding.SetName(name)
                binding.ownerId = parentId
                bindings.Add(name, binding)
            End If
            ' The extent points back into the checkpoint: block baseBlock of this record, at the
            ' stream row's offset inside it, for the row's length. OpenCore reads it from
            ' extentNumber * blockSize + startOffset.
            extent = New ObjectBinding.ExtentInfo(context, baseBlock, candidate.valueOffset, candidate.valueBytes.Length)
            extent.listKind = listKind
            Dim wrapper As New ProxyWrapper(binding)
            wrapper.Extent = extent
            wrapper.SetSize(fileSize)
            wrapper.SetCreateTime(CLng(createTime))
            wrapper.SetModifyTime(CLng(modifyTime))
            proxy = wrapper
            ' The version key is the generation paired with the modify time; BindExtent drops a
            ' repeated pair.
            binding.BindExtent(proxy, modifyTime, generation)
            targets = Nothing
            ' Registers the proxy under the stream hash so later duplicates are caught by the
            ' check above.
            If Not context.pendingBinds.TryGetValue(streamKey, targets) Then
                targets = New List(Of ProxyWrapper)()
                context.pendingBinds.Add(streamKey, targets)
            End If
            targets.Add(proxy)
            SetBusyCount(GetBusyCount() + 1)
        End If
    End Sub

    ''' <summary>
    ''' V1 name rows keep the object id in value bytes 0..7. Values shorter than 8 bytes are
    ''' ignored.
    ''' </summary>
    Private Sub AddNameV1(context As VolumeContext, value As Byte(), name As String)
        Dim objectId As ULong
        If value.Length < 8 Then
            Return
        End If
        TraceLog.WriteToFile(StringResolver.Lookup(-2108152332), CULng(value(0)) Or CULng(value(1)) << 8 Or CULng(value(2)) << 16 Or CULng(value(3)) << 24 Or CULng(value(4)) << 32 Or CULng(value(5)) << 40 Or CULng(value(6)) << 48 Or CULng(value(7)) << 56, name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        objectId = CULng(value(0)) Or CULng(value(1)) << 8 Or CULng(value(2)) << 16 Or CULng(value(3)) << 24 Or CULng(value(4)) << 32 Or CULng(value(5)) << 40 Or CULng(value(6)) << 48 Or CULng(value(7)) << 56
        ' The ref count grows only for an id that neither map has seen, so an object named and
        ' linked several times counts once.
        If Not (context.objectMap.HasKey(objectId) Or context.nameMap.HasKey(objectId)) Then
            SetRefCount(GetRefCount() + 1)
        End If
        ' Put keeps the name from the highest generation. An equal or older generation leaves the
        ' stored name as it is.
        context.nameMap.Put(objectId, name, generation)
    End Sub

    ''' <summary>
    ''' V3 name rows keep the object id in value bytes 8..15, so 16 bytes are required. The value is
    ''' also dumped to the log.
    ''' </summary>
    Private Sub AddNameV3(context As VolumeContext, value As Byte(), name As String)
        Dim objectId As ULong
        If value.Length < 16 Then
            Return
        End If
        objectId = CULng(value(8)) Or CULng(value(9)) << 8 Or CULng(value(10)) << 16 Or CULng(value(11)) << 24 Or CULng(value(12)) << 32 Or CULng(value(13)) << 40 Or CULng(value(14)) << 48 Or CULng(value(15)) << 56
        TraceLog.WriteToFile(StringResolver.Lookup(-2108152332), objectId, name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), TraceLog.HexDump(value), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        If Not (context.objectMap.HasKey(objectId) Or context.nameMap.HasKey(objectId)) Then
            SetRefCount(GetRefCount() + 1)
        End If
        context.nameMap.Put(objectId, name, generation)
    End Sub

    ''' <summary>
    ''' Reads the nested rows of a V1 parent-link row. The child id is at byte 40 of row 0 and the
    ''' parent id at byte 12 of row 3, so at least four rows and 48 and 20 bytes are required. The
    ''' pair goes into objectMap under the record's generation.
    ''' </summary>
    Private Sub AddParentV1(context As VolumeContext, entry As RawEntry)
        Dim table As EntryTable = EntryTable.ReadEntries(entry.valueBytes, 0, entry.valueBytes.Length, CInt(entry.valueOffset))
        TraceLog.WriteToFile(StringResolver.Lookup(-2108152363), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        table.LogEntries(StringResolver.Lookup(-2108152393))
        Dim childId, parentId As ULong
        If table.entries.Count < 4 OrElse table.entries(0).valueBytes.Length < 48 OrElse table.entries(3).valueBytes.Length < 20 Then
            Return
        End If
        childId = CULng(BitConverter.ToInt64(table.entries(0).valueBytes, 40))
        parentId = CULng(BitConverter.ToInt64(table.entries(3).valueBytes, 12))
        TraceLog.WriteToFile(StringResolver.Lookup(-2108152448), childId, parentId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        If Not (context.objectMap.HasKey(childId) Or context.nameMap.HasKey(childId)) Then
            SetRefCount(GetRefCount() + 1)
        End If
        context.objectMap.Put(childId, parentId, generation)
    End Sub

    ''' <summary>
    ''' For V3 the child is the object id from the checkpoint header, passed in by ParseCheckpoint.
    ''' The parent is at byte 20 of nested row 3, which must be at least 28 bytes long.
    ''' </summary>
    Private Sub AddParentV3(context As VolumeContext, entry As RawEntry, childId As ULong)
        Dim table As EntryTable = EntryTable.ReadEntries(entry.valueBytes, 0, entry.valueBytes.Length, CInt(entry.valueOffset))
        TraceLog.WriteToFile(StringResolver.Lookup(-2108152363), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        table.LogEntries(StringResolver.Lookup(-2108152393))
        Dim parentId As ULong
        If table.entries.Count < 4 OrElse table.entries(3).valueBytes.Length < 28 Then
            Return
        End If
        parentId = CULng(BitConverter.ToInt64(table.entries(3).valueBytes, 20))
        TraceLog.WriteToFile(StringResolver.Lookup(-2108152448), childId, parentId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        If Not (context.objectMap.HasKey(childId) Or context.nameMap.HasKey(childId)) Then
            SetRefCount(GetRefCount() + 1)
        End If
        context.objectMap.Put(childId, parentId, generation)
    End Sub

    Friend Overrides Function GetDeviceStatus() As Levels.ChunkMap
        Return mediaKind
    End Function

    Friend Overrides Function GetStatusCode() As TimeConversion.FileSystemType
        Return fileSystem
    End Function

    Friend Overrides Function CanWrite() As Boolean
        Return isReadOnly
    End Function

    Protected Overrides Function CreateRoot() As Views.FolderNode
        Return rootNode
    End Function

    Friend Overrides Function GetName() As String
        Return label
    End Function

    ''' <summary>
    ''' SetIdle rebuilds the tree from the maps before the status is logged.
    ''' </summary>
    Friend Overrides Sub ReportStatus(status As TimeConversion.ScanStatus)
        SetIdle(True)
        LogStatus(status)
    End Sub

    ''' <summary>
    ''' Only logs two version bytes at offset+40 and +41. It does so when the four ASCII bytes at
    ''' offset+3 equal the string used as this scanner's label and those at offset+16 match a second
    ''' string.
    ''' </summary>
    Private Sub LogBootSector(data As Byte(), offset As Long)
        If Encoding.ASCII.GetString(data, CInt(offset + 3), 4) = StringResolver.Lookup(-2108153843) AndAlso Encoding.ASCII.GetString(data, CInt(offset + 16), 4) = StringResolver.Lookup(-2108152726) Then
            Dim major As Byte = data(CInt(offset + 40))
            Dim minor As Byte = data(CInt(offset + 41))
            TraceLog.WriteToFile(StringResolver.Lookup(-2108152707), major, minor, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Tests every 512-byte step of the filled part of the buffer and queues a 65536-byte read for
    ''' each match; Reset parses them later. A step too close to the end throws inside the Try and
    ''' is skipped, and so are the remaining checks at that step.
    ''' </summary>
    Friend Overrides Sub Submit(buffer As TimeConversion.PinnedScanBuffer)
        blockBuffer = buffer.Buffer
        Dim length As Long = buffer.BytesWritten
        If length <> 0 Then
            For position As Long = 0 To length - 1 Step 512
                Try
                    If IsValidCheckpoint(blockBuffer, position) Then
                        ' Both tests run at every step, so one position can be queued both as V1
                        ' and as V3.
                        QueueIo(buffer, TimeConversion.SignatureKind.RefsV1, position, 65536, Nothing)
                    End If
                    If HasMagicSignature(blockBuffer, position) Then
                        QueueIo(buffer, TimeConversion.SignatureKind.RefsV3, position, 65536, Nothing)
                    End If
                    LogBootSector(blockBuffer, position)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replays the records queued at this scanner's depth in queue 3, in order, then sets
    ''' ReadyEvent. ArgumentException, IndexOutOfRangeException and OverflowException are caught
    ''' per record, for example from indexing an empty row list, from a row too short for a read or
    ''' from an id too large for a Long; the record is dropped and the next one read. An unknown
    ''' record kind throws EngineException out of the loop after earlier records have already
    ''' filled the maps.
    ''' </summary>
    Friend Overrides Sub Reset()
        ' The loop bound is taken once, so records added to the queue while this loop runs are not
        ' replayed.
        For i As Integer = 0 To GetHost()._nextQueues(3)(GetDepth()).Count - 1
            Dim record As TimeConversion.ScanBuffer = GetHost()._nextQueues(3)(GetDepth())(i)
            Try
                Select Case record.Kind
                    Case TimeConversion.SignatureKind.RefsV1
                        RecoverV1Record(record)
                    Case TimeConversion.SignatureKind.RefsV3
                        RecoverV3Record(record)
                    Case Else
                        Throw New Helpers.EngineException()
                End Select
            Catch ex As ArgumentException
            Catch ex As IndexOutOfRangeException
            Catch ex As OverflowException
            End Try
        Next
        ' Set only after the loop finishes normally; an EngineException from an unknown kind
        ' leaves the loop before this line.
        ReadyEvent.Set()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree from the maps on each call. Every id seen as a child, parent, named
    ''' object or file owner gets a folder node. Nodes hang under their parent, under the volume
    ''' node for parent 1536, or under an orphan node. Files are attached to their owner's node.
    ''' Empty orphan and volume nodes are left out.
    ''' </summary>
    Friend Overrides Sub SetIdle(idle As Boolean)
        ' Clearing first lets repeated calls rebuild the tree instead of adding duplicates.
        CreateRoot().Subdirs.Clear()
        Dim context As VolumeContext
        Dim volumeNode As ObjectNode
        Dim parentNode, orphanNode As ObjectNode
        Dim nodes As Dictionary(Of ULong, ObjectNode)
        Dim owner As ObjectNode
        For Each pair As KeyValuePair(Of TableKey, VolumeContext) In contextMap
            TraceLog.WriteToFile(StringResolver.Lookup(-2108152796), pair.Key.contextKind, pair.Key.offset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            pair.Value.LogState()
        Next
        For Each pair As KeyValuePair(Of TableKey, VolumeContext) In contextMap
            Dim visitedIds As HashSet(Of ULong)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108152607), pair.Key.contextKind, pair.Key.offset, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            context = pair.Value
            volumeNode = New ObjectNode(context)
            ' The number is the count of volumes already added, so numbering skips contexts that
            ' turned out empty.
            volumeNode.SetName(String.Format(StringResolver.Lookup(-2108094785), CreateRoot().Subdirs.Count))
            orphanNode = New ObjectNode(context)
            orphanNode.SetName(StringResolver.Lookup(-2108082290))
            nodes = New Dictionary(Of ULong, ObjectNode)()
            visitedIds = New HashSet(Of ULong)()
            ' Parents are collected too, so every parent id except 1536 has a node and nodes never
            ' lacks one a link points to.
            context.objectMap.ForEach(Sub(childId As ULong, parentId As ULong, version As ULong)
                                          visitedIds.Add(childId)
                                          visitedIds.Add(parentId)
                                      End Sub)
            context.nameMap.ForEach(Sub(objectId As ULong, objectName As String, version As ULong) visitedIds.Add(objectId))
            For Each objectId As ULong In context.bindingsByObject.Keys
                visitedIds.Add(objectId)
            Next
            ' Id 1536 is represented by volumeNode itself and gets no folder node of its own.
            visitedIds.Remove(1536UL)
            For Each objectId As ULong In visitedIds
                Dim node As New ObjectNode(context)
                Dim name As String = Nothing
                ' Objects with no name row are named by their id formatted as text.
                If context.nameMap.TryGetVersioned(objectId, name) Then
                    node.SetName(name)
                Else
                    node.SetName(objectId.ToString(StringResolver.Lookup(-2108051296)))
                End If
                nodes.Add(objectId, node)
            Next
            For Each item As KeyValuePair(Of ULong, ObjectNode) In nodes
                Dim objectId As ULong = item.Key
                Dim node As ObjectNode = item.Value
                Dim parentId As ULong = 0
                parentNode = Nothing
                ' An id with no parent link, or whose parent has no node, goes under orphanNode.
                ' Example: child 1793 linked to 1536 goes straight under the volume node.
                If context.objectMap.TryGetVersioned(objectId, parentId) Then
                    If parentId = 1536UL Then
                        parentNode = volumeNode
                    ElseIf Not nodes.TryGetValue(parentId, parentNode) Then
                        parentNode = Nothing
                    End If
                End If
                If parentNode Is Nothing Then
                    parentNode = orphanNode
                End If
                node.SetParent(parentNode)
                parentNode.Subdirs.Add(node)
            Next
            For Each group As KeyValuePair(Of ULong, Dictionary(Of String, ObjectBinding)) In context.bindingsByObject
                Dim ownerId As ULong = group.Key
                If ownerId = 1536UL Then
                    owner = volumeNode
                Else
                    ' Every bindingsByObject key except 1536 was added to visitedIds, so this
                    ' lookup finds a node.
                    owner = nodes(ownerId)
                End If
                For Each binding As ObjectBinding In group.Value.Values
                    binding.SetParent(owner)
                    owner.Files.Add(binding)
                Next
            Next
            ' The orphan folder is added only when something was placed in it.
            If orphanNode.Subdirs.Count > 0 Or orphanNode.Files.Count > 0 Then
                volumeNode.Subdirs.Add(orphanNode)
                orphanNode.SetParent(volumeNode)
            End If
            ' A context that produced no folders or files adds nothing under the root.
            If volumeNode.Subdirs.Count > 0 Or volumeNode.Files.Count > 0 Then
                CreateRoot().Subdirs.Add(volumeNode)
                volumeNode.SetParent(CreateRoot())
            End If
        Next
        FlattenTree()
    End Sub

    ''' <summary>
    ''' A dictionary in which each value carries the generation it was written with. Put keeps only
    ''' the highest generation per key, and reads return the payload without its version.
    ''' </summary>
    Friend NotInheritable Class VersionedMap(Of TKey, TValue)
        Friend Delegate Sub Visitor(key As TKey, value As TValue, version As ULong)

        Private entries As Dictionary(Of TKey, VersionedValue(Of TValue))

        Public Sub New()
            entries = New Dictionary(Of TKey, VersionedValue(Of TValue))()
        End Sub

        ''' <summary>
        ''' Example: Put(5, "a", 3) then Put(5, "b", 2) keeps "a"; a later Put(5, "c", 4) replaces
        ''' it with "c". The first Put for a key is stored whatever its version.
        ''' </summary>
        Friend Sub Put(key As TKey, value As TValue, version As ULong)
            Dim existing As VersionedValue(Of TValue) = Nothing
            If entries.TryGetValue(key, existing) Then
                If version > existing.version Then
                    existing.payload = value
                    existing.version = version
                    Return
                End If
            Else
                entries.Add(key, New VersionedValue(Of TValue)(value, version))
            End If
        End Sub

        ''' <summary>
        ''' Visits entries in dictionary order and passes each stored version along.
        ''' </summary>
        Friend Sub ForEach(visit As Visitor)
            For Each item As KeyValuePair(Of TKey, VersionedValue(Of TValue)) In entries
                visit.Invoke(item.Key, item.Value.payload, item.Value.version)
            Next
        End Sub

        ''' <summary>
        ''' Returns the newest stored payload. On a miss, value is set to the type's default.
        ''' </summary>
        Friend Function TryGetVersioned(key As TKey, ByRef value As TValue) As Boolean
            value = Nothing
            Dim existing As VersionedValue(Of TValue) = Nothing
            If entries.TryGetValue(key, existing) Then
                value = existing.payload
                Return True
            Else
                Return False
            End If
        End Function

        Friend Function HasKey(key As TKey) As Boolean
            Return entries.ContainsKey(key)
        End Function
    End Class

    ''' <summary>
    ''' A folder node whose owner is the scanner behind the given context.
    ''' </summary>
    Friend NotInheritable Class ObjectNode
        Inherits Views.FolderNode

        Public Sub New(context As VolumeContext)
            MyBase.New(context.owner)
        End Sub
    End Class

    ''' <summary>
    ''' Context key: kind first, then offset. Equals compares both fields with a non-short-circuit
    ''' And, which gives the same result here.
    ''' </summary>
    Private Structure TableKey
        Public contextKind As VolumeVersion
        Public offset As Long

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As TableKey = CType(obj, TableKey)
            Return contextKind = other.contextKind And offset = other.offset
        End Function

        ''' <summary>
        ''' Orders by kind first, so all V1 keys sort before V3 keys, then by offset.
        ''' </summary>
        Public Function CompareTo(other As TableKey) As Integer
            Dim result As Integer = contextKind.CompareTo(other.contextKind)
            If result <> 0 Then
                Return result
            Else
                Return offset.CompareTo(other.offset)
            End If
        End Function
    End Structure

    ''' <summary>
    ''' One object record from a V3 object table: its key, the first block of its extent, and a
    ''' block count that is only logged.
    ''' </summary>
    Friend Structure NodeRecord
        Public objectKey As Long
        Public extentStart As Long
        Public extentCount As Long

        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108150341), objectKey, extentStart, extentCount)
        End Function
    End Structure

    ''' <summary>
    ''' Row list read from a node. Rows are copied into their own arrays, so a table outlives the
    ''' buffer it was read from.
    ''' </summary>
    Friend NotInheritable Class EntryTable
        Friend entries As List(Of RawEntry)

        Public Sub New()
            entries = New List(Of RawEntry)()
        End Sub

        ''' <summary>
        ''' Row layout: a 32-bit row length at +0, a 16-bit key offset at +4, key length at +6,
        ''' flags at +8, value offset at +10 and value length at +12, all relative to the row start.
        ''' Position always advances by the length read in Finally, even when the row is rejected or
        ''' a later read throws.
        ''' </summary>
        Private Shared Function ReadEntry(data As Byte(), ByRef position As Integer, valueBase As Integer) As RawEntry
            Dim length As Integer = 0
            Dim valueLength, keyLength As Integer
            Try
                TraceLog.WriteToFile(StringResolver.Lookup(-2108150672), TraceLog.HexDump(data, position, 60, Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                length = CInt(BitConverter.ToUInt32(data, position + 0))
                ' A zero length returns with position unchanged, which ReadEntries treats as the
                ' end of the list.
                If length = 0 Then
                    Return Nothing
                End If
                ' A row longer than what remains is rejected, but position still moves past it,
                ' which ends a ReadEntries walk.
                If length < 0 OrElse length > data.Length - position Then
                    Return Nothing
                End If
                Dim keyOffset As Integer = BitConverter.ToUInt16(data, position + 4)
                Dim keyStart As Integer = keyOffset + position
                keyLength = BitConverter.ToUInt16(data, position + 6)
                Dim flags As RowFlags = CType(BitConverter.ToUInt16(data, position + 8), RowFlags)
                ' Unused rows are skipped but still stepped over.
                If (flags And RowFlags.EntryUnused) <> 0 Then
                    Return Nothing
                End If
                Dim valueStart As Integer
                ' A key length of 1 marks a row whose value starts at the key offset and runs to
                ' the row's end, with no key.
                If keyLength = 1 Then
                    valueStart = keyStart
                    valueLength = length - keyOffset
                    keyLength = 0
                Else
                    Dim valueOffset As Integer = BitConverter.ToUInt16(data, position + 10)
                    valueStart = valueOffset + position
                    valueLength = BitConverter.ToUInt16(data, position + 12)
                    ' Example: a row of length 64 with value offset 24 and a stored value length
                    ' of 48 gets min(48, 64 - 24) = 40 value bytes.
                    valueLength = Math.Min(valueLength, length - valueOffset)
                End If
                If valueLength < 0 Then
                    Return Nothing
                End If
                TraceLog.WriteToFile(StringResolver.Lookup(-2108150698), flags, keyLength, valueLength, length, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Dim key As Byte() = New Byte() {}
                ' With KeyNotPresent set, the key stays empty whatever length was stored.
                If (flags And RowFlags.KeyNotPresent) = 0 Then
                    key = New Byte(keyLength - 1) {}
                    If keyLength > 0 Then
                        Array.Copy(data, keyStart, key, 0, keyLength)
                    End If
                End If
                Dim value As Byte() = New Byte(valueLength - 1) {}
                Array.Copy(data, valueStart, value, 0, valueLength)
                ' The whole row is kept for Dump, and totalLength lets WalkEntries compare a
                ' value's size with its row.
                Dim raw As Byte() = New Byte(length - 1) {}
                Array.Copy(data, position, raw, 0, length)
                Return New RawEntry() With {
                    .keyBytes = key,
                    .valueBytes = value,
                    .rawBytes = raw,
                    .valueOffset = valueStart + valueBase,
                    .entryFlags = flags,
                    .totalLength = length
                }
            Catch ex As Exception
                Return Nothing
            Finally
                ' Runs on every return path, so callers looping over consecutive rows always see
                ' the step that was read.
                position += length
            End Try
        End Function

        ''' <summary>
        ''' Reads rows laid end to end from start until start+length is passed. Rejected rows are
        ''' left out, and a row that does not advance the position ends the walk.
        ''' </summary>
        Friend Shared Function ReadEntries(data As Byte(), start As Integer, length As Integer, valueBase As Integer) As EntryTable
            Dim table As New EntryTable()
            Dim position As Integer = start
            Do While position < start + length
                Dim previous As Integer = position
                Dim entry As RawEntry = ReadEntry(data, position, valueBase)
                If entry IsNot Nothing Then
                    table.entries.Add(entry)
                End If
                If position <= previous Then
                    Exit Do
                End If
            Loop
            Return table
        End Function

        ''' <summary>
        ''' Follows an index of 32-bit slots from indexStart, each giving a row offset relative to
        ''' tableStart. It stops at the first slot or row beyond limit, and any exception ends the
        ''' walk with the rows read so far.
        ''' </summary>
        Friend Shared Function ReadIndexEntries(data As Byte(), tableStart As Integer, indexStart As Integer, count As Integer, valueBase As Integer, limit As Long) As EntryTable
            Dim table As New EntryTable()
            Try
                For i As Integer = 0 To count - 1
                    Dim slot As Integer = indexStart + 4 * i
                    If slot > limit Then
                        Return table
                    End If
                    ' Only the low 16 bits are an offset. Example: tableStart 120 with slot value
                    ' 0x00010058 gives 120 + 88 = 208.
                    Dim position As Integer = CInt(tableStart + (BitConverter.ToUInt32(data, slot) And &HFFFF))
                    If position > limit Then
                        Return table
                    End If
                    Dim entry As RawEntry = ReadEntry(data, position, valueBase)
                    If entry IsNot Nothing Then
                        table.entries.Add(entry)
                    End If
                Next
            Catch ex As Exception
            End Try
            Return table
        End Function

        ''' <summary>
        ''' Logs the title, then dumps each row in full under a title formatted with its index.
        ''' </summary>
        Public Sub LogEntries(title As String)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), title, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            For i As Integer = 0 To entries.Count - 1
                entries(i).Dump(String.Format(StringResolver.Lookup(-2108150754), title, i), True, True, True)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A named file with one or more versions, each a ProxyWrapper whose extent points at a stream
    ''' row. Opening a version reads that row, LoadCore walks it into data ranges, ReadCore copies
    ''' data through those ranges, and CloseCore releases the buffers.
    ''' </summary>
    Friend NotInheritable Class ObjectBinding
        Inherits VersionedGroup

        ''' <summary>
        ''' One ReadContext per open version index. It is created lazily in OpenCore and set back to
        ''' Nothing when the last index closes.
        ''' </summary>
        Private chunkMap As Dictionary(Of Integer, ReadContext)
        Friend ownerId As ULong

        Public Sub New(device As StorageDevice)
            MyBase.New(device)
            chunkMap = Nothing
        End Sub

        ''' <summary>
        ''' A version is identified by generation and modify time. A second bind with the same pair
        ''' is logged and dropped, so the first proxy stays.
        ''' </summary>
        Friend Sub BindExtent(entry As Views.FileEntry, modifyTime As ULong, version As ULong)
            Dim versionKey As New CacheKey(version, modifyTime)
            If Contains2(versionKey) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108150169), versionKey, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            TraceLog.WriteToFile(StringResolver.Lookup(-2108150208), versionKey, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Add2(versionKey, entry)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108150225), GetEntryCount(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Synchronized, like CloseCore, because both change chunkMap. Rents a buffer for the
        ''' stream row and queues its read; LoadCore has to run before the buffer is used. Only
        ''' extents with flags 0 are read, and 0 is what the ExtentInfo constructor sets.
        ''' </summary>
        <MethodImpl(MethodImplOptions.Synchronized)>
        Protected Overrides Sub OpenCore(sender As Object, index As Integer)
            Dim proxy As ProxyWrapper = DirectCast(GetEntry(index), ProxyWrapper)
            If chunkMap Is Nothing Then
                chunkMap = New Dictionary(Of Integer, ReadContext)()
            End If
            Dim extent As ExtentInfo = proxy.Extent
            Dim context As New ReadContext() With {.buffer = BufferPool.RentBuffer(CInt(extent.length))}
            chunkMap.Add(index, context)
            If extent.flags = 0 Then
                extent.volume.reader.QueueRead(extent.extentNumber * extent.volume.GetBlockSize() + extent.startOffset, extent.length, context.buffer, 0)
                Return
            End If
        End Sub

        ''' <summary>
        ''' Parses the stream row that OpenCore read and walks its rows, and any child nodes they
        ''' point to, into context.ranges. A zero-length extent leaves the range list empty.
        ''' </summary>
        Protected Overrides Sub LoadCore(sender As Object, index As Integer)
            Dim proxy As ProxyWrapper = DirectCast(GetEntry(index), ProxyWrapper)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108150269), GetName(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Called before the buffer is parsed, after OpenCore queued the read into it.
            proxy.Extent.volume.reader.FlushPendingWrites()
            ' Throws KeyNotFoundException unless OpenCore ran for this index.
            Dim context As ReadContext = chunkMap(index)
            If proxy.Extent.length > 0 Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108150246), GetName(), proxy.Extent.listKind, TraceLog.HexDump(context.buffer, 0, CInt(proxy.Extent.length), Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Dim table As EntryTable
                Dim kind As ExtentInfo.ListType
                Dim visited As New HashSet(Of Long)()
                kind = proxy.Extent.listKind
                ' Both list kinds are parsed the same way; any other value throws EngineException.
                Select Case kind
                    Case ExtentInfo.ListType.NoList
                        table = EntryTable.ReadEntries(context.buffer, 0, CInt(proxy.Extent.length), 0)
                    Case ExtentInfo.ListType.HasList
                        table = EntryTable.ReadEntries(context.buffer, 0, CInt(proxy.Extent.length), 0)
                    Case Else
                        Throw New Helpers.EngineException()
                End Select
                table.LogEntries(StringResolver.Lookup(-2108150023))
                WalkEntries(context, proxy.Extent, table, visited, 0)
            End If
            ' Sorted once, after the whole walk and before any ReadCore.
            context.ranges.Sort()
            context.ranges.LogEntries()
        End Sub

        ''' <summary>
        ''' Collects data ranges from a row list into context.ranges. A 24-byte value is a pointer
        ''' to a child node, which is read and walked one level deeper. A value of 32 bytes, or of
        ''' 32 plus 8 per count, is a range of offset, length and address. Other rows are only
        ''' logged.
        ''' </summary>
        Private Sub WalkEntries(context As ReadContext, extent As ExtentInfo, table As EntryTable, visited As HashSet(Of Long), depth As Integer)
            If table Is Nothing Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108150065), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            ' The depth cap together with the visited set in FollowChild bounds the walk, even on
            ' looping or damaged pointers.
            If depth > 100 Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108150109), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            ' A top-level list holding only its header row has no ranges to collect.
            If depth = 0 AndAlso table.entries.Count <= 1 Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108150135), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            Dim skipHeader As Boolean = depth = 0
            Dim entry As RawEntry
            Dim childBlock As Long
            Dim range As EntryList.RangeEntry
            ' At the top level row 0 is a header and is skipped; child lists start at row 0.
            For i As Integer = If(skipHeader, 1, 0) To table.entries.Count - 1
                entry = table.entries(i)
                entry.Dump(String.Format(StringResolver.Lookup(-2108153473), i), True, True, True)
                If entry.valueBytes.Length < 24 Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108153507), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ElseIf entry.valueBytes.Length = entry.totalLength Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108153588), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    Dim value As Byte() = entry.valueBytes
                    ' The same 64-bit field is the count used in the size test below and, for
                    ' range rows, the range length.
                    Dim count As ULong = CULng(value(8)) Or CULng(value(9)) << 8 Or CULng(value(10)) << 16 Or CULng(value(11)) << 24 Or CULng(value(12)) << 32 Or CULng(value(13)) << 40 Or CULng(value(14)) << 48 Or CULng(value(15)) << 56
                    ' Example: value bytes 0..7 holding 7300 lead FollowChild to read block 7300
                    ' of the volume.
                    If entry.valueBytes.Length = 24 Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108153349), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        childBlock = CLng(CULng(value(0)) Or CULng(value(1)) << 8 Or CULng(value(2)) << 16 Or CULng(value(3)) << 24 Or CULng(value(4)) << 32 Or CULng(value(5)) << 40 Or CULng(value(6)) << 48 Or CULng(value(7)) << 56)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108153384), childBlock, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        FollowChild(context, extent, childBlock, visited, depth)
                    ElseIf entry.valueBytes.Length = 32 Or entry.valueBytes.Length = 32 + count * 8 Then
                        Dim newRange As New EntryList.RangeEntry()
                        newRange.Offset = CLng(CULng(value(0)) Or CULng(value(1)) << 8 Or CULng(value(2)) << 16 Or CULng(value(3)) << 24 Or CULng(value(4)) << 32 Or CULng(value(5)) << 40 Or CULng(value(6)) << 48 Or CULng(value(7)) << 56)
                        newRange.SetLength(CLng(CULng(value(8)) Or CULng(value(9)) << 8 Or CULng(value(10)) << 16 Or CULng(value(11)) << 24 Or CULng(value(12)) << 32 Or CULng(value(13)) << 40 Or CULng(value(14)) << 48 Or CULng(value(15)) << 56))
                        newRange.Address = CLng(CULng(value(16)) Or CULng(value(17)) << 8 Or CULng(value(18)) << 16 Or CULng(value(19)) << 24 Or CULng(value(20)) << 32 Or CULng(value(21)) << 40 Or CULng(value(22)) << 48 Or CULng(value(23)) << 56)
                        range = newRange
                        context.ranges.Add(range)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108153422), i, range, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Else
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108153753), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reads one 16384-byte node at block times the volume's block size through the volume's
        ''' reader and parses its row index.
        ''' </summary>
        Private Function ReadTable(context As VolumeContext, block As Long) As EntryTable
            Dim buffer As Byte() = BufferPool.RentBuffer(CInt(context.GetRecordSize()))
            context.reader.TryReadCached(block * context.GetBlockSize(), buffer, context.GetRecordSize(), 0, 0)
            Dim table As EntryTable = RefsScanner.ParseEntryTable(buffer, context)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), TraceLog.HexDump(buffer, 0, CInt(context.GetRecordSize()), Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' The buffer can go back to the pool here because ReadEntry copied every row out of
            ' it.
            BufferPool.ReturnBuffer(buffer)
            Return table
        End Function

        ''' <summary>
        ''' A block seen before is logged and skipped, so each node is walked at most once per
        ''' LoadCore.
        ''' </summary>
        Private Sub FollowChild(context As ReadContext, extent As ExtentInfo, block As Long, visited As HashSet(Of Long), depth As Integer)
            If visited.Contains(block) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108153788), block, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            visited.Add(block)
            Dim table As EntryTable = ReadTable(extent.volume, block)
            WalkEntries(context, extent, table, visited, depth + 1)
        End Sub

        ''' <summary>
        ''' Copies the requested part of this version through the sorted ranges, reading from the
        ''' volume's reader. Nothing is copied when ClipRange returns False. It needs LoadCore to
        ''' have run for this index.
        ''' </summary>
        Protected Overrides Sub ReadCore(sender As Object, position As Long, count As Long, buffer As Byte(), bufferOffset As Long, index As Integer)
            Dim proxy As ProxyWrapper = DirectCast(GetEntry(index), ProxyWrapper)
            Dim context As ReadContext = chunkMap(index)
            If ClipRange(proxy.GetSize(), position, count, bufferOffset, buffer) Then
                With context
                    Dim scanner As RefsScanner = DirectCast(sender, RefsScanner)
                    Views.ArchiveFolder.CopyRanges(.ranges, proxy.Extent.volume.reader, proxy.Extent.volume.GetBlockSize(), 0, position, count, buffer, bufferOffset, .writeBuffer, Nothing)
                End With
            End If
        End Sub

        ''' <summary>
        ''' Synchronized with OpenCore. Releases the index's buffer and range list and removes its
        ''' entry; the dictionary is dropped when it becomes empty.
        ''' </summary>
        <MethodImpl(MethodImplOptions.Synchronized)>
        Protected Overrides Sub CloseCore(sender As Object, index As Integer)
            Dim context As ReadContext = chunkMap(index)
            BufferPool.ReturnBuffer(context.buffer)
            EntryList.Registry.[Return](context.ranges)
            chunkMap.Remove(index)
            If chunkMap.Count = 0 Then
                chunkMap = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Where a stream row lives: the block number, the row's offset inside that block and its
        ''' length, on a given volume. Only flags 0 is read by OpenCore, and the two reserved fields
        ''' are always zero here.
        ''' </summary>
        Friend NotInheritable Class ExtentInfo
            Friend Enum ListType
                NoList
                HasList
            End Enum

            Friend volume As VolumeContext
            Friend listKind As ListType
            Friend extentNumber As Long
            Friend flags As Long
            Friend reservedOne As Long
            Friend reservedTwo As Long
            Friend startOffset As Long
            Friend length As Long

            Public Sub New(context As VolumeContext, extentNumber As Long, startOffset As Long, length As Long)
                volume = context
                Me.extentNumber = extentNumber
                flags = 0
                reservedOne = 0
                reservedTwo = 0
                Me.startOffset = startOffset
                Me.length = length
            End Sub
        End Class

        ''' <summary>
        ''' Per-open state: the buffer holding the stream row, the ranges built from it, and a
        ''' scratch range passed to CopyRanges. The ranges list is rented here and returned in
        ''' CloseCore.
        ''' </summary>
        Friend NotInheritable Class ReadContext
            Friend buffer As Byte()
            Friend ranges As EntryList
            Friend writeBuffer As EntryList.RangeEntry

            Public Sub New()
                ranges = EntryList.Registry.Rent()
                writeBuffer = New EntryList.RangeEntry()
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Mutable so Put can replace a newer payload in place without touching the dictionary.
    ''' </summary>
    Private NotInheritable Class VersionedValue(Of T)
        Friend version As ULong
        Friend payload As T

        Public Sub New(value As T, version As ULong)
            payload = value
            Me.version = version
        End Sub
    End Class

    ''' <summary>
    ''' One row read by EntryTable.ReadEntry. valueOffset places the value within the outermost
    ''' buffer, which is why AddFileEntry can point an extent at it.
    ''' </summary>
    Friend NotInheritable Class RawEntry
        Friend entryFlags As RowFlags
        Friend keyBytes As Byte()
        Friend rawBytes As Byte()
        Friend valueOffset As Long
        Friend valueBytes As Byte()
        Friend totalLength As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' BitConverter.ToString gives uppercase hex pairs joined by dashes, the form AddFileEntry
        ''' compares against.
        ''' </summary>
        Friend Function GetHexKey() As String
            Return BitConverter.ToString(keyBytes)
        End Function

        Friend Function HasEmbeddedNode() As Boolean
            Return (entryFlags And RowFlags.ContainsEmbeddedNode) <> 0
        End Function

        ''' <summary>
        ''' Always logs the row's flags and sizes; each flag adds a hex dump of the raw row, the key
        ''' or the value.
        ''' </summary>
        Friend Sub Dump(title As String, showRaw As Boolean, showKey As Boolean, showValue As Boolean)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108150550), title, entryFlags, keyBytes.Length, valueBytes.Length, totalLength, Nothing, Nothing, Nothing, Nothing, Nothing)
            If showRaw Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108150603), TraceLog.HexDump(rawBytes), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
            If showKey Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108150597), BitConverter.ToString(keyBytes), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
            If showValue Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108150647), TraceLog.HexDump(valueBytes), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class VolumeFile
        Inherits StorageDevice2

        ''' <summary>
        ''' Device over one volume context. V1 reads are the parent device shifted by the volume
        ''' start, and V3 reads go through ReadMapped. Size and owners come from the scanner's
        ''' parent device.
        ''' </summary>
        Private volume As VolumeContext
        Private _displayName As String
        Private _displayModel As String
        Private pathKey As String
        Private isOpen As Boolean
        Private mapperKind As StorageDevice2.DiskKind
        Private isEncrypted As Boolean

        ''' <summary>
        ''' The three text fields share one string. The format is never marked as detected and the
        ''' device never as damaged.
        ''' </summary>
        Public Sub New(context As VolumeContext)
            DisplayName = StringResolver.Lookup(-2108153821)
            DisplayModel = StringResolver.Lookup(-2108153821)
            pathKey = StringResolver.Lookup(-2108153821)
            isOpen = False
            mapperKind = StorageDevice2.DiskKind.RefsMapper
            isEncrypted = False
            volume = context
        End Sub

        Public Overrides Property DisplayName As String
            Get
                Return _displayName
            End Get
            Set(value As String)
                _displayName = value
            End Set
        End Property

        Public Overrides Property DisplayModel As String
            Get
                Return _displayModel
            End Get
            Set(value As String)
                _displayModel = value
            End Set
        End Property

        Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
            Return pathKey
        End Function

        ''' <summary>
        ''' Built from two fixed strings and the parent device's key.
        ''' </summary>
        Friend Overrides Function GetDetectionKey() As String
            Return StringResolver.Lookup(-2108153795) & StringResolver.Lookup(-2108071687) & volume.owner._scope.GetDetectionKey()
        End Function

        Friend Overrides Function IsFormatDetected() As Boolean
            Return isOpen
        End Function

        ''' <summary>
        ''' Both kinds subtract GetBaseOffset, which is 0 for V3, so a V3 volume spans the whole
        ''' parent device.
        ''' </summary>
        Friend Overrides Function GetSize() As Long
            Select Case volume.kind
                Case VolumeVersion.V1
                    Return volume.owner._scope.GetSize() - volume.GetBaseOffset()
                Case VolumeVersion.V3
                    Return volume.owner._scope.GetSize() - volume.GetBaseOffset()
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        End Function

        Friend Overrides Function GetWindowSize() As Long
            Return volume.owner._scope.GetSize()
        End Function

        Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
            Return mapperKind
        End Function

        Friend Overrides Function IsDamaged() As Boolean
            Return isEncrypted
        End Function

        Friend Overrides Sub Initialize()
        End Sub

        Friend Overrides Sub Refresh()
        End Sub

        ''' <summary>
        ''' Adds this device and then every owner the parent device reports.
        ''' </summary>
        Friend Overrides Sub CollectOwners(owners As HashSet(Of StorageDevice2))
            owners.Add(Me)
            volume.owner._scope.CollectOwners(owners)
        End Sub

        ''' <summary>
        ''' Fills the target with zeros or the repeating fill pattern, then reads one block at a
        ''' time. Blocks are split into bands of 65536. Bands 0 and 1 both map onto band 0's blocks,
        ''' and higher bands are shifted by their object record's extentStart plus 131072. Each read
        ''' stays within one block, so a range crossing bands is mapped piece by piece.
        ''' </summary>
        Private Function ReadMapped(position As Long, buffer As Byte(), count As Long, offset As Integer, flags As Integer) As Boolean
            Dim blockSize, remaining As Long
            Dim record As NodeRecord
            Dim fillIndex As Integer = 0
            ' Prefilling means any part that a read below does not supply still holds zeros or the
            ' pattern.
            If FillPattern.Pattern.Length = 0 Then
                NativeCrypto.Zerofill(buffer, offset, CInt(count))
            Else
                fillIndex = 0
                For index As Long = offset To offset + count - 1
                    buffer(CInt(index)) = FillPattern.Pattern(fillIndex)
                    fillIndex = (fillIndex + 1) Mod FillPattern.Pattern.Length
                Next
            End If
            blockSize = volume.GetBlockSize()
            remaining = count
            While remaining > 0
                ' Example with 4096-byte blocks: position 2*65536*4096 + 5*4096 + 100 gives block
                ' 131077, band 2, slot 5 and 100 bytes into the block. With extentStart 1000 it
                ' maps to block 132077, read at 132077*4096 + 100.
                Dim block As Long = position \ blockSize
                Dim inBlock As Long = position Mod blockSize
                Dim available As Long = blockSize - inBlock
                Dim band As Long = block \ 65536
                Dim slot As Long = block And 65535
                Dim mapped As Long
                ' Example: block 65540 is band 1, slot 4, and maps to block 4, the same place as
                ' block 4 in band 0.
                If band < 2 Then
                    If band = 1 Then
                        band = 0
                    End If
                    mapped = band * 65536 + slot
                Else
                    ' The band number is the object key looked up in recordMap; a miss goes to
                    ' LoadRecord.
                    If Not volume.recordMap.TryGetVersioned(band, record) Then
                        volume.LoadRecord(band, record)
                    End If
                    mapped = record.extentStart + slot + 131072
                End If
                ' The volume start is added last; it is 0 for V3 contexts.
                Dim physical As Long = mapped * blockSize + inBlock + volume.GetBaseOffset()
                Dim chunk As Long = Math.Min(available, remaining)
                volume.owner._scope.TryReadCached(physical, buffer, chunk, offset, flags)
                position += chunk
                offset = CInt(offset + chunk)
                remaining -= chunk
            End While
            Return True
        End Function

        ''' <summary>
        ''' Any kind other than V1 or V3 throws EngineException.
        ''' </summary>
        Protected Overrides Function TryReadAt(position As Long, buffer As Byte(), count As Long, offset As Integer, flags As Integer) As Boolean
            Select Case volume.kind
                Case VolumeVersion.V1
                    Return volume.owner._scope.TryReadCached(position + volume.GetBaseOffset(), buffer, count, offset, flags)
                Case VolumeVersion.V3
                    Return ReadMapped(position, buffer, count, offset, flags)
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        End Function

        Friend Overrides Function IsReady() As Boolean
            Return True
        End Function
    End Class

    Partial Friend NotInheritable Class VolumeContext
        ''' <summary>
        ''' Everything recovered for one volume: its kind and start, the block-size votes, the
        ''' versioned maps filled while parsing, and the bindings built from file rows. It also owns
        ''' a VolumeFile reader for its data.
        ''' </summary>
        Friend owner As RefsScanner
        Friend kind As VolumeVersion
        Friend reader As VolumeFile
        Friend baseOffset As Long
        ''' <summary>
        ''' Holds the block-size votes cast by RecoverV3Record; GetBlockSize for V3 reads
        ''' ChecksumValue from it.
        ''' </summary>
        Friend extentTable As New Helpers.MapSerializer()
        ''' <summary>
        ''' Object records from V3 object tables, keyed by object key, which ReadMapped looks up by
        ''' band.
        ''' </summary>
        Friend recordMap As New VersionedMap(Of Long, NodeRecord)()
        ''' <summary>
        ''' Child id to parent id, newest generation per child.
        ''' </summary>
        Friend objectMap As New VersionedMap(Of ULong, ULong)()
        Friend nameMap As New VersionedMap(Of ULong, String)()
        ''' <summary>
        ''' Owner id, then file name, to binding. pendingBinds maps a stream hash to the proxies
        ''' already bound, for the duplicate check in AddFileEntry.
        ''' </summary>
        Friend bindingsByObject As New SplitDictionary(Of ULong, Dictionary(Of String, ObjectBinding))()
        Friend pendingBinds As New SplitDictionary(Of CacheKey, List(Of ProxyWrapper))()
        Friend tempTable As New Helpers.MapSerializer()

        Public Sub New(scanner As RefsScanner, version As VolumeVersion, offset As Long)
            owner = scanner
            kind = version
            baseOffset = offset
            reader = New VolumeFile(Me)
        End Sub

        ''' <summary>
        ''' V1 always uses 16384-byte blocks. V3 takes its size from the vote table, so it depends
        ''' on the records replayed so far.
        ''' </summary>
        Friend Function GetBlockSize() As Long
            Select Case kind
                Case VolumeVersion.V1
                    Return 16384
                Case VolumeVersion.V3
                    Return extentTable.ChecksumValue
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        End Function

        ''' <summary>
        ''' Nodes are 16384 bytes for both kinds, whatever the V3 block size is.
        ''' </summary>
        Friend Function GetRecordSize() As Long
            Select Case kind
                Case VolumeVersion.V1
                    Return 16384
                Case VolumeVersion.V3
                    Return 16384
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        End Function

        ''' <summary>
        ''' Only V1 contexts are keyed by a real volume start; V3 keys hold a section size, so 0 is
        ''' used.
        ''' </summary>
        Friend Function GetBaseOffset() As Long
            If kind = VolumeVersion.V1 Then
                Return baseOffset
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Where the row table offset sits in a node; ParseEntryTable reads it from here.
        ''' </summary>
        Friend Function GetHeaderSize() As Integer
            Select Case kind
                Case VolumeVersion.V1
                    Return 48
                Case VolumeVersion.V3
                    Return 80
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        End Function

        ''' <summary>
        ''' Logs the geometry and every map entry with its version. Each object record is logged
        ''' with its block count times the current block size.
        ''' </summary>
        Friend Sub LogState()
            TraceLog.WriteToFile(StringResolver.Lookup(-2108149960), GetBaseOffset(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108149987), GetBlockSize(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108149821), GetRecordSize(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            recordMap.ForEach(Sub(key As Long, record As NodeRecord, version As ULong)
                                  TraceLog.WriteToFile(StringResolver.Lookup(-2108149839), record, version, record.extentCount * GetBlockSize(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                              End Sub)
            objectMap.ForEach(Sub(childId As ULong, parentId As ULong, version As ULong)
                                  TraceLog.WriteToFile(StringResolver.Lookup(-2108150625), childId, parentId, version, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                              End Sub)
            nameMap.ForEach(Sub(objectId As ULong, name As String, version As ULong)
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108149932), objectId, name, version, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            End Sub)
        End Sub
    End Class
End Class
