Imports System.Runtime.InteropServices

''' <summary>
''' The Btrfs on-disk records the stage copies out of found blocks, and its enums.
''' </summary>
Partial Public NotInheritable Class BlockMerger

    Friend Enum RaidLevel
        Simple
        RAID0
        RAID1
        Dup
        RAID10
        RAID5
        RAID6
        RAID1C3
        RAID1C4
    End Enum

    ''' <summary>How the spans of one file lie against each other.</summary>
    Friend Enum ChunkKind
        Contiguous
        Sparse
        Overlapping
    End Enum

    ''' <summary>The file extent type: data held in the leaf, or an extent elsewhere.</summary>
    Friend Enum BlockFlag As Byte
        Inline = 0
        Regular = 1
    End Enum

    Friend Enum UpdateKind
        Normal
        Force
    End Enum

    Friend Enum ScanMode
        None
        Undetermined
        Native
        Managed
    End Enum

    Friend Enum CodecKind As Byte
        None = 0
        Zlib = 1
        LZO = 2
        Zstd = 3
    End Enum

    Friend Enum ItemKeyType As Byte
        BTRFS_INODE_ITEM_KEY = 1
        BTRFS_DIR_ITEM_KEY = 84
        BTRFS_EXTENT_DATA_KEY = 108
        BTRFS_EXTENT_CSUM_KEY = 128
        BTRFS_ROOT_ITEM_KEY = 132
        BTRFS_CHUNK_ITEM_KEY = 228
    End Enum

    ''' <summary>
    ''' The four checksums of one 4 KiB block, each cut to 32 bits: CRC32C, xxHash64, BLAKE2b and
    ''' SHA-256.
    ''' </summary>
    Friend Structure ChecksumRecord
        Friend Crc32c As UInteger
        Friend XxHash As UInteger
        Friend Hash64 As UInteger
        Friend Sha256 As UInteger
    End Structure

    ''' <summary>
    ''' The checksum a csum item gives one 4 KiB block for each checksum size (4, 8 and 32 bytes),
    ''' with the generation of the tree that gave it.
    ''' </summary>
    Friend Structure BlockHeader
        Friend Gen4 As Long
        Friend Sum4 As UInteger
        Friend Gen8 As Long
        Friend Sum8 As UInteger
        Friend Gen32 As Long
        Friend Sum32 As UInteger
    End Structure

    ''' <summary>The header of a tree node (101 bytes).</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend NotInheritable Class RunTable
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Friend Checksum As Byte()
        Friend FsId As Guid
        Friend ByteNr As Long
        Friend Flags As Long
        Friend ChunkTreeId As Guid
        Friend Generation As Long
        Friend TreeId As Long
        Friend ItemCount As Integer
        Friend Level As Byte

        ''' <summary>Forgets the node, so that none of its items is read.</summary>
        Friend Sub Reset()
            ItemCount = 0
        End Sub
    End Class

    ''' <summary>The superblock up to the end of its device item.</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend NotInheritable Class ExtentTree
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Friend Checksum As Byte()
        Friend FsId As Guid
        Friend Bytenr As ULong
        Friend Flags As ULong
        Friend Magic As ULong
        Friend Generation As ULong
        Friend RootAddress As ULong
        Friend ChunkRootAddress As ULong
        Friend LogRootAddress As ULong
        Friend LogRootTransid As ULong
        Friend TotalBytes As ULong
        Friend BytesUsed As ULong
        Friend RootDirId As ULong
        Friend DeviceCount As ULong
        Friend SectorSize As UInteger
        Friend NodeSize As UInteger
        Friend LeafSize As UInteger
        Friend StripeSize As UInteger
        Friend SystemChunkArraySize As UInteger
        Friend ChunkRootGeneration As ULong
        Friend CompatFlags As ULong
        Friend CompatReadOnlyFlags As ULong
        Friend IncompatFlags As ULong
        Friend ChecksumType As UShort
        Friend RootLevel As Byte
        Friend ChunkRootLevel As Byte
        Friend LogRootLevel As Byte
        Friend DeviceId As ULong
        Friend DeviceBytes As ULong
        Friend DeviceBytesUsed As ULong
    End Class

    ''' <summary>A directory item holding one name (30 bytes, the name follows).</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend NotInheritable Class DirIndexHeader
        Friend ChildId As Long
        Friend ChildType As Byte
        Friend ChildOffset As Long
        Friend TransId As Long
        Friend DataLength As UShort
        Friend NameLength As UShort
        Friend EntryType As Byte

        ''' <summary>A name of a file, folder or subvolume root, with no extra data.</summary>
        Friend Function IsValid() As Boolean
            Return (ChildType = ItemKeyType.BTRFS_INODE_ITEM_KEY OrElse ChildType = ItemKeyType.BTRFS_ROOT_ITEM_KEY) AndAlso DataLength = 0 AndAlso NameLength <= 255
        End Function
    End Class

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend Structure UnixTime
        Friend Seconds As Long
        Friend Nanoseconds As UInteger

        ''' <summary>The time in .NET ticks, to 100 ns.</summary>
        Friend ReadOnly Property Ticks As Long
            Get
                Return New DateTime(1970, 1, 1).Ticks + Seconds * TimeSpan.TicksPerSecond + Nanoseconds \ 100
            End Get
        End Property
    End Structure

    ''' <summary>An inode item (160 bytes).</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend NotInheritable Class BlockLayout
        Friend Generation As Long
        Friend TransId As Long
        Friend Size As Long
        Friend Bytes As Long
        Friend BlockGroup As Long
        Friend LinkCount As UInteger
        Friend Uid As UInteger
        Friend Gid As UInteger
        Friend Mode As UInteger
        Friend Rdev As Long
        Friend Flags As Long
        Friend Sequence As Long
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Friend Reserved As Long()
        Friend AccessTime As UnixTime
        Friend ChangedTime As UnixTime
        Friend ModifiedTime As UnixTime
        Friend CreatedTime As UnixTime

        Friend Function IsValid() As Boolean
            Return Size >= 0 AndAlso (Mode And &HF000UI) <> 0
        End Function
    End Class

    ''' <summary>The fixed part of a file extent item (21 bytes); inline data or the extent follows.</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend NotInheritable Class ExtentItemHeader
        Friend Generation As Long
        Friend DecodedSize As ULong
        Friend Compression As Byte
        Friend Encryption As Byte
        Friend OtherEncoding As UShort
        Friend Kind As BlockFlag

        Friend Function IsValid() As Boolean
            Return Compression <= CodecKind.Zstd AndAlso Encryption = 0 AndAlso OtherEncoding = 0 AndAlso Kind <= 2
        End Function
    End Class

    ''' <summary>A chunk item (48 bytes); its stripes follow.</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend NotInheritable Class ChunkItemHeader
        Friend Length As ULong
        Friend Owner As ULong
        Friend StripeLength As ULong
        Friend TypeFlags As ULong
        Friend IoAlign As UInteger
        Friend IoWidth As UInteger
        Friend SectorSize As UInteger
        Friend StripeCount As UShort
        Friend SubStripes As UShort

        Friend Function IsValid() As Boolean
            Return Length > 0UL AndAlso StripeCount > 0 AndAlso StripeLength > 0UL AndAlso (TypeFlags And 7UL) <> 0UL
        End Function
    End Class

    ''' <summary>One stripe of a chunk item (32 bytes).</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend NotInheritable Class MoveStats
        Friend DeviceNumber As ULong
        Friend Offset As ULong
        Friend DeviceId As Guid

        Friend Function IsValid() As Boolean
            Return DeviceNumber > 0UL
        End Function
    End Class

    ''' <summary>The part of a root item after its inode item.</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend NotInheritable Class Allocator
        Friend Generation As Long
        Friend RootDirId As Long
        Friend ByteNr As Long
        Friend ByteLimit As Long
        Friend BytesUsed As Long
        Friend LastSnapshot As Long
        Friend Flags As Long
        Friend Refs As UInteger
    End Class

End Class
