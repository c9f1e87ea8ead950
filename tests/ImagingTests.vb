' The logic behind the imaging and hex pages that runs without WPF. The copy passes
' (SurfaceScanWindow.RunPass/RunScanLoop) and the hex search (HexViewer.SearchForward/Backward)
' live in the pages' instance code, which needs WPF and so cannot run under Mono; what can run is
' the stream through which the hex viewer reads a device.
Public Class ImagingTests
    Implements IDisposable

    Private ReadOnly _folder As String = ScanEngineTests.NewFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    ' The hex viewer's stream reads the device's bytes from any offset, sector-aligned or not, and
    ' stops at the device's end.
    <Fact>
    Public Sub HexViewerStreamReadsTheDeviceBytesToItsEnd()
        Dim bytes(1048575) As Byte
        For i = 0 To bytes.Length - 1
            bytes(i) = CByte((i * 13 + i \ 512) Mod 251)
        Next
        Dim fileName = Path.Combine(_folder, "disk.img")
        File.WriteAllBytes(fileName, bytes)
        Dim device = FillPattern.OpenImage(fileName)
        Try
            Dim stream As New DocumentCommand(device)
            Assert.Equal(CLng(bytes.Length), stream.Length)
            Dim data(16383) As Byte
            stream.Seek(700048, SeekOrigin.Begin)
            Assert.Equal(data.Length, stream.Read(data, 0, data.Length))
            Assert.Equal(bytes.Skip(700048).Take(data.Length).ToArray(), data)
            stream.Seek(-10, SeekOrigin.End)
            Assert.Equal(10, stream.Read(data, 0, data.Length))
            Assert.Equal(bytes.Skip(bytes.Length - 10).ToArray(), data.Take(10).ToArray())
            Assert.Equal(0, stream.Read(data, 0, data.Length))
        Finally
            device.Initialize()
        End Try
    End Sub

End Class
