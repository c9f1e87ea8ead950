Imports System.Reflection
Imports System.Runtime.Serialization

' The logic behind the main window's pages, without WPF: the hub's open-files path, the saved
' device lists, and a drive slot that cannot be opened.
Public Class PagesTests
    Implements IDisposable

    Private ReadOnly _folder As String = ScanEngineTests.NewFolder()
    ' The pages' WPF bases are known to the tests only at run time, so they are reached by name; the
    ' disk list and the opened devices stand as the main window holds them, without their WPF
    ' constructors.
    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
    Private ReadOnly _diskPageType As Type = Type.GetType("Views.DiskScanWindow, CymeTra", True)
    Private ReadOnly _openedPageType As Type = Type.GetType("Views.OpenedDevicesPage, CymeTra", True)
    Private ReadOnly _diskPage As Object = FormatterServices.GetUninitializedObject(_diskPageType)

    Public Sub Dispose() Implements IDisposable.Dispose
        PageGroups.OpenedPages.Clear()
        PageGroups.PendingPages.Clear()
        BinaryIo.DeviceMap.Clear()
        BinaryIo.Output = Nothing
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

    ''' <summary>
    ''' The hub's open-files button, whose handler names a WPF dialog and message box that Mono
    ''' lacks: it opens each file with FillPattern.OpenImage, refuses those CanAddFile picks, and
    ''' lists the rest in the disk list.
    ''' </summary>
    Private Shared Function CanAddFile(fileName As String) As Boolean
        Dim hubType As Type = Type.GetType("Views.PartitionManagerView, CymeTra", True)
        Return CBool(hubType.GetMethod("CanAddFile", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {FillPattern.OpenImage(fileName)}))
    End Function

    ''' <summary>
    ''' The hub's export saves the disk list and the opened devices; its import reads them back,
    ''' leaving unmapped an image that has moved, and gives each restored drive its boot sector and
    ''' partition view, and each restored opened device its view before the page's reload reads it.
    ''' </summary>
    <Fact>
    Public Sub OpenedImagesAreSavedAndImportedWithoutTheOneThatMoved()
        Dim kept = Path.Combine(_folder, "a.img")
        ScanEngineTests.Run("mkfs.vfat", String.Format("-F 16 -C {0} 32768", kept))
        Dim moved = MakeImage("b.img", 13)
        Dim listed As New List(Of StorageDevice2)
        For Each fileName In {kept, moved}
            Assert.False(CanAddFile(fileName))
            listed.Add(FillPattern.OpenImage(fileName))
            PageGroups.PendingPages.Add(listed.Last())
        Next
        Assert.True(PageGroups.TryAddPage(listed(0), "Images"))
        Assert.True(PageGroups.TryAddPage(listed(0).Partitions(0), "Images"))

        BinaryIo.Output = New MemoryStream()
        BinaryIo.Sequence = 0
        _diskPageType.GetMethod("FlushState", Members).Invoke(_diskPage, Nothing)
        _openedPageType.GetMethod("FlushState", Members).Invoke(FormatterServices.GetUninitializedObject(_openedPageType), Nothing)
        PageGroups.OpenedPages.Clear()
        PageGroups.PendingPages.Clear()
        File.Move(moved, moved & ".old")

        BinaryIo.Output.Position = 0
        BinaryIo.Sequence = 0
        _diskPageType.GetMethod("LoadDiskList", Members).Invoke(_diskPage, Nothing)
        _openedPageType.GetMethod("RestoreItems", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, Nothing)
        Assert.Equal({kept}, PageGroups.PendingPages.Select(Function(d) d._deviceId))
        Assert.Equal({0}, BinaryIo.DeviceMap.Keys)
        Assert.NotNull(CObj(PageGroups.PendingPages(0)).PartitionsView)
        Assert.NotNull(PageGroups.PendingPages(0).Partitions(0)._detectedBootSector)
        Assert.Equal(2, PageGroups.OpenedPages.Count)
        Assert.Same(PageGroups.PendingPages(0), PageGroups.OpenedPages(0))

        ' The restore posted the page's update once per device; the first to run gives every opened
        ' device its view; its reload then stops at the lists that the page's WPF constructor makes.
        Dim openedPage As Object = FormatterServices.GetUninitializedObject(_openedPageType)
        Assert.Throws(Of TargetInvocationException)(Sub() _openedPageType.GetMethod("ShowOpenedDevices", Members).Invoke(openedPage, Nothing))
        Assert.All(PageGroups.OpenedPages, Sub(device) Assert.NotNull(CObj(device).PartitionsView))
    End Sub

    ' A file that cannot be opened is skipped; a photo that opens as a raw image is refused.
    <Fact>
    Public Sub UnreadableFilesAndPhotosAreNotListed()
        Assert.Null(FillPattern.OpenImage(Path.Combine(_folder, "missing.img")))
        Assert.True(CanAddFile(MakeImage("photo.img", 3, New Byte() {255, 216, 255, 224})))
    End Sub

    <Fact>
    Public Sub DriveSlotThatCannotBeOpenedThrows()
        Dim drive As New RemovableVolume()
        Assert.Throws(Of Helpers.DataException)(Sub() drive.AttachChild("\\.\PhysicalDrive0", StorageDevice2.AccessMode.None, StorageDevice2.AccessMode2.None, 0L, Nothing))
        ' A path that opens but does not answer as the stored drive (a file gives no drive length)
        ' is refused, and the handle it opened is closed again.
        drive._deviceId = MakeImage("slot.img", 3)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim openHandles = Directory.GetFileSystemEntries("/proc/self/fd").Length
        For i = 1 To 20
            Assert.False(drive.ReadRawUnreadableCheckEveryLevel())
        Next
        Assert.Equal(openHandles, Directory.GetFileSystemEntries("/proc/self/fd").Length)
    End Sub
End Class
