' Rebuilds XFS directory trees from a raw device image by scanning for on-disk signatures and
' recovering whatever inodes and directory blocks survive. Submit tags candidates at 256-byte
' steps, and Reset feeds the queued scan buffers through ProcessBlock, which validates each one
' and dispatches it by kind. The first valid superblock seen for a volume identifier initializes
' an AllocationGroup with its geometry, walks the inode B+tree of every group, then replays blocks
' that were deferred because they arrived before the geometry was known. Inodes and directory
' blocks feed AllocationGroup's RecordEntry, RecordParent and RecordChild, which keep the
' strongest evidence, move InodeNode and FileNode objects between folders and park unplaced ones
' under LostFolder. FileNode turns inode extent lists and bmap B+trees into device byte ranges for
' reading contents, and WriteHeader/ReadHeader persist each group's geometry.
Imports System.Runtime.InteropServices
Imports System.Text
Imports Views

Friend NotInheritable Class XfsVolume
    Inherits ScopedBase
    Implements IScanner

    ''' <summary>
    ''' Shared top folder handed out by CreateRoot; AllocationGroup.Link hangs each group's
    ''' RootFolder beneath it the first time a file is added to that group.
    ''' </summary>
    Private _root As InodeNode
    Private _deviceStatus As Levels.ChunkMap
    Private _name As String
    ''' <summary>
    ''' Besides being reported by GetStatusCode, its integer value picks the ClaimedPositions
    ''' partition that ProcessFile adds first-extent addresses to.
    ''' </summary>
    Private _statusCode As TimeConversion.FileSystemType
    Private _canWrite As Boolean
    ''' <summary>
    ''' Starts at 4096 and is the size of CollectExtents' first read of an inode; CollectExtents
    ''' narrows it to the group's inode size through SetBlockSize, and WriteHeader stores it first.
    ''' </summary>
    Private _blockSize As Long
    ''' <summary>
    ''' One AllocationGroup per volume identifier found in superblocks, inode owners or directory
    ''' block headers; SortedList keeps WriteHeader's output ordered by key.
    ''' </summary>
    Private _groups As SortedList(Of CacheKey, AllocationGroup)
    ''' <summary>
    ''' Key of the first group ever added; GetGroup sends every lookup with CacheKey.Empty here,
    ''' which covers inodes older than version 3 and superblocks older than version 5.
    ''' </summary>
    Private _primaryKey As CacheKey

    ''' <summary>
    ''' Starts with no groups and an empty primary key; the geometry of each group arrives later
    ''' from a superblock or from ReadHeader.
    ''' </summary>
    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer)
        MyBase.New(host, device, index)
        _root = New InodeNode(Me, 0UL)
        ' The raw value 2 is cast straight to the ChunkMap enumeration that GetDeviceStatus
        ' reports.
        _deviceStatus = CType(2, Levels.ChunkMap)
        _name = StringResolver.Lookup(-2108116918)
        _statusCode = TimeConversion.FileSystemType.XFS
        _canWrite = True
        _blockSize = 4096L
        _groups = New SortedList(Of CacheKey, AllocationGroup)()
        _primaryKey = CacheKey.Empty
    End Sub

    ''' <summary>
    ''' Creates and registers a group under key. The label is formatted with the count before
    ''' insertion, so the first group is numbered 0 and the second 1. SortedList.Add throws on a
    ''' duplicate key, so GetGroup only calls this on an empty list or after a failed lookup.
    ''' </summary>
    Private Function AddGroup(key As CacheKey, volume As XfsVolume) As AllocationGroup
        Dim group As New AllocationGroup(Me)
        group.RootFolder.Label = String.Format(StringResolver.Lookup(-2108094785), _groups.Count)
        _groups.Add(key, group)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108123436), key, _groups.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The first group becomes the primary one that keyless lookups resolve to.
        If _groups.Count = 1 Then
            _primaryKey = key
        End If
        Return group
    End Function

    ''' <summary>
    ''' Resolves the group for a volume identifier, creating it when absent. With no groups yet, any
    ''' key, including CacheKey.Empty, creates the first group; after that an empty key never
    ''' creates a group and returns the primary one. Example: after keys A then B were added, an
    ''' empty key returns A's group and an unseen key C adds a third group.
    ''' </summary>
    Private Function GetGroup(key As CacheKey, volume As XfsVolume) As AllocationGroup
        Dim group As AllocationGroup
        If _groups.Count = 0 Then
            group = AddGroup(key, volume)
        ElseIf key.Equals(CacheKey.Empty) Then
            group = _groups(_primaryKey)
        Else
            Dim found As AllocationGroup = Nothing
            If _groups.TryGetValue(key, found) Then
                group = found
            Else
                group = AddGroup(key, volume)
            End If
        End If
        Return group
    End Function

    ''' <summary>
    ''' Returns the same _root instance on every call, so all groups' root folders end up under one
    ''' node.
    ''' </summary>
    Protected Overrides Function CreateRoot() As FolderNode
        Return _root
    End Function

    Friend Overrides Function GetDeviceStatus() As Levels.ChunkMap
        Return _deviceStatus
    End Function

    Friend Overrides Function GetName() As String
        Return _name
    End Function

    Friend Overrides Function GetStatusCode() As TimeConversion.FileSystemType
        Return _statusCode
    End Function

    Friend Overrides Function CanWrite() As Boolean
        Return _canWrite
    End Function

    ''' <summary>
    ''' After the base header, writes little-endian: the 8-byte block size, the 4-byte group count,
    ''' then per group a 16-byte key followed by WriteFields' six 8-byte values, and finally the
    ''' 16-byte primary key. ReadHeader reads exactly this order. Example: two groups give 8 + 4 + 2
    ''' * (16 + 48) + 16 = 156 bytes.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        PutInt64(BinaryIo.Buffer, 0, _blockSize)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
        PutInt32(BinaryIo.Buffer, 0, _groups.Count)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        Dim key As CacheKey
        ' SortedList enumerates in key order, so ReadHeader re-adds the groups in that same order.
        For Each item As KeyValuePair(Of CacheKey, AllocationGroup) In _groups
            key = item.Key
            WordPairCodec.WriteWordPair(BinaryIo.Buffer, 0, key)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 16)
            item.Value.WriteFields()
        Next
        ' The primary key is written separately because it is the first key added, which need not
        ' be the lowest in sorted order.
        key = _primaryKey
        WordPairCodec.WriteWordPair(BinaryIo.Buffer, 0, key)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 16)
    End Sub

    ''' <summary>
    ''' Mirrors WriteHeader field for field. Only the six geometry values of each group are
    ''' restored; Initialized, DirBlockSize, SectorSize, InodesPerBlockLog, HasFileType and
    ''' RootInode keep their defaults, and Pending starts empty as ReadFields asserts. _groups.Add
    ''' throws if the stream repeats a key.
    ''' </summary>
    Friend Overrides Sub ReadHeader()
        MyBase.ReadHeader()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        _blockSize = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        ' The count is read once into the loop bound; zero or a negative count reads no groups and
        ' goes straight to the primary key.
        For index As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 16)
            Dim key As CacheKey = WordPairCodec.ReadWordPair(BinaryIo.Buffer, 0)
            Dim group As New AllocationGroup(Me)
            group.ReadFields()
            _groups.Add(key, group)
        Next
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 16)
        _primaryKey = WordPairCodec.ReadWordPair(BinaryIo.Buffer, 0)
    End Sub

    ''' <summary>
    ''' Unlike CreateRoot, builds a new InodeNode for inode 0 on every call instead of returning the
    ''' shared _root.
    ''' </summary>
    Friend Overrides Function GetRootContainer() As FolderNode
        Return New InodeNode(Me, 0UL)
    End Function

    ''' <summary>
    ''' Builds a new, empty FileNode for inode 0 on every call.
    ''' </summary>
    Friend Overrides Function GetLeafItem() As ArchiveFolder
        Return New FileNode(Me, 0UL)
    End Function

    Friend Overrides Function GetItemInfo(folder As ArchiveFolder) As FileEntry
        Return New FileEntry(folder)
    End Function

    Friend Function GetBlockSize() As Long
        Return _blockSize
    End Function

    ''' <summary>
    ''' Only values from 1 to 8192 are taken; anything else is ignored and the previous size stays.
    ''' CollectExtents passes a group's inode size here, so an inode size of 512 replaces the 4096
    ''' default.
    ''' </summary>
    Friend Sub SetBlockSize(value As Long)
        If value > 0L AndAlso value <= 8192L Then
            _blockSize = value
        End If
    End Sub

    ''' <summary>
    ''' For every group, moves folders whose inode was recorded as a regular file under LostFolder
    ''' (ResetNodes), labels still-unnamed files (DumpState) and drops any deferred blocks, then
    ''' flattens the tree and logs the status. Pending is left empty, which WriteFields asserts.
    ''' </summary>
    Friend Overrides Sub ReportStatus(status As TimeConversion.ScanStatus)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108123498), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        For Each item As KeyValuePair(Of CacheKey, AllocationGroup) In _groups
            TraceLog.WriteToFile(StringResolver.Lookup(-2108126856), item.Key, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            item.Value.ResetNodes()
            item.Value.DumpState()
            item.Value.Pending.Clear()
        Next
        FlattenTree()
        LogStatus(status)
    End Sub

    ''' <summary>
    ''' The idle flag is not consulted; each group only has its unnamed files labelled by DumpState.
    ''' </summary>
    Friend Overrides Sub SetIdle(idle As Boolean)
        For Each item As KeyValuePair(Of CacheKey, AllocationGroup) In _groups
            item.Value.DumpState()
        Next
    End Sub

    ''' <summary>
    ''' Tests only the start of every 256-byte step of the filled part of the buffer, so only
    ''' structures aligned to 256 bytes inside the block are found. A match queues a read starting
    ''' at the match position: 2048 bytes for an inode candidate, 131072 bytes for a superblock or
    ''' directory block candidate. Nothing is validated here; ProcessBlock does that later.
    ''' </summary>
    Friend Overrides Sub Submit(block As TimeConversion.PinnedScanBuffer)
        Dim position As Long
        Dim first As Byte
        Dim data As Byte() = block.Buffer
        Dim second As Byte
        Dim kind As TimeConversion.SignatureKind
        Dim length As Long
        Dim third, fourth As Byte
        ' Example: BytesWritten 1000 tests positions 0, 256, 512 and 768.
        For position = 0L To block.BytesWritten - 1L Step 256L
            first = data(CInt(position + 0L))
            ' The first byte must be one of two values before the longer signature tests run,
            ' which keeps most positions to a single comparison.
            If first = 73 OrElse first = 88 Then
                second = data(CInt(position + 1L))
                third = data(CInt(position + 2L))
                fourth = data(CInt(position + 3L))
                ' For the inode signature the fifth byte, the inode version, must be 2 or 3;
                ' version 1 inodes are never queued from here even though IsValidInode would
                ' accept them.
                If first = 73 AndAlso second = 78 AndAlso data(CInt(position + 4L)) >= 2 AndAlso data(CInt(position + 4L)) <= 3 Then
                    kind = TimeConversion.SignatureKind.XfsInode
                    length = 2048L
                ElseIf first = 88 AndAlso second = 70 AndAlso third = 83 AndAlso fourth = 66 Then
                    kind = TimeConversion.SignatureKind.XfsSuperblock
                    length = 131072L
                ElseIf first = 88 AndAlso second = 68 AndAlso third = 66 AndAlso fourth = 51 Then
                    kind = TimeConversion.SignatureKind.XfsXDB3
                    length = 131072L
                ElseIf first = 88 AndAlso second = 68 AndAlso third = 50 AndAlso fourth = 66 Then
                    kind = TimeConversion.SignatureKind.XfsXDB3
                    length = 131072L
                ElseIf first = 88 AndAlso second = 68 AndAlso third = 68 AndAlso fourth = 51 Then
                    kind = TimeConversion.SignatureKind.XfsXDD3
                    length = 131072L
                ElseIf first = 88 AndAlso second = 68 AndAlso third = 50 AndAlso fourth = 68 Then
                    kind = TimeConversion.SignatureKind.XfsXDD3
                    length = 131072L
                Else
                    ' Positions whose first byte matched but whose signature did not are skipped
                    ' without queuing.
                    Continue For
                End If
                QueueIo(block, kind, position, length, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs every buffer in the host's queue slot 7 for this depth through ProcessBlock in order,
    ''' then signals ReadyEvent. Inode and directory blocks whose group has no geometry yet stay in
    ''' that group's Pending until a valid superblock for the same volume identifier flushes them.
    ''' </summary>
    Friend Overrides Sub Reset()
        For index As Integer = 0 To GetHost()._nextQueues(7)(GetDepth()).Count - 1
            Dim item As TimeConversion.ScanBuffer = GetHost()._nextQueues(7)(GetDepth())(index)
            ProcessBlock(item)
        Next
        ReadyEvent.Set()
    End Sub

    ''' <summary>
    ''' Dispatches one candidate by kind and re-validates its bytes, since Submit matched only a
    ''' signature; failed checks return quietly. Inode and directory-block candidates for a group
    ''' without superblock geometry are deferred, because inode numbering and block sizes depend on
    ''' it. Flush calls back into this method to replay them. Any other kind throws EngineException.
    ''' </summary>
    Friend Sub ProcessBlock(item As TimeConversion.ScanBuffer)
        Dim sb As Superblock
        Dim dinode As Inode
        Dim header As BtreeHeader
        Dim dataHeader As BtreeHeader
        Dim agi As AgfHeader
        Dim group As AllocationGroup
        Select Case item.Kind
            Case TimeConversion.SignatureKind.XfsSuperblock
                sb = New Superblock()
                ' ReadStruct copies the raw big-endian bytes; the Superblock accessors swap them
                ' when read.
                ReadStruct(item.Data, 0L, sb)
                If Not sb.IsValid() Then Return
                agi = New AgfHeader()
                ' The group header sits two sectors past the superblock, using the sector size
                ' just validated. Example: sector size 512 puts it 1024 bytes in, well inside the
                ' 131072-byte candidate.
                ReadStruct(item.Data, 2L * sb.SectorSize(), agi)
                If Not agi.IsValidHeader() Then Return
                TraceLog.WriteToFile(StringResolver.Lookup(-2108126882), item.Offset, sb, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108126917), item.Offset + 2L * sb.SectorSize(), agi, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ProcessSuperblock(item.Offset, sb, agi)
                Return
            Case TimeConversion.SignatureKind.XfsInode
                dinode = New Inode()
                ReadStruct(item.Data, 0L, dinode)
                If Not dinode.IsValidInode() Then Return
                ' Version 1 and 2 inodes have no owner, so they resolve to the primary group.
                group = GetGroup(dinode.Owner(), Me)
                If Not group.Initialized Then
                    ' Deferred with the original offset and length; Flush re-reads those bytes and
                    ' re-enters this branch once the group is initialized.
                    group.AddPending(TimeConversion.SignatureKind.XfsInode, item.Offset, item.Length)
                Else
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108126752), dinode.Size(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    ' Traverse ranks above Search and below Super in the conflict rules of
                    ' RecordEntry, RecordParent and RecordChild.
                    ProcessInode(group, dinode, item.Offset, AllocationGroup.LookupMode.Traverse)
                End If
                TraceLog.WriteToFile(StringResolver.Lookup(-2108126728), item.Offset, dinode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            Case TimeConversion.SignatureKind.XfsXDB3
                header = New BtreeHeader()
                ReadStruct(item.Data, 0L, header)
                ' Besides the magic, HasMagic rejects headers whose raw owner or block-number
                ' field is zero.
                If Not header.HasMagic(1480868403UI) Then Return
                group = GetGroup(header.VolumeId, Me)
                If Not group.Initialized Then
                    group.AddPending(item.Kind, item.Offset, item.Length)
                    Return
                End If
                TraceLog.WriteToFile(StringResolver.Lookup(-2108126809), item.Offset, header, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108127130), header.Next(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ' Re-reads DirBlockSize bytes at the block's device offset instead of using
                ' item.Data, passing directory 0 so the owner must come from the block header or
                ' its own entries; the timestamp is 0 unless the header supplies one.
                ReadBlockDirectory(group, item.Offset, AllocationGroup.LookupMode.Search, 0UL)
                Return
            Case TimeConversion.SignatureKind.XfsXDD3
                dataHeader = New BtreeHeader()
                ReadStruct(item.Data, 0L, dataHeader)
                If Not dataHeader.HasMagic(1480868915UI) Then Return
                group = GetGroup(dataHeader.VolumeId, Me)
                If Not group.Initialized Then
                    group.AddPending(item.Kind, item.Offset, item.Length)
                    Return
                End If
                TraceLog.WriteToFile(StringResolver.Lookup(-2108127107), item.Offset, dataHeader, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108127172), dataHeader.Next(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ' Like the block-directory branch, re-reads a full directory block from the device
                ' with no known owning directory and a zero timestamp.
                ReadDataBlock(group, item.Offset, AllocationGroup.LookupMode.Search, 0UL, 0UL)
                Return
        End Select
        ' Reached only for a kind none of the four branches handles, since each of them returns.
        Throw New Helpers.EngineException()
    End Sub

    ''' <summary>
    ''' Derives the inode number from where the inode lies on disk, records its kind with its score,
    ''' then hands directories and regular files to their parsers. The number packs the group index
    ''' above AgBlockLog + InodesPerBlockLog bits with the inode's index within its group. Example:
    ''' block 4096, AgBlocks 65536, inode 512, AgBlockLog 16, InodesPerBlockLog 3; an inode
    ''' 268435456 + 1048576 bytes past BaseOffset is group 1, index 2048, so number = 2048 Or (1
    ''' &lt;&lt; 19) = 526336.
    ''' </summary>
    Private Sub ProcessInode(group As AllocationGroup, dinode As Inode, offset As Long, mode As AllocationGroup.LookupMode)
        Dim relative As Long = offset - group.BaseOffset
        Dim agSize As Long = group.AgBlocks * group.BlockSize
        Dim agIndex As Long = relative \ agSize
        Dim agStart As Long = agIndex * agSize
        ' Or acts as addition as long as the index within the group stays below 2 to the power of
        ' AgBlockLog + InodesPerBlockLog.
        Dim number As Long = ((relative - agStart) \ group.InodeSize) Or (agIndex << CInt(group.AgBlockLog + group.InodesPerBlockLog))
        ' Version 3 inodes store their own number; when it is nonzero and disagrees with the
        ' position-derived one, the stored number is used.
        If dinode.InodeNumber() <> 0L AndAlso dinode.InodeNumber() <> number Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108127221), number, dinode.InodeNumber(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            number = dinode.InodeNumber()
        End If
        TraceLog.WriteToFile(StringResolver.Lookup(-2108127017), dinode.Version, number, offset, mode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Every valid inode reaches RecordEntry; kinds other than directory and regular file are
        ' ignored there.
        group.RecordEntry(CULng(number), dinode.Kind(), dinode.Size(), mode)
        Select Case dinode.Kind()
            Case FileKind.Dir
                ProcessDirectory(group, dinode, offset, number, mode)
                Return
            Case FileKind.File
                ProcessFile(group, dinode, offset, number)
                Return
            Case FileKind.None
                ' Nothing further is parsed for inodes that are neither directories nor regular
                ' files.
                Return
            Case Else
                ' Kind only returns the three values handled above, so this branch is not reached
                ' by its results.
                Throw New Helpers.EngineException()
        End Select
    End Sub

    ''' <summary>
    ''' Reads a directory inode's contents through a temporary FileNode and parses them: short-form
    ''' directories from the bytes inside the inode, block or extent directories one DirBlockSize
    ''' chunk at a time from the device. The inode's Size value becomes the score of every link
    ''' found, so stronger evidence can replace weaker. The node is opened with BeginRead and
    ''' PrepareRead and closed with EndRead around the parsing.
    ''' </summary>
    Private Sub ProcessDirectory(group As AllocationGroup, dinode As Inode, offset As Long, number As Long, mode As AllocationGroup.LookupMode)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108127085), dinode.Layout, dinode.DataSize(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim node As New FileNode(Me, CULng(number))
        Dim buffer As Byte()
        Dim index As Integer
        Dim magic As String
        Dim range As EntryList.RangeEntry
        Dim position, remaining As Long
        Dim local As Byte()
        Dim address As Long
        Dim time As ULong
        Try
            node.DiskOffset = offset
            ' The version id holds the data length that ReadCore later clips reads against; CLng
            ' throws OverflowException for sizes above Long.MaxValue, and such a directory is
            ' skipped before anything is read.
            node.SetVersionId(CLng(dinode.DataSize()))
            time = dinode.Size()
            node.BeginRead(Me, 0)
            node.PrepareRead(Me, 0)
        Catch ex As OverflowException
            Return
        End Try
        Select Case dinode.Layout
            Case InodeFormat.XFS_DINODE_FMT_LOCAL
                ' Rented at the inode's data size, which IsValidInode caps at 16384 bytes for
                ' local format.
                local = BufferPool.RentBuffer(CInt(dinode.DataSize()))
                node.ReadData(Me, 0L, CLng(dinode.DataSize()), local, 0L, 0)
                ' The rented buffer may be longer than the data; ParseShortFormDirectory stops at
                ' the inode's DataSize.
                ParseShortFormDirectory(group, local, dinode, number, mode)
                BufferPool.ReturnBuffer(local)
            Case InodeFormat.XFS_DINODE_FMT_EXTENTS, InodeFormat.XFS_DINODE_FMT_BTREE
                ' The loop below reads BtreeLevels(0).Ranges, the sorted range list that LoadCore
                ' builds from the inode's extents through CollectExtents.
                TraceLog.WriteToFile(StringResolver.Lookup(-2108126395), node.BtreeLevels(0).Ranges.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                buffer = BufferPool.RentBuffer(CInt(group.DirBlockSize))
                Try
                    For index = 0 To node.BtreeLevels(0).Ranges.Count - 1
                        range = node.BtreeLevels(0).Ranges(index)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108126413), index, range, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        position = range.Offset
                        ' The first range starting at or beyond 2^35 bytes (32 GiB) of logical
                        ' offset ends the scan of this directory, including any ranges after it,
                        ' so nothing there is parsed as a directory block.
                        If position >= 34359738368L Then
                            Exit For
                        End If
                        remaining = range.GetLength()
                        ' A range whose length is not a whole number of directory blocks is
                        ' skipped entirely. Example: with DirBlockSize 16384 a 49152-byte range
                        ' yields three blocks, while a 20480-byte range yields none.
                        If remaining Mod group.DirBlockSize = 0L Then
                            address = range.Address
                            ' Disk address, remaining length and logical position advance together
                            ' by one directory block; the 2^35 boundary is also checked inside a
                            ' range.
                            Do While remaining > 0L AndAlso position < 34359738368L
                                _scope.TryReadCached(address, buffer, group.DirBlockSize, 0, 0)
                                magic = Encoding.ASCII.GetString(buffer, 0, 4)
                                ' Two header magics lead to the block-directory parser and two
                                ' others to the data-block parser; blocks with any other magic are
                                ' only logged.
                                If magic = StringResolver.Lookup(-2108126453) OrElse magic = StringResolver.Lookup(-2108126434) Then
                                    ParseBlockDirectory(group, buffer, CULng(number), time, mode)
                                ElseIf magic = StringResolver.Lookup(-2108126239) OrElse magic = StringResolver.Lookup(-2108126220) Then
                                    ParseDataBlock(group, buffer, CULng(number), time, mode)
                                Else
                                    TraceLog.WriteToFile(StringResolver.Lookup(-2108126209), magic, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                End If
                                address += group.DirBlockSize
                                remaining -= group.DirBlockSize
                                position += group.DirBlockSize
                            Loop
                        End If
                    Next
                Catch ex As IndexOutOfRangeException
                End Try
                BufferPool.ReturnBuffer(buffer)
        End Select
        node.EndRead(Me, 0)
    End Sub

    ''' <summary>
    ''' Parses inline directory bytes: a one-byte entry count, a byte choosing 4- or 8-byte inode
    ''' numbers, the big-endian parent number, then entries of name length, two skipped bytes, the
    ''' name, a file-type byte when the group has that feature, and the child number. Example with
    ''' 4-byte numbers and file types: the header is 6 bytes; an entry named abc at 6 has its name
    ''' at 9 to 11, type at 12, number at 13 to 16, and the next entry at 17.
    ''' </summary>
    Private Sub ParseShortFormDirectory(group As AllocationGroup, data As Byte(), dinode As Inode, number As Long, mode As AllocationGroup.LookupMode)
        Dim position As Integer
        Dim parent, child As ULong
        Dim index As Integer
        Dim count As Integer = data(0)
        Dim wide As Integer = data(1)
        Dim nameLength As Integer
        Dim name As String
        ' Any nonzero second byte selects 8-byte inode numbers, which makes the header 10 bytes.
        If wide = 0 Then
            parent = ReadUInt32BE(data, 2)
            position = 6
        Else
            parent = ReadUInt64BE(data, 2)
            position = 10
        End If
        TraceLog.WriteToFile(StringResolver.Lookup(-2108126304), count, wide, parent, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' EnsureNode runs before RecordParent because RecordParent asserts that a non-root parent
        ' already has a folder. With number 0 no parent links are recorded for this directory or
        ' its children, though names still are.
        If number <> 0L Then
            group.EnsureNode(CULng(number))
            group.EnsureNode(parent)
            group.RecordParent(CULng(number), parent, dinode.Size(), mode)
        End If
        For index = 0 To count - 1
            ' The guard compares against the declared data size, not the buffer length, so a count
            ' byte larger than the real entries stops here instead of reading past the data.
            If position >= dinode.DataSize() Then
                Exit For
            End If
            nameLength = data(position)
            position += 1
            position += 2
            name = Encoding.UTF8.GetString(data, position, nameLength)
            position += nameLength
            If group.HasFileType Then
                position += 1
            End If
            If wide = 0 Then
                child = ReadUInt32BE(data, position)
                position += 4
            Else
                child = ReadUInt64BE(data, position)
                position += 8
            End If
            TraceLog.WriteToFile(StringResolver.Lookup(-2108126317), child, name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Names are sanitized, then interned; RecordChild stores only the integer id.
            group.RecordChild(child, StringInterner.Intern(Helpers.SanitizeFileName(name)), dinode.Size(), mode)
            If number <> 0L Then
                group.RecordParent(child, CULng(number), dinode.Size(), mode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Registers a regular-file inode as a FileNode in its group, once per inode number, and adds
    ''' the disk address of an extent covering file offset 0 to the host's claimed-position set for
    ''' this file-system type. Inode number 0 is ignored entirely.
    ''' </summary>
    Private Sub ProcessFile(group As AllocationGroup, dinode As Inode, offset As Long, number As Long)
        If number <> 0L Then
            Dim created As Long = TimeConversion.ConvertToTicks(dinode.ModifiedTime)
            Dim changed As Long = TimeConversion.ConvertToTicks(dinode.ChangedTime)
            Dim file As FileNode = Nothing
            ' A file seen again, for example by signature scan and again through the inode B+tree
            ' walk, keeps its first FileNode, but its times, length and disk offset are
            ' overwritten below from the latest inode.
            If Not group.TryGetFile(number, file) Then
                file = New FileNode(Me, CULng(number))
                group.AddFile(CULng(number), file)
            End If
            ' An OverflowException from a data size above Long.MaxValue returns before the extent
            ' lookup; AddFile has already registered the node by then.
            Try
                file.SetModifyTime(changed)
                file.SetCreateTime(created)
                file.SetVersionId(CLng(dinode.DataSize()))
                file.DiskOffset = offset
            Catch ex As OverflowException
                Return
            End Try
            Dim ranges As EntryList = EntryList.Registry.Rent()
            ' firstOnly True stops a B+tree walk as soon as any range is found; extent and local
            ' formats still decode all their ranges.
            file.CollectExtents(Me, file, ranges, True)
            ' Only a range that maps logical offset 0 is claimed, so a file whose first range
            ' starts later, for example because its first extent is unwritten, claims nothing.
            If ranges.Count > 0 AndAlso ranges(0).Offset = 0L Then
                Dim table As AgTable = GetHost().RawStages(GetDepth())
                Dim address As Long = ranges(0).Address
                Dim hashes As PartitionedHashSet(Of Long) = table.ClaimedPositions(CInt(GetStatusCode()))
                ' The hash masked with SlotMask picks the partition, and only that partition's
                ' lock is taken for the add.
                Dim slot As Integer = CInt(address.GetHashCode() And CLng(ThreadSlot.SlotMask))
                SyncLock hashes._partitions(slot)
                    hashes._partitions(slot).Add(address)
                End SyncLock
            End If
            ' The rented list goes back to the registry whether or not an address was claimed.
            EntryList.Registry.[Return](ranges)
        End If
    End Sub

    ''' <summary>
    ''' Only the first valid superblock seen for a volume identifier does any work: it sets the
    ''' geometry, walks every group's inode B+tree, then replays deferred blocks. Later copies for
    ''' the same identifier, such as the one at the start of each allocation group, change nothing.
    ''' </summary>
    Private Sub ProcessSuperblock(offset As Long, sb As Superblock, agi As AgfHeader)
        Dim group As AllocationGroup = GetGroup(sb.VolumeId(), Me)
        If Not group.Initialized Then
            InitializeGroup(offset, sb, agi, group)
            ScanGroups(sb, group)
            ' Flush must come after InitializeGroup, because replayed blocks bypass Pending only
            ' once Initialized is True.
            group.Flush()
        End If
    End Sub

    ''' <summary>
    ''' Copies geometry from the superblock and anchors BaseOffset, the device offset of group 0,
    ''' from where this copy was found and the group number in the header behind it. Example: agSize
    ''' = 4096 * 65536 = 268435456; a copy at device offset 805306368 + 1048576 whose header names
    ''' group 3 gives BaseOffset 1048576.
    ''' </summary>
    Private Sub InitializeGroup(offset As Long, sb As Superblock, agi As AgfHeader, group As AllocationGroup)
        ' Set before the scan so that inodes reached during ScanGroups are processed directly
        ' rather than deferred.
        group.Initialized = True
        group.SectorSize = sb.SectorSize()
        group.BlockSize = sb.BlockSizeBytes()
        group.RootInode = sb.RootInode()
        group.DirBlockSize = sb.DirBlockSize()
        group.InodeSize = sb.InodeSize()
        group.HasFileType = sb.HasFileType()
        group.AgBlockLog = sb.AgBlockLog
        group.InodesPerBlockLog = sb.InodesPerBlockLog
        Dim agSize As Long = group.BlockSize * sb.AgBlocks()
        group.BaseOffset = offset - agi.AgNumber() * agSize
        group.AgBlocks = sb.AgBlocks()
        ' ExtentAgShift equals AgBlockLog; ParseExtents uses it to split a block number into group
        ' number and block within the group.
        group.ExtentAgShift = sb.AgBlockLog
    End Sub

    ''' <summary>
    ''' Walks the inode B+tree of each group index from 0 to AgCount - 1, all through the one group
    ''' object that holds the volume's geometry.
    ''' </summary>
    Private Sub ScanGroups(sb As Superblock, group As AllocationGroup)
        For index As Long = 0L To sb.AgCount() - 1
            TraceLog.WriteToFile(StringResolver.Lookup(-2108126594), index, sb.AgCount(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ScanInodeTree(group, index)
        Next
    End Sub

    ''' <summary>
    ''' Reads the 512-byte group header two sectors into group agIndex, validates it, and starts a
    ''' B+tree walk at its root block and level. A fresh visited set per group keeps the recursive
    ''' walk from looping. Example: BaseOffset 0, block 4096, AgBlocks 65536, sector 512, agIndex 2:
    ''' agStart 536870912 and the header at 536871936.
    ''' </summary>
    Private Sub ScanInodeTree(group As AllocationGroup, agIndex As Long)
        Dim agStart As Long = group.BaseOffset + agIndex * group.BlockSize * group.AgBlocks
        Dim block As Byte() = New Byte(511) {}
        Dim position As Long = agStart + 2L * group.SectorSize
        Dim agi As New AgfHeader()
        _scope.TryReadCached(position, block, block.Length, 0, 0)
        Dim root, level As Long
        Dim visited As HashSet(Of Long)
        ReadStruct(block, 0L, agi)
        If Not agi.IsValidHeader() Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108126664), agIndex, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If
        ' RootBlock is a block number relative to the group, hence the agStart base.
        root = agi.RootBlock() * group.BlockSize + agStart
        level = agi.Level()
        visited = New HashSet(Of Long)()
        WalkInodeBtree(group, agStart, root, level, visited)
    End Sub

    ''' <summary>
    ''' Recursive depth-first walk of a group's inode B+tree. A block is read only while level is at
    ''' least 1, and its stored level must equal level - 1, so leaves are reached at stored level 0.
    ''' Leaves list inode chunks whose 64 inodes are read and processed in Super mode; interior
    ''' nodes give 4-byte child block numbers relative to the group.
    ''' </summary>
    Private Sub WalkInodeBtree(group As AllocationGroup, agStart As Long, position As Long, level As Long, visited As HashSet(Of Long))
        If level >= 1L Then
            ' A position already visited is not read again, which ends cycles in damaged trees.
            If Not visited.Add(position) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108126693), position, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            Dim headerSize As Long
            Dim block As Byte() = BufferPool.RentBuffer(CInt(group.BlockSize))
            Try
                _scope.TryReadCached(position, block, group.BlockSize, 0, 0)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), TraceLog.HexDump(block, 0, CInt(group.BlockSize), Nothing), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Dim offset As Long
                Dim magic As String = Encoding.ASCII.GetString(block, 0, 4)
                If magic <> StringResolver.Lookup(-2108126517) AndAlso magic <> StringResolver.Lookup(-2108126498) Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108126559), magic, position, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If
                Dim nodeLevel As Long = ReadUInt16BE(block, 4)
                Dim recordCount As Long = ReadUInt16BE(block, 6)
                ' The header is 16 bytes for one magic and 56 for the other; the EngineException
                ' branch is not reached because the magic was already checked to be one of the
                ' two.
                headerSize = 16L
                If magic <> StringResolver.Lookup(-2108126517) Then
                    If magic = StringResolver.Lookup(-2108126498) Then
                        headerSize += 40L
                    Else
                        Throw New Helpers.EngineException()
                    End If
                End If
                TraceLog.WriteToFile(StringResolver.Lookup(-2108126572), nodeLevel, recordCount, position, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ' A level mismatch abandons only this subtree; sibling pointers in the parent are
                ' still followed.
                If nodeLevel <> level - 1L Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108125874), level, nodeLevel, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If
                Dim dinode As New Inode()
                If nodeLevel = 0L Then
                    ' Records are 16 bytes and the stored count is capped to what fits after the
                    ' header. Example: a 4096-byte block with a 56-byte header allows at most 252
                    ' records.
                    recordCount = Math.Min(recordCount, (group.BlockSize - headerSize) \ 16L)
                    For record As Integer = 0 To CInt(recordCount - 1L)
                        Dim startInode As Long = ReadUInt32BE(block, CInt(headerSize + record * 16))
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108125892), startInode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        ' The start inode is masked to its in-group bits and multiplied by the
                        ' inode size to give its byte offset within the group. Example: start
                        ' inode 2048 with 512-byte inodes lies 1048576 bytes past agStart, and the
                        ' chunk read covers 64 * 512 = 32768 bytes.
                        Dim chunkOffset As Long = (startInode And ((1L << CInt(group.AgBlockLog + group.InodesPerBlockLog)) - 1L)) * group.InodeSize + agStart
                        Dim chunkSize As Long = 64L * group.InodeSize
                        Dim chunk As Byte() = BufferPool.RentBuffer(CInt(chunkSize))
                        _scope.TryReadCached(chunkOffset, chunk, chunkSize, 0, 0)
                        For offset = 0L To chunkSize - 1L Step group.InodeSize
                            ' Two fixed magic bytes are tested ahead of ReadStruct and full
                            ' validation, so empty slots cost only two comparisons.
                            If chunk(CInt(offset + 0L)) = 73 AndAlso chunk(CInt(offset + 1L)) = 78 Then
                                ReadStruct(chunk, offset, dinode)
                                If dinode.IsValidInode() Then
                                    ' Super is the strongest LookupMode, so evidence from this
                                    ' walk outranks signature-scan and traversal evidence in
                                    ' conflicts.
                                    ProcessInode(group, dinode, chunkOffset + offset, AllocationGroup.LookupMode.Super)
                                End If
                            End If
                        Next
                        BufferPool.ReturnBuffer(chunk)
                    Next
                    Return
                End If
                ' Interior nodes keep keys in the first half of the space after the header,
                ' rounded down to 8 bytes, and 4-byte child pointers after that. Example:
                ' 4096-byte block, 56-byte header: 4040 / 2 / 8 rounds to 252, so pointers start
                ' at 56 + 2016 = 2072 and at most 506 fit.
                Dim keySpace As Long = group.BlockSize - headerSize
                headerSize += (keySpace \ 2L \ 8L) * 8L
                TraceLog.WriteToFile(StringResolver.Lookup(-2108125929), headerSize, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                recordCount = Math.Min(recordCount, (group.BlockSize - headerSize) \ 4L)
                For index As Long = 0L To recordCount - 1L
                    ' Child pointers are group-relative block numbers, converted to device offsets
                    ' from the same agStart.
                    Dim child As Long = CLng(ReadUInt32BE(block, CInt(headerSize))) * group.BlockSize + agStart
                    WalkInodeBtree(group, agStart, child, level - 1L, visited)
                    headerSize += 4L
                Next
            Finally
                ' Runs on every exit, including the early Returns and the leaf Return inside the
                ' Try, so the rented block always goes back to the pool.
                BufferPool.ReturnBuffer(block)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads one directory block from the device at offset and parses it with a zero timestamp; the
    ''' rented buffer is returned even if parsing throws.
    ''' </summary>
    Private Sub ReadBlockDirectory(group As AllocationGroup, offset As Long, mode As AllocationGroup.LookupMode, directory As ULong)
        Dim block As Byte() = BufferPool.RentBuffer(CInt(group.DirBlockSize))
        Try
            _scope.TryReadCached(offset, block, group.DirBlockSize, 0, 0)
            ParseBlockDirectory(group, block, directory, 0UL, mode)
        Finally
            BufferPool.ReturnBuffer(block)
        End Try
    End Sub

    ''' <summary>
    ''' Parses a single-block directory: the tail holds the entry and stale counts, and above them
    ''' 8-byte leaf entries whose second half is a data offset in 8-byte units. The offsets are
    ''' sorted and each entry must end exactly where the next begins, after any free runs. Every
    ''' RecordParent and RecordChild call happens after that walk, so any inconsistency abandons the
    ''' whole block with nothing recorded.
    ''' </summary>
    Private Sub ParseBlockDirectory(group As AllocationGroup, block As Byte(), directory As ULong, time As ULong, mode As AllocationGroup.LookupMode)
        Dim magic As String = Encoding.ASCII.GetString(block, 0, 4)
        Dim entryCount As Long = ReadUInt32BE(block, CInt(group.DirBlockSize - 8L))
        Dim staleCount As Long = ReadUInt32BE(block, CInt(group.DirBlockSize - 4L))
        TraceLog.WriteToFile(StringResolver.Lookup(-2108125716), entryCount, staleCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' A block claiming more stale entries than entries in total is ignored without logging an
        ' error.
        If entryCount >= staleCount Then
            Dim offsets As New List(Of Long)()
            Try
                For index As Long = 0L To entryCount - 1L
                    ' Leaf i's offset field sits 12 + 8 * i bytes from the end. Example:
                    ' DirBlockSize 4096 and i = 0 read bytes 4084 to 4087; a stored 8 gives entry
                    ' offset 64. Reaching the start of the block stops parsing.
                    Dim leafPosition As Long = group.DirBlockSize - 8L - index * 8L - 4L
                    If leafPosition <= 0L Then
                        Return
                    End If
                    Dim address As Long = 8L * ReadUInt32BE(block, CInt(leafPosition))
                    ' Zero offsets are skipped; an offset beyond DirBlockSize - 8 abandons the
                    ' block.
                    If address <> 0L Then
                        If address < 0L Or address > group.DirBlockSize - 8L Then
                            Return
                        End If
                        offsets.Add(address)
                    End If
                Next
                ' Sorting puts entries in on-disk position order, which the adjacency check below
                ' depends on.
                offsets.Sort()
                TraceLog.WriteToFile(StringResolver.Lookup(-2108125754), offsets.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Dim children As New List(Of ULong)()
                Dim names As New List(Of Integer)()
                Dim stamp As ULong = time
                ' Only this magic carries a header with the 8 bytes at 16 used as the score, and
                ' the fallback directory number at 40. Blocks with the other magic keep the
                ' caller's directory and time.
                If magic = StringResolver.Lookup(-2108126453) Then
                    If directory = 0 Then
                        directory = ReadUInt64BE(block, 40)
                    End If
                    stamp = ReadUInt64BE(block, 16)
                End If
                ' Set when an entry carries the second special name; that child becomes the owning
                ' directory's parent.
                Dim upper As ULong = 0UL
                For index As Integer = 0 To offsets.Count - 1
                    Dim entry As Long = offsets(index)
                    ' A leading 0xFFFF marks a free run rather than an entry; such offsets are
                    ' skipped.
                    If ReadUInt16BE(block, CInt(entry)) <> 65535 Then
                        Dim child As ULong = ReadUInt64BE(block, CInt(entry))
                        Dim nameLength As Integer = block(CInt(entry + 8L))
                        Dim name As String = Encoding.UTF8.GetString(block, CInt(entry + 9L), nameLength)
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108125730), entry, child, nameLength, name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        ' An entry with the first looked-up name replaces the owning directory
                        ' number with its child; neither special name is recorded as a child.
                        If name = StringResolver.Lookup(-2108081369) Then
                            directory = child
                        ElseIf name = StringResolver.Lookup(-2108066980) Then
                            upper = child
                        Else
                            children.Add(child)
                            names.Add(StringInterner.Intern(Helpers.SanitizeFileName(name)))
                        End If
                        ' The last entry is not checked. Example with file types: an entry at 64
                        ' with a 5-byte name ends at 64 + 8 + 1 + 5 + 2 + 1 = 81, aligned up to
                        ' 88, which must equal the next sorted offset once free runs are skipped.
                        If index < offsets.Count - 1 Then
                            Dim position As Long = entry + 8L + 1L + nameLength + 2L
                            If group.HasFileType Then
                                position += 1L
                            End If
                            position = SizeFormatter.AlignUp(position, 8L)
                            Do While ReadUInt16BE(block, CInt(position)) = 65535
                                Dim freeLength As Long = ReadUInt16BE(block, CInt(position + 2L))
                                ' A free run shorter than 4 bytes would not move past its own
                                ' header, so the block is abandoned.
                                If freeLength < 4L Then
                                    TraceLog.WriteToFile(StringResolver.Lookup(-2108125801), position, offsets(index + 1), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    Return
                                End If
                                position += freeLength
                            Loop
                            If position <> offsets(index + 1) Then
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108126117), position, offsets(index + 1), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                Return
                            End If
                        End If
                    End If
                Next
                ' Without an owning directory no parent links are recorded, but names are still
                ' recorded below.
                If directory <> 0 Then
                    group.EnsureNode(directory)
                    For index As Integer = 0 To children.Count - 1
                        group.RecordParent(children(index), directory, stamp, mode)
                    Next
                    If upper <> 0 Then
                        group.EnsureNode(upper)
                        ' The parent of the owning directory is linked only when both numbers are
                        ' known.
                        group.RecordParent(directory, upper, stamp, mode)
                    End If
                End If
                For index As Integer = 0 To children.Count - 1
                    group.RecordChild(children(index), names(index), stamp, mode)
                Next
            Catch ex As IndexOutOfRangeException
                TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Catch ex As ArgumentOutOfRangeException
                TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Catch ex As OverflowException
                TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads one directory data block at offset and parses it with the caller's directory and time;
    ''' the buffer is returned even if parsing throws.
    ''' </summary>
    Private Sub ReadDataBlock(group As AllocationGroup, offset As Long, mode As AllocationGroup.LookupMode, directory As ULong, time As ULong)
        Dim size As Long = group.DirBlockSize
        Dim block As Byte() = BufferPool.RentBuffer(CInt(group.DirBlockSize))
        Try
            _scope.TryReadCached(offset, block, size, 0, 0)
            ParseDataBlock(group, block, directory, time, mode)
        Finally
            BufferPool.ReturnBuffer(block)
        End Try
    End Sub

    ''' <summary>
    ''' Walks a directory data block sequentially from just past its header: free runs are skipped
    ''' by their stored length, and each entry must end with a 2-byte tag equal to its own start
    ''' offset. Unlike ParseBlockDirectory, links are recorded as each entry is read, so a bad tag
    ''' or a free run under 4 bytes stops the walk but keeps earlier entries. Index errors end it
    ''' silently.
    ''' </summary>
    Private Sub ParseDataBlock(group As AllocationGroup, block As Byte(), directory As ULong, time As ULong, mode As AllocationGroup.LookupMode)
        Try
            Dim magic As String = Encoding.ASCII.GetString(block, 0, 4)
            ' One magic has a 64-byte header carrying the owner at 40 and a timestamp at 16; the
            ' others start entries at 16 and keep the caller's directory and time.
            Dim position As Long = CLng(IIf(magic = StringResolver.Lookup(-2108126239), 64, 16))
            Dim child, stamp As ULong
            Dim name As String
            Dim nameLength As Integer
            Dim start, freeLength, tag As Long
            If magic = StringResolver.Lookup(-2108126239) AndAlso directory = 0 Then
                directory = ReadUInt64BE(block, 40)
            End If
            If directory <> 0 Then
                group.EnsureNode(directory)
            End If
            stamp = time
            If magic = StringResolver.Lookup(-2108126239) Then
                stamp = ReadUInt64BE(block, 16)
            End If
            ' Example with file types: an entry at 64 with a 5-byte name advances by 8 + 1 + 5 + 1
            ' + 2 to 81, aligns to 88, and its tag at 86 must read 64.
            Do While position < group.DirBlockSize
                start = position
                If ReadUInt16BE(block, CInt(position)) = 65535 Then
                    freeLength = ReadUInt16BE(block, CInt(position + 2L))
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108126180), position, freeLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    If freeLength < 4L Then
                        Exit Do
                    End If
                    position += freeLength
                Else
                    child = ReadUInt64BE(block, CInt(position))
                    nameLength = block(CInt(position + 8L))
                    name = Encoding.UTF8.GetString(block, CInt(position + 9L), nameLength)
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108125730), position, child, nameLength, name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    position += 8L
                    position += 1L
                    position += nameLength
                    If group.HasFileType Then
                        position += 1L
                    End If
                    position += 2L
                    position = SizeFormatter.AlignUp(position, 8L)
                    tag = ReadUInt16BE(block, CInt(position - 2L))
                    If tag <> start Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108126015), start, tag, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Exit Do
                    End If
                    ' The first special name switches the owning directory for the entries that
                    ' follow; the second links the current owning directory to its parent.
                    If name = StringResolver.Lookup(-2108081369) Then
                        directory = child
                        group.EnsureNode(directory)
                    ElseIf name = StringResolver.Lookup(-2108066980) Then
                        If directory <> 0 Then
                            group.EnsureNode(child)
                            group.RecordParent(directory, child, stamp, mode)
                        End If
                    Else
                        ' Other names are always recorded, and linked to a parent only when an
                        ' owning directory is known at that point in the walk.
                        group.RecordChild(child, StringInterner.Intern(Helpers.SanitizeFileName(name)), stamp, mode)
                        If directory <> 0 Then
                            group.RecordParent(child, directory, stamp, mode)
                        End If
                    End If
                End If
            Loop
        Catch ex As IndexOutOfRangeException
        Catch ex As ArgumentOutOfRangeException
        End Try
    End Sub

#Region "Byte order"

    ''' <summary>
    ''' Copies bytes at offset into an explicit-layout class instance by pinning the array so
    ''' PtrToStructure can read from its address. The assert requires the whole layout to fit inside
    ''' the source past offset.
    ''' </summary>
    Private Shared Sub ReadStruct(Of T As Class)(source As Byte(), offset As Long, target As T)
        Trace.Assert(source.Length >= offset + Marshal.SizeOf(Of T)(target))
        Dim handle As GCHandle = GCHandle.Alloc(source, GCHandleType.Pinned)
        Dim address As IntPtr = handle.AddrOfPinnedObject()
        Marshal.PtrToStructure(Of T)(New IntPtr(address.ToInt64() + offset), target)
        handle.Free()
    End Sub

    ''' <summary>
    ''' Swaps the two bytes. Example: 0x1234 becomes 0x3412.
    ''' </summary>
    Private Shared Function SwapUInt16(value As UShort) As UShort
        Dim low As UShort = CUShort(value And 255)
        Dim high As UShort = value >> 8
        Return CUShort((CInt(low) << 8) Or high)
    End Function

    ''' <summary>
    ''' Reverses the four bytes; it works on either host byte order because GetBytes and ToUInt32
    ''' use the same order.
    ''' </summary>
    Private Shared Function SwapUInt32(value As UInteger) As UInteger
        Dim bytes As Byte() = BitConverter.GetBytes(value)
        Return BitConverter.ToUInt32(New Byte() {bytes(3), bytes(2), bytes(1), bytes(0)}, 0)
    End Function

    ''' <summary>
    ''' Reverses all eight bytes. Example: 0x0102030405060708 becomes 0x0807060504030201.
    ''' </summary>
    Private Shared Function SwapUInt64(value As ULong) As ULong
        Dim b0 As ULong = value And 255UL
        Dim b1 As ULong = (value >> 8) And 255UL
        Dim b2 As ULong = (value >> 16) And 255UL
        Dim b3 As ULong = (value >> 24) And 255UL
        Dim b4 As ULong = (value >> 32) And 255UL
        Dim b5 As ULong = (value >> 40) And 255UL
        Dim b6 As ULong = (value >> 48) And 255UL
        Return ((value >> 56) And 255UL) Or (b6 << 8) Or (b5 << 16) Or (b4 << 24) Or (b3 << 32) Or (b2 << 40) Or (b1 << 48) Or (b0 << 56)
    End Function

    ''' <summary>
    ''' Big-endian readers for on-disk fields at a byte offset, independent of host order.
    ''' </summary>
    Private Shared Function ReadUInt16BE(data As Byte(), offset As Integer) As UShort
        Return CUShort((CInt(data(offset)) << 8) Or data(offset + 1))
    End Function

    Private Shared Function ReadUInt32BE(data As Byte(), offset As Integer) As UInteger
        Return (CUInt(data(offset)) << 24) Or (CUInt(data(offset + 1)) << 16) Or (CUInt(data(offset + 2)) << 8) Or CUInt(data(offset + 3))
    End Function

    ''' <summary>
    ''' BitConverter reads in host order and SwapUInt64 reverses it, which equals the big-endian
    ''' value on a little-endian host.
    ''' </summary>
    Private Shared Function ReadUInt64BE(data As Byte(), offset As Integer) As ULong
        Return SwapUInt64(BitConverter.ToUInt64(data, offset))
    End Function

    ''' <summary>
    ''' Little-endian read with byte 0 lowest, independent of host order; the counterpart of
    ''' PutUInt64 used by the node Deserialize methods.
    ''' </summary>
    Private Shared Function GetUInt64(data As Byte(), offset As Integer) As ULong
        Return CULng(data(offset + 0)) Or (CULng(data(offset + 1)) << 8) Or (CULng(data(offset + 2)) << 16) Or (CULng(data(offset + 3)) << 24) Or
            (CULng(data(offset + 4)) << 32) Or (CULng(data(offset + 5)) << 40) Or (CULng(data(offset + 6)) << 48) Or (CULng(data(offset + 7)) << 56)
    End Function

    ''' <summary>
    ''' Writes little-endian with byte 0 lowest; the matching reads use BitConverter.ToInt64 or
    ''' GetUInt64.
    ''' </summary>
    Private Shared Sub PutInt64(buffer As Byte(), offset As Integer, value As Long)
        buffer(offset + 0) = CByte(value And 255L)
        buffer(offset + 1) = CByte((value >> 8) And 255L)
        buffer(offset + 2) = CByte((value >> 16) And 255L)
        buffer(offset + 3) = CByte((value >> 24) And 255L)
        buffer(offset + 4) = CByte((value >> 32) And 255L)
        buffer(offset + 5) = CByte((value >> 40) And 255L)
        buffer(offset + 6) = CByte((value >> 48) And 255L)
        buffer(offset + 7) = CByte((value >> 56) And 255L)
    End Sub

    Private Shared Sub PutUInt64(buffer As Byte(), offset As Integer, value As ULong)
        buffer(offset + 0) = CByte(value And 255UL)
        buffer(offset + 1) = CByte((value >> 8) And 255UL)
        buffer(offset + 2) = CByte((value >> 16) And 255UL)
        buffer(offset + 3) = CByte((value >> 24) And 255UL)
        buffer(offset + 4) = CByte((value >> 32) And 255UL)
        buffer(offset + 5) = CByte((value >> 40) And 255UL)
        buffer(offset + 6) = CByte((value >> 48) And 255UL)
        buffer(offset + 7) = CByte((value >> 56) And 255UL)
    End Sub

    Private Shared Sub PutInt32(buffer As Byte(), offset As Integer, value As Integer)
        buffer(offset + 0) = CByte(value And 255)
        buffer(offset + 1) = CByte((value >> 8) And 255)
        buffer(offset + 2) = CByte((value >> 16) And 255)
        buffer(offset + 3) = CByte((value >> 24) And 255)
    End Sub

    ''' <summary>
    ''' Returns width bits starting at bit shift, moved down to bit 0. Example: ExtractBits(low, 0,
    ''' 21) keeps the low 21 bits, and ExtractBits(high, 9, 54) keeps bits 9 to 62.
    ''' </summary>
    Private Shared Function ExtractBits(value As ULong, shift As Integer, width As Integer) As ULong
        Dim mask As ULong = (CULng(1L << width) - 1UL) << shift
        Return (value And mask) >> shift
    End Function

#End Region

    Friend Enum FileKind
        None
        Dir
        File
    End Enum

    Friend Enum InodeFormat As Byte
        XFS_DINODE_FMT_DEV = 0  '/* CHR, BLK, SOCK */
        XFS_DINODE_FMT_LOCAL    '/* DIR (sf), SYMLNK */
        XFS_DINODE_FMT_EXTENTS  '/* DIR, SYMLNK, REG, ... */
        XFS_DINODE_FMT_BTREE    '/* DIR, REG */
        XFS_DINODE_FMT_UUID     '/* MNT */
    End Enum

    ''' <summary>
    ''' Explicit-layout view of the first 48 bytes of a directory block header; numeric fields stay
    ''' big-endian as read and are swapped by the accessors, while VolumeId is used raw as a group
    ''' key.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private NotInheritable Class BtreeHeader

        <FieldOffset(0)>
        Private _magic As UInteger
        <FieldOffset(8)>
        Private _blockNumber As ULong
        <FieldOffset(16)>
        Private _lsn As ULong
        <FieldOffset(24)>
        Friend VolumeId As CacheKey
        <FieldOffset(40)>
        Private _owner As ULong

        Public Sub New()
        End Sub

        Private Function Magic() As UInteger
            Return SwapUInt32(_magic)
        End Function

        Private Function BlockNumber() As ULong
            Return SwapUInt64(_blockNumber)
        End Function

        Friend Function [Next]() As ULong
            Return SwapUInt64(_lsn)
        End Function

        Private Function Owner() As ULong
            Return SwapUInt64(_owner)
        End Function

        ''' <summary>
        ''' Zero is zero in either byte order, so the raw owner and block number are tested without
        ''' swapping before the magic comparison.
        ''' </summary>
        Friend Function HasMagic(expected As UInteger) As Boolean
            Dim result As Boolean
            If _owner = 0 Then
                result = False
            ElseIf _blockNumber = 0 Then
                result = False
            ElseIf Magic() <> expected Then
                result = False
            Else
                result = True
            End If
            Return result
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108123572), BlockNumber(), Owner(), VolumeId)
        End Function

    End Class

    ''' <summary>
    ''' Folder node carrying an inode number; AllocationGroup uses 128 for each RootFolder and
    ''' ULong.MaxValue for LostFolder.
    ''' </summary>
    Friend NotInheritable Class InodeNode
        Inherits FolderNode

        Private _inode As ULong

        Public Sub New(owner As StorageDevice, inode As ULong)
            MyBase.New(owner)
            _inode = inode
        End Sub

        ''' <summary>
        ''' Appends the inode number as 8 little-endian bytes after the base fields; Deserialize
        ''' reads it back at the same position.
        ''' </summary>
        Friend Overrides Sub Serialize()
            MyBase.Serialize()
            PutUInt64(BinaryIo.Buffer, 0, _inode)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
        End Sub

        Friend Overrides Sub Deserialize(scanner As IScanner)
            MyBase.Deserialize(scanner)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            _inode = GetUInt64(BinaryIo.Buffer, 0)
        End Sub

        ''' <summary>
        ''' A folder with no name falls back to its inode number formatted with a looked-up format
        ''' string.
        ''' </summary>
        Friend Overrides Property Label As String
            Get
                Dim text As String = MyBase.Label
                Dim result As String
                If String.IsNullOrEmpty(text) Then
                    result = _inode.ToString(StringResolver.Lookup(-2108079866))
                Else
                    result = text
                End If
                Return result
            End Get
            Set(value As String)
                MyBase.Label = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' File node for one inode: DiskOffset locates the inode on the device, and BtreeLevels(0),
    ''' built by LoadCore, holds the byte ranges its contents map to. Reads are clipped to the
    ''' length stored as the version id.
    ''' </summary>
    Friend NotInheritable Class FileNode
        Inherits VersionedItem

        Private _inode As ULong
        Friend DiskOffset As Long
        ''' <summary>
        ''' Only index 0 is used; LoadCore asserts it.
        ''' </summary>
        Friend BtreeLevels As BtreeLevel()

        Public Sub New(owner As StorageDevice, inode As ULong)
            MyBase.New(owner)
            BtreeLevels = New BtreeLevel(0) {}
            _inode = inode
        End Sub

        ''' <summary>
        ''' Writes the inode number and then DiskOffset, both 8 bytes little-endian, in the order
        ''' Deserialize reads them.
        ''' </summary>
        Friend Overrides Sub Serialize()
            MyBase.Serialize()
            PutUInt64(BinaryIo.Buffer, 0, _inode)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            PutInt64(BinaryIo.Buffer, 0, DiskOffset)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
        End Sub

        Friend Overrides Sub Deserialize(scanner As IScanner)
            MyBase.Deserialize(scanner)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            _inode = GetUInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            DiskOffset = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        End Sub

        Friend Overrides Property Label As String
            Get
                Dim text As String = MyBase.Label
                Dim result As String
                If String.IsNullOrEmpty(text) Then
                    result = _inode.ToString(StringResolver.Lookup(-2108079866))
                Else
                    result = text
                End If
                Return result
            End Get
            Set(value As String)
                MyBase.Label = value
            End Set
        End Property

        Protected Overrides Sub OpenCore(owner As Object, index As Integer)
        End Sub

        ''' <summary>
        ''' Re-reads the inode at DiskOffset and appends the ranges its data fork maps to: one
        ''' inline range for local format, decoded records for extent format, or a walk of the bmap
        ''' B+tree whose root lies in the inode. If the first read's size differs from the group's
        ''' inode size, the volume size is updated and the inode read again. An
        ''' ArgumentOutOfRangeException returns with whatever ranges were already added.
        ''' </summary>
        Friend Sub CollectExtents(volume As XfsVolume, node As FileNode, ranges As EntryList, firstOnly As Boolean)
            Dim size As Long = volume.GetBlockSize()
            Dim buffer As Byte() = BufferPool.RentBuffer(CInt(size))
            Try
                volume._scope.TryReadCached(node.DiskOffset, buffer, size, 0, 0)
                Dim dinode As New Inode()
                Dim group As AllocationGroup
                Dim range As EntryList.RangeEntry
                ReadStruct(buffer, 0L, dinode)
                ' The group comes from the inode's own owner field, so a version 1 or 2 inode
                ' resolves to the primary group.
                group = volume.GetGroup(dinode.Owner(), DirectCast(GetTag(), XfsVolume))
                If size <> group.InodeSize Then
                    size = group.InodeSize
                    volume.SetBlockSize(size)
                    BufferPool.ReturnBuffer(buffer)
                    buffer = BufferPool.RentBuffer(CInt(size))
                    volume._scope.TryReadCached(node.DiskOffset, buffer, size, 0, 0)
                End If
                Select Case dinode.Layout
                    Case InodeFormat.XFS_DINODE_FMT_LOCAL
                        range = New EntryList.RangeEntry()
                        range.Offset = 0L
                        ' The inline data range maps logical offset 0 to the data fork inside the
                        ' inode on the device.
                        range.Address = node.DiskOffset + dinode.DataForkOffset()
                        range.SetLength(_node.GetSize())
                        ranges.Add(range)
                    Case InodeFormat.XFS_DINODE_FMT_EXTENTS
                        ParseExtents(buffer, dinode.DataForkOffset(), dinode.ExtentCount(), group, ranges)
                    Case InodeFormat.XFS_DINODE_FMT_BTREE
                        Dim level As Long = ReadUInt16BE(buffer, CInt(dinode.DataForkOffset()))
                        Dim count As ULong = ReadUInt16BE(buffer, CInt(dinode.DataForkOffset() + 2L))
                        Dim start As Long = dinode.DataForkOffset() + 4L
                        ' forkSize becomes the end of the data fork measured from the inode start:
                        ' ForkOffset times 8 past the data fork start, or the whole inode when
                        ' ForkOffset is 0.
                        Dim forkSize As Long = CLng(dinode.ForkOffset) * 8L
                        If forkSize = 0L Then
                            forkSize = group.InodeSize
                        Else
                            forkSize += dinode.DataForkOffset()
                        End If
                        ' Pointers follow keys that take the first half of the fork after the
                        ' 4-byte root header, rounded down to 8 bytes. Example: version 3,
                        ' 512-byte inode, ForkOffset 0: start 180, (512 - 180) / 8 / 2 rounds to
                        ' 20 slots, so pointers begin at 180 + 160 = 340.
                        Dim pointers As Long = ((forkSize - start) \ 8L \ 2L) * 8L + start
                        For index As Integer = 0 To CInt(CLng(count) - 1L)
                            Dim pointer As ULong = ReadUInt64BE(buffer, CInt(pointers + index * 8))
                            Dim address As ULong
                            ' Directory root pointers are split into group and block through
                            ' ToDiskOffset; other files' pointers are scaled as linear block
                            ' numbers from BaseOffset.
                            If dinode.Kind() = FileKind.Dir Then
                                address = CULng(ToDiskOffset(pointer, group))
                            Else
                                address = CULng(pointer * group.BlockSize + group.BaseOffset)
                            End If
                            ' firstOnly is passed down so each WalkBmapBtree call can stop once
                            ' any range exists.
                            WalkBmapBtree(level, CLng(address), group, ranges, volume._scope, firstOnly)
                        Next
                End Select
                Return
            Catch ex As ArgumentOutOfRangeException
                Return
            Finally
                BufferPool.ReturnBuffer(buffer)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the complete sorted range list for index 0, all extents rather than just the
        ''' first; CloseCore later hands the list back to the registry.
        ''' </summary>
        Protected Overrides Sub LoadCore(owner As Object, index As Integer)
            Trace.Assert(index = 0)
            Dim volume As XfsVolume = DirectCast(owner, XfsVolume)
            ' Grows the array when index exceeds its bound; with the assert above, index 0 fits
            ' the one-element array the constructor made.
            If index > UBound(BtreeLevels, 1) Then
                ReDim Preserve BtreeLevels(index)
            End If
            BtreeLevels(index) = New BtreeLevel()
            CollectExtents(volume, Me, BtreeLevels(index).Ranges, False)
            BtreeLevels(index).Ranges.Sort()
        End Sub

        ''' <summary>
        ''' Splits a block pointer into group number, the bits above AgBlockLog, and block within
        ''' the group, then scales by AgBlocks and BlockSize from BaseOffset. Example: AgBlockLog
        ''' 16, pointer (3 &lt;&lt; 16) + 10, AgBlocks 60000, block 4096: (3 * 60000 + 10) * 4096 =
        ''' 737320960 past BaseOffset. Any exception yields 0.
        ''' </summary>
        Private Shared Function ToDiskOffset(pointer As ULong, group As AllocationGroup) As Long
            Dim agBlock, result As Long
            Try
                Dim agNumber As ULong = CULng(CLng(pointer) \ CLng(Math.Pow(2, group.AgBlockLog)))
                agBlock = CLng(pointer) And CLng(Math.Pow(2, group.AgBlockLog) - 1)
                result = CLng(agNumber * group.AgBlocks + agBlock) * group.BlockSize + group.BaseOffset
            Catch ex As Exception
                result = 0L
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Decodes count 16-byte big-endian extent records from start: the top bit flags an
        ''' unwritten extent, the next 54 bits give the logical block offset, 52 bits the start
        ''' block (9 from the first word, 43 from the second) and the low 21 bits the block count.
        ''' Unwritten extents are skipped. Overflow or argument errors stop decoding and keep ranges
        ''' already added.
        ''' </summary>
        Private Sub ParseExtents(data As Byte(), start As Long, count As Long, group As AllocationGroup, ranges As EntryList)
            Dim startBlock As Long
            Dim range As EntryList.RangeEntry
            Dim startOffset, blockCount As Long
            Dim agBlock As Long
            Dim unwritten As Boolean
            Try
                For index As Integer = 0 To CInt(count - 1L)
                    Dim position As Long = start + index * 16
                    Dim high As ULong = ReadUInt64BE(data, CInt(position + 0L))
                    Dim low As ULong = ReadUInt64BE(data, CInt(position + 8L))
                    unwritten = (high And &H8000000000000000UL) <> 0
                    Dim offsetBits As ULong = ExtractBits(high, 9, 54)
                    Dim blockHigh As ULong = ExtractBits(high, 0, 9)
                    Dim blockLow As ULong = ExtractBits(low, 21, 43)
                    Dim blockBits As ULong = (blockHigh << 43) Or blockLow
                    Dim countBits As ULong = ExtractBits(low, 0, 21)
                    blockCount = CLng(countBits)
                    startBlock = CLng(blockBits)
                    startOffset = CLng(offsetBits)
                    If Not unwritten Then
                        ' The start block packs the group number above ExtentAgShift bits, and
                        ' AgBlocks need not be a power of two, so it is expanded to a linear block
                        ' first. Example: shift 16, AgBlocks 60000, start block (2 << 16) + 100
                        ' becomes 120100, giving address 120100 * 4096 + BaseOffset; logical
                        ' offset and length are scaled by the block size too.
                        Dim agNumber As Long = startBlock >> CInt(group.ExtentAgShift)
                        agBlock = startBlock And ((1 << CInt(group.ExtentAgShift)) - 1L)
                        startBlock = agNumber * group.AgBlocks + agBlock
                        range = New EntryList.RangeEntry()
                        range.Offset = startOffset * group.BlockSize
                        range.Address = startBlock * group.BlockSize + group.BaseOffset
                        range.SetLength(blockCount * group.BlockSize)
                        ranges.Add(range)
                    End If
                Next
            Catch ex As OverflowException
            Catch ex As ArgumentException
            End Try
        End Sub

        ''' <summary>
        ''' Depth-first walk of a file's bmap B+tree from level down to its leaves, appending their
        ''' extent ranges. With firstOnly, a call does nothing once ranges is non-empty, so the walk
        ''' ends after the first leaf that yields a range. Child pointers are linear block numbers
        ''' from BaseOffset.
        ''' </summary>
        Private Sub WalkBmapBtree(level As Long, position As Long, group As AllocationGroup, ranges As EntryList, device As StorageDevice2, firstOnly As Boolean)
            If Not firstOnly OrElse ranges.Count <= 0 Then
                Dim block As Byte() = BufferPool.RentBuffer(CInt(group.BlockSize))
                Try
                    device.TryReadCached(position, block, group.BlockSize, 0, 0)
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), TraceLog.HexDump(block, CInt(group.BlockSize)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Dim headerSize As Long
                    Dim magic As String = Encoding.ASCII.GetString(block, 0, 4)
                    If magic <> StringResolver.Lookup(-2108121776) AndAlso magic <> StringResolver.Lookup(-2108121765) Then
                        Return
                    End If
                    Dim nodeLevel As Long = ReadUInt16BE(block, 4)
                    Dim recordCount As Long = ReadUInt16BE(block, 6)
                    ' A stored level that disagrees with the expected one ends this subtree
                    ' without adding ranges.
                    If nodeLevel <> level - 1L Then
                        Return
                    End If
                    ' The header is 72 bytes for one magic and 24 for the other, and both magics
                    ' were checked above.
                    headerSize = If(magic = StringResolver.Lookup(-2108121765), 72, 24)
                    If nodeLevel = 0L Then
                        ' Leaf records are 16 bytes, capped to what fits after the header.
                        ParseExtents(block, headerSize, Math.Min(recordCount, (group.BlockSize - headerSize) \ 16L), group, ranges)
                        If firstOnly AndAlso ranges.Count > 0 Then
                            Return
                        End If
                    Else
                        ' Keys take the first half of the space after the header, rounded down to
                        ' 8 bytes, with 8-byte pointers after them. Example: 4096-byte block,
                        ' 72-byte header: 4024 / 2 / 8 rounds to 251, so pointers start at 72 +
                        ' 2008 = 2080 and at most 252 fit.
                        Dim keySpace As Long = group.BlockSize - headerSize
                        keySpace = keySpace \ 2L \ 8L
                        headerSize += keySpace * 8L
                        recordCount = Math.Min(recordCount, (group.BlockSize - headerSize) \ 8L)
                        For index As Integer = 0 To CInt(recordCount - 1L)
                            Dim child As Long = CLng(ReadUInt64BE(block, CInt(headerSize + 8L * index))) * group.BlockSize + group.BaseOffset
                            WalkBmapBtree(level - 1L, child, group, ranges, device, firstOnly)
                        Next
                    End If
                    Return
                Catch ex As OverflowException
                    Return
                Finally
                    BufferPool.ReturnBuffer(block)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' ClipRange trims the request against the data length kept as the version id; when it
        ''' returns True the bytes are copied from the device through the sorted ranges, using the
        ''' level's Cursor.
        ''' </summary>
        Protected Overrides Sub ReadCore(owner As Object, position As Long, count As Long, buffer As Byte(), offset As Long, index As Integer)
            If ClipRange(GetVersionId(), position, count, offset, buffer) Then
                Dim level As BtreeLevel = BtreeLevels(index)
                ArchiveFolder.CopyRanges(level.Ranges, DirectCast(owner, XfsVolume)._scope, 1L, 0L, position, count, buffer, offset, level.Cursor, Nothing)
                level = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Returns the range list to the registry and clears the slot, so this index needs LoadCore
        ''' again before ReadCore or QueryCore can use it.
        ''' </summary>
        Protected Overrides Sub CloseCore(owner As Object, index As Integer)
            EntryList.Registry.[Return](BtreeLevels(index).Ranges)
            BtreeLevels(index) = Nothing
        End Sub

        Friend Overrides Function QueryCore(owner As Object, position As Long, count As Long, buffer As Byte(), offset As Long, index As Integer) As ArchiveFolder.SelectionState
            Dim volume As XfsVolume = DirectCast(owner, XfsVolume)
            Dim level As BtreeLevel = BtreeLevels(index)
            Return GetRangeState(level.Ranges, volume._scope, 1L, 0L, position, count, buffer, offset, index, level.Cursor)
        End Function

        ''' <summary>
        ''' A rented range list plus a cursor entry passed to CopyRanges and GetRangeState;
        ''' CloseCore returns the list.
        ''' </summary>
        Friend NotInheritable Class BtreeLevel

            Friend Ranges As EntryList
            Friend Cursor As EntryList.RangeEntry

            Public Sub New()
                Ranges = EntryList.Registry.Rent()
                Cursor = New EntryList.RangeEntry()
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' State for one volume identifier: its geometry, blocks deferred until that geometry is known,
    ''' and the rebuilt folder tree. Evidence sits in three maps keyed by inode number (kind,
    ''' parent, name), each with a score and a LookupMode. A differing value replaces a stored one
    ''' only with a strictly higher score and a mode no lower; an equal value just raises score and
    ''' mode to the maximum. Nodes move whenever a stored parent changes.
    ''' </summary>
    Friend NotInheritable Class AllocationGroup

        Private _volume As XfsVolume
        ''' <summary>
        ''' Whether RootFolder has been attached under the volume's root; set by Link.
        ''' </summary>
        Private _linked As Boolean
        ''' <summary>
        ''' Inode numbers of files registered without a known name; RecordChild removes them, and
        ''' DumpState labels and then clears them. Each hash partition is locked on its own.
        ''' </summary>
        Private _orphans As PartitionedHashSet(Of ULong)
        ''' <summary>
        ''' Blocks seen before the group had superblock geometry; Flush replays them in offset order
        ''' and clears the list.
        ''' </summary>
        Friend Pending As List(Of PendingEntry)
        Friend Initialized As Boolean
        Friend DirBlockSize As Long
        Friend SectorSize As Long
        Friend InodesPerBlockLog As Long
        Friend HasFileType As Boolean
        ''' <summary>
        ''' Parent links to this inode attach to RootFolder, and EnsureNode never creates a separate
        ''' folder for it.
        ''' </summary>
        Friend RootInode As ULong
        Friend RootFolder As InodeNode
        Friend LostFolder As InodeNode
        ''' <summary>
        ''' Strongest recorded kind per inode; ResetNodes consults it to move folders whose inode
        ''' turned out to be a regular file.
        ''' </summary>
        Private _states As Dictionary(Of ULong, EntryState)
        Private _parents As Dictionary(Of ULong, ParentLink)
        Private _children As Dictionary(Of ULong, ChildLink)
        ''' <summary>
        ''' Every file node of the group by inode number; AddFile fills it and ProcessFile checks it
        ''' to avoid duplicates.
        ''' </summary>
        Private _files As Dictionary(Of ULong, FileNode)
        Private _folders As Dictionary(Of ULong, InodeNode)
        Friend InodeSize As Long
        Friend BlockSize As Long
        ''' <summary>
        ''' Device offset of group 0, set by InitializeGroup from the superblock copy found; every
        ''' block number is converted to a device offset from here.
        ''' </summary>
        Friend BaseOffset As Long
        Friend AgBlocks As Long
        Friend AgBlockLog As Long
        Friend ExtentAgShift As Long

        Public Sub New(volume As XfsVolume)
            _linked = False
            _orphans = New PartitionedHashSet(Of ULong)()
            Pending = New List(Of PendingEntry)()
            _states = New Dictionary(Of ULong, EntryState)()
            _parents = New Dictionary(Of ULong, ParentLink)()
            _children = New Dictionary(Of ULong, ChildLink)()
            _files = New Dictionary(Of ULong, FileNode)()
            _folders = New Dictionary(Of ULong, InodeNode)()
            _volume = volume
            ' RecordParent refuses ULong.MaxValue as either end of a link, so no recorded link can
            ' move LostFolder out from under RootFolder.
            RootFolder = New InodeNode(volume, 128UL)
            LostFolder = New InodeNode(volume, ULong.MaxValue)
            LostFolder.SetParent(RootFolder)
            LostFolder.Label = StringResolver.Lookup(-2108121609)
            RootFolder.Subdirs.Add(LostFolder)
        End Sub

        ''' <summary>
        ''' Writes six 8-byte geometry values in the order ReadFields reads them; the assert
        ''' requires that no deferred blocks remain, since they are not written.
        ''' </summary>
        Friend Sub WriteFields()
            Trace.Assert(Pending.Count = 0, StringResolver.Lookup(-2108121660))
            PutInt64(BinaryIo.Buffer, 0, InodeSize)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            PutInt64(BinaryIo.Buffer, 0, BlockSize)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            PutInt64(BinaryIo.Buffer, 0, BaseOffset)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            PutInt64(BinaryIo.Buffer, 0, AgBlocks)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            PutInt64(BinaryIo.Buffer, 0, AgBlockLog)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            PutInt64(BinaryIo.Buffer, 0, ExtentAgShift)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
        End Sub

        Friend Sub ReadFields()
            Trace.Assert(Pending.Count = 0, StringResolver.Lookup(-2108121660))
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            InodeSize = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            BlockSize = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            BaseOffset = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            AgBlocks = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            AgBlockLog = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            ExtentAgShift = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        End Sub

        Friend Function IsLinked() As Boolean
            Return _linked
        End Function

        ''' <summary>
        ''' Attaches RootFolder under the volume's root on the first call only; later calls just set
        ''' the flag again. The assert accepts only True.
        ''' </summary>
        Friend Sub Link(value As Boolean)
            Trace.Assert(value)
            If Not _linked Then
                _volume._root.Subdirs.Add(RootFolder)
                RootFolder.SetParent(_volume._root)
            End If
            _linked = True
        End Sub

        ''' <summary>
        ''' Replays deferred blocks in offset order once the group is initialized. One buffer sized
        ''' to the longest entry, at least 1024 bytes, is reused for every read, so each replayed
        ''' ScanBuffer's Data is overwritten by the next. Since Initialized is True, blocks for this
        ''' group are not deferred again, and the assert checks that Pending did not grow during the
        ''' replay.
        ''' </summary>
        Friend Sub Flush()
            If Pending.Count = 0 Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108121641), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            Dim item As TimeConversion.ScanBuffer
            Dim largest As Long
            Dim buffer As Byte()
            Dim entry As PendingEntry
            Dim count As Long = Pending.Count
            TraceLog.WriteToFile(StringResolver.Lookup(-2108121726), Pending.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' PendingEntry compares by offset only, so the device is read in ascending order.
            Pending.Sort()
            largest = 1024L
            For index As Integer = 0 To Pending.Count - 1
                TraceLog.WriteToFile(StringResolver.Lookup(-2108083500), Pending(index), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                largest = Math.Max(largest, Pending(index).Length)
            Next
            buffer = BufferPool.RentBuffer(CInt(largest))
            For index As Integer = 0 To Pending.Count - 1
                entry = Pending(index)
                item = TimeConversion.ScanBuffer.Pool.Rent()
                item.Data = buffer
                item.Offset = entry.Offset
                item.Length = entry.Length
                item.Kind = entry.Kind
                _volume._scope.TryReadCached(item.Offset, buffer, item.Length, 0, 0)
                _volume.ProcessBlock(item)
            Next
            BufferPool.ReturnBuffer(buffer)
            Trace.Assert(count = Pending.Count, StringResolver.Lookup(-2108122033))
            Pending.Clear()
        End Sub

        ''' <summary>
        ''' The assert forbids deferring a superblock, because a superblock is what initializes a
        ''' group.
        ''' </summary>
        Friend Sub AddPending(kind As TimeConversion.SignatureKind, offset As Long, length As Long)
            Trace.Assert(Not (kind = TimeConversion.SignatureKind.XfsSuperblock), StringResolver.Lookup(-2108122029))
            Pending.Add(New PendingEntry(kind, offset, length))
            TraceLog.WriteToFile(StringResolver.Lookup(-2108122079), kind, offset, length, Pending.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Stores an inode's kind with a score and mode, ignoring kinds other than Dir and File.
        ''' Same kind: score and mode each rise to the maximum. Different kind: replaced only if the
        ''' new score is higher and the mode is not lower. Example: with File stored at score 50 in
        ''' Traverse, a Dir at score 60 in Search is refused, while a Dir at score 60 in Super
        ''' replaces it.
        ''' </summary>
        Friend Sub RecordEntry(inode As ULong, kind As FileKind, score As ULong, mode As LookupMode)
            If kind = FileKind.Dir OrElse kind = FileKind.File Then
                Dim state As EntryState
                If _states.TryGetValue(inode, state) Then
                    If state.Kind = kind Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108121885), inode, kind, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Dim bestMode As LookupMode = CType(Math.Max(CInt(state.Mode), CInt(mode)), LookupMode)
                        Dim bestScore As ULong = Math.Max(state.Score, score)
                        If Not (state.Score = bestScore) Or Not (state.Mode = bestMode) Then
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108121924), inode, state.Score, bestScore, state.Mode, bestMode, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                        state.Score = bestScore
                        state.Mode = bestMode
                        _states(inode) = state
                        Return
                    End If
                    If score <= state.Score Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108121271), inode, state.Kind, score, state.Score, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return
                    End If
                    If CInt(mode) < CInt(state.Mode) Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108121316), inode, state.Kind, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return
                    End If
                End If
                state.Kind = kind
                state.Score = score
                state.Mode = mode
                _states(inode) = state
                TraceLog.WriteToFile(StringResolver.Lookup(-2108121171), inode, state, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Records the child's parent under the same conflict rules as RecordEntry, refusing
        ''' self-links and inode 0 or ULong.MaxValue on either side. On acceptance the parent is
        ''' marked a directory unless it is RootInode, and any existing folder or file node for the
        ''' child moves under the parent's folder. Callers create a non-root parent's folder with
        ''' EnsureNode first, which the assert checks.
        ''' </summary>
        Friend Sub RecordParent(child As ULong, parent As ULong, score As ULong, mode As LookupMode)
            If child <> parent AndAlso child <> 0 AndAlso parent <> 0 AndAlso child <> ULong.MaxValue AndAlso parent <> ULong.MaxValue Then
                Dim link As ParentLink
                Dim bestMode As LookupMode
                Dim bestScore As ULong
                If _parents.TryGetValue(child, link) Then
                    If link.Parent = parent Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108121203), child, parent, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        bestMode = CType(Math.Max(CInt(link.Mode), CInt(mode)), LookupMode)
                        bestScore = Math.Max(link.Score, score)
                        If Not (link.Score = bestScore) Or Not (link.Mode = bestMode) Then
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108121924), child, link.Score, bestScore, link.Mode, bestMode, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                        link.Score = bestScore
                        link.Mode = bestMode
                        _parents(child) = link
                        Return
                    End If
                    If score <= link.Score Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108121507), child, score, link.Score, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return
                    End If
                    If CInt(mode) < CInt(link.Mode) Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108121372), child, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Return
                    End If
                End If
                If parent <> RootInode Then
                    Trace.Assert(_folders.ContainsKey(parent), StringResolver.Lookup(-2108121422))
                    ' Marks the parent as a directory with the same score and mode, so a later,
                    ' weaker file claim for that inode is refused.
                    RecordEntry(parent, FileKind.Dir, score, mode)
                End If
                Dim folder As InodeNode = Nothing
                ' A folder and a file node can both exist for one inode; each one found is moved.
                If _folders.TryGetValue(child, folder) Then
                    MoveFolder(folder, parent)
                End If
                Dim file As FileNode = Nothing
                If _files.TryGetValue(child, file) Then
                    MoveFile(file, parent)
                End If
                TraceLog.WriteToFile(StringResolver.Lookup(-2108121467), child, parent, score, mode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                link.Parent = parent
                link.Score = score
                link.Mode = mode
                _parents(child) = link
            End If
        End Sub

        ''' <summary>
        ''' Records the interned name of an inode under the same conflict rules as RecordEntry, then
        ''' renames any existing file or folder node for it. A file that gains a name leaves the
        ''' orphan set, so DumpState no longer labels it.
        ''' </summary>
        Friend Sub RecordChild(inode As ULong, nameId As Integer, score As ULong, mode As LookupMode)
            Dim link As ChildLink
            Dim bestMode As LookupMode
            Dim bestScore As ULong
            If _children.TryGetValue(inode, link) Then
                If link.NameId = nameId Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108124861), StringInterner.Resolve(nameId), inode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    bestMode = CType(Math.Max(CInt(link.Mode), CInt(mode)), LookupMode)
                    bestScore = Math.Max(link.Score, score)
                    If Not (bestScore = link.Score) Or Not (bestMode = link.Mode) Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108124872), inode, link.Score, bestScore, link.Mode, bestMode, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                    link.Score = bestScore
                    link.Mode = bestMode
                    _children(inode) = link
                    Return
                End If
                If score <= link.Score Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108124725), StringInterner.Resolve(nameId), inode, link.Score, score, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If
                If CInt(mode) < CInt(link.Mode) Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108125079), StringInterner.Resolve(nameId), inode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If
            End If
            ' Only selects the log message; when an entry existed, link still holds its previous
            ' values here.
            If _children.ContainsKey(inode) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108125143), StringInterner.Resolve(nameId), inode, score, link.Score, link.Mode, mode, Nothing, Nothing, Nothing, Nothing)
            Else
                TraceLog.WriteToFile(StringResolver.Lookup(-2108124991), StringInterner.Resolve(nameId), inode, score, mode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
            link.NameId = nameId
            link.Score = score
            link.Mode = mode
            _children(inode) = link
            Dim file As FileNode = Nothing
            Dim folder As InodeNode = Nothing
            If _files.TryGetValue(inode, file) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108125050), StringInterner.Resolve(nameId), inode, score, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                file.SetName(StringInterner.Resolve(nameId))
                Dim slot As Integer = CInt(inode.GetHashCode() And CLng(ThreadSlot.SlotMask))
                SyncLock _orphans._partitions(slot)
                    _orphans._partitions(slot).Remove(inode)
                End SyncLock
            End If
            If _folders.TryGetValue(inode, folder) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108124295), StringInterner.Resolve(nameId), inode, score, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                folder.SetName(StringInterner.Resolve(nameId))
            End If
        End Sub

        ''' <summary>
        ''' Creates the folder for an inode on first reference, never for RootInode, counts it on
        ''' the volume, names it from a stored child link, and places it under its stored parent or
        ''' else under LostFolder. The folder enters the map before its parent is resolved, so a
        ''' parent chain that loops back finds an existing entry and the recursion through
        ''' MoveFolder and GetFolder ends.
        ''' </summary>
        Friend Sub EnsureNode(inode As ULong)
            If Not _folders.ContainsKey(inode) AndAlso inode <> RootInode Then
                Dim folder As New InodeNode(_volume, inode)
                _folders.Add(inode, folder)
                _volume.SetRefCount(_volume.GetRefCount() + 1)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108124359), inode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Dim link As ChildLink
                If _children.TryGetValue(inode, link) Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108124179), inode, StringInterner.Resolve(link.NameId), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    folder.SetName(StringInterner.Resolve(link.NameId))
                End If
                Dim parentLink As ParentLink
                If _parents.TryGetValue(inode, parentLink) Then
                    MoveFolder(folder, parentLink.Parent)
                    Return
                End If
                LostFolder.Subdirs.Add(folder)
                folder.SetParent(LostFolder)
            End If
        End Sub

        ''' <summary>
        ''' Detaches the folder from its current parent, if it has one, and attaches it under the
        ''' folder for parent, which GetFolder creates when needed.
        ''' </summary>
        Private Sub MoveFolder(folder As InodeNode, parent As ULong)
            folder.GetParent()?.Subdirs.Remove(folder)
            Dim target As InodeNode = GetFolder(parent)
            folder.SetParent(target)
            target.Subdirs.Add(folder)
        End Sub

        ''' <summary>
        ''' RootInode maps to RootFolder; any other inode gets its folder created by EnsureNode on
        ''' first use.
        ''' </summary>
        Private Function GetFolder(inode As ULong) As InodeNode
            Dim result As InodeNode
            If inode = RootInode Then
                result = RootFolder
            Else
                EnsureNode(inode)
                result = _folders(inode)
            End If
            Return result
        End Function

        Private Sub MoveFile(file As FileNode, parent As ULong)
            file.GetParent()?.Files.Remove(file)
            Dim target As FolderNode = GetFolder(parent)
            file.SetParent(target)
            target.Files.Add(file)
        End Sub

        ''' <summary>
        ''' Registers a new file node: attaches the group's root under the volume, raises the
        ''' volume's busy count, names the file from a stored child link or adds it to the orphan
        ''' set, and places it under its stored parent's folder or LostFolder. Dictionary.Add throws
        ''' for an inode already present, which ProcessFile avoids by checking TryGetFile first.
        ''' </summary>
        Friend Sub AddFile(inode As ULong, file As FileNode)
            TraceLog.WriteToFile(StringResolver.Lookup(-2108124196), inode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Me.Link(True)
            _volume.SetBusyCount(_volume.GetBusyCount() + 1)
            _files.Add(inode, file)
            Dim link As ChildLink
            Dim parentLink As ParentLink
            Dim folder As FolderNode
            If _children.TryGetValue(inode, link) Then
                file.SetName(StringInterner.Resolve(link.NameId))
                TraceLog.WriteToFile(StringResolver.Lookup(-2108124283), inode, file.GetName(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                Dim slot As Integer = CInt(inode.GetHashCode() And CLng(ThreadSlot.SlotMask))
                SyncLock _orphans._partitions(slot)
                    _orphans._partitions(slot).Add(inode)
                End SyncLock
            End If
            If _parents.TryGetValue(inode, parentLink) Then
                If parentLink.Parent = RootInode Then
                    folder = RootFolder
                Else
                    ' RecordParent asserts that a folder exists before it stores a non-root
                    ' parent, so this lookup expects to find one.
                    folder = _folders(parentLink.Parent)
                End If
            Else
                folder = LostFolder
            End If
            TraceLog.WriteToFile(StringResolver.Lookup(-2108124559), inode, folder.Label, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            folder.Files.Add(file)
            file.SetParent(folder)
        End Sub

        Friend Function TryGetFile(inode As Long, ByRef file As FileNode) As Boolean
            Return _files.TryGetValue(CULng(inode), file)
        End Function

        ''' <summary>
        ''' Reviews every folder EnsureNode created: those with no recorded kind, recorded as
        ''' directories, or already under LostFolder stay put; a folder whose inode was recorded as
        ''' a regular file moves under LostFolder.
        ''' </summary>
        Friend Sub ResetNodes()
            Dim folder As InodeNode
            Dim inode As ULong
            Dim state As EntryState
            For Each item As KeyValuePair(Of ULong, InodeNode) In _folders
                inode = item.Key
                folder = item.Value
                Trace.Assert(folder.GetParent() IsNot Nothing)
                TraceLog.WriteToFile(StringResolver.Lookup(-2108124631), inode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                If Not _states.TryGetValue(inode, state) Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108124658), inode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ElseIf state.Kind = FileKind.Dir Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108124473), inode, state, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ElseIf folder.GetParent() Is LostFolder Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108124499), inode, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108124522), folder.GetName(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    folder.GetParent().Subdirs.Remove(folder)
                    LostFolder.Subdirs.Add(folder)
                    folder.SetParent(LostFolder)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Sums all partitions, locking each in turn, so the total is not one atomic snapshot
        ''' across partitions.
        ''' </summary>
        Private Function CountOrphans() As Integer
            Dim total As Integer = 0
            For slot As Integer = 0 To ThreadSlot.SlotCount - 1
                SyncLock _orphans._partitions(slot)
                    total += _orphans._partitions(slot).Count
                End SyncLock
            Next
            Return total
        End Function

        ''' <summary>
        ''' Labels each still-unnamed file from its first bytes: up to 512 are read, AgTable.Detect
        ''' proposes descriptions, and the first non-empty one goes into the label; otherwise the
        ''' label carries only the inode. Files shorter than 4 bytes, or missing from the file map,
        ''' keep their label. The orphan set is emptied afterwards.
        ''' </summary>
        Friend Sub DumpState()
            Dim file As FileNode
            Dim header As Byte()
            Dim length As Long
            Dim description As String
            Dim clock As UptimeClock
            If CountOrphans() <> 0 Then
                clock = New UptimeClock()
                TraceLog.LogMessage(StringResolver.Lookup(-2108123826), CountOrphans(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                For Each inode As ULong In _orphans
                    ' Continue For inside the Try still runs the Finally, so the rented buffer is
                    ' returned on every path.
                    header = BufferPool.RentBuffer(512)
                    Try
                        ' Cleared so bytes from an earlier file cannot reach Detect when this file
                        ' is shorter than 512 bytes.
                        Array.Clear(header, 0, 512)
                        file = Nothing
                        If Not _files.TryGetValue(inode, file) Then
                            Continue For
                        End If
                        length = file.GetVersionId()
                        If length < 4L Then
                            Continue For
                        End If
                        file.BeginRead(_volume, 0)
                        file.PrepareRead(_volume, 0)
                        file.ReadData(_volume, 0L, Math.Min(length, 512L), header, 0L, 0)
                        file.EndRead(_volume, 0)
                        Dim options As CountedList(Of LaunchOptions) = AgTable.ResultPool.Rent()
                        Try
                            AgTable.Detect(header, 0, options)
                            description = Nothing
                            For index As Integer = 0 To options.Count - 1
                                If Not String.IsNullOrEmpty(options(index).Description) Then
                                    description = options(index).Description
                                    Exit For
                                End If
                            Next
                        Finally
                            AgTable.ResultPool.[Return](options)
                        End Try
                        If String.IsNullOrEmpty(description) Then
                            file.Label = String.Format(StringResolver.Lookup(-2108054490), inode)
                            Continue For
                        End If
                        file.Label = String.Format(StringResolver.Lookup(-2108082492), inode, description)
                    Finally
                        BufferPool.ReturnBuffer(header)
                    End Try
                Next
                TraceLog.LogMessage(StringResolver.Lookup(-2108123898), CountOrphans(), clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                For slot As Integer = 0 To ThreadSlot.SlotCount - 1
                    SyncLock _orphans._partitions(slot)
                        _orphans._partitions(slot).Clear()
                    End SyncLock
                Next
            End If
        End Sub

        ''' <summary>
        ''' Ordinal order is the strength used in conflicts: Search 0 for directory blocks found by
        ''' signature, Traverse 1 for inodes found by signature, Super 2 for inodes reached through
        ''' an inode B+tree walk.
        ''' </summary>
        Friend Enum LookupMode
            Search
            Traverse
            Super
        End Enum

        Friend Structure EntryState

            Friend Kind As FileKind
            Friend Score As ULong
            Friend Mode As LookupMode

            Public Overrides Function ToString() As String
                Return String.Format(StringResolver.Lookup(-2108121810), Kind, Score, Mode)
            End Function

        End Structure

        ''' <summary>
        ''' A deferred read; CompareTo orders by device offset only, which is what Flush sorts by.
        ''' </summary>
        Friend Structure PendingEntry
            Implements IComparable(Of PendingEntry)

            Friend Kind As TimeConversion.SignatureKind
            Friend Offset As Long
            Friend Length As Long

            Public Sub New(kind As TimeConversion.SignatureKind, offset As Long, length As Long)
                Me.Kind = kind
                Me.Offset = offset
                Me.Length = length
            End Sub

            Public Function CompareTo(other As PendingEntry) As Integer Implements IComparable(Of PendingEntry).CompareTo
                Return Offset.CompareTo(other.Offset)
            End Function

            Public Overrides Function ToString() As String
                Return String.Format(StringResolver.Lookup(-2108121840), Offset, Kind, Length)
            End Function

        End Structure

        ''' <summary>
        ''' NameId is a StringInterner id, resolved back to text whenever a node is named.
        ''' </summary>
        Friend Structure ChildLink
            Friend NameId As Integer
            Friend Score As ULong
            Friend Mode As LookupMode
        End Structure

        Friend Structure ParentLink
            Friend Parent As ULong
            Friend Score As ULong
            Friend Mode As LookupMode
        End Structure

    End Class

    ''' <summary>
    ''' Explicit-layout view of the on-disk superblock; multi-byte fields keep the device's
    ''' big-endian bytes and the accessors swap them, while single-byte logs and the two volume
    ''' identifiers are used raw.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private NotInheritable Class Superblock

        <FieldOffset(0)>
        Private _magic As UInteger
        <FieldOffset(4)>
        Private _blockSize As UInteger
        <FieldOffset(32)>
        Private _uuid As CacheKey
        <FieldOffset(56)>
        Private _rootInode As ULong
        <FieldOffset(84)>
        Private _agBlocks As UInteger
        <FieldOffset(88)>
        Private _agCount As UInteger
        <FieldOffset(100)>
        Private _versionNum As UShort
        <FieldOffset(102)>
        Private _sectorSize As UShort
        <FieldOffset(104)>
        Private _inodeSize As UShort
        <FieldOffset(120)>
        Private _blockLog As Byte
        <FieldOffset(121)>
        Private _sectorLog As Byte
        <FieldOffset(122)>
        Private _inodeLog As Byte
        <FieldOffset(123)>
        Friend InodesPerBlockLog As Byte
        <FieldOffset(124)>
        Friend AgBlockLog As Byte
        <FieldOffset(192)>
        Private _dirBlockLog As Byte
        <FieldOffset(193)>
        Private _logSectorLog As Byte
        <FieldOffset(194)>
        Private _logSectorSize As UShort
        <FieldOffset(200)>
        Private _features2 As UInteger
        <FieldOffset(216)>
        Private _featuresIncompat As UInteger
        <FieldOffset(248)>
        Private _metaUuid As CacheKey

        Public Sub New()
        End Sub

        Private Function Magic() As UInteger
            Return SwapUInt32(_magic)
        End Function

        Friend Function BlockSizeBytes() As Long
            Return SwapUInt32(_blockSize)
        End Function

        Friend Function RootInode() As ULong
            Return SwapUInt64(_rootInode)
        End Function

        Friend Function AgBlocks() As Long
            Return SwapUInt32(_agBlocks)
        End Function

        Friend Function AgCount() As ULong
            Return SwapUInt32(_agCount)
        End Function

        Private Function VersionNumber() As UShort
            Return SwapUInt16(_versionNum)
        End Function

        Friend Function SectorSize() As Long
            Return SwapUInt16(_sectorSize)
        End Function

        Friend Function InodeSize() As Long
            Return SwapUInt16(_inodeSize)
        End Function

        ''' <summary>
        ''' Example: a block size of 4096 with a directory block log of 2 gives 16384.
        ''' </summary>
        Friend Function DirBlockSize() As Long
            Return BlockSizeBytes() * (1L << CInt(_dirBlockLog))
        End Function

        Private Function LogSectorSize() As UShort
            Return SwapUInt16(_logSectorSize)
        End Function

        ''' <summary>
        ''' Read only when bit 0x8000 of the version number is set; otherwise every feature bit
        ''' reads as 0.
        ''' </summary>
        Friend Function Features2() As UInteger
            Dim result As UInteger
            If (SwapUInt16(_versionNum) And 32768) <> 0 Then
                result = SwapUInt32(_features2)
            Else
                result = 0UI
            End If
            Return result
        End Function

        ''' <summary>
        ''' True when bit 512 of Features2 or the FTYPE incompatible flag is set; the directory
        ''' parsers then expect one extra byte per entry.
        ''' </summary>
        Friend Function HasFileType() As Boolean
            Return (Features2() And 512UI) <> 0 Or (IncompatFeatures() And FeatureFlags.XFS_SB_FEAT_INCOMPAT_FTYPE) <> 0
        End Function

        ''' <summary>
        ''' Incompatible feature flags exist only from version 5; earlier versions report none.
        ''' </summary>
        Private Function IncompatFeatures() As FeatureFlags
            Dim result As FeatureFlags
            If Version() >= 5 Then
                result = CType(CInt(SwapUInt32(_featuresIncompat)), FeatureFlags)
            Else
                result = CType(0, FeatureFlags)
            End If
            Return result
        End Function

        ''' <summary>
        ''' The low four bits of the version number.
        ''' </summary>
        Friend Function Version() As Integer
            Return VersionNumber() And 15
        End Function

        Friend Function HasMetaUuid() As Boolean
            Return Version() >= 5 AndAlso (IncompatFeatures() And FeatureFlags.XFS_SB_FEAT_INCOMPAT_META_UUID) <> 0
        End Function

        ''' <summary>
        ''' Version 5 superblocks use the metadata identifier when that feature is set, else the
        ''' plain one; older versions give CacheKey.Empty, which sends their group lookups to the
        ''' primary group.
        ''' </summary>
        Friend Function VolumeId() As CacheKey
            Dim result As CacheKey
            If Version() >= 5 Then
                If HasMetaUuid() Then
                    result = _metaUuid
                Else
                    result = _uuid
                End If
            Else
                result = CacheKey.Empty
            End If
            Return result
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108123605), Version(), BlockSizeBytes(), InodeSize(), VolumeId(), HasMetaUuid(), IncompatFeatures(), HasFileType())
        End Function

        ''' <summary>
        ''' Requires the magic, block size 512 to 65536, sector size at least 512 and not above the
        ''' block size, block, sector and inode sizes each equal to 2 to the power of their stored
        ''' log, a nonzero log sector size likewise, and for version 5 a volume identifier other
        ''' than CacheKey.Empty. Example: block size 4096 needs a block log of 12.
        ''' </summary>
        Friend Function IsValid() As Boolean
            Dim result As Boolean
            If Magic() <> 1481003842UI Then
                result = False
            ElseIf BlockSizeBytes() < 512L Or BlockSizeBytes() > 65536L Then
                result = False
            ElseIf SectorSize() < 512L Then
                result = False
            ElseIf SectorSize() > BlockSizeBytes() Then
                result = False
            ElseIf BlockSizeBytes() <> Math.Pow(2, _blockLog) Then
                result = False
            ElseIf SectorSize() <> Math.Pow(2, _sectorLog) Then
                result = False
            ElseIf InodeSize() <> Math.Pow(2, _inodeLog) Then
                result = False
            ElseIf LogSectorSize() > 0 AndAlso LogSectorSize() <> Math.Pow(2, _logSectorLog) Then
                result = False
            ElseIf Version() >= 5 AndAlso VolumeId().Equals(CacheKey.Empty) Then
                result = False
            ElseIf InodeSize() = 0L Then
                result = False
            Else
                result = True
            End If
            Return result
        End Function

        <Flags>
        Friend Enum FeatureFlags
            XFS_SB_FEAT_INCOMPAT_FTYPE = 1
            XFS_SB_FEAT_INCOMPAT_META_UUID = 4
        End Enum

    End Class

    ''' <summary>
    ''' Explicit-layout view of an on-disk inode core; multi-byte fields are swapped by accessors,
    ''' while Version, Layout, ForkOffset and the two time fields are exposed raw.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Friend NotInheritable Class Inode

        <FieldOffset(0)>
        Private _magic As UShort
        <FieldOffset(2)>
        Private _mode As UShort
        <FieldOffset(4)>
        Friend Version As Byte
        <FieldOffset(5)>
        Friend Layout As InodeFormat
        <FieldOffset(6)>
        Private _linkCount As UShort
        <FieldOffset(40)>
        Friend ModifiedTime As ULong
        <FieldOffset(48)>
        Friend ChangedTime As ULong
        <FieldOffset(56)>
        Private _size As ULong
        <FieldOffset(64)>
        Private _blockCount As ULong
        <FieldOffset(72)>
        Private _extentSize As UInteger
        <FieldOffset(76)>
        Private _extentCount As UInteger
        <FieldOffset(82)>
        Friend ForkOffset As Byte
        <FieldOffset(83)>
        Private _attrFormat As Byte
        <FieldOffset(90)>
        Private _flags As UShort
        <FieldOffset(144)>
        Private _createdTime As ULong
        <FieldOffset(152)>
        Private _inodeNumber As ULong
        <FieldOffset(160)>
        Private _uuid As CacheKey

        Public Sub New()
        End Sub

        Private Function Mode() As TimeConversion.UnixFileMode
            Return CType(SwapUInt16(_mode), TimeConversion.UnixFileMode)
        End Function

        ''' <summary>
        ''' The data fork starts after the inode core: 176 bytes in for version 3, 100 for earlier
        ''' versions.
        ''' </summary>
        Friend Function DataForkOffset() As Long
            Dim result As Long
            If Version >= 3 Then
                result = 176L
            Else
                result = 100L
            End If
            Return result
        End Function

        Private Function LinkCount() As ULong
            Return SwapUInt16(_linkCount)
        End Function

        Friend Function DataSize() As ULong
            Return SwapUInt64(_size)
        End Function

        Private Function BlockCount() As ULong
            Return SwapUInt64(_blockCount)
        End Function

        Private Function ExtentSize() As Long
            Return SwapUInt32(_extentSize)
        End Function

        Friend Function ExtentCount() As Long
            Return SwapUInt32(_extentCount)
        End Function

        Private Function Flags() As UShort
            Return SwapUInt16(_flags)
        End Function

        ''' <summary>
        ''' Returns a time-based value used as the score for conflicting evidence: for version 3 the
        ''' swapped 64-bit field at offset 144, otherwise ModifiedTime converted to ticks.
        ''' </summary>
        Friend Function Size() As ULong
            Dim result As ULong
            If Version >= 3 Then
                result = SwapUInt64(_createdTime)
            Else
                result = CULng(TimeConversion.ConvertToTicks(ModifiedTime))
            End If
            Return result
        End Function

        ''' <summary>
        ''' Only version 3 inodes store their own number; older versions and values above
        ''' Long.MaxValue give 0, which ProcessInode treats as absent.
        ''' </summary>
        Friend Function InodeNumber() As Long
            Dim result As Long
            If Version >= 3 Then
                Try
                    result = CLng(SwapUInt64(_inodeNumber))
                Catch ex As OverflowException
                    result = 0L
                End Try
            Else
                result = 0L
            End If
            Return result
        End Function

        ''' <summary>
        ''' Version 3 inodes carry the owner identifier that selects their group; older ones give
        ''' CacheKey.Empty.
        ''' </summary>
        Friend Function Owner() As CacheKey
            Dim result As CacheKey
            If Version >= 3 Then
                result = _uuid
            Else
                result = CacheKey.Empty
            End If
            Return result
        End Function

        ''' <summary>
        ''' The whole type field is compared, so links, sockets and devices count as neither.
        ''' </summary>
        Friend Function Kind() As FileKind
            Dim result As FileKind
            If (Mode() And CType(&HF000, TimeConversion.UnixFileMode)) = TimeConversion.UnixFileMode.S_IFDIR Then
                result = FileKind.Dir
            ElseIf (Mode() And CType(&HF000, TimeConversion.UnixFileMode)) = TimeConversion.UnixFileMode.S_IFREG Then
                result = FileKind.File
            Else
                result = FileKind.None
            End If
            Return result
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108123741), Kind(), Version, Layout, InodeNumber(), Owner())
        End Function

        ''' <summary>
        ''' Filters signature matches with consistency checks: magic compared raw, version 1 to 3,
        ''' data and attribute formats at most 6, an extent size only with flag bit 2048, no zero
        ''' mode with format 0, local format with no extents, no blocks and at most 16384 bytes,
        ''' extent format with no more extents than bytes, and for modes without the S_IFDIR bits a
        ''' size whose top four bits are clear.
        ''' </summary>
        Friend Function IsValidInode() As Boolean
            Dim result As Boolean
            If _magic <> 20041 Then
                result = False
            ElseIf Version = 0 Or Version > 3 Then
                result = False
            ElseIf CByte(Layout) > 6 Then
                result = False
            ElseIf _attrFormat > 6 Then
                result = False
            ElseIf (Flags() And 2048) = 0 AndAlso ExtentSize() <> 0L Then
                result = False
            ElseIf CUShort(Mode()) = 0 AndAlso CByte(Layout) = 0 Then
                result = False
            ElseIf Layout = InodeFormat.XFS_DINODE_FMT_LOCAL AndAlso ExtentCount() > 0L Then
                result = False
            ElseIf Layout = InodeFormat.XFS_DINODE_FMT_LOCAL AndAlso BlockCount() > 0 Then
                result = False
            ElseIf Layout = InodeFormat.XFS_DINODE_FMT_LOCAL AndAlso DataSize() > 16384L Then
                result = False
            ElseIf Layout = InodeFormat.XFS_DINODE_FMT_EXTENTS AndAlso ExtentCount() > DataSize() Then
                result = False
            ElseIf (Mode() And TimeConversion.UnixFileMode.S_IFDIR) = 0 AndAlso (DataSize() And &HF000000000000000UL) <> 0 Then
                result = False
            Else
                result = True
            End If
            Return result
        End Function

        Friend Sub Dump()
            Dim args(0) As Object
            args(0) = Me
            ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "kEq[)T:VV.", args)
        End Sub

    End Class

    ''' <summary>
    ''' Explicit-layout view of the first 28 bytes of a group header, with accessors swapping the
    ''' big-endian fields. IsValidHeader requires the expected magic, version 1 and a nonzero
    ''' length, and that is all ProcessBlock and ScanInodeTree check before using AgNumber,
    ''' RootBlock and Level.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private NotInheritable Class AgfHeader

        <FieldOffset(0)>
        Private _magic As UInteger
        <FieldOffset(4)>
        Private _version As UInteger
        <FieldOffset(8)>
        Private _agNumber As UInteger
        <FieldOffset(12)>
        Private _length As UInteger
        <FieldOffset(20)>
        Private _root As UInteger
        <FieldOffset(24)>
        Private _level As UInteger

        Public Sub New()
        End Sub

        Friend Function Magic() As UInteger
            Return SwapUInt32(_magic)
        End Function

        Private Function Version() As UInteger
            Return SwapUInt32(_version)
        End Function

        Friend Function AgNumber() As Long
            Return SwapUInt32(_agNumber)
        End Function

        Private Function Length() As Long
            Return SwapUInt32(_length)
        End Function

        Friend Function RootBlock() As Long
            Return SwapUInt32(_root)
        End Function

        Friend Function Level() As Long
            Return SwapUInt32(_level)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108123709), Version(), AgNumber(), Length())
        End Function

        Friend Function IsValidHeader() As Boolean
            Dim result As Boolean
            If Magic() <> 1480673097UI Then
                result = False
            ElseIf Version() <> 1UI Then
                result = False
            ElseIf Length() = 0L Then
                result = False
            Else
                result = True
            End If
            Return result
        End Function

    End Class

End Class
