' The logic behind the main window's pages, without WPF: the hub's open-files path, the saved
' device lists, a drive slot that cannot be opened, and the licence level.
Public Class PagesTests
    Implements IDisposable

    Private ReadOnly _folder As String = ScanEngineTests.NewFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        PageGroups.OpenedPages.Clear()
        PageGroups.PendingPages.Clear()
        BinaryIo.DeviceMap.Clear()
        Directory.Delete(_folder, True)
    End Sub

    Private Function MakeImage(name As String, seed As Integer, Optional head As Byte() = Nothing) As String
        Dim bytes(1048575) As Byte
        For i = 0 To bytes.Length - 1
            bytes(i) = CByte((i * seed + i \ 512) Mod 251)
        Next
        If head IsNot Nothing Then head.CopyTo(bytes, 0)
        Dim fileName = Path.Combine(_folder, name)
        File.WriteAllBytes(fileName, bytes)
        Return fileName
    End Function

    <Fact>
    Public Sub AddedImageFilesAreListedAndTheSavedListsGiveThemBack()
        Dim refused As New List(Of String)
        Dim added = PageGroups.AddImageFiles({MakeImage("a.img", 7), MakeImage("b.img", 13)}, refused)
        Assert.Equal(2, added.Count)
        Assert.Empty(refused)
        Assert.Equal(added, PageGroups.PendingPages.ToList())
        For Each device In added
            Assert.True(PageGroups.TryAddPage(device, "Images"))
        Next

        BinaryIo.Output = New MemoryStream()
        BinaryIo.Sequence = 0
        PageGroups.SaveDiskList()
        PageGroups.SaveItems()
        PageGroups.OpenedPages.Clear()
        PageGroups.PendingPages.Clear()

        BinaryIo.Output.Position = 0
        BinaryIo.Sequence = 0
        PageGroups.LoadDiskList()
        PageGroups.RestoreItems()
        Assert.Equal(added.Select(Function(d) d._deviceId), PageGroups.OpenedPages.Select(Function(d) d._deviceId))
        Assert.Equal(added.Select(Function(d) d.Signature), PageGroups.OpenedPages.Select(Function(d) d.Signature))
    End Sub

    ' A file that cannot be opened is skipped; a photo that opens as a raw image is refused.
    <Fact>
    Public Sub UnreadableFilesAndPhotosAreNotListed()
        Dim photo = MakeImage("photo.img", 3, New Byte() {255, 216, 255, 224})
        Dim refused As New List(Of String)
        Dim added = PageGroups.AddImageFiles({Path.Combine(_folder, "missing.img"), photo}, refused)
        Assert.Empty(added)
        Assert.Empty(PageGroups.PendingPages)
        Assert.Equal({photo}, refused)
    End Sub

    <Fact>
    Public Sub DriveSlotThatCannotBeOpenedThrows()
        Dim drive As New RemovableVolume()
        Assert.Throws(Of Helpers.DataException)(Sub() drive.AttachChild("\\.\PhysicalDrive0", StorageDevice2.AccessMode.None, StorageDevice2.AccessMode2.None, 0L, Nothing))
    End Sub

    <Fact>
    Public Sub UnlicensedCopyCannotSave()
        Assert.Equal(AccessChecks.AccessLevel.Unlicensed, AccessChecks.GetCurrentLevel())
        Assert.True(AccessChecks.GetCurrentLevel() < AccessChecks.AccessLevel.Licensed)
    End Sub
End Class
