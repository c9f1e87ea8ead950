Imports System.Reflection
Imports Views

''' <summary>
''' The recovery page's extraction job behind its WPF surface, on a FAT image scanned as the page
''' scans it: the licence check that the ribbon's Start makes, the job's steps after it, and a
''' target folder that already holds the names.
''' </summary>
Public Class ExtractTests
    Implements IDisposable

    Private ReadOnly _folder As String = ScanEngineTests.NewFolder()
    Private ReadOnly _savedDirectory As String = Environment.CurrentDirectory
    Private ReadOnly _host As HostContext
    Private ReadOnly _link As String

    Public Sub New()
        Dim image As String = Path.Combine(_folder, "fat.img")
        ScanEngineTests.Run("mkfs.vfat", String.Format("-F 16 -C {0} 32768", image))
        ScanEngineTests.WriteFile(_folder, image, "My documents/Meeting notes.txt", ScanEngineTests.Notes)
        For i As Integer = 1 To 5
            ScanEngineTests.WriteFile(_folder, image, String.Format("Photo number {0}.jpg", i), ScanEngineTests.Jpeg(i, 65536))
        Next
        ScanEngineTests.WriteFile(_folder, image, "Zeros at the end.bin", ZerosAtTheEnd())
        _host = ScanEngineTests.Scan(image)
        ' The output file's path starts with a hidden string (a path prefix) that the stand-in gives
        ' as its id, so from this folder a file of the target folder "out" is opened under that
        ' prefix and the target's whole path; a link there leads back to "out".
        Environment.CurrentDirectory = _folder
        Dim mirror As String = Path.Combine(_folder, StringResolver.Lookup(-2108049143)) & _folder
        Directory.CreateDirectory(mirror)
        _link = Path.Combine(mirror, "out")
        ScanEngineTests.Run("ln", String.Format("-s {0} {1}", Path.Combine(_folder, "out"), _link))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The link goes first, so that removing the folder does not go through it.
        ScanEngineTests.Run("rm", _link)
        Environment.CurrentDirectory = _savedDirectory
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' ExtractJob.run's steps after it has stopped the checker, without its progress on the page.
    ''' </summary>
    Private Shared Sub RunJob(job As ExtractWindow.ExtractJob, root As FolderNode)
        Dim steps As Type = GetType(ExtractWindow.ExtractJob)
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        steps.GetMethod("count_items", flags).Invoke(job, {root})
        job.RootPath = Helpers.ResolveString(job.RootPath)
        ExtractionCache.Directories.Clear()
        ExtractionCache.Files.Clear()
        ExtractionCache.CreateDirectory(job.RootPath)
        steps.GetMethod("extract_folder", flags).Invoke(job, {root, job.RootPath})
        ExtractionCache.Finish()
    End Sub

    ''' <summary>
    ''' One MiB of data, then one MiB of zeros: the job writes the zeros as a sparse run, and the
    ''' file's end is set when it closes.
    ''' </summary>
    Private Shared Function ZerosAtTheEnd() As Byte()
        Dim data As Byte() = New Byte(2097151) {}
        For i As Integer = 0 To 1048575
            data(i) = CByte(i Mod 251 + 1)
        Next
        Return data
    End Function

    Private Function VolumeRoot() As FolderNode
        Return _host.Stages(0)(0).GetRoot()
    End Function

    <Fact>
    Public Sub UnlicensedCopyIsRefusedAndTheJobWritesTheTreeWithTheSameBytes()
        ' At the unlicensed level the FAT stage's files cannot be saved or copied, so the ribbon's
        ' Start refuses the job.
        Dim notes As ArchiveFolder = ScanEngineTests.FilesByName(VolumeRoot())("Meeting notes.txt")
        Assert.True(AccessChecks.GetCurrentLevel() < notes.GetAccessLevel())
        Dim job As New ExtractWindow.ExtractJob(Nothing)
        Assert.False(job.CanSave(VolumeRoot()))

        job.RootPath = Path.Combine(_folder, "out")
        RunJob(job, VolumeRoot())

        Dim written As String() = Directory.GetFiles(job.RootPath, "*", SearchOption.AllDirectories)
        Assert.Equal(7L, job.TotalFiles)
        Assert.Equal(7L, job.DoneFiles)
        Assert.Equal(7, written.Length)
        Dim notesFile As String = written.Single(Function(f) Path.GetFileName(f) = "Meeting notes.txt")
        ' The folder keeps its place in the tree (its name comes from a hidden string here).
        Assert.Equal(Path.GetFullPath(job.RootPath), Path.GetDirectoryName(Path.GetDirectoryName(notesFile)) & Path.DirectorySeparatorChar)
        Assert.Equal(ScanEngineTests.Notes, File.ReadAllBytes(notesFile))
        Dim photo As String = written.Single(Function(f) Path.GetFileName(f) = "Photo number 3.jpg")
        Assert.Equal(ScanEngineTests.Jpeg(3, 65536), File.ReadAllBytes(photo))
        Assert.Equal(ZerosAtTheEnd(), File.ReadAllBytes(Path.Combine(job.RootPath, "Zeros at the end.bin")))
    End Sub

    ''' <summary>
    ''' The job's conflict choice is Rename: a file whose name the target folder already holds (in
    ''' any case) is written as "name [1]", and a folder that exists gets a new one beside it.
    ''' </summary>
    <Fact>
    Public Sub NamesTheTargetAlreadyHoldsAreWrittenUnderTheNextName()
        Dim job As New ExtractWindow.ExtractJob(Nothing)
        Dim target As String = Path.Combine(_folder, "out")
        Directory.CreateDirectory(target)
        File.WriteAllText(Path.Combine(target, "PHOTO NUMBER 1.JPG"), "kept")
        Assert.Equal(ExtractWindow.ExtractJob.ConflictChoice.Rename, job.Conflict)

        job.RootPath = target
        RunJob(job, VolumeRoot())
        job.RootPath = target
        RunJob(job, VolumeRoot())

        Assert.Equal("kept", File.ReadAllText(Path.Combine(target, "PHOTO NUMBER 1.JPG")))
        Assert.Equal(ScanEngineTests.Jpeg(1, 65536), File.ReadAllBytes(Path.Combine(target, "Photo number 1 [1].jpg")))
        Assert.Equal(ScanEngineTests.Jpeg(1, 65536), File.ReadAllBytes(Path.Combine(target, "Photo number 1 [2].jpg")))
        Assert.Equal(ScanEngineTests.Jpeg(2, 65536), File.ReadAllBytes(Path.Combine(target, "Photo number 2 [1].jpg")))
        ' The folder written the first time is kept; the second run writes its copy beside it.
        Dim folders As String() = Directory.GetDirectories(target)
        Assert.Equal(2, folders.Length)
        Assert.Equal(folders(0) & " [1]", folders(1))
        For Each folder As String In folders
            Assert.Equal(ScanEngineTests.Notes, File.ReadAllBytes(Path.Combine(folder, "Meeting notes.txt")))
        Next
    End Sub

    ''' <summary>
    ''' The ribbon's mark and unmark by filter, as its Apply button runs it over the tree: a name
    ''' filter marks, a regular expression unmarks, and a size bound leaves a file as it was.
    ''' </summary>
    <Fact>
    Public Sub FiltersMarkAndUnmarkTheFilesTheyMatch()
        Dim ribbonType As Type = Type.GetType("Views.ExportRibbon, CymeTra", True)
        Dim ribbon As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(ribbonType)
        Dim apply As MethodInfo = ribbonType.GetMethod("ApplyFilter", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(VolumeRoot())
        ' The folders raise their changes to the main window, which the tests lack: the files are
        ' taken out of them, so that a mark stays with its file.
        For Each file As ArchiveFolder In files.Values
            file.SetParent(Nothing)
            file.GetEntry(0).IsChecked = False
        Next

        apply.Invoke(ribbon, {VolumeRoot(), New FileFilter(0, 0, 1, "photo", 0, Long.MaxValue, 0, False)})
        apply.Invoke(ribbon, {VolumeRoot(), New FileFilter(1, 0, 3, "number [12]\.", 0, Long.MaxValue, 0, False)})
        apply.Invoke(ribbon, {VolumeRoot(), New FileFilter(0, 0, 1, "zeros", 0, 1048576, 0, False)})

        Dim marked As String() = files.Where(Function(f) f.Value.GetEntry(0).IsChecked.Value).Select(Function(f) f.Key).OrderBy(Function(n) n).ToArray()
        Assert.Equal({"Photo number 3.jpg", "Photo number 4.jpg", "Photo number 5.jpg"}, marked)
    End Sub

    ''' <summary>
    ''' The ribbon's export of the file list, as SaveTable builds it: the header row, then one row per
    ''' file of the scanned tree, written as CSV and as HTML.
    ''' </summary>
    <Fact>
    Public Sub TheFileListExportsAsCsvAndHtmlWithOneRowPerFile()
        ' The ribbon's WPF base is known to the tests only at run time, so it is reached by name.
        Dim ribbonType As Type = Type.GetType("Views.ExportRibbon, CymeTra", True)
        Dim ribbon As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(ribbonType)
        Dim rows As New List(Of TableWriter.TableRow)
        Dim header As New TableWriter.TableRow From {StringResolver.Lookup(-2108156302), StringResolver.Lookup(-2108156345), StringResolver.Lookup(-2108156331), StringResolver.Lookup(-2108156382), StringResolver.Lookup(-2108156366), StringResolver.Lookup(-2108060077), StringResolver.Lookup(-2108156416), StringResolver.Lookup(-2108156394), StringResolver.Lookup(-2108156187)}
        header.Style = TableWriter.RowStyle.HeaderLine
        rows.Add(header)
        ribbonType.GetMethod("CollectRows", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ribbon, {rows, StringResolver.Lookup(-2108087135), _host.GetHostReference(), True})

        Dim names As String() = ScanEngineTests.FilesByName(VolumeRoot()).Keys.ToArray()
        Assert.Equal(7, names.Length)
        For Each format As TableWriter.TableFormat In {TableWriter.TableFormat.CSV, TableWriter.TableFormat.HTML}
            Dim lines As String() = TableWriter.ToFormattedString(format, Nothing, rows, Nothing).Split({vbCrLf, vbLf}, StringSplitOptions.None)
            ' A line holds cells when it holds the header's first cell or a row's path.
            Dim cellLines As String() = lines.Where(Function(l) l.Contains(StringResolver.Lookup(-2108156302)) OrElse l.Contains(StringResolver.Lookup(-2108087135))).ToArray()
            Assert.Equal(names.Length + 1, cellLines.Length)
            For Each name As String In names
                Assert.Single(cellLines, Function(l) l.Contains(name))
            Next
        Next
    End Sub
End Class
