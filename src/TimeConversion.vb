' Gathers types used when scanning storage: a timestamp converter and the UnixEpoch it depends on,
' signature and file system enums, a pooled ScanBuffer carrying data, position and signature kind,
' a large pinned read buffer, Unix mode flags and a scan outcome. ScanBuffer instances come from
' their shared ObjectPool and go back to it, where Reset returns their data array to BufferPool.
Imports System.Runtime.InteropServices

Friend Module TimeConversion
    Friend Const InvalidOffset As Integer = -1
    ''' <summary>
    ''' The epoch is 1970-01-01 plus the local UTC offset read when the module is first used, so
    ''' results are local time at that offset. With +02:00 the epoch reads 02:00, and later offset
    ''' changes are not followed.
    ''' </summary>
    Friend UnixEpoch As DateTime = New DateTime(1970, 1, 1).Add(DateTimeOffset.Now.Offset)
    ''' <summary>
    ''' Eleven entries, indices 0 to 10.
    ''' </summary>
    Public _seenFlags(10) As Boolean

    ''' <summary>
    ''' Values are grouped in blocks of 16 per file system family, and each unassigned member counts
    ''' up from the one before; for example, XfsSuperblock is 2 and NtfsIndx is &amp;H12.
    ''' </summary>
    Public Enum SignatureKind As Long
        None = 0
        XfsInode = 1
        XfsSuperblock
        XfsXDB3
        XfsXDD3
        NtfsFile = &H11
        NtfsIndx
        F2fsInode = &H21
        F2fsPointerBlock
        F2fsSuperblock
        F2fsSummaryBlock
        BtrfsSuperblock = &H31
        BtrfsLeafNode
        BtrfsInternalNode
        RefsV1 = &H41
        RefsV3
        HfsPlus = &H51
        ApfsBtreeNode = &H61
    End Enum

    Friend Function ConvertToTicks(timestampsource As ULong) As Long
        ' The low 32 bits hold seconds and the high 32 bits nanoseconds. Each half is byte-swapped
        ' below, so a seconds half of &H01000000 becomes 1.
        Dim timestampsec As UInt32 = CUInt(timestampsource And &HFFFFFFFFUL)
        Dim timestampns As UInt32 = CUInt(timestampsource >> 32)
        Dim tsbytes As Byte() = Nothing
        tsbytes = BitConverter.GetBytes(timestampsec)
        timestampsec = BitConverter.ToUInt32(New Byte() {tsbytes(3), tsbytes(2), tsbytes(1), tsbytes(0)}, 0)
        tsbytes = Nothing
        tsbytes = BitConverter.GetBytes(timestampns)
        timestampns = BitConverter.ToUInt32(New Byte() {tsbytes(3), tsbytes(2), tsbytes(1), tsbytes(0)}, 0)
        Dim result As Date = UnixEpoch.AddSeconds(timestampsec)
        ' A tick is 100 ns, so 1,500 ns adds 15 ticks; remainders below 100 ns are dropped.
        result = result.AddTicks(timestampns \ 100)
        Return result.Ticks
    End Function

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Friend NotInheritable Class ScanBuffer
        Implements IResettable, CacheItem
        Friend Shared ReadOnly Pool As New ObjectPool(Of ScanBuffer)(StringResolver.Lookup(-2108049354))
        Friend Data() As Byte
        Friend Index As Integer
        Friend Source As StorageDevice2
        Friend Offset As Long
        Friend Length As Long
        Friend Kind As SignatureKind
        Friend Owner As Object
        Private Sub Reset() Implements IResettable.Reset
            Owner = Nothing
            ' Data goes back to BufferPool every time the buffer is returned to the pool, so the
            ' array must not be used after handing the ScanBuffer back.
            BufferPool.ReturnBuffer(Data)
            Data = Nothing
            Me.Kind = SignatureKind.None
        End Sub
        Private Sub RefreshFromPool() Implements IResettable.RefreshFromPool
        End Sub
        Private Function GetByteSize() As Long Implements CacheItem.GetByteSize
            ' Size of the object's marshalled layout plus its data. Return measures after Reset
            ' has set Data to Nothing, so only the layout counts there.
            Return Marshal.SizeOf(Of ScanBuffer)() + If(Me.Data IsNot Nothing, Me.Data.Length, 0)
        End Function
    End Class

    Public Enum FileSystemType
        [FAT]
        [exFAT]
        [NTFS]
        [ReFS]
        [APFS]
        [HfsPlus]
        [EXT]
        [XFS]
        [F2FS]
        [BTRFS]
        [RAW]
        ''' <summary>
        ''' Equals the number of members before it, 11.
        ''' </summary>
        [Count]
    End Enum

    Friend NotInheritable Class PinnedScanBuffer
        ''' <summary>
        ''' An upper bound of 150994943 gives 150994944 bytes, which is 144 MiB.
        ''' </summary>
        Friend ReadOnly Buffer(150994943) As Byte
        Private ReadOnly _handle As GCHandle
        Friend ReadOnly BufferAddress As IntPtr
        Friend DeviceIndex As Integer
        Friend Device As StorageDevice2
        Friend LastOffset As Long = InvalidOffset
        Friend BytesRead As Long = 0
        Friend BytesWritten As Long = 0
        Friend IsDone As Boolean = False
        Sub New(slotIndex As Integer, storage As StorageDevice2)
            ' Pinned in the constructor so that BufferAddress stays valid for native code while
            ' the GC moves other objects.
            _handle = GCHandle.Alloc(Buffer, GCHandleType.Pinned)
            Me.BufferAddress = _handle.AddrOfPinnedObject
            Me.DeviceIndex = slotIndex
            Me.Device = storage
        End Sub
    End Class

    <Flags>
    Friend Enum UnixFileMode As UShort ' Posix Octal attributes
        [S_IXOTH] = 1 << 0 'O_EXEC
        [S_IWOTH] = 1 << 1 'O_WRITE
        [S_IROTH] = 1 << 2 'O_READ
        [S_IXGRP] = 1 << 3 'G_EXEC
        [S_IWGRP] = 1 << 4 'G_WRITE
        [S_IRGRP] = 1 << 5 'G_READ
        [S_IXUSR] = 1 << 6 'U_EXEC
        [S_IWUSR] = 1 << 7 'U_WRITE
        [S_IRUSR] = 1 << 8 'U_READ
        [S_ISVTX] = 1 << 9
        [S_ISGID] = 1 << 10
        [S_ISUID] = 1 << 11

        ''' <summary>
        ''' Type codes share the upper four bits and overlap: S_IFBLK (&amp;H6000) contains S_IFDIR
        ''' and S_IFCHR, S_IFLNK is &amp;HA000 and S_IFSOCK is &amp;HC000. Test a type by masking
        ''' with &amp;HF000 and comparing, not with HasFlag.
        ''' </summary>
        [S_IFIFO] = 1 << 12
        [S_IFCHR] = 1 << 13
        [S_IFDIR] = 1 << 14
        [S_IFBLK] = 6 << 12

        [S_IFREG] = 1 << 15
        [S_IFLNK] = S_IFREG Or S_IFCHR
        [S_IFSOCK] = 6 << 13
    End Enum

    Friend Enum ScanStatus
        [UserAbort]
        [ScanDone]
    End Enum
End Module
