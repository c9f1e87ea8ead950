Imports System.Threading

''' <summary>
''' The stage's working records: found chunks and file extents, items of leaves, the rebuilt
''' tree's nodes and the closures of its parallel loops.
''' </summary>
Partial Public NotInheritable Class BlockMerger

    Private Shared DefaultOptions As ScanOptions
    ''' <summary>Powers of two from 512 bytes to 1 MiB: the sector sizes a volume may use.</summary>
    Private Shared SectorSizes As Long()
    Private Shared ReadOnly BeginComparer As IComparer(Of ExtentRecord) = Comparer(Of ExtentRecord).Create(Function(first, second) first.Begin2.CompareTo(second.Begin2))

    Private _checksumRecords As PagedSwapArray(Of ChecksumRecord)()
    Private _headerCache As BlockHeader()
    Private _pendingOffsets As List(Of Long)
    Private _listPool As ObjectPool(Of CountedList(Of Long))
    Private _geometries As Concurrent.ConcurrentDictionary(Of Guid, ArrayGeometry)
    Private _strictMode As Boolean
    Private _trackChecksums As Boolean
    Private _diagnostics As Boolean
    Private _rootFolder As Views.FolderNode
    Private _chunkMapLevel As Levels.ChunkMap
    Private _fileSystemType As TimeConversion.FileSystemType
    Private _sectionName As String
    Private _started As Boolean
    Private _completed As Boolean
    Private _lockHandle As SizeFormatter.LockHandle
    Private _occupancy As OccupancyMap()
    Private _scanMode As ScanMode
    Private _extentTree As ExtentTree
    Private _runTable As RunTable
    Private _itemHeaders As List(Of ItemHeader)
    Private _dirIndexHeader As DirIndexHeader
    Private _blockLayout As BlockLayout
    Private _extentItemHeader As ExtentItemHeader
    Private _extentRecordSets As HashSet(Of List(Of ExtentRecord))
    Private _chunkItemHeader As ChunkItemHeader
    Private _moveStats As MoveStats
    Private _allocator As Allocator
    Private _blockHeaders As BlockHeader()
    Private _deviceIds As List(Of Guid)
    Private _levelFlags As Boolean()
    Private _scratch As Byte()
    Private _validMask As Boolean()
    Private _pageBuffer As Byte()
    Private _bytesProcessed As Integer
    Private _bytesTotal As Integer

    ''' <summary>
    ''' A run [Begin2, End2) of an address space, Physical being where its first byte lies, and the
    ''' generation of the tree that gave it.
    ''' </summary>
    Friend MustInherit Class Span
        Implements IComparable(Of Span), ICloneable

        Friend Begin2 As Long
        Friend Length As Long
        Friend Physical As Long
        Friend Generation As Long

        Friend ReadOnly Property End2 As Long
            Get
                Return Begin2 + Length
            End Get
        End Property

        Friend Function Contains(position As Long) As Boolean
            Return position >= Begin2 AndAlso position < End2
        End Function

        ''' <summary>A span like this one over [start, start + length) that holds no data.</summary>
        Friend MustOverride Function CreateGap(start As Long, length As Long) As Span

        Public Function Clone() As Object Implements ICloneable.Clone
            Return MemberwiseClone()
        End Function

        Public Function CompareTo(other As Span) As Integer Implements IComparable(Of Span).CompareTo
            Dim order As Integer = Begin2.CompareTo(other.Begin2)
            If order = 0 Then order = Length.CompareTo(other.Length)
            Return order
        End Function
    End Class

    ''' <summary>A chunk: a range of the volume's logical space and the stripes that hold it.</summary>
    Friend NotInheritable Class Block
        Inherits Span

        Friend Enum ChunkOwnerKind
            Filesystem
            Reconstruction
        End Enum

        Friend OwnerKind As ChunkOwnerKind
        Friend Raid As RaidLevel
        Friend StripeLength As Long = 65536
        Friend SubStripes As Integer = 1
        Friend Stripes As ChunkRef() = New ChunkRef() {}
        ''' <summary>Logical addresses in this chunk where blocks were found on the disks.</summary>
        Friend ExtentStarts As New List(Of Long)
        Friend HasSuperblock As Boolean

        Public Sub New(generation As Long, kind As ChunkOwnerKind)
            Me.Generation = generation
            OwnerKind = kind
        End Sub

        Friend ReadOnly Property IsActive As Boolean
            Get
                Return Stripes.Length > 0
            End Get
        End Property

        Friend Overrides Function CreateGap(start As Long, length As Long) As Span
            Dim gap As New Block(Generation, OwnerKind)
            gap.Begin2 = start
            gap.Length = length
            Return gap
        End Function

        ''' <summary>
        ''' The stripes that hold the byte at a logical address, with its offset on each: every
        ''' copy of a mirrored profile, the data stripe of a striped one. The lists not wanted may be
        ''' Nothing.
        ''' </summary>
        Friend Sub Resolve(address As Long, deviceIds As List(Of Guid), deviceIndexes As List(Of Integer), offsets As List(Of Long))
            If Not Contains(address) OrElse Stripes.Length = 0 Then Return
            Dim relative As Long = address - Begin2
            Dim unit As Long = relative \ StripeLength
            Dim inUnit As Long = relative Mod StripeLength
            Dim count As Integer = Stripes.Length
            Dim first As Integer = 0
            Dim copies As Integer = count
            Dim row As Long = 0
            Select Case Raid
                Case RaidLevel.RAID0
                    first = CInt(unit Mod count)
                    row = unit \ count
                    copies = 1
                Case RaidLevel.RAID10
                    Dim groups As Integer = Math.Max(count \ Math.Max(SubStripes, 1), 1)
                    first = CInt(unit Mod groups) * SubStripes
                    row = unit \ groups
                    copies = SubStripes
                Case RaidLevel.RAID5, RaidLevel.RAID6
                    Dim dataCount As Integer = count - If(Raid = RaidLevel.RAID5, 1, 2)
                    row = unit \ dataCount
                    first = CInt((row + unit Mod dataCount) Mod count)
                    copies = 1
                Case Else
                    row = unit
            End Select
            Dim position As Long = If(copies = count, relative, row * StripeLength + inUnit)
            For index As Integer = first To first + copies - 1
                If deviceIds IsNot Nothing Then deviceIds.Add(Stripes(index).DeviceId)
                If deviceIndexes IsNot Nothing Then deviceIndexes.Add(Stripes(index).DeviceIndex)
                offsets.Add(Stripes(index).Offset + position)
            Next
        End Sub

        ''' <summary>Adds the ranges the stripes take on their devices.</summary>
        Friend Sub AddTo(deviceRanges As IntervalSet2())
            Dim unit As Long, size As Long, deviceLength As Long
            ComputeStripeGeometry(Me, unit, size, deviceLength, False)
            For Each stripe As ChunkRef In Stripes
                If stripe.DeviceIndex >= 0 AndAlso stripe.DeviceIndex < deviceRanges.Length Then deviceRanges(stripe.DeviceIndex).AddInterval(stripe.Offset, deviceLength)
            Next
        End Sub

        Friend Sub Serialize()
            Dim writer As New IO.BinaryWriter(BinaryIo.Output)
            writer.Write(Begin2)
            writer.Write(Length)
            writer.Write(Generation)
            writer.Write(CInt(OwnerKind))
            writer.Write(CInt(Raid))
            writer.Write(StripeLength)
            writer.Write(SubStripes)
            writer.Write(Stripes.Length)
            For Each stripe As ChunkRef In Stripes
                writer.Write(stripe.DeviceId.ToByteArray())
                writer.Write(stripe.DeviceIndex)
                writer.Write(stripe.Offset)
            Next
            writer.Flush()
        End Sub

        Friend Shared Function Deserialize() As Block
            Dim reader As New IO.BinaryReader(BinaryIo.Output)
            Dim start As Long = reader.ReadInt64()
            Dim length As Long = reader.ReadInt64()
            Dim block As New Block(reader.ReadInt64(), CType(0, ChunkOwnerKind))
            block.Begin2 = start
            block.Length = length
            block.OwnerKind = CType(reader.ReadInt32(), ChunkOwnerKind)
            block.Raid = CType(reader.ReadInt32(), RaidLevel)
            block.StripeLength = reader.ReadInt64()
            block.SubStripes = reader.ReadInt32()
            block.Stripes = New ChunkRef(reader.ReadInt32() - 1) {}
            For index As Integer = 0 To block.Stripes.Length - 1
                block.Stripes(index) = New ChunkRef(New Guid(reader.ReadBytes(16)), 0L)
                block.Stripes(index).DeviceIndex = reader.ReadInt32()
                block.Stripes(index).Offset = reader.ReadInt64()
            Next
            Return block
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0:X}-{1:X} {2} x{3}", Begin2, End2, Raid, Stripes.Length)
        End Function
    End Class

    ''' <summary>One stripe of a chunk: the device (by id, and by index once known) and the offset on it.</summary>
    Friend NotInheritable Class ChunkRef
        Friend DeviceId As Guid
        Friend DeviceIndex As Integer = -1
        Friend Offset As Long

        Public Sub New(deviceId As Guid, offset As Long)
            Me.DeviceId = deviceId
            Me.Offset = offset
        End Sub

        Public Sub New(deviceIndex As Integer, offset As Long)
            Me.DeviceIndex = deviceIndex
            Me.Offset = offset
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0} #{1} @{2:X}", DeviceId, DeviceIndex, Offset)
        End Function
    End Class

    ''' <summary>
    ''' A run of a file: inline data in a leaf (Offset a position on device Origin, or in the
    ''' volume when Origin is negative) or an extent of Mask bytes at logical Offset, of which the
    ''' file uses Length bytes from Physical on; Codec tells how it is compressed.
    ''' </summary>
    Friend NotInheritable Class ExtentRecord
        Inherits Span

        Friend Offset As Long
        Friend Mask As Long
        Friend Origin As Short = -1
        Friend Codec As CodecKind
        Friend Type2 As BlockFlag
        Friend IsGap As Boolean

        Public Sub New(generation As Long, kind As BlockFlag)
            Me.Generation = generation
            Type2 = kind
        End Sub

        Friend Overrides Function CreateGap(start As Long, length As Long) As Span
            Dim gap As New ExtentRecord(Generation, BlockFlag.Regular)
            gap.Begin2 = start
            gap.Length = length
            gap.IsGap = True
            Return gap
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As ExtentRecord = TryCast(obj, ExtentRecord)
            Return other IsNot Nothing AndAlso other.Begin2 = Begin2 AndAlso other.Length = Length AndAlso other.Physical = Physical AndAlso
                other.Offset = Offset AndAlso other.Mask = Mask AndAlso other.Origin = Origin AndAlso other.Codec = Codec AndAlso other.Type2 = Type2 AndAlso other.IsGap = IsGap
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (Begin2 Xor Offset * 31L Xor Length * 17L).GetHashCode()
        End Function

        Friend Sub Serialize()
            Dim writer As New IO.BinaryWriter(BinaryIo.Output)
            writer.Write(Begin2)
            writer.Write(Length)
            writer.Write(Physical)
            writer.Write(Generation)
            writer.Write(Offset)
            writer.Write(Mask)
            writer.Write(Origin)
            writer.Write(CByte(Codec))
            writer.Write(CByte(Type2))
            writer.Write(IsGap)
            writer.Flush()
        End Sub

        Friend Shared Function Deserialize() As ExtentRecord
            Dim reader As New IO.BinaryReader(BinaryIo.Output)
            Dim record As New ExtentRecord(0L, BlockFlag.Regular)
            record.Begin2 = reader.ReadInt64()
            record.Length = reader.ReadInt64()
            record.Physical = reader.ReadInt64()
            record.Generation = reader.ReadInt64()
            record.Offset = reader.ReadInt64()
            record.Mask = reader.ReadInt64()
            record.Origin = reader.ReadInt16()
            record.Codec = CType(reader.ReadByte(), CodecKind)
            record.Type2 = CType(reader.ReadByte(), BlockFlag)
            record.IsGap = reader.ReadBoolean()
            Return record
        End Function
    End Class

    ''' <summary>A block of logical address Start found on a disk, at DeviceOffset of drive DeviceNumber.</summary>
    Friend NotInheritable Class ExtentItem
        Implements IComparable(Of ExtentItem)

        Friend Start As Long
        Friend DeviceNumber As Integer
        Friend DeviceOffset As Long

        Public Sub New(start As Long, deviceNumber As Integer, deviceOffset As Long)
            Me.Start = start
            Me.DeviceNumber = deviceNumber
            Me.DeviceOffset = deviceOffset
        End Sub

        Public Function CompareTo(other As ExtentItem) As Integer Implements IComparable(Of ExtentItem).CompareTo
            Dim order As Integer = Start.CompareTo(other.Start)
            If order = 0 Then order = DeviceNumber.CompareTo(other.DeviceNumber)
            If order = 0 Then order = DeviceOffset.CompareTo(other.DeviceOffset)
            Return order
        End Function
    End Class

    ''' <summary>A logical address and the generation of the tree that named it.</summary>
    Friend Structure BlockRecord
        Friend Position As Long
        Friend Generation As Long
    End Structure

    ''' <summary>One item of a leaf: its key and where its data lies in the node.</summary>
    Friend NotInheritable Class ItemHeader
        Friend ObjectId As Long
        Friend KeyType As ItemKeyType
        Friend KeyOffset As Long
        Friend DataOffset As Integer
        Friend DataSize As Integer
        Friend Generation As Long

        Public Sub New(generation As Long)
            Me.Generation = generation
        End Sub
    End Class

    ''' <summary>A name in a folder: Name the name, ParentId the folder's object id.</summary>
    Friend NotInheritable Class DirEntry
        Friend Generation As Long
        Friend Name As String
        Friend ParentId As Long

        Public Sub New(generation As Long, name As String, parentId As Long)
            Me.Generation = generation
            Me.Name = name
            Me.ParentId = parentId
        End Sub

        Friend Sub Serialize()
            Dim writer As New IO.BinaryWriter(BinaryIo.Output)
            writer.Write(Generation)
            writer.Write(ParentId)
            writer.Write(Name)
            writer.Flush()
        End Sub

        Friend Shared Function Deserialize() As DirEntry
            Dim reader As New IO.BinaryReader(BinaryIo.Output)
            Dim generation As Long = reader.ReadInt64()
            Dim parentId As Long = reader.ReadInt64()
            Return New DirEntry(generation, reader.ReadString(), parentId)
        End Function
    End Class

    ''' <summary>The inode of a regular file: its size and times (ticks).</summary>
    Friend NotInheritable Class ExtentRange
        Friend Inode As Long
        Friend Generation As Long
        Friend Size As Long
        Friend ModifiedTime As Long
        Friend ChangedTime As Long

        Public Sub New(inode As Long, generation As Long, size As Long, modifiedTime As Long, changedTime As Long)
            Me.Inode = inode
            Me.Generation = generation
            Me.Size = size
            Me.ModifiedTime = modifiedTime
            Me.ChangedTime = changedTime
        End Sub

        Friend Sub Serialize()
            Dim writer As New IO.BinaryWriter(BinaryIo.Output)
            writer.Write(Inode)
            writer.Write(Generation)
            writer.Write(Size)
            writer.Write(ModifiedTime)
            writer.Write(ChangedTime)
            writer.Flush()
        End Sub

        Friend Shared Function Deserialize() As ExtentRange
            Dim reader As New IO.BinaryReader(BinaryIo.Output)
            Return New ExtentRange(reader.ReadInt64(), reader.ReadInt64(), reader.ReadInt64(), reader.ReadInt64(), reader.ReadInt64())
        End Function
    End Class

    ''' <summary>A folder of the rebuilt tree, in the file-system tree TreeId.</summary>
    Friend NotInheritable Class ReadCursor
        Inherits Views.FolderNode

        Friend TreeId As Long

        Public Sub New(owner As BlockMerger)
            MyBase.New(owner)
        End Sub

        Public Sub New(owner As BlockMerger, treeId As Long)
            MyBase.New(owner)
            Me.TreeId = treeId
        End Sub
    End Class

    ''' <summary>One version of a found file: object SubKey of tree Key2.</summary>
    Friend NotInheritable Class ChunkMapping
        Inherits Views.FileEntry

        Friend Key2 As Long
        Friend SubKey As Long

        Public Sub New(parent As Views.ArchiveFolder)
            MyBase.New(parent)
        End Sub

        Friend Property Group As Views.ArchiveFolder
            Get
                Return _group
            End Get
            Set(value As Views.ArchiveFolder)
                _group = value
            End Set
        End Property

        Friend Overrides Sub Serialize()
            MyBase.Serialize()
            BitConverter.GetBytes(Key2).CopyTo(BinaryIo.Buffer, 0)
            BitConverter.GetBytes(SubKey).CopyTo(BinaryIo.Buffer, 8)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 16)
        End Sub

        Friend Overrides Sub Deserialize(scanner As IScanner)
            MyBase.Deserialize(scanner)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 16)
            Key2 = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            SubKey = BitConverter.ToInt64(BinaryIo.Buffer, 8)
        End Sub
    End Class

    Partial Private NotInheritable Class DeviceEntry
        ''' <summary>The id of the file system (its ArrayGeometry) the file was found in.</summary>
        Friend Position As Guid
        Private _openVersions As Dictionary(Of Integer, OpenedVersion)

        ''' <summary>Serves the reads a read of a version queued; counts the bytes no device gave.</summary>
        Private Shared Function Complete(result As ReadResult) As Views.ArchiveFolder.SelectionState
            Dim state As New Views.ArchiveFolder.SelectionState()
            For Each request As QueuedRead In result.Requests
                request.Device.FlushItems(request.Item)
                If Not request.Device.IsItemDone(request.Item) Then state.MissingBytes += request.Length
                request.Device.ReturnItem(request.Item)
            Next
            Return state
        End Function
    End Class

    ''' <summary>An open version: its file system, size and runs, gaps filled.</summary>
    Friend NotInheritable Class OpenedVersion
        Friend Geometry As ArrayGeometry
        Friend Size As Long
        Friend Runs As List(Of ExtentRecord)
    End Class

    ''' <summary>A queued read of a run: the device, its pooled request and the codec.</summary>
    Friend NotInheritable Class QueuedRead
        Friend Length As Long
        Friend Codec As CodecKind
        Friend Device As StorageDevice2
        Friend Item As StorageDevice2.PooledItem
    End Class

    ''' <summary>What a read of a version queued, and the probe its run search uses.</summary>
    Friend NotInheritable Class ReadResult
        Friend ReadOnly Probe As New ExtentRecord(0L, BlockFlag.Regular)
        Friend ReadOnly Requests As New List(Of QueuedRead)
    End Class

    ''' <summary>One Btrfs file system found on the drives, by its fsid.</summary>
    Partial Friend NotInheritable Class ArrayGeometry
        Friend Id As Guid
        Friend ReadOnly Owner As BlockMerger
        Friend ReadOnly Index As New ChunkIndex
        Friend ReadOnly DirTables As New Dictionary(Of Long, SplitDictionary(Of Long, DirEntry))
        Friend ReadOnly InodeTables As New Dictionary(Of Long, SplitDictionary(Of Long, ExtentRange))
        Friend ReadOnly Blocks As New List(Of Block)
        ''' <summary>Device positions of the leaves already read.</summary>
        Friend ReadOnly Visited As New PartitionedHashSet(Of Long)
        ''' <summary>The sector size.</summary>
        Friend Threshold As Long = 4096
        ''' <summary>The 4 KiB blocks that checksum items cover.</summary>
        Friend ReadOnly AllocatedSpace As New IntervalSet2
        Friend Table As MergeResult
        Friend ExtentItems As New List(Of ExtentItem)
        Friend ReadOnly SyncRoot As New Object
        Friend Checksums As New Dictionary(Of UInteger, BlockRecord)
        Private _headerStore As PagedSwapArray(Of BlockHeader)

        Public Sub New(id As Guid, owner As BlockMerger)
            Me.Id = id
            Me.Owner = owner
        End Sub

        ''' <summary>The checksums csum items give each 4 KiB block, kept in a swap file made on first use.</summary>
        Friend ReadOnly Property HeaderStore As PagedSwapArray(Of BlockHeader)
            Get
                SyncLock SyncRoot
                    If _headerStore Is Nothing Then _headerStore = New PagedSwapArray(Of BlockHeader)
                    Return _headerStore
                End SyncLock
            End Get
        End Property

        Partial Friend NotInheritable Class ReplayWriter
            Friend RecordCount As Integer
        End Class
    End Class

    ''' <summary>The runs of every file: tree id, then object id, then the runs in file order.</summary>
    Partial Friend NotInheritable Class ChunkIndex
        Friend Delegate Sub SequenceEntry(key As Long, subKey As Long, record As ExtentRecord)

        Friend Function Lookup(key As Long, subKey As Long) As List(Of ExtentRecord)
            Dim byKey As SplitDictionary(Of Long, List(Of ExtentRecord)) = Nothing
            Dim records As List(Of ExtentRecord) = Nothing
            If Map.TryGetValue(key, byKey) AndAlso byKey.TryGetValue(subKey, records) Then Return records
            Return NoItems
        End Function
    End Class

    Friend NotInheritable Class ScanOptions
        Friend ClearSourceList As Boolean
    End Class

    ''' <summary>A device and an offset on it, by id or by drive index.</summary>
    Friend Structure DeviceExtent
        Implements IComparable(Of DeviceExtent)

        Friend DeviceId As Guid
        Friend DeviceIndex As Long
        Friend Offset As Long

        Public Sub New(deviceId As Guid, offset As Long)
            Me.DeviceId = deviceId
            Me.Offset = offset
        End Sub

        Public Sub New(deviceIndex As Long, offset As Long)
            Me.DeviceIndex = deviceIndex
            Me.Offset = offset
        End Sub

        Public Function CompareTo(other As DeviceExtent) As Integer Implements IComparable(Of DeviceExtent).CompareTo
            Dim order As Integer = DeviceIndex.CompareTo(other.DeviceIndex)
            If order = 0 Then order = Offset.CompareTo(other.Offset)
            If order = 0 Then order = DeviceId.CompareTo(other.DeviceId)
            Return order
        End Function
    End Structure

    ''' <summary>Per drive: the hashes and hits of the buffer being scanned.</summary>
    Friend NotInheritable Class OccupancyMap
        Friend ReadOnly Pages As ULong()() = New ULong(262143)() {}
        Friend ReadOnly Sectors As ChecksumRecord() = New ChecksumRecord(262143) {}
        Friend ReadOnly Checksums As ChecksumRecord() = New ChecksumRecord(262143) {}
        Friend ReadOnly LeafFlags As Boolean() = New Boolean(262143) {}
        Friend ReadOnly SuperblockFlags As Boolean() = New Boolean(262143) {}
        Friend ReadOnly Done As New CountdownEvent(2)
    End Class

    ''' <summary>A layout tried for a stretch of runs: columns, parity, missing columns allowed and rotation.</summary>
    Friend NotInheritable Class CandidatePlan
        Friend Width As Long
        Friend ParityCount As Long
        Friend MaxMissing As Long
        Friend LeadBlocks As Long
        Friend MatchCount As Integer
        Friend Score As Integer
        Friend BasePosition As Long
        Friend EndPosition As Long
        Friend DeviceMap As Long()
        Friend OffsetMap As Long()

        Public Sub New(width As Long, parityCount As Long, maxMissing As Long, leadBlocks As Long)
            Me.Width = width
            Me.ParityCount = parityCount
            Me.MaxMissing = maxMissing
            Me.LeadBlocks = leadBlocks
            DeviceMap = New Long(CInt(width - 1L)) {}
            OffsetMap = New Long(CInt(width - 1L)) {}
        End Sub
    End Class

    ''' <summary>
    ''' 16 blocks (64 KiB) of logical space with checksums, and where on the drives blocks of it
    ''' were found (drive, sector of the run's start).
    ''' </summary>
    Friend NotInheritable Class CandidateRun
        Implements IResettable, CacheItem

        Friend Shared ReadOnly Pool As New ObjectPool(Of CandidateRun)(String.Empty)
        Friend Position As Long
        Friend HitCount As Integer
        Friend ReadOnly Locations As New SortedList(Of DeviceExtent, Integer)

        Private Sub Reset() Implements IResettable.Reset
            Position = 0
            HitCount = 0
            Locations.Clear()
        End Sub

        Private Sub RefreshFromPool() Implements IResettable.RefreshFromPool
        End Sub

        Private Function GetByteSize() As Long Implements CacheItem.GetByteSize
            Return 64 + Locations.Count * 32
        End Function
    End Class

    Friend NotInheritable Class LayoutCandidate
        Friend ReadOnly DeviceIndexes As Long()
        Friend ReadOnly Offsets As Long()

        Public Sub New(width As Integer)
            DeviceIndexes = New Long(width - 1) {}
            Offsets = New Long(width - 1) {}
        End Sub

        Public Sub New(other As LayoutCandidate)
            DeviceIndexes = CType(other.DeviceIndexes.Clone(), Long())
            Offsets = CType(other.Offsets.Clone(), Long())
        End Sub
    End Class

    Partial Friend NotInheritable Class ChunkedList(Of T As Span)
        Friend Batches As List(Of List(Of T))
    End Class

    Partial Friend NotInheritable Class ScanClosure
        Friend Blocks As List(Of Block)
        Friend Tree As ArrayGeometry
        Friend SuperblockOffsets As Long()
        Friend DeviceNumbers As Dictionary(Of Guid, Integer)
    End Class

    Partial Friend NotInheritable Class VerifyContext
        Friend Owner As BlockMerger
        Friend Source As ArrayGeometry
        Friend Target As Guid
        Friend Results As Dictionary(Of Long, ReadCursor)
        Friend Mirrors As Dictionary(Of Long, ReadCursor)
        Friend Options As SizeFormatter.LockHandle()
        Friend Progress As Long
        Friend Stats As Long
    End Class

    Partial Friend NotInheritable Class ParallelScrubContext
        Friend Sectors As ChecksumRecord()
        Friend Data As Byte()
        Friend Digests As ULong()()
    End Class

    ''' <summary>Adds the files of one tree to the rebuilt folders.</summary>
    Partial Friend NotInheritable Class StripeTask
        Friend Context As VerifyContext
        Friend TreeId As Long
        Friend Nodes As Dictionary(Of Long, ReadCursor)
        Friend Names As SplitDictionary(Of Long, DirEntry)
        Friend Inodes As SplitDictionary(Of Long, ExtentRange)

        ''' <summary>
        ''' One object of the tree: a folder already has its node; a file gets an entry in its
        ''' folder, or in the tree's orphans when its folder is not known.
        ''' </summary>
        Friend Sub AddObject(objectId As Long)
            If Nodes.ContainsKey(objectId) OrElse objectId = 256 Then Return
            Dim inode As ExtentRange = Nothing
            Dim hasInode As Boolean = Inodes.TryGetValue(objectId, inode)
            Dim records As List(Of ExtentRecord) = Context.Source.Index.Lookup(TreeId, objectId)
            If Not hasInode AndAlso records.Count = 0 Then Return

            Dim name As DirEntry = Nothing
            Dim parent As ReadCursor = Nothing
            If Names.TryGetValue(objectId, name) Then
                If name.ParentId = 256 Then
                    parent = Context.Results(TreeId)
                Else
                    Nodes.TryGetValue(name.ParentId, parent)
                End If
            End If
            If parent Is Nothing Then parent = Context.Mirrors(TreeId)

            Dim file As New DeviceEntry(Context.Owner, Context.Target)
            file.SetName(If(name IsNot Nothing, name.Name, String.Format(StringResolver.Lookup(-2108090999), objectId)))
            Dim mapping As New ChunkMapping(file)
            mapping.Key2 = TreeId
            mapping.SubKey = objectId
            If hasInode Then
                mapping.SetSize(inode.Size)
                mapping.SetModifyTime(inode.ModifiedTime)
                mapping.SetCreateTime(inode.ChangedTime)
            ElseIf records.Count > 0 Then
                mapping.SetSize(records(records.Count - 1).End2)
            End If
            file.Add2(New CacheKey(0UL, CULng(If(hasInode, inode.Generation, 0L))), mapping)
            file.SetParent(parent)
            SyncLock Context.Options(CInt(TreeId And 127L))
                parent.Files.Add(file)
            End SyncLock
            Interlocked.Increment(Context.Progress)
        End Sub
    End Class

    Partial Friend NotInheritable Class ScrubWorkContext
        Friend Owner As BlockMerger
        Friend Stripe As TimeConversion.PinnedScanBuffer
        Friend SectorCount As Long
        Friend Done As CountdownEvent
        Friend SuperblockFlags As Boolean()
        Friend LeafFlags As Boolean()
    End Class

    Partial Friend NotInheritable Class BlockChunkWorker
        Friend Batch As DiskChunkBatch
        Friend DiskIndex As Integer
        Friend BaseIndex As Long

        ''' <summary>
        ''' Looks the checksums of one sector of a drive up among the blocks' checksums; each block
        ''' that has one places its run on this drive.
        ''' </summary>
        Friend Sub ProcessRecord(index As Long)
            Dim record As ChecksumRecord = Batch.Records(CInt(index))
            Dim context As ReconstructContext = Batch.Context
            Dim sector As Long = BaseIndex + index
            Dim positions As CountedList(Of Long) = Nothing
            If record.Crc32c <> 0UI AndAlso context.Groups1.TryGetValue(record.Crc32c, positions) Then Place(context, positions, sector)
            If record.XxHash <> 0UI AndAlso context.Groups2.TryGetValue(record.XxHash, positions) Then Place(context, positions, sector)
            If record.Hash64 <> 0UI AndAlso context.Groups3.TryGetValue(record.Hash64, positions) Then Place(context, positions, sector)
            If record.Sha256 <> 0UI AndAlso context.Groups3.TryGetValue(record.Sha256, positions) Then Place(context, positions, sector)
        End Sub

        Private Sub Place(context As ReconstructContext, positions As CountedList(Of Long), sector As Long)
            For Each position As Long In positions
                Dim run As CandidateRun = Nothing
                Dim runStart As Long = SizeFormatter.AlignDown(position, 16L)
                If context.Runs.TryGetValue(runStart, run) Then
                    ' A block 4 KiB (8 sectors) into its run puts the run's start 8 sectors earlier.
                    Dim location As New DeviceExtent(CLng(DiskIndex), sector - (position - runStart) * 8L)
                    If location.Offset >= 0 Then
                        SyncLock run
                            Dim hits As Integer = 0
                            run.Locations.TryGetValue(location, hits)
                            run.Locations(location) = hits + 1
                        End SyncLock
                    End If
                End If
            Next
        End Sub
    End Class

    ''' <summary>The block checksums grouped by value, and the runs of the stretch being rebuilt.</summary>
    Partial Friend NotInheritable Class ReconstructContext
        Friend Owner As BlockMerger
        Friend Groups1 As Dictionary(Of UInteger, CountedList(Of Long))
        Friend Groups2 As Dictionary(Of UInteger, CountedList(Of Long))
        Friend Groups3 As Dictionary(Of UInteger, CountedList(Of Long))
        Friend Runs As SortedList(Of Long, CandidateRun)

        Public Sub New(other As ReconstructContext)
        End Sub
    End Class

    ''' <summary>A drive's checksum records read 102,400 at a time.</summary>
    Friend NotInheritable Class DiskChunkBatch
        Friend Context As ReconstructContext
        Friend Records As ChecksumRecord()

        Public Sub New(other As DiskChunkBatch)
            If other IsNot Nothing Then Context = other.Context
        End Sub
    End Class

    ''' <summary>The blocks with checksums of a stretch, by checksum size, and their grouping.</summary>
    Friend NotInheritable Class ScanContext
        Friend Owner As BlockMerger
        Friend Groups1 As Dictionary(Of UInteger, CountedList(Of Long))
        Friend Groups2 As Dictionary(Of UInteger, CountedList(Of Long))
        Friend Groups3 As Dictionary(Of UInteger, CountedList(Of Long))
        Friend Positions1 As Long()
        Friend Positions2 As Long()
        Friend Positions3 As Long()
        Friend Refs1 As UInteger()
        Friend Refs2 As UInteger()
        Friend Refs3 As UInteger()
        Friend Count1 As Integer
        Friend Count2 As Integer
        Friend Count3 As Integer
        Friend Done As CountdownEvent

        Public Sub New(other As ScanContext)
        End Sub

        Friend Sub BuildGroups1(state As Object)
            BuildGroups(Groups1, Positions1, Refs1, Count1)
        End Sub

        Friend Sub BuildGroups2(state As Object)
            BuildGroups(Groups2, Positions2, Refs2, Count2)
        End Sub

        Friend Sub BuildGroups3(state As Object)
            BuildGroups(Groups3, Positions3, Refs3, Count3)
        End Sub

        Private Sub BuildGroups(groups As Dictionary(Of UInteger, CountedList(Of Long)), positions As Long(), refs As UInteger(), count As Integer)
            For index As Integer = 0 To count - 1
                Dim list As CountedList(Of Long) = Nothing
                If Not groups.TryGetValue(refs(index), list) Then
                    SyncLock Owner._listPool
                        list = Owner._listPool.Rent()
                    End SyncLock
                    groups.Add(refs(index), list)
                End If
                list.Add(positions(index))
            Next
            Done.Signal()
        End Sub
    End Class

    ''' <summary>Counts, per drive, at which sector within 64 KiB the runs found on it start.</summary>
    Friend NotInheritable Class SyndromeWorker
        Friend Runs As SortedList(Of Long, CandidateRun)
        Friend Counts As Long(,)

        Public Sub New(other As SyndromeWorker)
        End Sub

        Friend Sub CountRun(index As Integer)
            For Each location As DeviceExtent In Runs.Values(index).Locations.Keys
                Interlocked.Increment(Counts(CInt(location.DeviceIndex), CInt(location.Offset And 127L)))
            Next
        End Sub
    End Class

    ''' <summary>Drops the places of a run that do not fall on its drive's 64 KiB grid.</summary>
    Friend NotInheritable Class ParityWorker
        Friend Runs As SortedList(Of Long, CandidateRun)
        Friend DiskOffsets As Long()

        Public Sub New(other As ParityWorker)
        End Sub

        Friend Sub ApplyRun(index As Integer)
            Dim run As CandidateRun = Runs.Values(index)
            For position As Integer = run.Locations.Count - 1 To 0 Step -1
                Dim location As DeviceExtent = run.Locations.Keys(position)
                If (location.Offset And 127L) <> DiskOffsets(CInt(location.DeviceIndex)) Then run.Locations.RemoveAt(position)
            Next
        End Sub
    End Class

    ''' <summary>Counts the runs left with no checksums or no place on a drive.</summary>
    Friend NotInheritable Class PruneWorker
        Friend PrunedCount As Integer

        Public Sub New(other As PruneWorker)
        End Sub

        Friend Sub PruneRun(run As CandidateRun)
            If run.HitCount = 0 OrElse run.Locations.Count = 0 Then Interlocked.Increment(PrunedCount)
        End Sub
    End Class

End Class

Partial Public NotInheritable Class BlockMerger

    ''' <summary>
    ''' The rebuilt volume of one file system: its logical space read through the chunk map from
    ''' the drives (Members), a missing RAID5/6 stripe rebuilt from the rest of its row. It is also
    ''' offered as a disk.
    ''' </summary>
    Friend NotInheritable Class MergeResult
        Inherits Views.PartitionGroup

        Friend Geometry As ArrayGeometry
        Friend Chunks As Block() = New Block() {}
        Friend ReadOnly Locks As Object() = Enumerable.Range(0, 64).Select(Function(index) New Object()).ToArray()
        Friend ReadOnly Probes As Block() = Enumerable.Range(0, 64).Select(Function(index) New Block(0L, Block.ChunkOwnerKind.Filesystem)).ToArray()
        Private _name As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(geometry As ArrayGeometry, devices As StorageDevice2(), chunks As Block())
            Me.Geometry = geometry
            Members.AddRange(devices)
            Me.Chunks = chunks
        End Sub

        Private Function FindChunk(address As Long) As Block
            Dim low As Integer = 0
            Dim high As Integer = Chunks.Length - 1
            While low <= high
                Dim middle As Integer = (low + high) \ 2
                If address < Chunks(middle).Begin2 Then
                    high = middle - 1
                ElseIf address >= Chunks(middle).End2 Then
                    low = middle + 1
                Else
                    Return Chunks(middle)
                End If
            End While
            Return Nothing
        End Function

        ''' <summary>Whether the 4 KiB block at a logical address can be read from the drives.</summary>
        Friend Function IsMapped(address As Long) As Boolean
            Dim chunk As Block = FindChunk(address)
            If chunk Is Nothing Then Return False
            Dim indexes As New List(Of Integer)
            Dim offsets As New List(Of Long)
            chunk.Resolve(address, Nothing, indexes, offsets)
            If indexes.Exists(Function(index) index >= 0) Then Return True
            Return (chunk.Raid = RaidLevel.RAID5 OrElse chunk.Raid = RaidLevel.RAID6) AndAlso chunk.Stripes.Count(Function(stripe) stripe.DeviceIndex < 0) = 1
        End Function

        Protected Overrides Function TryReadAt(start As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
            Dim indexes As New List(Of Integer)
            Dim offsets As New List(Of Long)
            While count > 0
                Dim chunk As Block = FindChunk(start)
                Dim piece As Long
                If chunk Is Nothing Then
                    piece = count
                    Dim nextChunk As Block = Chunks.FirstOrDefault(Function(candidate) candidate.Begin2 > start)
                    If nextChunk IsNot Nothing Then piece = Math.Min(count, nextChunk.Begin2 - start)
                    Array.Clear(buffer, bufferOffset, CInt(piece))
                Else
                    Dim relative As Long = start - chunk.Begin2
                    piece = Math.Min(Math.Min(count, chunk.End2 - start), chunk.StripeLength - relative Mod chunk.StripeLength)
                    indexes.Clear()
                    offsets.Clear()
                    chunk.Resolve(start, Nothing, indexes, offsets)
                    Dim done As Boolean = False
                    For copy As Integer = 0 To indexes.Count - 1
                        If indexes(copy) >= 0 AndAlso indexes(copy) < Members.Count Then
                            If Members(indexes(copy)).TryReadCached(offsets(copy), buffer, piece, bufferOffset, flags) Then
                                done = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not done AndAlso Not RebuildFromParity(chunk, relative, buffer, piece, bufferOffset, flags) Then Array.Clear(buffer, bufferOffset, CInt(piece))
                End If
                start += piece
                count -= piece
                bufferOffset += CInt(piece)
            End While
            Return True
        End Function

        ''' <summary>
        ''' A data stripe of a RAID5 or RAID6 row read as the XOR of the row's other stripes, P
        ''' parity included; False when another stripe of the row is missing too.
        ''' </summary>
        Private Function RebuildFromParity(chunk As Block, relative As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
            If chunk.Raid <> RaidLevel.RAID5 AndAlso chunk.Raid <> RaidLevel.RAID6 Then Return False
            Dim stripeCount As Integer = chunk.Stripes.Length
            Dim dataCount As Integer = stripeCount - If(chunk.Raid = RaidLevel.RAID5, 1, 2)
            Dim unit As Long = relative \ chunk.StripeLength
            Dim row As Long = unit \ dataCount
            Dim missing As Integer = CInt((row + unit Mod dataCount) Mod stripeCount)
            ' The stripes of a row rotate by one per row: data, then P, then Q for RAID6.
            Dim qIndex As Integer = If(chunk.Raid = RaidLevel.RAID6, CInt((row + dataCount + 1) Mod stripeCount), -1)
            Dim position As Long = row * chunk.StripeLength + relative Mod chunk.StripeLength
            Dim part As Byte() = New Byte(CInt(count) - 1) {}
            Array.Clear(buffer, bufferOffset, CInt(count))
            For index As Integer = 0 To stripeCount - 1
                If index = missing OrElse index = qIndex Then Continue For
                Dim stripe As ChunkRef = chunk.Stripes(index)
                If stripe.DeviceIndex < 0 OrElse stripe.DeviceIndex >= Members.Count Then Return False
                If Not Members(stripe.DeviceIndex).TryReadCached(stripe.Offset + position, part, count, 0, flags) Then Return False
                For at As Integer = 0 To CInt(count) - 1
                    buffer(bufferOffset + at) = buffer(bufferOffset + at) Xor part(at)
                Next
            Next
            Return True
        End Function

        Friend Overrides Function TryReadRaw(start As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
            Return TryReadAt(start, buffer, count, bufferOffset, flags)
        End Function

        Friend Overrides Sub WriteHeader()
            MyBase.WriteHeader()
            BitConverter.GetBytes(Chunks.Length).CopyTo(BinaryIo.Buffer, 0)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            For Each chunk As Block In Chunks
                chunk.Serialize()
            Next
        End Sub

        Friend Overrides Sub LoadID()
            MyBase.LoadID()
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            Chunks = New Block(BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1) {}
            For index As Integer = 0 To Chunks.Length - 1
                Chunks(index) = Block.Deserialize()
            Next
        End Sub

        Public Overrides Property DisplayPartitionName As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        Public Overrides Property DisplayName As String
            Get
                Return If(Geometry Is Nothing, _name, String.Format("Btrfs {0}", Geometry.Id))
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        Public Overrides Property DisplayModel As String
            Get
                Return DisplayName
            End Get
            Set(value As String)
                Throw New InvalidOperationException()
            End Set
        End Property

        Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
            Return DisplayName
        End Function

        Friend Overrides Function GetDetectionKey() As String
            Return String.Format("Btrfs {0}" & vbNewLine & "{1}", GetSize(), String.Join(vbNewLine, Members.Select(Function(member) member.GetDetectionKey())))
        End Function

        Friend Overrides Function GetSize() As Long
            Return If(Chunks.Length = 0, 0L, Chunks(Chunks.Length - 1).End2)
        End Function

        Friend Overrides Function GetWindowSize() As Long
            Return GetSize()
        End Function

        Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
            Return StorageDevice2.DiskKind.BtrfsMapper
        End Function

        Friend Overrides Sub AttachChild(name As String, mode As StorageDevice2.AccessMode, mode2 As StorageDevice2.AccessMode2, size As Long, parent As StorageDevice2)
            Throw New InvalidOperationException()
        End Sub

        Friend Overrides Sub Initialize()
        End Sub

        Friend Overrides Sub Refresh()
        End Sub

        Friend Overrides Function IsReady() As Boolean
            Return Members.TrueForAll(Function(member) member.IsReady())
        End Function
    End Class

End Class
