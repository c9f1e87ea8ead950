Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' writes the block map as a bitmap file
''' </summary>
Partial Friend NotInheritable Class BitmapWriter

    ''' <summary>
    ''' Writes a 14-byte file header, a 40-byte info header, then 4 bytes per pixel for every row.
    ''' The pixels come from a snapshot that is released whether or not a write fails.
    ''' </summary>
    Friend Sub WriteBitmap(ByVal output As Stream)
        Dim x As Integer
        Dim rowBytes As Byte()
        Dim y As Integer
        Dim fileHeaderBytes As Byte()
        Dim infoHeaderBytes As Byte()
        Dim snapshot As BitmapWriter
        Dim divisor As Integer
        Dim pixel As PixelColor
        Dim fileHeader As BitmapFileHeader
        ' Adds the pixel bytes to both header sizes; for a 100 by 50 map this is 20000 + 14 + 40 =
        ' 20054.
        Dim fileSize As UInteger = CUInt(GetWidth() * GetHeight() * 4 + Marshal.SizeOf(GetType(BitmapFileHeader)) + Marshal.SizeOf(GetType(BitmapInfoHeader)))
        Dim newHeader As New BitmapFileHeader()
        newHeader.FileSize = fileSize
        fileHeader = newHeader
        Dim infoHeader As New BitmapInfoHeader() With {.Width = GetWidth(), .Height = GetHeight()}
        fileHeaderBytes = New Byte(Marshal.SizeOf(fileHeader) - 1) {}
        infoHeaderBytes = New Byte(Marshal.SizeOf(infoHeader) - 1) {}

        Dim offset As Long = 0L
        Dim boxed As Object = fileHeader
        Trace.Assert(offset + Marshal.SizeOf(boxed) <= fileHeaderBytes.Length)
        ' The array is pinned so its address stays fixed while StructureToPtr copies the
        ' structure's bytes into it; the info header is copied the same way below.
        Dim handle As GCHandle = GCHandle.Alloc(fileHeaderBytes, GCHandleType.Pinned)
        Marshal.StructureToPtr(boxed, New IntPtr(handle.AddrOfPinnedObject().ToInt64() + offset), False)
        handle.Free()

        offset = 0L
        boxed = infoHeader
        Trace.Assert(offset + Marshal.SizeOf(boxed) <= infoHeaderBytes.Length)
        handle = GCHandle.Alloc(infoHeaderBytes, GCHandleType.Pinned)
        Marshal.StructureToPtr(boxed, New IntPtr(handle.AddrOfPinnedObject().ToInt64() + offset), False)
        handle.Free()

        Trace.Assert(fileHeaderBytes.Length = 14)
        Trace.Assert(infoHeaderBytes.Length = 40)
        output.Write(fileHeaderBytes, 0, fileHeaderBytes.Length)
        output.Write(infoHeaderBytes, 0, infoHeaderBytes.Length)

        snapshot = CreateSnapshot()
        Try
        ' Scales each channel down to one byte: with 16 bits per channel the divisor is 2^8 = 256,
        ' so 65535 becomes 255; at 8 bits or fewer it is 1.
        divisor = CInt(Math.Pow(2.0, CDbl(Math.Max(BitsPerChannel - 8, 0))))
        rowBytes = New Byte(GetWidth() * 4 - 1) {}
        ' Rows go out from last to first, the bottom-up order a bitmap with positive height uses.
        For y = GetHeight() - 1 To 0 Step -1
            If snapshot.Rows(y) IsNot Nothing Then
                For x = 0 To GetWidth() - 1
                    pixel = snapshot.Rows(y)(x)
                    ' Bytes are stored blue, green, red; the fourth byte of each pixel is never
                    ' set and so stays zero.
                    rowBytes(x * 4 + 0) = CByte(pixel.Blue \ divisor)
                    rowBytes(x * 4 + 1) = CByte(pixel.Green \ divisor)
                    rowBytes(x * 4 + 2) = CByte(pixel.Red \ divisor)
                Next
            Else
                ' A missing row is written as zero pixels.
                Array.Clear(rowBytes, 0, rowBytes.Length)
            End If
            output.Write(rowBytes, 0, rowBytes.Length)
        Next
        Finally
            snapshot.Release()
        End Try
    End Sub

End Class
