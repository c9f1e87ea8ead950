Imports System.Runtime.InteropServices
Imports System.Text

Public Class NativeTests

    Private Shared ReadOnly Abc As Byte() = Encoding.ASCII.GetBytes("abc")

    ' CRC-32C check value of "123456789" (Btrfs sector checksums).
    <Fact>
    Public Sub Crc32cGivesPublishedCheckValue()
        Dim data As Byte() = Encoding.ASCII.GetBytes("x123456789")
        Assert.Equal(&HE3069283UI, NativeCrc.Crc32cAppend(0UI, data, 1, 9))
    End Sub

    ' SHA-256("abc") = ba7816bf 8f01cfea 414140de 5dae2223 ...: as digest words for APFS and ReFS
    ' keys, in 128 equal parts at once, and as the little-endian start of a Btrfs checksum.
    <Fact>
    Public Sub Sha256GivesPublishedDigest()
        Dim low As ULong, high As ULong
        ChecksumSelfTest.NativeHash(Abc, 0L, 3L, low, high)
        Assert.Equal(&H8F01CFEABA7816BFUL, low)
        Assert.Equal(&H5DAE2223414140DEUL, high)

        Dim parts As Byte() = New Byte(3 * 128 - 1) {}
        For index As Integer = 0 To 127
            Array.Copy(Abc, 0, parts, index * 3, 3)
        Next
        Dim keys(127) As CacheKey
        ChecksumSelfTest.NativeHash(parts, 0L, 3L, 128, keys)
        Assert.All(keys, Sub(key) Assert.Equal(New ULong() {low, high}, New ULong() {key.Low, key.High}))

        Assert.Equal(&HEACF018FBF1678BAUL, Sha256Native.SHA256LoLe(Abc, 0UI, 3UI))
    End Sub

    ' XXH64("abc", seed 0) = 44bc2cf5ad770999 (Btrfs xxhash checksums).
    <Fact>
    Public Sub Xxh64GivesPublishedDigest()
        Assert.Equal(&H44BC2CF5AD770999UL, NativeCrypto.Xxh64(Abc, 0, 3, 0UL))
    End Sub

    ' BLAKE2b-256("abc") = bddd813c 6342...: its first four bytes, as Btrfs sector tables keep them.
    <Fact>
    Public Sub Blake2bChecksumGivesPublishedDigest()
        Assert.Equal(&H3C81DDBDUI, Checksum64.Compute(Encoding.ASCII.GetBytes("xabc"), 1, 3))
    End Sub

    ' Adler-32("Wikipedia") = 11e60398 (the pack archive's table checksums).
    <Fact>
    Public Sub Adler32GivesPublishedChecksum()
        Assert.Equal(&H11E60398UL, Adler32Checksum.ComputeAdler32(Encoding.ASCII.GetBytes("-Wikipedia"), 1L, 9L))
    End Sub

    ' MD5("abc") = 900150983cd24fb0 d6963f7d28e17f72, each half read little-endian, whether written
    ' in one piece or in two.
    <Fact>
    Public Sub Md5GivesPublishedDigest()
        Dim md5 As New Md5HashAlgorithm()
        Dim low As ULong, high As ULong
        md5.Begin()
        md5.Write(Abc, 0L, 1L)
        md5.Write(Abc, 1L, 2L)
        md5.Finish()
        md5.GetHashParts(low, high)
        Assert.Equal(&HB04FD23C98500190UL, low)
        Assert.Equal(&H727FE1287D3F96D6UL, high)
    End Sub

    ' A file opened by path reads back at the offsets asked, through an overlapped request as
    ' NativeBuffer3 makes it and sequentially after a seek; the size is the file's.
    <Fact>
    Public Sub FileReadsBackAtOffsetsAsked()
        Dim path As String = IO.Path.GetTempFileName()
        Dim data As Byte() = Enumerable.Range(0, 8192).Select(Function(i) CByte((i * 7) And 255)).ToArray()
        IO.File.WriteAllBytes(path, data)
        Dim handle As IntPtr = NativeMethods3.CreateFile(path, &H80000000UI, 3UI, IntPtr.Zero, 3UI, &H40000000UI, IntPtr.Zero)
        Assert.NotEqual(NativeMethods3.InvalidHandleValue, handle)
        Dim request As NativeMethods3.NativeRequest = Nothing
        request.gzx = NativeMethods3.CreateEvent(IntPtr.Zero, False, False, Nothing)
        Dim requestPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(request))
        Dim buffer As Byte() = New Byte(99) {}
        Dim pin As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
        Try
            Dim size As Long
            Assert.True(NativeMethods3.GetFileSizeEx(handle, size))
            Assert.Equal(8192L, size)

            Dim bytesRead As Integer
            request.gzw = 5000L
            Marshal.StructureToPtr(request, requestPtr, False)
            Assert.True(NativeMethods3.ReadFile(handle, pin.AddrOfPinnedObject(), 100, bytesRead, requestPtr))
            Assert.Equal(100, bytesRead)
            Assert.Equal(data.Skip(5000).Take(100), buffer)

            Dim position As Long
            Assert.True(NativeMethods3.SetFilePointerEx(handle, 8150L, position, 0UI))
            Assert.Equal(8150L, position)
            Assert.True(NativeMethods3.ReadFile(handle, pin.AddrOfPinnedObject(), 100, bytesRead, IntPtr.Zero))
            Assert.Equal(42, bytesRead)
            Assert.Equal(data.Skip(8150), buffer.Take(42))
        Finally
            pin.Free()
            Marshal.FreeHGlobal(requestPtr)
            request.Dispose()
            NativeMethods3.CloseHandle(handle)
            IO.File.Delete(path)
        End Try
    End Sub

    ' A missing file, and a physical drive this machine does not have, give the invalid handle
    ' with ERROR_FILE_NOT_FOUND.
    <Fact>
    Public Sub MissingPathGivesInvalidHandle()
        Dim missing As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        For Each path As String In {missing, "\\.\PhysicalDrive0"}
            Dim handle As IntPtr = NativeMethods3.CreateFile(path, &H80000000UI, 3UI, IntPtr.Zero, 3UI, 0UI, IntPtr.Zero)
            Assert.Equal(NativeMethods3.InvalidHandleValue, handle)
            Assert.Equal(2, Marshal.GetLastWin32Error())
        Next
    End Sub
End Class
