' Code-behind for a ribbon tab whose buttons act on the disks and partitions checked in Ribbon and
' open the result as a new tab of the main window. Most handlers follow one path: read the
' selection through Ribbon.ResolveSelection, run checks such as CheckPartitionCount,
' CheckCanDeleteMode or CheckAvailableDiskSpace (which may ask the user), then hand a new page to
' AddPage, which registers it with the ribbon, inserts the tab and raises a refresh. State shared
' with the rest of the program lives outside the class: the main window in
' DisplayHelpers._currentDevice, images in PageGroups, settings in SettingsCache under its
' SyncRoot, and the session stream in BinaryIo. Export and import read and write that stream in
' one fixed order, so the two must change together.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data

Namespace Views
Partial Public NotInheritable Class PartitionManagerView
    Inherits RibbonPartitionTab

    ''' <summary>
    ''' Set once in the constructor. The handlers below treat it as a DiskSelectionViewModel, an
    ''' OpenedDevicesPage or a DiskScanWindow, depending on which runtime type it has.
    ''' </summary>
    Private Ribbon As DiskSelectionViewModel

    ''' <summary>
    ''' With showStatus False no handler is attached, and the six status elements keep whatever the
    ''' XAML gives them.
    ''' </summary>
    Public Sub New(ByVal viewModel As DiskSelectionViewModel, ByVal showStatus As Boolean)
        InitializeComponent()

        Ribbon = viewModel

        ' The lambda captures this instance and refreshes all six elements from AccessChecks each
        ' time AccessChecks raises its change event. No element is set here until that event
        ' fires.
        If showStatus Then
            AccessChecks.AddChangedHandler(New EventHandler(
                Sub(s, args)
                    PartitionCountLabel.Content = AccessChecks.StateCaption
                    SizeLabel.Content = AccessChecks.GetRemainingText()
                    SizeLabel.Visibility = AccessChecks.GetRemainingVisibility()
                    StatusTextBlock.Visibility = AccessChecks.GetStatusVisibility()
                    InfoTextBlock.Visibility = AccessChecks.GetInfoVisibility()
                    LinkTextBlock.Visibility = AccessChecks.LinkVisibility
                End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Returns the position of the tab whose page Equals the given page, or -1 if there is none.
    ''' Every tab item must be a TabEntry whose Content is a RemoteControlBase, or the casts throw
    ''' InvalidCastException.
    ''' </summary>
    Private Shared Function FindPageIndex(ByVal owner As MainWindow2, ByVal page As RemoteControlBase) As Integer
        ' A linear scan that compares pages with Equals. The first match wins, so if one page
        ' object sits in two tabs, the lower index is returned.
        For i As Integer = 0 To owner.PageTabs.Items.Count - 1
            If CType(CType(owner.PageTabs.Items(i), TabEntry).Content, RemoteControlBase).Equals(page) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Shared Sub SelectPage(ByVal owner As MainWindow2, ByVal page As RemoteControlBase)
        ' If the page has no tab, the current selection is left as it is.
        Dim index As Integer = FindPageIndex(owner, page)
        If index >= 0 Then
            owner.PageTabs.SelectedIndex = index
        End If
    End Sub

    ''' <summary>
    ''' Inserts a new tab and registers the page with the ribbon first. "after" may be Nothing, a
    ''' RemoteControlBase or a TabEntry; any other type throws InvalidOperationException. RaiseRefresh
    ''' runs only on the paths that do not throw.
    ''' </summary>
    Private Shared Sub AddPage(ByVal owner As MainWindow2, ByVal title As String, ByVal page As RemoteControlBase, ByVal closable As Boolean, ByVal selectIt As Boolean, Optional ByVal after As Object = Nothing)
        ' The busy state is set only when at least three tabs already exist, before the insert.
        ' Nothing in this method clears it.
        If owner.PageTabs.Items.Count >= 3 Then
            owner.SetBusy(True)
        End If

        Dim index As Integer
        ' SelectedItem, passed by btnRestoreImage_Click, is Nothing when no tab is selected. In
        ' that case this branch runs and places the tab as if no anchor were given.
        If after Is Nothing OrElse TypeOf after Is RemoteControlBase Then
            ' CType of Nothing yields Nothing here, so the anchor test below also covers the case
            ' where after is Nothing.
            Dim afterPage As RemoteControlBase = CType(after, RemoteControlBase)
            owner.AddPageToRibbon(page)
            Dim item As New TabEntry(title, page, closable)
            ' Without an anchor the new tab goes before the last two tabs once more than two
            ' exist. For example, with 5 tabs the index is 5 − 2 = 3, so the new tab becomes
            ' fourth. With 2 or fewer tabs it is appended: 2 tabs give index 2.
            index = owner.PageTabs.Items.Count
            If index > 2 Then
                index -= 2
            End If
            ' A page anchor overrides that default. A found anchor at index i puts the new tab at
            ' i + 1. A missing anchor falls back to Count − 2, which for 5 tabs is 3 again.
            If afterPage IsNot Nothing Then
                index = FindPageIndex(owner, afterPage)
                If index < 0 Then
                    index = owner.PageTabs.Items.Count - 2
                Else
                    index += 1
                End If
            End If
            owner.PageTabs.Items.Insert(index, item)
            If selectIt Then
                owner.PageTabs.SelectedIndex = index
            End If
        ElseIf TypeOf after Is TabEntry Then
            Dim afterItem As TabEntry = CType(after, TabEntry)
            owner.AddPageToRibbon(page)
            Dim item As New TabEntry(title, page, closable)
            ' Unlike the page branch, there is no Count − 2 default here, because a TabEntry
            ' anchor always sets the index below.
            index = owner.PageTabs.Items.Count
            ' A TabEntry anchor puts the new tab right after that item. If the item is not in
            ' the list, the tab goes before the last two.
            If afterItem IsNot Nothing Then
                index = owner.PageTabs.Items.IndexOf(afterItem)
                If index < 0 Then
                    index = owner.PageTabs.Items.Count - 2
                Else
                    index += 1
                End If
            End If
            owner.PageTabs.Items.Insert(index, item)
            If selectIt Then
                owner.PageTabs.SelectedIndex = index
            End If
        Else
            Throw New InvalidOperationException()
        End If

        ' This is reached only after a tab was inserted, since the one remaining branch throws
        ' first.
        owner.RaiseRefresh()
    End Sub

    ''' <summary>
    ''' Reads one value under SettingsCache.SyncRoot. A missing section or key returns defaultValue
    ''' and adds nothing to the store.
    ''' </summary>
    Private Shared Function ReadSetting(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
        Dim result As String
        ' The lock covers both lookups, so a concurrent WriteSetting cannot add a section between
        ' the section read and the key read.
        SyncLock SettingsCache.SyncRoot
            Dim values As Dictionary(Of String, String) = Nothing
            If Not SettingsCache.Sections.TryGetValue(section, values) Then
                result = defaultValue
            Else
                Dim value As String = Nothing
                If Not values.TryGetValue(key, value) Then
                    result = defaultValue
                Else
                    result = value
                End If
            End If
        End SyncLock
        Return result
    End Function

    Private Shared Function ReadFlag(ByVal section As String, ByVal key As String, ByVal defaultValue As Boolean) As Boolean
        ' The Boolean default is first turned into the same stored text form that the comparison
        ' below uses. A missing key therefore returns defaultValue, and any stored text other than
        ' the string used for True reads as False.
        Dim text As String = ReadSetting(section, key, If(defaultValue, StringResolver.Lookup(-2108067366), StringResolver.Lookup(-2108067374)))
        Return text = StringResolver.Lookup(-2108067366)
    End Function

    Private Shared Sub WriteSetting(ByVal section As String, ByVal key As String, ByVal value As String)
        ' A missing section is created on demand. An existing key is overwritten, so the last
        ' write for a section and key wins.
        SyncLock SettingsCache.SyncRoot
            Dim values As Dictionary(Of String, String) = Nothing
            If Not SettingsCache.Sections.TryGetValue(section, values) Then
                values = New Dictionary(Of String, String)()
                SettingsCache.Sections.Add(section, values)
            End If
            values(key) = value
        End SyncLock
    End Sub

    Private Sub btnRestoreFile_Click(sender As Object, e As RoutedEventArgs)
        ' The handler name does not describe it: it takes the single checked source, asks for a
        ' target file, and creates a Raw image of that source.
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108155646), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        DiskScanWindow.LogDiskTree(TypeOf Ribbon Is OpenedDevicesPage)
        Dim source As StorageDevice2 = Nothing
        Dim fileName As String = String.Empty
        If ShowFileSaver(StringResolver.Lookup(-2108155417), StringResolver.Lookup(-2108155456), StringResolver.Lookup(-2108155464), source, fileName) Then
            ' A Nothing result from CreateImage ends the handler without opening any tab.
            Dim image As StorageDevice2 = FillPattern.CreateImage(fileName, FillPattern.ImageLoadMode.Raw, source)
            If image IsNot Nothing Then
                ' The new tab goes through AddPage without an anchor, so it lands before the last
                ' two tabs.
                AddPage(DisplayHelpers._currentDevice, String.Format(StringResolver.Lookup(-2108155517), source.DisplayName), New SurfaceScanWindow(source, image), True, True)
            End If
        End If
    End Sub

    Private Sub btnRestoreDirectory_Click(sender As Object, e As RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108155491), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        DiskScanWindow.LogDiskTree(TypeOf Ribbon Is OpenedDevicesPage)
        Dim source As StorageDevice2 = Nothing
        Dim fileName As String = String.Empty
        ' This is the same flow as btnRestoreFile_Click, but it creates an image in Vhd mode.
        If ShowFileSaver(StringResolver.Lookup(-2108155790), StringResolver.Lookup(-2108155821), StringResolver.Lookup(-2108155893), source, fileName) Then
            ' Sources above 2,199,023,255,552 bytes (2 TiB, 2^41) are refused with a message
            ' before any file is created. A source of exactly 2 TiB passes.
            If source.GetSize() > 2199023255552L Then
                Dialogs.CreateMessage(StringResolver.Lookup(-2108155874), StringResolver.Lookup(-2108086407), MessageBoxImage.Hand)
                Return
            End If
            Dim image As StorageDevice2 = FillPattern.CreateImage(fileName, FillPattern.ImageLoadMode.Vhd, source)
            If image IsNot Nothing Then
                AddPage(DisplayHelpers._currentDevice, String.Format(StringResolver.Lookup(-2108155517), source.DisplayName), New SurfaceScanWindow(source, image), True, True)
            End If
        End If
    End Sub

    Private Sub btnRestoreImage_Click(sender As Object, e As RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108155705), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim source As StorageDevice2 = Nothing
        Dim fileName As String = String.Empty
        ' Vhdx mode has no size limit here, and the new tab is anchored after the currently
        ' selected tab rather than placed by the default rule.
        If ShowFileSaver(StringResolver.Lookup(-2108155739), StringResolver.Lookup(-2108155769), StringResolver.Lookup(-2108155014), source, fileName) Then
            Dim image As StorageDevice2 = FillPattern.CreateImage(fileName, FillPattern.ImageLoadMode.Vhdx, source)
            If image IsNot Nothing Then
                ' SelectedItem must be Nothing, a RemoteControlBase or a TabEntry, or AddPage
                ' throws InvalidOperationException.
                AddPage(DisplayHelpers._currentDevice, String.Format(StringResolver.Lookup(-2108155517), source.DisplayName), New SurfaceScanWindow(source, image), True, True, DisplayHelpers._currentDevice.PageTabs.SelectedItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for a ByteMaskFilter of at most 536,870,912 bytes (512 MiB) whose first
    ''' three bytes are 255, 216 and 255. btnAddFiles_Click rejects a file when this returns True.
    ''' </summary>
    Private Shared Function CanAddFile(ByVal source As StorageDevice2) As Boolean
        Dim result As Boolean
        If Not TypeOf source Is ByteMaskFilter Then
            result = False
        ElseIf source.GetSize() > 536870912L Then
            result = False
        Else
            ' New Byte(10) declares an upper bound, so the buffer holds 11 bytes; only the first
            ' three are tested.
            Dim header As Byte() = New Byte(10) {}
            source.TryReadCached(0L, header, header.Length, 0, 0)
            If header(0) <> 255 Then
                result = False
            ElseIf header(1) <> 216 Then
                result = False
            ElseIf header(2) <> 255 Then
                result = False
            Else
                result = True
            End If
        End If
        Return result
    End Function

    Private Sub btnAddFiles_Click(sender As Object, e As RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108155058), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim source As StorageDevice2
        Dim dialog As Microsoft.Win32.OpenFileDialog
        Dim fileNames As String()
        Dim filter As String = String.Empty
        ' The dialog filter text depends only on whether a debugger is attached.
        If Debugger.IsAttached Then
            filter += StringResolver.Lookup(-2108155045)
        Else
            filter += StringResolver.Lookup(-2108155008)
        End If

        ' File names come from one of three places. With no configured path, the user picks files
        ' in a dialog. If the configured path contains either of the two looked-up strings, it is
        ' treated as a folder plus a file-name pattern for Directory.GetFiles. Otherwise it is a
        ' single file.
        If ActionFileLoader._configPath Is Nothing Then
            dialog = New Microsoft.Win32.OpenFileDialog()
            dialog.Filter = filter
            dialog.Title = StringResolver.Lookup(-2108155391)
            dialog.Multiselect = True
            ' The dialog opens in the folder remembered from the previous pick; an empty string is
            ' the default when no setting exists.
            dialog.InitialDirectory = ReadSetting(StringResolver.Lookup(-2108030998), StringResolver.Lookup(-2108155361), String.Empty)
            If Not FileDialogHelper.ShowDialogSafely(dialog) Then
                TraceLog.LogMessage(StringResolver.Lookup(-2108155153), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            fileNames = dialog.FileNames
            ' Only the folder of the first chosen file is remembered for the next dialog.
            WriteSetting(StringResolver.Lookup(-2108030998), StringResolver.Lookup(-2108155361), Path.GetDirectoryName(fileNames(0)))
        ElseIf ActionFileLoader._configPath.Contains(StringResolver.Lookup(-2108084139)) Or ActionFileLoader._configPath.Contains(StringResolver.Lookup(-2108089227)) Then
            fileNames = Directory.GetFiles(Path.GetDirectoryName(ActionFileLoader._configPath), Path.GetFileName(ActionFileLoader._configPath))
        Else
            fileNames = New String() {ActionFileLoader._configPath}
        End If

        For i As Integer = 0 To fileNames.Length - 1
            ' A Nothing result from OpenImage skips the file silently. Only images that fail
            ' CanAddFile are added.
            source = FillPattern.OpenImage(fileNames(i))
            If source IsNot Nothing Then
                If CanAddFile(source) Then
                    Dialogs.CreateMessage(StringResolver.Lookup(-2108155198) & Environment.NewLine & Environment.NewLine & String.Format(StringResolver.Lookup(-2108154580), fileNames(i)), StringResolver.Lookup(-2108086407), MessageBoxImage.Exclamation)
                Else
                    Tracer.WriteEvent(source)
                    ' Each accepted image gets its own filtered view over its partitions. The
                    ' filter handler is bound to the Ribbon instance this tab holds.
                    source.PartitionsView = New CollectionViewSource() With {.Source = source.Partitions}
                    ' Images join PageGroups.PendingPages, which CheckPartitionCount and
                    ' btnResetSelection_Click walk later.
                    PageGroups.PendingPages.Add(source)
                    TraceLog.LogMessage(StringResolver.Lookup(-2108154613), source.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    For j As Integer = 0 To source.Partitions.Count - 1
                        TraceLog.LogMessage(StringResolver.Lookup(-2108154389), source.Partitions(j).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Next
                    AddHandler source.PartitionsView.Filter, AddressOf Ribbon.OnFilter
                End If
            End If
        Next

        ' The disk list is reloaded once after all files, even when none was accepted. The disk
        ' page is then brought to the front.
        Ribbon.ReloadDisks()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108090343), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        SelectPage(DisplayHelpers._currentDevice, DisplayHelpers._currentDevice._diskPage)
    End Sub

    ''' <summary>
    ''' Every item must be a StorageDevice2, or the cast throws InvalidCastException. Sizes are
    ''' summed in bytes.
    ''' </summary>
    Private Function CheckAvailableDiskSpace(ByVal items As List(Of Object)) As Boolean
        Dim totalSize As Long = 0L
        For i As Integer = 0 To items.Count - 1
            totalSize += CType(items(i), StorageDevice2).GetSize()
        Next

        Dim required As Long = 0L
        Dim requiredText As String = String.Empty
        ' A free-space requirement exists only when both flags are set; the first defaults to True
        ' and the second to False. Otherwise required stays 0 and the check passes without
        ' touching any drive.
        If ReadFlag(StringResolver.Lookup(-2108154418), StringResolver.Lookup(-2108090962), True) Then
            If ReadFlag(StringResolver.Lookup(-2108090962), StringResolver.Lookup(-2108091223), False) Then
                ' The requirement is 2% of the total, using integer division. For example,
                ' 500,000,000,000 bytes × 2 \ 100 = 10,000,000,000 bytes.
                Dim needed As Long = totalSize * 2L \ 100L
                If needed > required Then
                    required = needed
                    requiredText = String.Format(StringResolver.Lookup(-2108154402), SizeFormatter.FormatSize(needed))
                End If
            End If
        End If

        Dim result As Boolean
        If required = 0L Then
            result = True
        Else
            ' Free space is measured on the drive of the configured temporary folder, with the
            ' system temp path as the default.
            Dim tempFolder As String = ReadSetting(StringResolver.Lookup(-2108064611), StringResolver.Lookup(-2108067929), Path.GetTempPath())
            Dim drive As New DriveInfo(tempFolder)
            Dim freeSpace As Long = drive.AvailableFreeSpace
            ' The comparison is strict, so free space exactly equal to the requirement still leads
            ' to the prompt.
            If freeSpace > required Then
                result = True
            Else
                ' The prompt defaults to No, and only a Yes answer lets the operation go ahead.
                result = Dialogs.CreateMessage(StringResolver.Lookup(-2108154440) & Environment.NewLine & String.Format(StringResolver.Lookup(-2108154775), requiredText, SizeFormatter.FormatSize(freeSpace)) & Environment.NewLine & Environment.NewLine & StringResolver.Lookup(-2108154794), StringResolver.Lookup(-2108083458), MessageBoxImage.Exclamation, MessageBoxButton.YesNo, MessageBoxResult.No) = MessageBoxResult.Yes
            End If
        End If
        Return result
    End Function

    Private Function CheckPartitionCount() As Boolean
        Dim selection As List(Of Object) = Ribbon.ResolveSelection()
        ' An empty selection is refused with an error message. AddImageButton_Click relies on this
        ' because its space check passes for an empty list.
        If selection.Count = 0 Then
            Dialogs.CreateMessage(StringResolver.Lookup(-2108154820), StringResolver.Lookup(-2108086407), MessageBoxImage.Hand)
            Return False
        End If

        ' Each selected item is cast to StorageDevice2. The selection is refused when it holds
        ' both a device and one of that device's own partitions.
        For Each item As StorageDevice2 In selection
            If selection.Contains(item) Then
                For Each partition As StorageDevice2 In item.Partitions
                    If selection.Contains(partition) Then
                        Dialogs.CreateMessage(StringResolver.Lookup(-2108154854) & Environment.NewLine & StringResolver.Lookup(-2108154712), StringResolver.Lookup(-2108086407), MessageBoxImage.Hand)
                        Return False
                    End If
                Next
            End If
        Next

        ' For every pending image, the selected partitions that belong to it are counted. Two or
        ' more trigger a Yes/No prompt that defaults to No, and No refuses the selection. A count
        ' of 0 or 1 passes silently.
        For Each image As StorageDevice2 In PageGroups.PendingPages
            Dim count As Integer = 0
            For Each partition As StorageDevice2 In image.Partitions
                If selection.Contains(partition) Then
                    count += 1
                End If
            Next
            If count > 1 AndAlso Dialogs.CreateMessage(StringResolver.Lookup(-2108154732) & Environment.NewLine & StringResolver.Lookup(-2108154030) & Environment.NewLine & StringResolver.Lookup(-2108154064) & Environment.NewLine & StringResolver.Lookup(-2108154082) & Environment.NewLine & Environment.NewLine & StringResolver.Lookup(-2108154794), StringResolver.Lookup(-2108083458), MessageBoxImage.Exclamation, MessageBoxButton.YesNo, MessageBoxResult.No) = MessageBoxResult.No Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Function CanRemoveFile() As Boolean
        Dim selection As List(Of Object) = Ribbon.ResolveSelection()
        ' A Nothing selection means no warning is needed.
        If selection Is Nothing Then
            Return False
        End If
        For i As Integer = 0 To selection.Count - 1
            ' A single selected item with an unreadable partition is enough to return True.
            If CType(selection(i), StorageDevice2).HasUnreadablePartition() Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function CheckCanDeleteMode(ByVal mode As ActionKind) As Boolean
        ' All three kinds first pass CheckPartitionCount, which may already show an error or a
        ' prompt.
        If Not CheckPartitionCount() Then
            Return False
        End If

        Select Case mode
            Case ActionKind.Image
                ' Image mode asks the user only when CanRemoveFile is True. It returns False only
                ' when that prompt is answered No.
                If CanRemoveFile() AndAlso Dialogs.CreateMessage(StringResolver.Lookup(-2108153904) & Environment.NewLine & StringResolver.Lookup(-2108153963) & Environment.NewLine & StringResolver.Lookup(-2108154248) & Environment.NewLine & Environment.NewLine & StringResolver.Lookup(-2108154794), StringResolver.Lookup(-2108083458), MessageBoxImage.Exclamation, MessageBoxButton.YesNo, MessageBoxResult.No) = MessageBoxResult.No Then
                    Return False
                Else
                    Return True
                End If
            Case ActionKind.Extract
                Return True
            Case ActionKind.Analyze
                Return True
            ' All three ActionKind members are handled above, so this throws only for a value cast
            ' from outside the enum.
            Case Else
                Throw New Helpers.EngineException()
        End Select
    End Function

    Private Sub btnRemoveFiles_Click(sender As Object, e As RoutedEventArgs)
        ' The log records how many disks and partitions are checked when the button is pressed.
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108154172), Ribbon._checkedDisks.Count, Ribbon._checkedPartitions.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        DiskScanWindow.LogDiskTree(TypeOf Ribbon Is OpenedDevicesPage)
        If CheckCanDeleteMode(ActionKind.Analyze) Then
            ' Analyze mode never prompts beyond CheckPartitionCount. The resulting page receives a
            ' freshly resolved selection.
            AddPage(DisplayHelpers._currentDevice, StringResolver.Lookup(-2108154203), New MainWindow3(Ribbon.ResolveSelection()), True, True)
        End If
    End Sub

    Private Sub btnResetSelection_Click(sender As Object, e As RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108154191), Ribbon._checkedDisks.Count, Ribbon._checkedPartitions.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        DiskScanWindow.LogDiskTree(TypeOf Ribbon Is OpenedDevicesPage)
        Dim openedAfter As Integer
        If CheckCanDeleteMode(ActionKind.Analyze) Then
            ' OpenedPages is counted before and right after RunAnalysis, so only pages added by
            ' the time it returns count as results.
            Dim openedBefore As Integer = PageGroups.OpenedPages.Count
            RunAnalysis()
            openedAfter = PageGroups.OpenedPages.Count
            ' When no page was added, the user gets an information message and the checkboxes stay
            ' as they were.
            If openedBefore = openedAfter Then
                TraceLog.LogMessage(StringResolver.Lookup(-2108154217), openedAfter, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Dialogs.CreateMessage(StringResolver.Lookup(-2108157659), String.Empty, MessageBoxImage.Asterisk)
                Return
            End If
            TraceLog.LogMessage(StringResolver.Lookup(-2108157686), openedAfter - openedBefore, openedAfter, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' BeginInvoke queues the tab switch to run after this handler returns, so it happens
            ' after the unchecking below.
            Dispatcher.BeginInvoke(New Action(
                Sub()
                    SelectPage(DisplayHelpers._currentDevice, DisplayHelpers._currentDevice._partitionPage)
                End Sub), New Object() {})

            ' Every image and partition, in both the opened and the pending lists, is unchecked,
            ' whatever was selected before.
            For Each image As StorageDevice2 In PageGroups.OpenedPages
                image.IsChecked = False
                For Each partition As StorageDevice2 In image.Partitions
                    partition.IsChecked = False
                Next
            Next

            For Each image As StorageDevice2 In PageGroups.PendingPages
                image.IsChecked = False
                For Each partition As StorageDevice2 In image.Partitions
                    partition.IsChecked = False
                Next
            Next
        End If
    End Sub

    Private Sub RunAnalysis()
        ' The selection is resolved once, when RunWithProgress is called, and reaches the callback
        ' as its argument. All six stages work on that same list.
        ProgressRunner.RunWithProgress(New ProgressRunner.WorkCallback(
            Sub(a As Object)
                Dim items As List(Of Object) = CType(a, List(Of Object))
                ProgressRunner.UpdateStatus(StringResolver.Lookup(-2108151985))
                RaidScanner.TraceList(items)
                ' After each stage, _isFinished is checked. Once it is set, the remaining stages
                ' are skipped, so the stage order decides which ones still run.
                If ProgressRunner._isFinished Then Return
                ProgressRunner.UpdateStatus(StringResolver.Lookup(-2108152018))
                CacheScanner.SendLog(items)
                If ProgressRunner._isFinished Then Return
                ProgressRunner.UpdateStatus(StringResolver.Lookup(-2108152051))
                SectorScanner.SendToHost(items)
                If ProgressRunner._isFinished Then Return
                ProgressRunner.UpdateStatus(StringResolver.Lookup(-2108151837))
                BootSectorWriter.Scan(items)
                If ProgressRunner._isFinished Then Return
                ProgressRunner.UpdateStatus(StringResolver.Lookup(-2108151869))
                PartitionTableWriter.Scan(items)
                If ProgressRunner._isFinished Then Return
                ProgressRunner.UpdateStatus(StringResolver.Lookup(-2108151891))
                ImageFinalizer.Scan(items)
                If ProgressRunner._isFinished Then Return
            End Sub), Ribbon.ResolveSelection(), True, Nothing)
    End Sub

    Private Sub Ribbon_MergeFinished(sender As Object, e As EventArgs)
        Ribbon.RefreshViews()
    End Sub

    Private Sub btnMultiOpen_Click(sender As Object, e As RoutedEventArgs)
        Dim selection As List(Of Object) = Ribbon.ResolveSelection()
        Dim sources As New List(Of StorageDevice2)()
        ' Each selected item must be a StorageDevice2, or the cast throws.
        For i As Integer = 0 To selection.Count - 1
            sources.Add(CType(selection(i), StorageDevice2))
        Next
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108157841), sources.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        For i As Integer = 0 To sources.Count - 1
            ' One tab is opened per selected item. Only the first one (i = 0) is selected, so the
            ' view stays on it while the others are added behind.
            AddPage(DisplayHelpers._currentDevice, String.Format(StringResolver.Lookup(-2108157875), sources(i).DisplayName), New MainPageView(sources(i)), True, i = 0)
        Next
    End Sub

    Private Sub btnConflictViewer_Click(sender As Object, e As RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108157859), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim sources As New List(Of StorageDevice2)()
        ' The checked disks are copied into a list, so adding partitions below does not change the
        ' set of disks being walked.
        For Each item As StorageDevice2 In Ribbon._checkedDisks
            sources.Add(item)
        Next

        For Each source As StorageDevice2 In sources
            ' Extents are keyed by offset and length. The set first holds the source's own
            ' combined partitions, so these are never copied back into it.
            Dim known As New HashSet(Of CacheKey)()
            For i As Integer = 0 To source.Partitions.Count - 1
                If TypeOf source.Partitions(i) Is CombinedPartition Then
                    Dim combined As CombinedPartition = CType(source.Partitions(i), CombinedPartition)
                    known.Add(New CacheKey(CULng(combined.Offset), CULng(combined.Length)))
                End If
            Next

            ' Every checked disk, the source included, is scanned for combined partitions whose
            ' extent the source lacks. Each such extent is added to the source once, as a new
            ' Stolen partition whose only member is the source.
            For Each other As StorageDevice2 In sources
                For j As Integer = 0 To other.Partitions.Count - 1
                    If TypeOf other.Partitions(j) Is CombinedPartition Then
                        Dim otherCombined As CombinedPartition = CType(other.Partitions(j), CombinedPartition)
                        Dim key As CacheKey = New CacheKey(CULng(otherCombined.Offset), CULng(otherCombined.Length))
                        ' HashSet.Add returns False for a known key, which stops duplicates. For
                        ' example, if disk A has (2048, 1000) and disk B has (2048, 1000) and
                        ' (4096, 500), A gains one Stolen (4096, 500) and B gains nothing from A.
                        If known.Add(key) Then
                            Dim stolen As New CombinedPartition()
                            stolen.Origin = CombinedPartition.PartitionOrigin.Stolen
                            stolen.Offset = otherCombined.Offset
                            stolen.Length = otherCombined.Length
                            stolen.Members.Add(source)
#If BOOT_DETECTION Then
                            ' This registration happens only in builds that define BOOT_DETECTION.
                            ' In other builds the partition is just added to the list.
                            PartitionIndex.Register(stolen)
#End If
                            source.Partitions.Add(stolen)
                        End If
                    End If
                Next
            Next
        Next
    End Sub

    Private Sub btnLostCluster_Click(sender As Object, e As RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108157897), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        DiskScanWindow.LogDiskTree(TypeOf Ribbon Is OpenedDevicesPage)
        ' This opens a page over the selection without CheckPartitionCount or any other check.
        AddPage(DisplayHelpers._currentDevice, StringResolver.Lookup(-2108157939), New SectorLayoutPage(Ribbon.ResolveSelection()), True, True)
    End Sub

    Private Sub btnSettings_Click(sender As Object, e As RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108157728), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        AccessChecks.Configure()
    End Sub

    Private Sub hylAbout_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108157710), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The caption text is built from the looked-up format string and the version reported by
        ' AccessChecks.
        Helpers.SetFormCaption(String.Format(StringResolver.Lookup(-2108157740), AccessChecks.GetVersion()), Nothing)
    End Sub

    Private Sub hylUpdate_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108157801), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Helpers.SetFormCaption(StringResolver.Lookup(-2108056971), Nothing)
    End Sub

    Private Sub btnCancelOperation_Click(sender As Object, e As RoutedEventArgs)
        ' Nothing happens unless Ribbon is a DiskScanWindow.
        If TypeOf Ribbon Is DiskScanWindow Then
            ' The target set is collected before the thread is created. It is passed as the Object
            ' argument of ScanDisks when the thread starts.
            Dim WorkingFolder As HashSet(Of StorageDevice2) = CollectTargets()

            Dim CMainRibbon As DiskScanWindow = CType(Ribbon, DiskScanWindow)
            ' The thread is stored in _workerThread before it starts, so DiskScanWindow can reach
            ' it.
            CMainRibbon._workerThread = New Thread(AddressOf CMainRibbon.ScanDisks)

            StartButton.IsEnabled = False

            Dim ViewModel As ProgressView = CMainRibbon.GetParentWindow()
            Dim B As Long = 0, C As Long = 1

            Dim X As ProgressView.ProgressUpdater = New ProgressView.ProgressUpdater With {
                ._owner = ViewModel
            }
            If Not Helpers.TraceEnabled Then
                X._percent = 0
                ' _percent is in tenths of a percent and is clamped to 0..1000. A zero divisor or
                ' a done count at or above the total gives 1000. Here 0 of 1 gives 0, and the
                ' status shows 0 \ 10 = 0.
                If B >= C Or C = 0 Then
                    X._percent = 1000
                Else
                    Dim z As Int32 = CInt(CDbl(B) / C * 1000)
                    Const Lowest As Int32 = 0, Highest As Int32 = 1000
                    X._percent = (If(z > Highest, Highest, If(z < Lowest, Lowest, z)))
                End If

                X._status = String.Format(StringResolver.Lookup(-2108146690), X._percent \ 10)
                If Not String.IsNullOrWhiteSpace(Nothing) Then
                    X._status += StringResolver.Lookup(-2108060379) + Nothing
                End If

                ' Invoke runs Apply on the UI dispatcher and waits for it, so the initial status
                ' is shown before the window becomes visible and the thread starts.
                Application.Current.Dispatcher.Invoke(New Action(AddressOf X.Apply))
            End If

            CMainRibbon.GetParentWindow().Visibility = Visibility.Visible
            ' Starting the thread is the last step, after the progress window is visible.
            CMainRibbon._workerThread.Start(WorkingFolder)
        End If
    End Sub

    ''' <summary>
    ''' The HashSet removes sources that are reached both through an opened image and through a tab
    ''' page. Every tab item must be a TabEntry with RemoteControlBase content.
    ''' </summary>
    Friend Shared Function CollectTargets() As HashSet(Of StorageDevice2)
        ' The HashSet is filled in place: first by every opened image, then by the content of
        ' every tab.
        Dim targets As New HashSet(Of StorageDevice2)()
        For i As Integer = 0 To PageGroups.OpenedPages.Count - 1
            PageGroups.OpenedPages(i).CollectOwners(targets)
        Next
        For j As Integer = 0 To DisplayHelpers._currentDevice.PageTabs.Items.Count - 1
            CType(CType(DisplayHelpers._currentDevice.PageTabs.Items(j), TabEntry).Content, RemoteControlBase).CollectItems(targets)
        Next
        Return targets
    End Function

    Private Sub StartExtraction(ByVal kind As ArchiveExtraction.ExtractionKind)
        ' The memory check runs before any selection check. On failure the user sees a message,
        ' the failure is logged, and nothing else happens.
        If Not MemoryPressureMonitor.HasEnoughMemory() Then
            Dialogs.CreateMessage(StringResolver.Lookup(-2108157080), StringResolver.Lookup(-2108157093), MessageBoxImage.Hand)
            TraceLog.LogMessage(StringResolver.Lookup(-2108157093), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If

        ' Extract mode only runs CheckPartitionCount. There is no disk-space check, unlike
        ' AddImageButton_Click.
        If CheckCanDeleteMode(ActionKind.Extract) Then
            DiskScanWindow.LogDiskTree(TypeOf Ribbon Is OpenedDevicesPage)
            Dim items As Object() = Ribbon.ResolveSelection().ToArray()
            Dim totalSize As Long = 0L
            Dim kindText, sourceText As String
            For i As Integer = 0 To items.Length - 1
                totalSize += CType(items(i), StorageDevice2).GetSize()
            Next
            ' The page is built with no boot sectors, whereas AddImageButton_Click passes one per
            ' item.
            Dim extractPage As New ExtractWindow(items, Nothing, kind, False)
            Select Case kind
                Case ArchiveExtraction.ExtractionKind.Open
                    kindText = StringResolver.Lookup(-2108157123)
                Case ArchiveExtraction.ExtractionKind.Normal
                    kindText = StringResolver.Lookup(-2108157184)
                Case ArchiveExtraction.ExtractionKind.Mixed
                    kindText = StringResolver.Lookup(-2108157166)
                ' ExtractionKind.None, which AddImageButton_Click uses, is not accepted here and
                ' throws.
                Case Else
                    Throw New Helpers.EngineException()
            End Select
            ' The tab title names the single source or shows a count of items, followed by the
            ' total size from all items.
            If items.Length = 1 Then
                sourceText = CType(items(0), StorageDevice2).DisplayName
            Else
                sourceText = String.Format(StringResolver.Lookup(-2108154350), items.Length)
            End If
            AddPage(DisplayHelpers._currentDevice, String.Format(StringResolver.Lookup(-2108156954), kindText, sourceText, SizeFormatter.FormatSize(totalSize)), extractPage, True, True)
        End If
    End Sub

    Private Sub OpenImageButton_Click(sender As Object, e As RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108156929), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        StartExtraction(ArchiveExtraction.ExtractionKind.Open)
    End Sub

    Private Sub SaveImageButton_Click(sender As Object, e As RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108156975), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        StartExtraction(ArchiveExtraction.ExtractionKind.Normal)
    End Sub

    Private Sub DeleteImageButton_Click(sender As Object, e As RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108157003), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        StartExtraction(ArchiveExtraction.ExtractionKind.Mixed)
    End Sub

    Private Sub AddImageButton_Click(sender As Object, e As RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108154368), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' AndAlso runs the Image-mode check only after the free-space check passes. An empty
        ' selection passes the space check with total 0, then fails in CheckPartitionCount.
        If CheckAvailableDiskSpace(Ribbon.ResolveSelection()) AndAlso CheckCanDeleteMode(ActionKind.Image) Then
            DiskScanWindow.LogDiskTree(TypeOf Ribbon Is OpenedDevicesPage)
            ' The selection is resolved again here. The checks above assume it has not changed in
            ' between.
            Dim items As Object() = Ribbon.ResolveSelection().ToArray()
            ' The upper bound is Length − 1, so the array holds exactly one boot sector per item,
            ' in the same order as items.
            Dim bootSectors As KernelItem() = New KernelItem(items.Length - 1) {}
            Dim totalSize As Long = 0L
            Dim sourceText As String
            For i As Integer = 0 To items.Length - 1
                bootSectors(i) = CType(items(i), StorageDevice2)._detectedBootSector
                totalSize += CType(items(i), StorageDevice2).GetSize()
            Next
            Dim extractPage As New ExtractWindow(items, bootSectors, ArchiveExtraction.ExtractionKind.None, False)
            If items.Length = 1 Then
                sourceText = CType(items(0), StorageDevice2).DisplayName
            Else
                sourceText = String.Format(StringResolver.Lookup(-2108154350), items.Length)
            End If
            AddPage(DisplayHelpers._currentDevice, String.Format(StringResolver.Lookup(-2108154142), sourceText, SizeFormatter.FormatSize(totalSize)), extractPage, True, True)
        End If
    End Sub

    Private Sub PartitionsButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selection As List(Of Object) = Ribbon.ResolveSelection()
        ' The selected count is formatted into the log text itself rather than passed as a
        ' separate argument.
        TraceLog.LogPrefixed(String.Format(StringResolver.Lookup(-2108157559), selection.Count), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim dialog As New PageListWindow()
        For i As Integer = 0 To selection.Count - 1
            dialog.Items.Add(CType(selection(i), StorageDevice2))
        Next
        ' The assert fires for an empty selection, but execution goes on and the dialog still
        ' opens.
        Trace.Assert(dialog.Items.Count > 0)
        dialog.Owner = Application.Current.MainWindow
        ' ShowDialog returns a nullable Boolean. The disk list is reloaded only when it is True;
        ' False or Nothing leave it unchanged.
        If dialog.ShowDialog().Equals(True) Then
            Ribbon.ReloadDisks()
        End If
    End Sub

    ''' <summary>
    ''' What the checked selection is about to be used for; CheckCanDeleteMode asks per kind.
    ''' </summary>
    Private Enum ActionKind
        Image
        Extract
        Analyze
    End Enum

    Friend Function GetDeleteImageButton() As Fluent.Button
        Return DeleteImageButton
    End Function

    Friend Function GetPartitionDropDown() As Fluent.DropDownButton
        Return PartitionDropDown
    End Function

    Friend Function GetSecondaryDropDown() As Fluent.DropDownButton
        Return SecondaryDropDown
    End Function

    Friend Function GetPartitionDropDownGrid() As System.Windows.Controls.Grid
        Return PartitionDropDownGrid
    End Function

    Friend Function GetSecondaryDropDownGrid() As System.Windows.Controls.Grid
        Return SecondaryDropDownGrid
    End Function

    Friend Function GetHeaderTab() As RibbonPartitionTab
        ' Returns this instance itself, typed as the base tab.
        Return Me
    End Function

    ''' <summary>
    ''' The tools that the opened-devices page hides (scanning the drive slots, adding image files,
    ''' the SMART and NVMe details of a physical drive), and the one it enables at once: creating
    ''' an image, which the disk list enables when its scan ends.
    ''' </summary>
    Friend Function GetToolItem1() As Fluent.Button
        Return StartButton
    End Function

    Friend Function GetToolItem2() As Fluent.Button
        Return OpenFilesButton
    End Function

    Friend Function GetToolItem3() As Fluent.Button
        Return InfoButton
    End Function

    Friend Function GetToolItem4() As Fluent.Button
        Return DetailsButton
    End Function

    Friend Function GetToolItem5() As Fluent.Button
        Return AddImageButton
    End Function

    ''' <summary>
    ''' The one checked disk or partition is the source; the user names the image file to write.
    ''' </summary>
    Private Function ShowFileSaver(ByVal title As String, ByVal filter As String, ByVal extension As String, ByRef source As StorageDevice2, ByRef fileName As String) As Boolean
        ' Exactly one item must be selected; any other count shows an error message and returns
        ' False.
        Dim selection As List(Of Object) = Ribbon.ResolveSelection()
        If selection.Count <> 1 Then
            Dialogs.CreateMessage(StringResolver.Lookup(-2108154820), StringResolver.Lookup(-2108086407), MessageBoxImage.Hand)
            Return False
        End If
        Dim dialog As New Microsoft.Win32.SaveFileDialog() With {.Title = title, .Filter = filter, .DefaultExt = extension}
        ' When the dialog is not confirmed, source and fileName keep the values the caller passed
        ' in. The callers then skip their work because the result is False.
        If Not FileDialogHelper.ShowDialogSafely(dialog) Then Return False
        source = CType(selection(0), StorageDevice2)
        fileName = dialog.FileName
        Return True
    End Function

    ''' <summary>
    ''' The SMART button: the checked drive's SMART attributes and logs.
    ''' </summary>
    Private Sub btnBackupFile_Click(sender As Object, e As RoutedEventArgs)
        ' The page title is the drive's display name, and the tab goes through AddPage without an
        ' anchor.
        Dim drive As StorageDevice2 = Ribbon.ResolveDisk()
        AddPage(DisplayHelpers._currentDevice, drive.DisplayName, New DriveDetailsPage(drive), True, True)
    End Sub

    ''' <summary>
    ''' The NVMe button: the checked drive's NVMe health log.
    ''' </summary>
    Private Sub btnBackupDirectory_Click(sender As Object, e As RoutedEventArgs)
        ' Same flow as btnBackupFile_Click, but with a different page type for the same drive.
        Dim drive As StorageDevice2 = Ribbon.ResolveDisk()
        AddPage(DisplayHelpers._currentDevice, drive.DisplayName, New DiskDetailsView(drive), True, True)
    End Sub

    ''' <summary>
    ''' Export: saves the session to a file: the disk list, the opened devices, then each recovery
    ''' tab's title and page state.
    ''' </summary>
    Private Sub miActiveDeploy_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.SaveFileDialog()
        If Not FileDialogHelper.ShowDialogSafely(dialog) Then Return
        ' Only tabs whose content is an ExtractWindow are saved, in their current tab order.
        Dim pages As List(Of TabEntry) = DisplayHelpers._currentDevice.PageTabs.Items.OfType(Of TabEntry)().Where(Function(entry) TypeOf entry.Content Is ExtractWindow).ToList()
        Using stream As New FileStream(dialog.FileName, FileMode.Create)
            ' BinaryIo.Output is shared state. The Write calls below go to this stream, and the
            ' sequence counter restarts at 0 for each file.
            BinaryIo.Output = stream
            BinaryIo.Sequence = 0
            DisplayHelpers._currentDevice._diskPage.FlushState()
            DisplayHelpers._currentDevice._partitionPage.FlushState()
            ' File layout: disk page state, partition page state, then an Int32 page count, then a
            ' header string and page state for each page. btnAltDeploy_Changed must read in
            ' exactly this order.
            DiskScanWindow.WriteInt32(pages.Count)
            For Each entry As TabEntry In pages
                DiskScanWindow.WriteString(entry.Header)
                DirectCast(entry.Content, RemoteControlBase).FlushState()
            Next
        End Using
        ' Output is cleared once the stream is closed, so later writes do not reach a disposed
        ' stream.
        BinaryIo.Output = Nothing
    End Sub

    ''' <summary>
    ''' Import: restores a saved session: the disk list, the opened devices it lists, and each
    ''' recovery page in a tab of its own.
    ''' </summary>
    Private Sub btnAltDeploy_Changed(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog()
        If Not FileDialogHelper.ShowDialogSafely(dialog) Then Return
        ' The disk page must be a DiskScanWindow, or DirectCast throws InvalidCastException before
        ' any file is opened.
        Dim diskPage As DiskScanWindow = DirectCast(DisplayHelpers._currentDevice._diskPage, DiskScanWindow)
        Using stream As New FileStream(dialog.FileName, FileMode.Open, FileAccess.Read)
            BinaryIo.Output = stream
            BinaryIo.Sequence = 0
            ' Each import starts with an empty DeviceMap and the sequence counter at 0, the same
            ' as export.
            BinaryIo.DeviceMap.Clear()
            ' Reads mirror the export layout: disk list first, then opened devices, then the page
            ' count and one title per page.
            diskPage.LoadDiskList()
            OpenedDevicesPage.RestoreItems()
            ' The count is read once, as the loop bound. A count of 0 opens no pages.
            For i As Integer = 1 To DiskScanWindow.ReadInt32()
                ExtractWindow.ReadAndOpen(DiskScanWindow.ReadString())
            Next
        End Using
        ' Output is cleared after the stream closes and before the disk list is reloaded.
        BinaryIo.Output = Nothing
        ' The opened-devices page rebuilds its own list when the restored devices reach it.
        diskPage.ReloadDisks()
    End Sub
End Class
End Namespace
