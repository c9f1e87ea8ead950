''' <summary>
''' The TIFF-based kinds, TIFF and the camera raw files built on it, which MediaFileChecker checks
''' through their directories: a file is Good when its directories read and, when the whole file is
''' asked for, every strip, tile and tag value they point at lies inside it.
''' </summary>
Friend NotInheritable Class ExtensionRegistry
    Friend Shared Extensions As String() = {"TIF", "TIFF", "CR2", "NEF", "DNG", "ARW"}

    ''' <summary>Reads the file itself when data is Nothing, at most its first 128 MiB.</summary>
    Friend Shared Function CheckFile(folder As Views.ArchiveFolder, device As StorageDevice, index As Integer, data As Byte(), wholeFile As Boolean) As MediaFileChecker.CheckResult
        Dim size As Long = folder.GetEntry(index).GetSize()
        If data Is Nothing Then
            If size < 32 Then Return MediaFileChecker.CheckResult.Bad
            data = New Byte(CInt(Math.Min(size, 134217728L)) - 1) {}
            folder.ReadData(device, 0, data.Length, data, 0, index)
        End If

        Dim maxOffset As Long = TiffDirectoryReader.GetMaxOffset(data)
        If maxOffset = 0 OrElse (wholeFile AndAlso maxOffset > size) Then Return MediaFileChecker.CheckResult.Bad
        Return MediaFileChecker.CheckResult.Good
    End Function
End Class
