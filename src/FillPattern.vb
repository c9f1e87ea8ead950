Imports System.IO

''' <summary>
''' What unreadable bytes are filled with, the simulated read errors, and the opening of disk
''' image files as devices.
''' </summary>
Friend NotInheritable Class FillPattern

    ''' <summary>
    ''' Bytes repeated over every range that cannot be read; empty gives zeros.
    ''' </summary>
    Friend Shared Pattern As Byte() = New Byte() {}

    ''' <summary>
    ''' When set, each byte read has a 1 in ErrorRate chance of getting one bit flipped.
    ''' </summary>
    Friend Shared InjectErrors As Boolean = False
    Friend Shared ErrorRate As Integer = 1000000

    Friend Enum ImageLoadMode
        Raw
        Vhd
        Vhdx
    End Enum

    ''' <summary>
    ''' Opens an image file as a device, choosing the class by the file's first bytes. A file that
    ''' cannot be opened gives Nothing.
    ''' </summary>
    Friend Shared Function OpenImage(fileName As String) As StorageDevice2
        Dim head(511) As Byte
        Dim device As StorageDevice2
        Try
            Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                stream.Read(head, 0, head.Length)
            End Using
            Dim magic = BitConverter.ToUInt32(head, 0)
            If magic = &H564D444BUI Then
                device = New SparseImageStream()
            ElseIf magic = &H44574F43UI Then
                device = New SparseDisk()
            ElseIf BitConverter.ToUInt64(head, 0) = &HFF0A0D09465645UL Then
                device = New PackArchive()
            ElseIf System.Text.Encoding.ASCII.GetString(head).StartsWith("# Disk DescriptorFile") Then
                device = New MultifileVmdkDisk()
            Else
                device = New ByteMaskFilter()
            End If
            device.AttachChild(fileName, StorageDevice2.AccessMode.Read, StorageDevice2.AccessMode2.None, 0, Nothing)
        Catch ex As Exception
            TraceLog.LogMessage(ex.Message, fileName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return Nothing
        End Try
        ' The whole disk is listed as one partition, so it can be picked like one.
        device.Partitions.Add(New CombinedPartition(device, 0))
        Return device
    End Function

    ''' <summary>
    ''' Reopens a device saved with a session by its path.
    ''' </summary>
    Friend Shared Function OpenDevice(path As String) As StorageDevice2
        Return OpenImage(path)
    End Function

    ''' <summary>
    ''' Creates the image file that a disk is copied into. The imaging page writes it through
    ''' TryReadRaw and closes it with Initialize.
    ''' </summary>
    Friend Shared Function CreateImage(fileName As String, mode As ImageLoadMode, source As StorageDevice2) As StorageDevice2
        Dim image As StorageDevice2 = New ByteMaskFilter()
        Dim size = source.GetSize()
        Select Case mode
            Case ImageLoadMode.Raw
                image.AttachChild(fileName, StorageDevice2.AccessMode.Write, StorageDevice2.AccessMode2.None, size, source)
            Case ImageLoadMode.Vhd
                ' A fixed VHD is the disk's bytes followed by its footer.
                Dim footer = VhdFooter(size)
                image.AttachChild(fileName, StorageDevice2.AccessMode.Write, StorageDevice2.AccessMode2.None, size, source)
                image.TryReadRaw(size, footer, footer.Length, 0, 0)
            Case ImageLoadMode.Vhdx
                ' A fixed VHDX holds the disk's bytes in whole 32 MiB blocks after its start; the
                ' copy is written through a view that begins there.
                Dim start = VhdxStart(size)
                image.AttachChild(fileName, StorageDevice2.AccessMode.Write, StorageDevice2.AccessMode2.None, start.Length + ((size + 33554431) \ 33554432) * 33554432, source)
                image.TryReadRaw(0, start, start.Length, 0, 0)
                image = New CombinedPartition(image, start.Length) With {.Length = size}
        End Select
        Return image
    End Function

    ''' <summary>
    ''' The 512-byte footer of a fixed VHD of size bytes; its numbers are big-endian.
    ''' </summary>
    Private Shared Function VhdFooter(size As Long) As Byte()
        Dim footer(511) As Byte
        Dim put = Sub(offset As Integer, value As Long, count As Integer)
                      For i = 0 To count - 1
                          footer(offset + i) = CByte((value >> (8 * (count - 1 - i))) And 255)
                      Next
                  End Sub
        ' The geometry follows the format's table: the largest CHS that fits the sectors.
        Dim sectors = Math.Min(size \ 512, 65535L * 16 * 255)
        Dim perTrack, heads, cylinderTimesHeads As Long
        If sectors >= 65535L * 16 * 63 Then
            perTrack = 255 : heads = 16
        Else
            perTrack = 17
            heads = Math.Max(4, (sectors \ perTrack + 1023) \ 1024)
            If sectors \ perTrack >= heads * 1024 OrElse heads > 16 Then perTrack = 31 : heads = 16
            If sectors \ perTrack >= heads * 1024 Then perTrack = 63 : heads = 16
        End If
        cylinderTimesHeads = sectors \ perTrack
        System.Text.Encoding.ASCII.GetBytes("conectix").CopyTo(footer, 0)
        put(8, 2, 4)
        put(12, &H10000, 4)
        put(16, -1L, 8)
        put(24, CLng((Date.UtcNow - New Date(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds), 4)
        System.Text.Encoding.ASCII.GetBytes("ctra").CopyTo(footer, 28)
        put(32, &H10000, 4)
        put(36, &H5769326B, 4)
        put(40, size, 8)
        put(48, size, 8)
        put(56, cylinderTimesHeads \ heads, 2)
        put(58, heads, 1)
        put(59, perTrack, 1)
        put(60, 2, 4)
        Guid.NewGuid().ToByteArray().CopyTo(footer, 68)
        put(64, Not footer.Sum(Function(b) CLng(b)), 4)
        Return footer
    End Function

    ''' <summary>
    ''' The start of a fixed VHDX of size bytes, in blocks of 32 MiB: the file identifier, both
    ''' headers and region tables, an empty log at 1 MiB, the metadata at 2 MiB and the block table
    ''' at 3 MiB, which maps the blocks one after another from the end of this start. Numbers are
    ''' little-endian; each header and region table carries its CRC-32C.
    ''' </summary>
    Private Shared Function VhdxStart(size As Long) As Byte()
        Const MiB As Integer = 1048576
        Const BlockSize As Integer = 32 * MiB
        Dim blocks = (size + BlockSize - 1) \ BlockSize
        Dim chunkRatio = (1L << 23) * 512 \ BlockSize
        Dim tableLength = (((blocks + (blocks - 1) \ chunkRatio) * 8 + MiB - 1) \ MiB) * MiB
        Dim start(CInt(3 * MiB + tableLength) - 1) As Byte
        Dim put = Sub(offset As Long, value As Long, count As Integer)
                      For i = 0 To count - 1
                          start(CInt(offset) + i) = CByte((value >> (8 * i)) And 255)
                      Next
                  End Sub
        Dim putGuid = Sub(offset As Long, id As Guid) id.ToByteArray().CopyTo(start, offset)
        Dim putText = Sub(offset As Long, text As String) System.Text.Encoding.ASCII.GetBytes(text).CopyTo(start, offset)
        putText(0, "vhdxfile")
        Dim fileWrite = Guid.NewGuid()
        For Each at In {65536, 131072}
            putText(at, "head")
            put(at + 8, at \ 65536, 8)
            putGuid(at + 16, fileWrite)
            putGuid(at + 32, fileWrite)
            put(at + 66, 1, 2)
            put(at + 68, MiB, 4)
            put(at + 72, MiB, 8)
            put(at + 4, Crc32C(start, at, 4096), 4)
        Next
        For Each at In {196608, 262144}
            putText(at, "regi")
            put(at + 8, 2, 4)
            putGuid(at + 16, New Guid("2DC27766-F623-4200-9D64-115E9BFD4A08"))
            put(at + 32, 3 * MiB, 8)
            put(at + 40, tableLength, 4)
            put(at + 44, 1, 4)
            putGuid(at + 48, New Guid("8B7CA206-4790-4B9A-B8FE-575F050F886E"))
            put(at + 64, 2 * MiB, 8)
            put(at + 72, MiB, 4)
            put(at + 76, 1, 4)
            put(at + 4, Crc32C(start, at, 65536), 4)
        Next
        ' Metadata items: block size with blocks left allocated, disk size, disk id, logical and
        ' physical sector size; all but the first belong to the virtual disk, and all are required.
        Dim items = {("CAA16737-FA36-4D43-B3B6-33F0AA44E76B", BlockSize Or (1L << 32), 8, 4),
                     ("2FA54224-CD1B-4876-B211-5DBED83BF4B8", size, 8, 6),
                     ("BECA12AB-B2E6-4523-93EF-C309E000C746", 0L, 16, 6),
                     ("8141BF1D-A96F-4709-BA47-F233A8FAAB5F", 512L, 4, 6),
                     ("CDA348C7-445D-4471-9CC9-E9885251C556", 512L, 4, 6)}
        putText(2 * MiB, "metadata")
        put(2 * MiB + 10, items.Length, 2)
        For i = 0 To items.Length - 1
            Dim entry = 2 * MiB + 32 + i * 32
            Dim offset = 65536 + i * 16
            putGuid(entry, New Guid(items(i).Item1))
            put(entry + 16, offset, 4)
            put(entry + 20, items(i).Item3, 4)
            put(entry + 24, items(i).Item4, 4)
            put(2 * MiB + offset, items(i).Item2, 8)
        Next
        putGuid(2 * MiB + 65536 + 2 * 16, Guid.NewGuid())
        ' Each block is fully present; a sector bitmap entry, never present, follows every
        ' chunkRatio blocks.
        For block = 0L To blocks - 1
            put(3 * MiB + (block + block \ chunkRatio) * 8, ((start.Length \ MiB + block * (BlockSize \ MiB)) << 20) Or 6, 8)
        Next
        Return start
    End Function

    Private Shared Function Crc32C(data As Byte(), offset As Integer, count As Integer) As UInteger
        Dim crc As UInteger = &HFFFFFFFFUI
        For i = offset To offset + count - 1
            crc = crc Xor data(i)
            For bit = 0 To 7
                crc = If((crc And 1UI) <> 0, (crc >> 1) Xor &H82F63B78UI, crc >> 1)
            Next
        Next
        Return Not crc
    End Function

End Class
