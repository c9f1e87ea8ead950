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
        Dim image As StorageDevice2
        Dim size = source.GetSize()
        Select Case mode
            Case ImageLoadMode.Raw, ImageLoadMode.Vhd
                image = New ByteMaskFilter()
            Case Else
                Throw New NotSupportedException(mode.ToString())
        End Select
        image.AttachChild(fileName, StorageDevice2.AccessMode.Write, StorageDevice2.AccessMode2.None, size, source)
        If mode = ImageLoadMode.Vhd Then
            ' A fixed VHD is the disk's bytes followed by its footer.
            Dim footer = VhdFooter(size)
            image.TryReadRaw(size, footer, footer.Length, 0, 0)
        End If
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

End Class
