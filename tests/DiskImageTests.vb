Imports System.Diagnostics

' Disk images made here: a raw image of known bytes, VMDK files that qemu-img converts from it, an
' old sparse image laid out by hand and an evidence image that the program writes itself.
Public Class DiskImageTests
    Implements IDisposable

    ' 17 VMDK grains of 64 KiB, and exactly 32 cylinders of 4 heads and 17 sectors for the VHD.
    Private Const ImageSize As Integer = 17 * 65536
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "disks-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _raw As Byte()
    Private ReadOnly _rawPath As String

    Public Sub New()
        Directory.CreateDirectory(_folder)
        _raw = New Byte(ImageSize - 1) {}
        For i = 0 To ImageSize - 1
            _raw(i) = CByte((i * 7 + (i >> 9)) Mod 251)
        Next
        ' An empty stretch leaves grains unstored in the sparse images.
        Array.Clear(_raw, 65536, 131072)
        _rawPath = Path.Combine(_folder, "disk.img")
        File.WriteAllBytes(_rawPath, _raw)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        PageGroups.PendingPages.Clear()
        Directory.Delete(_folder, True)
    End Sub

    Private Function QemuImg(ParamArray args As String()) As String
        Dim start As New ProcessStartInfo("qemu-img", String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}
        Using proc = Process.Start(start)
            proc.WaitForExit()
            Assert.Equal(0, proc.ExitCode)
        End Using
        Return args(args.Length - 1)
    End Function

    ' Old sparse layout: header, grain directory at sector 1, one grain table at sector 2, then the
    ' grains that hold data, 8 KiB each.
    Private Function MakeCowd() As String
        Const GrainBytes As Integer = 8192
        Dim image As New List(Of Byte)(New Byte(34 * 512 - 1) {})
        Dim table(4095) As UInteger
        For grain = 0 To ImageSize \ GrainBytes - 1
            If _raw.Skip(grain * GrainBytes).Take(GrainBytes).Any(Function(b) b <> 0) Then
                table(grain) = CUInt(image.Count \ 512)
                image.AddRange(_raw.Skip(grain * GrainBytes).Take(GrainBytes))
            End If
        Next
        Dim bytes = image.ToArray()
        Dim fields = New UInteger() {&H44574F43UI, 1, 3, ImageSize \ 512, GrainBytes \ 512, 1, 1}
        Buffer.BlockCopy(fields, 0, bytes, 0, 28)
        BitConverter.GetBytes(2UI).CopyTo(bytes, 512)
        Buffer.BlockCopy(table, 0, bytes, 1024, 16384)
        Dim name = Path.Combine(_folder, "cowd.vmdk")
        File.WriteAllBytes(name, bytes)
        Return name
    End Function

    ' The program writes the evidence image the way the imaging page does: in order, then Initialize.
    Private Function MakeEvidence() As String
        Dim name = Path.Combine(_folder, "disk.e01")
        Dim image As New PackArchive()
        image.AttachChild(name, StorageDevice2.AccessMode.Write, StorageDevice2.AccessMode2.None, ImageSize, Nothing)
        For offset = 0 To ImageSize - 1 Step 100000
            image.TryReadRaw(offset, _raw, Math.Min(100000, ImageSize - offset), offset, 0)
        Next
        image.Initialize()
        Return name
    End Function

    ' An evidence image whose chunks all stand in one table, as other writers may make it: the
    ' program writes one chunk of bytes that repeat every 251, which is then laid down chunkCount
    ' times and listed in a single table.
    Private Function MakeEvidenceOfOneTable(chunkCount As Integer) As String
        Dim name = Path.Combine(_folder, "large.e01")
        Dim image As New PackArchive()
        image.AttachChild(name, StorageDevice2.AccessMode.Write, StorageDevice2.AccessMode2.None, chunkCount * 32768L, Nothing)
        image.TryReadRaw(0, Enumerable.Range(0, 32768).Select(Function(i) CByte(i Mod 251)).ToArray(), 32768, 0, 0)
        image.Initialize()
        ' The file header and the layout record, then the sectors record, its chunk and the table record.
        Dim written = File.ReadAllBytes(name)
        Dim sectorsRecord = CInt(BitConverter.ToInt64(written, 13 + 16))
        Dim chunksStart = sectorsRecord + 76
        Dim tableRecord = CInt(BitConverter.ToInt64(written, sectorsRecord + 16))
        Dim chunk = written.Skip(chunksStart).Take(tableRecord - chunksStart).ToArray()
        Dim table(24 + 4 * chunkCount + 4 - 1) As Byte
        BitConverter.GetBytes(chunkCount).CopyTo(table, 0)
        Dim record = written.Skip(tableRecord).Take(76).ToArray()
        Using output As New FileStream(name, FileMode.Create)
            output.Write(written, 0, chunksStart)
            For i = 0 To chunkCount - 1
                BitConverter.GetBytes(CUInt(output.Position) Or &H80000000UI).CopyTo(table, 24 + 4 * i)
                output.Write(chunk, 0, chunk.Length)
            Next
            BitConverter.GetBytes(output.Position).CopyTo(written, sectorsRecord + 16)
            BitConverter.GetBytes(output.Position + 76 + table.Length).CopyTo(record, 16)
            BitConverter.GetBytes(CLng(table.Length)).CopyTo(record, 24)
            output.Write(record, 0, 76)
            output.Write(table, 0, table.Length)
            output.Position = sectorsRecord
            output.Write(written, sectorsRecord, 76)
        End Using
        Return name
    End Function

    Private Sub AssertReadsRaw(device As StorageDevice2)
        Assert.Equal(CLng(ImageSize), device.GetSize())
        For Each range In {({0, 512}), ({65436, 200}), ({100000, 4096}), ({700001, 3000}), ({ImageSize - 4096, 4096}), ({1000, 300000})}
            Dim data(range(1) - 1) As Byte
            Assert.True(device.TryReadCached(range(0), data, data.Length, 0, 0))
            Assert.Equal(_raw.Skip(range(0)).Take(range(1)).ToArray(), data)
        Next
    End Sub

    <Fact>
    Public Sub EachImageKindOpensAndReadsTheRawBytes()
        Dim files As New Dictionary(Of String, Type) From {
            {_rawPath, GetType(ByteMaskFilter)},
            {QemuImg("convert", "-f", "raw", "-O", "vmdk", _rawPath, Path.Combine(_folder, "disk.vmdk")), GetType(SparseImageStream)},
            {MakeCowd(), GetType(SparseDisk)},
            {MakeEvidence(), GetType(PackArchive)}}
        For Each pair In files
            Dim device = FillPattern.OpenImage(pair.Key)
            Assert.IsType(pair.Value, device)
            AssertReadsRaw(device)
            ' The whole disk is listed as one partition that reads the same bytes.
            AssertReadsRaw(device.Partitions.Single())
            device.Initialize()
        Next
        ' A table of more than 65535 chunks is read whole, up to its last chunk.
        Dim large = FillPattern.OpenImage(MakeEvidenceOfOneTable(65537))
        Dim data(4095) As Byte
        Assert.True(large.TryReadCached(65536L * 32768 + 251, data, data.Length, 0, 0))
        Assert.Equal(Enumerable.Range(0, 4096).Select(Function(i) CByte(i Mod 251)).ToArray(), data)
        large.Initialize()
    End Sub

    ' Opened devices and a missing-disk placeholder are saved to the session stream and restored
    ' the way a session load does: the image is reopened by its path and matched by signature.
    <Fact>
    Public Sub SavedDevicesRestoreToDevicesReadingTheSameBytes()
        Dim opened = {FillPattern.OpenImage(_rawPath), FillPattern.OpenImage(MakeCowd())}
        Dim missing As New DiskSegment(4096)
        For Each device In opened
            PageGroups.PendingPages.Add(device)
        Next
        BinaryIo.Output = New MemoryStream()
        BinaryIo.DeviceMap.Clear()
        Dim signatures = opened.Select(Function(d) d.Signature).ToArray()
        For Each device In opened
            device.WriteHeader()
        Next
        missing.WriteHeader()
        PageGroups.PendingPages.Clear()
        For i = opened.Length - 1 To 0 Step -1
            Dim reopened = FillPattern.OpenDevice(opened(i)._deviceId)
            Assert.Equal(signatures(i), reopened.Signature)
            BinaryIo.DeviceMap(i) = PageGroups.PendingPages.Count
            PageGroups.PendingPages.Add(reopened)
            opened(i).Initialize()
        Next
        BinaryIo.Output.Position = 0
        For i = 0 To opened.Length - 1
            Dim restored = StorageDevice2.ReadDisk()
            Assert.Equal(opened(i).GetType(), restored.GetType())
            AssertReadsRaw(restored)
        Next
        Dim placeholder = StorageDevice2.ReadDisk()
        Assert.IsType(Of DiskSegment)(placeholder)
        Assert.Equal(4096L, placeholder.GetSize())
        ' A missing disk reads fill bytes and reports the read as failed.
        Dim data = Enumerable.Repeat(CByte(9), 512).ToArray()
        Assert.False(placeholder.TryReadCached(0, data, 512, 0, 0))
        Assert.All(data, Sub(b) Assert.Equal(CByte(0), b))
    End Sub

    ' Queued reads are served in one flush, merged where they lie close, and each flag tells
    ' whether its bytes were read; a range past the end is filled and reported unread.
    <Fact>
    Public Sub QueuedReadsAreServedByTheFlush()
        Dim device = FillPattern.OpenImage(_rawPath)
        Dim offsets = {6144L, 0L, ImageSize + 4096L}
        Dim buffers = offsets.Select(Function(o) Enumerable.Repeat(CByte(9), 4096).ToArray()).ToArray()
        Dim flags = offsets.Select(Function(o) New StorageDevice2.BoolFlag()).ToArray()
        For i = 0 To 2
            device.QueueRead(offsets(i), 4096, buffers(i), 0, flags(i))
        Next
        device.Synchronize()
        Assert.Equal(_raw.Skip(6144).Take(4096).ToArray(), buffers(0))
        Assert.Equal(_raw.Take(4096).ToArray(), buffers(1))
        Assert.True(flags(0).Value AndAlso flags(1).Value)
        Assert.False(flags(2).Value)
        Assert.All(buffers(2), Sub(b) Assert.Equal(CByte(0), b))
        device.Initialize()
    End Sub

    ' With the bad-sector interval set (a start-up setting, here set on the field it fills), a raw
    ' image fails every read that starts on the interval and fills it; other reads pass.
    <Fact>
    Public Sub SimulatedUnreadableSectorsFailTheirReads()
        Dim interval = GetType(ByteMaskFilter).GetField("_badSectorInterval", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim device = FillPattern.OpenImage(_rawPath)
        Dim data = Enumerable.Repeat(CByte(9), 300000).ToArray()
        interval.SetValue(Nothing, 8L * 512)
        Try
            Assert.False(device.TryReadCached(4096 * 3, data, data.Length, 0, 0))
            Assert.All(data, Sub(b) Assert.Equal(CByte(0), b))
            Assert.True(device.TryReadCached(4096 * 3 + 512, data, data.Length, 0, 0))
            Assert.Equal(_raw.Skip(4096 * 3 + 512).Take(data.Length).ToArray(), data)
        Finally
            interval.SetValue(Nothing, 0L)
            device.Initialize()
        End Try
    End Sub

    ' The raw, VHD and VHDX images the export menu creates hold the source disk's bytes once the
    ' copy closes them; qemu-img reads the VHD and the VHDX as the same disk.
    <Fact>
    Public Sub ExportedImagesHoldTheSourceBytes()
        Dim source = FillPattern.OpenImage(MakeCowd())
        Dim data(ImageSize - 1) As Byte
        source.TryReadCached(0, data, ImageSize, 0, 0)
        For Each mode In {FillPattern.ImageLoadMode.Raw, FillPattern.ImageLoadMode.Vhd, FillPattern.ImageLoadMode.Vhdx}
            Dim target = FillPattern.CreateImage(Path.Combine(_folder, "copy." & mode.ToString()), mode, source)
            Assert.True(target.TryReadRaw(0, data, ImageSize, 0, 0))
            target.Initialize()
        Next
        source.Initialize()
        Assert.Equal(_raw, File.ReadAllBytes(Path.Combine(_folder, "copy.Raw")))
        QemuImg("compare", "-f", "vpc", "-F", "raw", Path.Combine(_folder, "copy.Vhd"), _rawPath)
        QemuImg("compare", "-f", "vhdx", "-F", "raw", Path.Combine(_folder, "copy.Vhdx"), _rawPath)
    End Sub

End Class
