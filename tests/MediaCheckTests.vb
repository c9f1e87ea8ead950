Imports System.IO.Compression
Imports System.Text
Imports Views

''' <summary>
''' Found files checked as HostContext's verification checks them: each kind is written whole, cut
''' to two thirds and with one segment damaged into a FAT image, the image is scanned, and every
''' found file goes through MediaFileChecker.CheckItem with the stage that found it.
''' </summary>
Public Class MediaCheckTests
    Private Shared ReadOnly Found As New Lazy(Of Dictionary(Of String, ArchiveFolder))(AddressOf ScanKinds)

    ' A baseline JPEG of 75 x 45 grey pixels: one component, every 8 x 8 block a zero DC difference
    ' and an end of block, each coded in one bit by one-code tables.
    Private Shared Function Jpeg() As Byte()
        Dim bytes As New List(Of Byte)({&HFF, &HD8, &HFF, &HDB, 0, 67, 0})
        bytes.AddRange(Enumerable.Repeat(CByte(1), 64))
        bytes.AddRange({&HFF, &HC0, 0, 11, 8, 0, 45, 0, 75, 1, 1, &H11, 0})
        For Each tableClass As Byte In {0, &H10}
            bytes.AddRange({&HFF, &HC4, 0, 20, tableClass, 1})
            bytes.AddRange(New Byte(15) {})
        Next
        bytes.AddRange({&HFF, &HDA, 0, 8, 1, 1, 0, 0, 63, 0})
        ' 60 blocks of two zero bits.
        bytes.AddRange(New Byte(14) {})
        bytes.AddRange({&HFF, &HD9})
        Return bytes.ToArray()
    End Function

    Private Shared Function Crc(bytes As IEnumerable(Of Byte)) As UInteger
        Dim value As UInteger = UInteger.MaxValue
        For Each item As Byte In bytes
            value = value Xor item
            For bit As Integer = 1 To 8
                value = If((value And 1UI) <> 0, (value >> 1) Xor &HEDB88320UI, value >> 1)
            Next
        Next
        Return Not value
    End Function

    Private Shared Function BigEndian(value As UInteger) As Byte()
        Return BitConverter.GetBytes(value).Reverse().ToArray()
    End Function

    ' A PNG of 16 x 16 grey pixels: IHDR, one IDAT and IEND, each with its CRC.
    Private Shared Function Png() As Byte()
        Dim pixels As New MemoryStream()
        Using deflate As New DeflateStream(pixels, CompressionMode.Compress, True)
            For row As Integer = 0 To 15
                deflate.WriteByte(0)
                deflate.Write(Enumerable.Range(row * 16, 16).Select(Function(x) CByte(x)).ToArray(), 0, 16)
            Next
        End Using
        Dim chunks As New List(Of Byte)({137, 80, 78, 71, 13, 10, 26, 10})
        For Each chunk In {Tuple.Create("IHDR", New Byte() {0, 0, 0, 16, 0, 0, 0, 16, 8, 0, 0, 0, 0}),
                           Tuple.Create("IDAT", New Byte() {&H78, 1}.Concat(pixels.ToArray()).ToArray()),
                           Tuple.Create("IEND", New Byte() {})}
            Dim typeAndData As Byte() = Encoding.ASCII.GetBytes(chunk.Item1).Concat(chunk.Item2).ToArray()
            chunks.AddRange(BigEndian(CUInt(chunk.Item2.Length)))
            chunks.AddRange(typeAndData)
            chunks.AddRange(BigEndian(Crc(typeAndData)))
        Next
        Return chunks.ToArray()
    End Function

    ' A 1 x 1 GIF: screen descriptor with a two-colour table, a graphic control extension, the
    ' image and the trailer.
    Private Shared Function Gif() As Byte()
        Return New Byte() {71, 73, 70, 56, 57, 97, 1, 0, 1, 0, 128, 0, 0, 255, 255, 255, 0, 0, 0,
                           33, 249, 4, 1, 0, 0, 0, 0, 44, 0, 0, 0, 0, 1, 0, 1, 0, 0, 2, 2, 68, 1, 0, 59}
    End Function

    ' A little-endian TIFF: its directory first, then one strip of 20 x 20 grey pixels.
    Private Shared Function Tiff() As Byte()
        Dim stream As New MemoryStream()
        Dim writer As New BinaryWriter(stream)
        writer.Write(Encoding.ASCII.GetBytes("II")) : writer.Write(42S) : writer.Write(8)
        Dim entries As Integer()() = {({256, 3, 20}), ({257, 3, 20}), ({258, 3, 8}), ({259, 3, 1}), ({262, 3, 1}), ({273, 4, 8 + 2 + 8 * 12 + 4}), ({278, 3, 20}), ({279, 4, 400})}
        writer.Write(CShort(entries.Length))
        For Each entry As Integer() In entries
            writer.Write(CShort(entry(0))) : writer.Write(CShort(entry(1))) : writer.Write(1) : writer.Write(entry(2))
        Next
        writer.Write(0)
        writer.Write(Enumerable.Range(0, 400).Select(Function(x) CByte(x Mod 256)).ToArray())
        Return stream.ToArray()
    End Function

    ' An ID3v2 tag of 20 bytes, then ten MPEG-1 layer III frames at 128 kbit/s and 48 kHz, 384
    ' bytes each.
    Private Shared Function Mp3() As Byte()
        Dim bytes As New List(Of Byte)({73, 68, 51, 3, 0, 0, 0, 0, 0, 10})
        bytes.AddRange(New Byte(9) {})
        For frame As Integer = 1 To 10
            bytes.AddRange({255, 251, 148, 0})
            bytes.AddRange(New Byte(379) {})
        Next
        Return bytes.ToArray()
    End Function

    ' A RIFF WAVE file: a 16-byte "fmt " chunk and a 1000-byte "data" chunk.
    Private Shared Function Wav() As Byte()
        Dim bytes As New List(Of Byte)
        bytes.AddRange(Encoding.ASCII.GetBytes("RIFF"))
        bytes.AddRange(BitConverter.GetBytes(1036))
        bytes.AddRange(Encoding.ASCII.GetBytes("WAVEfmt "))
        bytes.AddRange(BitConverter.GetBytes(16))
        bytes.AddRange({1, 0, 1, 0, 64, 31, 0, 0, 64, 31, 0, 0, 1, 0, 8, 0})
        bytes.AddRange(Encoding.ASCII.GetBytes("data"))
        bytes.AddRange(BitConverter.GetBytes(1000))
        bytes.AddRange(Enumerable.Repeat(CByte(128), 1000))
        Return bytes.ToArray()
    End Function

    Private Shared Function Damage(bytes As Byte(), offset As Integer, value As Byte) As Byte()
        Dim copy As Byte() = CType(bytes.Clone(), Byte())
        copy(offset) = value
        Return copy
    End Function

    ' Each kind whole, and the same file with one segment damaged: the JPEG's quantization table
    ' marker made an unknown one, a byte of the PNG's image data that no longer matches its CRC, the
    ' GIF's trailer lost, the TIFF's directory claiming 65535 entries, the MP3's sixth frame without
    ' its sync byte, and the WAV's data chunk id no chunk id.
    Private Shared Function Kinds() As Dictionary(Of String, Tuple(Of Byte(), Byte()))
        Return New Dictionary(Of String, Tuple(Of Byte(), Byte())) From {
            {"jpg", Tuple.Create(Jpeg(), Damage(Jpeg(), 3, 2))},
            {"png", Tuple.Create(Png(), Damage(Png(), 8 + 25 + 10, 0))},
            {"gif", Tuple.Create(Gif(), Damage(Gif(), 42, 0))},
            {"tif", Tuple.Create(Tiff(), Damage(Damage(Tiff(), 8, 255), 9, 255))},
            {"mp3", Tuple.Create(Mp3(), Damage(Mp3(), 20 + 5 * 384, 0))},
            {"wav", Tuple.Create(Wav(), Damage(Wav(), 37, 64))}}
    End Function

    Private Shared Function ScanKinds() As Dictionary(Of String, ArchiveFolder)
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim image As String = Path.Combine(folder, "fat.img")
        ScanEngineTests.Run("mkfs.vfat", String.Format("-F 16 -C {0} 32768", image))
        For Each kind In Kinds()
            Dim whole As Byte() = kind.Value.Item1
            ScanEngineTests.WriteFile(folder, image, "Whole file." & kind.Key, whole)
            ScanEngineTests.WriteFile(folder, image, "Cut file." & kind.Key, whole.Take(whole.Length * 2 \ 3).ToArray())
            ScanEngineTests.WriteFile(folder, image, "Damaged file." & kind.Key, kind.Value.Item2)
        Next
        ScanEngineTests.WriteFile(folder, image, "Some notes.txt", Wav())
        ' The FAT stage learns the volume's layout from the JPEG starts that the RAW stage finds.
        For i As Integer = 1 To 5
            ScanEngineTests.WriteFile(folder, image, String.Format("Photo number {0}.jpg", i), ScanEngineTests.Jpeg(i, 65536))
        Next
        Return ScanEngineTests.FilesByName(ScanEngineTests.Scan(image).Stages(0)(0).GetRoot())
    End Function

    ' Opened, checked and closed as HostContext.FlushPendingBatches does.
    Private Shared Function Check(name As String) As MediaFileChecker.CheckResult
        Dim file As ArchiveFolder = Found.Value(name)
        file.BeginRead(file.GetTag(), 0)
        file.PrepareRead(file.GetTag(), 0)
        Try
            Return MediaFileChecker.CheckItem(file, CType(file.GetTag(), StorageDevice), 0)
        Finally
            file.EndRead(file.GetTag(), 0)
        End Try
    End Function

    <Theory>
    <InlineData("jpg")>
    <InlineData("png")>
    <InlineData("gif")>
    <InlineData("tif")>
    <InlineData("mp3")>
    <InlineData("wav")>
    Public Sub WholeFilePassesAndCutOrDamagedFileFails(kind As String)
        Assert.Equal(MediaFileChecker.CheckResult.Good, Check("Whole file." & kind))
        Assert.Equal(MediaFileChecker.CheckResult.Bad, Check("Cut file." & kind))
        Assert.Equal(MediaFileChecker.CheckResult.Bad, Check("Damaged file." & kind))
    End Sub

    <Fact>
    Public Sub KindWithoutCheckerIsReportedUnknown()
        Assert.Equal(MediaFileChecker.CheckResult.UnknownExtension, Check("Some notes.txt"))
    End Sub

    <Fact>
    Public Sub JpegDecodesToTheSizeItsHeaderGives()
        Dim data As Byte() = Jpeg()
        Dim decoder As CodecBase = CodecBase.Create(Codecs.CodecKind.Jpeg)
        Dim image As New Frame()
        Assert.True(decoder.Decode(data, 0, image, data.Length, False, CodecBase.DecodeFlags.Full))
        Assert.True(decoder.IsDecodable())
        Assert.Equal(45, image.Pixels.Length)
        Assert.Equal(75, image.Pixels(0).Length)
        ' The last block row and column stand partly outside the image; their inside pixels are drawn.
        Assert.Equal(image.Pixels(0)(0), image.Pixels(44)(74))
        Assert.NotEqual(New Frame.Pixel(), image.Pixels(44)(74))
    End Sub
End Class
