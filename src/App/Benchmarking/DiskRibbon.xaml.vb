' Handles the commands of a ribbon panel over a disk view model: opening disk-image files, placing
' new pages in a shared window list, running a staged scan, copying extended-partition ranges
' between checked disks, and rebuilding the disk and partition filter checkboxes. Most handlers
' log the action, then work on _viewModel and on the PartitionListBox reached through
' Throttle.Cache, inserting a new ListEntry right after the current selection. Image loading and
' partition copying both read the first 128 KiB of a disk or partition and probe it against a
' fixed sequence of boot-sector layouts, where the first match wins. The generated Connect wires
' markup elements to fields and handlers while InitializeComponent loads the markup, which the
' constructor does before anything else.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

Namespace App.Benchmarking
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public NotInheritable Class DiskRibbon
    Inherits CommandPanel
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' The view model every handler reads selection, checked items and filter lists from; it is set
    ''' once in the constructor and never replaced in this class.
    ''' </summary>
    Private _viewModel As DiskViewModel

    ''' <summary>
    ''' Loads the markup first so the named controls exist, then stores the view model. With
    ''' subscribe False, Timestamp changes never reach the info labels, which keep whatever the
    ''' markup gave them.
    ''' </summary>
    Public Sub New(viewModel As DiskViewModel, subscribe As Boolean)
        InitializeComponent()
        _viewModel = viewModel
        If subscribe Then
            ' Nothing here calls Timestamp_Changed at start, so the labels show Timestamp's values
            ' only after its first change notification.
            Timestamp.AddChangedHandler(New EventHandler(AddressOf Timestamp_Changed))
        End If
    End Sub

    ''' <summary>
    ''' Copies Timestamp's title, subtitle and four visibility values into the info group; every
    ''' call overwrites all six, so no earlier state survives.
    ''' </summary>
    Private Sub Timestamp_Changed(sender As Object, e As EventArgs)
        SizeLabel.Content = Timestamp.Title
        ModelLabel.Content = Timestamp.Subtitle
        ModelLabel.Visibility = Timestamp.SubtitleVisibility
        SizeText.Visibility = Timestamp.SizeTextVisibility
        BusText.Visibility = Timestamp.BusTextVisibility
        FileSystemText.Visibility = Timestamp.FileSystemTextVisibility
    End Sub

    ''' <summary>
    ''' Asks for a source disk and a target file, refuses sources over 2 TiB, creates the image
    ''' through RunScriptForEntry with the Vhd kind and, on success, opens a DiskSurfaceWindow over
    ''' source and target as a new page after the current selection.
    ''' </summary>
    Private Sub VhdImageMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Logger.LogAction(Strings.Lookup(1622418142), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The argument is True only when the view-model object is also a SettingsWindow; several
        ' handlers in this class open with the same call.
        DiskReportWindow.CheckFeature(TypeOf CObj(_viewModel) Is SettingsWindow)
        Dim sourceDisk As Disk = Nothing
        Dim fileName As String = String.Empty
        ' On True the code below relies on sourceDisk and fileName having been filled in; on False
        ' the handler ends without any change.
        If PromptForImage(Strings.Lookup(1622417723), Strings.Lookup(1622417692), Strings.Lookup(1622417732), sourceDisk, fileName) Then
            ' 2199023255552 bytes is 2 TiB; the test is strictly greater, so a source of exactly 2
            ' TiB still passes, and the check runs before any image is created.
            If sourceDisk.Size > 2199023255552L Then
                MessageBox.Show(Strings.Lookup(1622417759), Strings.Lookup(1622447825), MessageBoxButton.OK, MessageBoxImage.Hand)
                Return
            End If
            ' A Nothing result means no target disk was produced, and the handler then ends
            ' without adding a page.
            Dim targetDisk As Disk = RunScriptForEntry(fileName, DiskImage.DiskKind.Vhd, sourceDisk)
            If targetDisk IsNot Nothing Then
                Dim windowList As PartitionListBox = Throttle.Cache
                ' The title is a looked-up pattern formatted with the source disk's display name.
                Dim title As String = String.Format(Strings.Lookup(1622418124), sourceDisk.DisplayName)
                Dim page As New DiskSurfaceWindow(sourceDisk, targetDisk)
                ' The selection decides where the new page goes; the same three-way placement is
                ' used by every handler here that opens a page.
                Dim selected As Object = Throttle.Cache.WindowList.SelectedItem
                ' No selection: the page is appended and selected, e.g. with 3 items it goes in at
                ' index 3 and index 3 becomes selected.
                If selected Is Nothing Then
                    Dim entry As New ListEntry(title, page, True)
                    Dim index As Integer = windowList.WindowList.Items.Count
                    windowList.WindowList.Items.Insert(index, entry)
                    windowList.WindowList.SelectedIndex = index
                ElseIf TypeOf selected Is BaseWindow Then
                    ' The selection is a page itself, so the loop looks for the entry whose
                    ' Content is that page. Every item must be a ListEntry whose Content is a
                    ' BaseWindow, or the casts in the search throw.
                    Dim previous As BaseWindow = DirectCast(selected, BaseWindow)
                    Dim entry As New ListEntry(title, page, True)
                    Dim index As Integer = -1
                    For i As Integer = 0 To windowList.WindowList.Items.Count - 1
                        If DirectCast(DirectCast(windowList.WindowList.Items(i), ListEntry).Content, BaseWindow).Equals(previous) Then
                            index = i
                            Exit For
                        End If
                    Next
                    ' Found at i: insert at i + 1, directly after the selected page. Not found:
                    ' insert at Count − 1, just before the last item. With items A, B, C and B
                    ' selected the new page lands at 2, between B and C; an unmatched selection
                    ' also lands at 2.
                    If index < 0 Then
                        index = windowList.WindowList.Items.Count - 1
                    Else
                        index += 1
                    End If
                    windowList.WindowList.Items.Insert(index, entry)
                    windowList.WindowList.SelectedIndex = index
                ElseIf TypeOf selected Is ListEntry Then
                    ' The selection is the list entry itself, so IndexOf gives its position
                    ' directly; the fallback for a missing entry is the same as above.
                    Dim previous As ListEntry = DirectCast(selected, ListEntry)
                    Dim entry As New ListEntry(title, page, True)
                    Dim index As Integer = windowList.WindowList.Items.IndexOf(previous)
                    If index < 0 Then
                        index = windowList.WindowList.Items.Count - 1
                    Else
                        index += 1
                    End If
                    windowList.WindowList.Items.Insert(index, entry)
                    windowList.WindowList.SelectedIndex = index
                Else
                    ' Any other kind of selected item is rejected with an exception rather than
                    ' placed somewhere arbitrary.
                    Throw New InvalidOperationException()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens a MainWindow2 page for the selected disk and its file system, titled with the disk's
    ''' display name and formatted size, and places it after the current selection.
    ''' </summary>
    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.LogAction(Strings.Lookup(1622433692), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        DiskReportWindow.CheckFeature(TypeOf CObj(_viewModel) Is SettingsWindow)
        ' SelectedDisk must not be Nothing, since its FileSystem, DisplayName and Size are read at
        ' once.
        Dim selectedDisk As Disk = _viewModel.SelectedDisk
        Dim diskWindow As New MainWindow2(selectedDisk, selectedDisk.FileSystem)
        Dim windowList As PartitionListBox = Throttle.Cache
        ' Arithmetic.FormatSize turns the byte count into text for the title's second placeholder.
        Dim title As String = String.Format(Strings.Lookup(1622433774), selectedDisk.DisplayName, Arithmetic.FormatSize(selectedDisk.Size))
        Dim selected As Object = Throttle.Cache.WindowList.SelectedItem
        ' Nothing selected: the page goes to the end of the list and is selected.
        If selected Is Nothing Then
            Dim entry As New ListEntry(title, diskWindow, True)
            Dim index As Integer = windowList.WindowList.Items.Count
            windowList.WindowList.Items.Insert(index, entry)
            windowList.WindowList.SelectedIndex = index
        ElseIf TypeOf selected Is BaseWindow Then
            ' The selected item is a page; its owning entry is searched for so the new page lands
            ' right after it.
            Dim previous As BaseWindow = DirectCast(selected, BaseWindow)
            Dim entry As New ListEntry(title, diskWindow, True)
            Dim index As Integer = -1
            For i As Integer = 0 To windowList.WindowList.Items.Count - 1
                If DirectCast(DirectCast(windowList.WindowList.Items(i), ListEntry).Content, BaseWindow).Equals(previous) Then
                    index = i
                    Exit For
                End If
            Next
            ' A page not found in the list puts the new entry before the last item; a found one
            ' puts it at the next index.
            If index < 0 Then
                index = windowList.WindowList.Items.Count - 1
            Else
                index += 1
            End If
            windowList.WindowList.Items.Insert(index, entry)
            windowList.WindowList.SelectedIndex = index
        ElseIf TypeOf selected Is ListEntry Then
            ' The selected item is an entry, found with IndexOf and followed by the new page.
            Dim previous As ListEntry = DirectCast(selected, ListEntry)
            Dim entry As New ListEntry(title, diskWindow, True)
            Dim index As Integer = windowList.WindowList.Items.IndexOf(previous)
            If index < 0 Then
                index = windowList.WindowList.Items.Count - 1
            Else
                index += 1
            End If
            windowList.WindowList.Items.Insert(index, entry)
            windowList.WindowList.SelectedIndex = index
        Else
            ' Selections of any other type are refused.
            Throw New InvalidOperationException()
        End If
    End Sub

    ''' <summary>
    ''' Runs the scan dialog and reports whether it added to DiskLists.Results by comparing the
    ''' result count before and after.
    ''' </summary>
    Private Sub ExportButton_Click(sender As Object, e As RoutedEventArgs)
        ' The counts of checked disks and partitions are passed to the action log as arguments.
        Logger.LogAction(Strings.Lookup(1622433341), _viewModel.CheckedDisks.Count, _viewModel.CheckedPartitions.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        DiskReportWindow.CheckFeature(TypeOf CObj(_viewModel) Is SettingsWindow)
        ' RunScan blocks in ShowDialog until the loading window closes, so the second count sees
        ' everything the scan added.
        Dim countBefore As Integer = DiskLists.Results.Count
        RunScan()
        Dim countAfter As Integer = DiskLists.Results.Count
        ' Equal counts mean nothing new, e.g. 5 before and 5 after; only the count is compared,
        ' not which results are present.
        If countBefore = countAfter Then
            Logger.Log(Strings.Lookup(1622433307), countAfter, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' BeginInvoke queues the message box on the dispatcher, so it appears after this click
            ' handler has returned.
            Dispatcher.BeginInvoke(New ResultCallback(Sub() MessageBox.Show(Strings.Lookup(1622418463), String.Empty, MessageBoxButton.OK, MessageBoxImage.Asterisk)), New Object() {})
            Return
        End If
        ' Logs the number added and the new total, e.g. 5 before and 8 after logs 3 and 8, then
        ' queues the switch to the results page the same way.
        Logger.Log(Strings.Lookup(1622433449), countAfter - countBefore, countAfter, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dispatcher.BeginInvoke(New ResultCallback(Sub() Throttle.Cache.ShowPage(Throttle.Cache.ResultsPage)), New Object() {})
    End Sub

    ''' <summary>
    ''' Shows a modal LoadingWindow that runs four scanners in turn, owned by the application's main
    ''' window so the dialog stays above it.
    ''' </summary>
    Private Sub RunScan()
        Dim work As New LoadingWindow.WorkHandler(
            Sub(loading As LoadingWindow, state As Object)
                ' The state object must be a List(Of Object); all four scanners work on that same
                ' list.
                Dim items As List(Of Object) = DirectCast(state, List(Of Object))
                ' Each stage posts its own looked-up status text before it starts.
                loading.UpdateStatus(Strings.Lookup(1622418508))
                PartitionScanner.Scan(items)
                ' Cancellation is checked only between stages: a stage that is running finishes,
                ' and every later stage is skipped once _cancelRequested is set. Only RawScanner
                ' also receives the loading window.
                If Not loading._cancelRequested Then
                    loading.UpdateStatus(Strings.Lookup(1622418603))
                    FileSystemScanner.Scan(items)
                    If Not loading._cancelRequested Then
                        loading.UpdateStatus(Strings.Lookup(1622418570))
                        MetadataScanner.Scan(items)
                        If Not loading._cancelRequested Then
                            loading.UpdateStatus(Strings.Lookup(1622418664))
                            RawScanner.Scan(items, loading)
                        End If
                    End If
                End If
            End Sub)
        ' The selected items and True go to the LoadingWindow constructor along with the work
        ' handler.
        Dim loadingWindow As New LoadingWindow(work, _viewModel.SelectedItems, True) With {.Owner = Application.Current.MainWindow}
        ' ShowDialog returns only when the loading window closes, which is what lets
        ' ExportButton_Click count results right after.
        loadingWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Shared by both filter dropdowns: re-applies the views, then picks each dropdown's icon from
    ''' whether any entry in its filter list is active.
    ''' </summary>
    Private Sub FilterDropDown_DropDownClosed(sender As Object, e As EventArgs)
        Dim viewModel As DiskViewModel = _viewModel
        ' Refresh re-evaluates the disk view and each disk's partition view against the current
        ' filter entries.
        viewModel.DisksView.View.Refresh()
        For Each listedDisk As Disk In DiskLists.Disks
            listedDisk.PartitionsView.View.Refresh()
        Next
        ' An OR over IsActive: one active entry is enough to switch an icon, and an empty list
        ' leaves the flag False.
        Dim diskFilterActive As Boolean = False
        Dim partitionFilterActive As Boolean = False
        For Each entry As ReportEntry In viewModel.DiskFilters
            diskFilterActive = diskFilterActive Or entry.IsActive
        Next
        For Each entry As ReportEntry In viewModel.PartitionFilters
            partitionFilterActive = partitionFilterActive Or entry.IsActive
        Next
        ' FilterDropDown's icon follows DiskFilters and DiskDropDown's follows PartitionFilters;
        ' both URIs come from one format string filled with the chosen icon name. IIf evaluates
        ' both lookups before choosing.
        Dim iconName As String = CStr(IIf(diskFilterActive, Strings.Lookup(1622436163), Strings.Lookup(1622436132)))
        Dim icon As New BitmapImage(New Uri(String.Format(Strings.Lookup(1622436119), iconName), UriKind.Absolute))
        ' Icon and LargeIcon get the same image, so both ribbon sizes match.
        viewModel.Ribbon.FilterDropDown.Icon = icon
        viewModel.Ribbon.FilterDropDown.LargeIcon = icon
        iconName = CStr(IIf(partitionFilterActive, Strings.Lookup(1622436265), Strings.Lookup(1622436107)))
        icon = New BitmapImage(New Uri(String.Format(Strings.Lookup(1622436119), iconName), UriKind.Absolute))
        viewModel.Ribbon.DiskDropDown.Icon = icon
        viewModel.Ribbon.DiskDropDown.LargeIcon = icon
    End Sub

    ''' <summary>
    ''' Opens a help URL made of a looked-up prefix, the clicked button's Tag and a looked-up
    ''' suffix.
    ''' </summary>
    Private Sub AboutButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.LogAction(Strings.Lookup(1622433064), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' sender must be a Fluent.Button; a Tag of Nothing yields Nothing, which the concatenation
        ' treats as an empty string.
        Dim topic As String = CStr(DirectCast(sender, Fluent.Button).Tag)
        Logger.Log(Strings.Lookup(1622465169), topic, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        AppEnvironment.OpenUrl(Strings.Lookup(1622465253) & topic & Strings.Lookup(1622464812), Nothing)
    End Sub

    ''' <summary>
    ''' Shows LoadDiskDialog for the selected disk; when it is accepted, clears every check mark and
    ''' rebuilds both filter lists and their checkbox grids from the visible disks.
    ''' </summary>
    Private Sub RemoveButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.LogAction(Strings.Lookup(1622433063), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim dialog As New LoadDiskDialog() With {.TargetDisk = _viewModel.SelectedDisk}
        ' Trace.Assert reports through the trace listeners when no disk is selected.
        Trace.Assert(dialog.TargetDisk IsNot Nothing)
        dialog.Owner = Application.Current.MainWindow
        ' ShowDialog returns a Nullable(Of Boolean); Equals(True) is False for both False and
        ' Nothing, so only an accepted dialog goes on.
        If dialog.ShowDialog().Equals(True) Then
            Dim viewModel As DiskViewModel = _viewModel
            ' Clears checks on every disk and partition in DiskLists.Disks, not only the visible
            ' ones, before the checked collections are emptied and UpdateSelection runs.
            For Each listedDisk As Disk In DiskLists.Disks
                listedDisk.IsChecked = False
                For Each part As Partition In listedDisk.Partitions
                    part.IsChecked = False
                Next
            Next
            viewModel.CheckedDisks.Clear()
            viewModel.CheckedPartitions.Clear()
            viewModel.UpdateSelection()
            ' Both filter lists are emptied and refilled, so any entry that was active before is
            ' dropped.
            viewModel.PartitionFilters.Clear()
            viewModel.DiskFilters.Clear()
            Dim diskEntries As New List(Of ReportEntry)()
            Dim partitionEntries As New List(Of ReportEntry)()
            ' Each visible disk contributes three entries and each of its partitions two, so a
            ' disk with 4 partitions gives 3 disk entries and 8 partition entries before
            ' duplicates are removed.
            For Each visibleDisk As Disk In viewModel.VisibleDisks
                diskEntries.Add(New ReportEntry(Strings.Lookup(1622436529), Strings.Lookup(1622458696), visibleDisk.DisplaySize, visibleDisk.Size))
                diskEntries.Add(New ReportEntry(Strings.Lookup(1622436483), Strings.Lookup(1622436503), visibleDisk.BusTypeString, visibleDisk.BusTypeString))
                diskEntries.Add(New ReportEntry(Strings.Lookup(1622436577), Strings.Lookup(1622459543), visibleDisk.DisplayModel, visibleDisk.DisplayModel))
                For Each part As Partition In visibleDisk.Partitions
                    partitionEntries.Add(New ReportEntry(Strings.Lookup(1622436529), Strings.Lookup(1622458696), part.DisplaySize, part.Size))
                    partitionEntries.Add(New ReportEntry(Strings.Lookup(1622436596), Strings.Lookup(1622436562), part.FilesystemTypeForFilter, part.FilesystemTypeForFilter))
                Next
            Next
            ' Contains uses ReportEntry's equality, so entries that compare equal appear once; the
            ' first one met, in disk order, is the one kept.
            For Each entry As ReportEntry In diskEntries
                If Not viewModel.DiskFilters.Contains(entry) Then
                    viewModel.DiskFilters.Add(entry)
                End If
            Next
            For Each entry As ReportEntry In partitionEntries
                If Not viewModel.PartitionFilters.Contains(entry) Then
                    viewModel.PartitionFilters.Add(entry)
                End If
            Next

            ' PartitionGrid receives the DiskFilters checkboxes and, further down, DiskGrid the
            ' PartitionFilters ones. Each grid is emptied first so rebuilt rows don't pile onto
            ' old ones.
            Dim filterGrid As Grid = viewModel.Ribbon.PartitionGrid
            Dim filters As ObservableCollection(Of ReportEntry) = viewModel.DiskFilters
            filterGrid.RowDefinitions.Clear()
            filterGrid.Children.Clear()
            ' The SortedList groups entries by GroupName and yields the groups in key order, each
            ' group becoming one header label.
            Dim groups As New SortedList(Of String, List(Of ReportEntry))()
            For i As Integer = 0 To filters.Count - 1
                If Not groups.ContainsKey(filters(i).GroupName) Then
                    groups(filters(i).GroupName) = New List(Of ReportEntry)()
                End If
                groups(filters(i).GroupName).Add(filters(i))
            Next
            ' One row per header plus one per entry: 5 entries in 2 groups need 7 rows.
            For i As Integer = 0 To filters.Count + groups.Count - 1
                filterGrid.RowDefinitions.Add(New RowDefinition())
            Next
            Dim row As Integer = 0
            For Each category As KeyValuePair(Of String, List(Of ReportEntry)) In groups
                ' Sorting relies on ReportEntry's default comparison and throws if its entries
                ' can't be compared.
                category.Value.Sort()
                ' The header takes the group's row, and row then moves on to the group's first
                ' checkbox.
                Dim header As New Label() With {.Content = category.Key}
                filterGrid.Children.Add(header)
                Grid.SetRow(header, row)
                row += 1
                For j As Integer = 0 To category.Value.Count - 1
                    ' Tag carries the ReportEntry behind the checkbox; FilterChanged handles both
                    ' checking and unchecking.
                    Dim box As New CheckBox() With {.Content = category.Value(j).Caption, .Tag = category.Value(j), .Padding = New Thickness(5.0, 2.0, 5.0, 2.0), .VerticalAlignment = System.Windows.VerticalAlignment.Center, .VerticalContentAlignment = System.Windows.VerticalAlignment.Center}
                    AddHandler box.Checked, AddressOf viewModel.FilterChanged
                    AddHandler box.Unchecked, AddressOf viewModel.FilterChanged
                    filterGrid.Children.Add(box)
                    Grid.SetRow(box, row)
                    row += 1
                Next
            Next

            ' Same layout for the partition filters, reusing filterGrid, filters and groups.
            filterGrid = viewModel.Ribbon.DiskGrid
            filters = viewModel.PartitionFilters
            filterGrid.RowDefinitions.Clear()
            filterGrid.Children.Clear()
            groups = New SortedList(Of String, List(Of ReportEntry))()
            For i As Integer = 0 To filters.Count - 1
                If Not groups.ContainsKey(filters(i).GroupName) Then
                    groups(filters(i).GroupName) = New List(Of ReportEntry)()
                End If
                groups(filters(i).GroupName).Add(filters(i))
            Next
            ' Row count again equals entries plus groups, e.g. 4 partition entries in 2 groups
            ' give 6 rows.
            For i As Integer = 0 To filters.Count + groups.Count - 1
                filterGrid.RowDefinitions.Add(New RowDefinition())
            Next
            row = 0
            For Each category As KeyValuePair(Of String, List(Of ReportEntry)) In groups
                category.Value.Sort()
                Dim header As New Label() With {.Content = category.Key}
                filterGrid.Children.Add(header)
                Grid.SetRow(header, row)
                row += 1
                For j As Integer = 0 To category.Value.Count - 1
                    Dim box As New CheckBox() With {.Content = category.Value(j).Caption, .Tag = category.Value(j), .Padding = New Thickness(5.0, 2.0, 5.0, 2.0), .VerticalAlignment = System.Windows.VerticalAlignment.Center, .VerticalContentAlignment = System.Windows.VerticalAlignment.Center}
                    AddHandler box.Checked, AddressOf viewModel.FilterChanged
                    AddHandler box.Unchecked, AddressOf viewModel.FilterChanged
                    filterGrid.Children.Add(box)
                    Grid.SetRow(box, row)
                    row += 1
                Next
            Next

            ' Sets both dropdowns to the icons the close handler picks when no entry is active;
            ' the recomputation below then reflects the new entries.
            Dim iconName As String = Strings.Lookup(1622436132)
            Dim icon As New BitmapImage(New Uri(String.Format(Strings.Lookup(1622436119), iconName), UriKind.Absolute))
            viewModel.Ribbon.FilterDropDown.Icon = icon
            viewModel.Ribbon.FilterDropDown.LargeIcon = icon
            iconName = Strings.Lookup(1622436107)
            icon = New BitmapImage(New Uri(String.Format(Strings.Lookup(1622436119), iconName), UriKind.Absolute))
            viewModel.Ribbon.DiskDropDown.Icon = icon
            viewModel.Ribbon.DiskDropDown.LargeIcon = icon

            ' The views are refreshed against the rebuilt filters, then the icons are chosen as in
            ' FilterDropDown_DropDownClosed.
            viewModel.DisksView.View.Refresh()
            For Each listedDisk As Disk In DiskLists.Disks
                listedDisk.PartitionsView.View.Refresh()
            Next
            Dim diskFilterActive As Boolean = False
            Dim partitionFilterActive As Boolean = False
            For Each entry As ReportEntry In viewModel.DiskFilters
                diskFilterActive = diskFilterActive Or entry.IsActive
            Next
            For Each entry As ReportEntry In viewModel.PartitionFilters
                partitionFilterActive = partitionFilterActive Or entry.IsActive
            Next
            iconName = CStr(IIf(diskFilterActive, Strings.Lookup(1622436163), Strings.Lookup(1622436132)))
            icon = New BitmapImage(New Uri(String.Format(Strings.Lookup(1622436119), iconName), UriKind.Absolute))
            viewModel.Ribbon.FilterDropDown.Icon = icon
            viewModel.Ribbon.FilterDropDown.LargeIcon = icon
            iconName = CStr(IIf(partitionFilterActive, Strings.Lookup(1622436265), Strings.Lookup(1622436107)))
            icon = New BitmapImage(New Uri(String.Format(Strings.Lookup(1622436119), iconName), UriKind.Absolute))
            viewModel.Ribbon.DiskDropDown.Icon = icon
            viewModel.Ribbon.DiskDropDown.LargeIcon = icon
        End If
    End Sub

    ''' <summary>
    ''' For each checked disk, adds a copy of every extended-partition range found on any checked
    ''' disk that it doesn't already have, reading through that disk, and probes each copy's file
    ''' system.
    ''' </summary>
    Private Sub LoadButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.LogAction(Strings.Lookup(1622433039), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Works from a snapshot of CheckedDisks so the nested loops run over a fixed list.
        Dim disks As New List(Of Disk)()
        For Each checkedDisk As Disk In _viewModel.CheckedDisks
            disks.Add(checkedDisk)
        Next
        For Each targetDisk As Disk In disks
            ' Keys are (StartSector, SectorCount); seeding them with the disk's own extended
            ' partitions stops it from copying those.
            Dim knownKeys As New HashSet(Of DiskKey)()
            For i As Integer = 0 To targetDisk.Partitions.Count - 1
                If TypeOf targetDisk.Partitions(i) Is ExtendedPartition Then
                    Dim extended As ExtendedPartition = DirectCast(targetDisk.Partitions(i), ExtendedPartition)
                    knownKeys.Add(New DiskKey(CULng(extended.StartSector), CULng(extended.SectorCount)))
                End If
            Next
            ' otherDisk includes targetDisk itself, whose ranges are already known and skipped.
            ' With disk A holding range (2048, 1000) and disk B (4096, 500), A gains a copy of
            ' (4096, 500) and B one of (2048, 1000).
            For Each otherDisk As Disk In disks
                For j As Integer = 0 To otherDisk.Partitions.Count - 1
                    If TypeOf otherDisk.Partitions(j) Is ExtendedPartition Then
                        Dim source As ExtendedPartition = DirectCast(otherDisk.Partitions(j), ExtendedPartition)
                        Dim key As New DiskKey(CULng(source.StartSector), CULng(source.SectorCount))
                        ' Add returns False for a key already seen, so each range is copied onto a
                        ' target at most once even when several disks share it.
                        If knownKeys.Add(key) Then
                            ' The copy keeps the source's sector range but is marked Stolen and
                            ' reads through targetDisk, its only member.
                            Dim stolen As New ExtendedPartition()
                            stolen.Source = ExtendedPartition.PartitionSource.Stolen
                            stolen.StartSector = source.StartSector
                            stolen.SectorCount = source.SectorCount
                            stolen.Members.Add(targetDisk)
                            ' 131072 bytes covers every fixed probe offset below, the highest
                            ' being just past 49152; only the last probe takes its offset from the
                            ' data.
                            Dim buffer As Byte() = New Byte(131071) {}
                            stolen.ReadBytes(0L, buffer, buffer.Length, 0, 0)
                            ' Try/Finally without Catch: the Finally logs the outcome whatever
                            ' happens, and an exception from parsing still escapes afterwards,
                            ' skipping the Add at the end. Probes run in a fixed order, each only
                            ' if none before it matched.
                            Try
                                Dim detected As Boolean = False
                                ' Bytes 54 to 61 hold the type string of a FAT12/16 boot sector;
                                ' either of two looked-up strings counts as a match, and TypeName
                                ' is then set to the first.
                                Dim fatType As String = Encoding.ASCII.GetString(buffer, 54, 8).Trim()
                                If fatType <> Strings.Lookup(1622451411) And fatType <> Strings.Lookup(1622452903) Then
                                    detected = False
                                Else
                                    ' FileSystem is assigned before its fields are filled, so a
                                    ' partly read object is what the Finally logs if a later step
                                    ' throws.
                                    Dim fat16 As New PartitionInfo()
                                    fat16.SetFatBits(16)
                                    fat16.TypeName = Strings.Lookup(1622451411)
                                    stolen.FileSystem = fat16
                                    ' BIOS Parameter Block offsets: 11 bytes per sector, 13
                                    ' sectors per cluster, 14 reserved sectors, 16 FAT count, 17
                                    ' root entries, 19 and 32 total sectors, 22 and 36 sectors per
                                    ' FAT.
                                    fat16.SectorsPerCluster = buffer(13)
                                    fat16.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                                    fat16.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                                    fat16.ReservedSectors = BitConverter.ToUInt16(buffer, 14)
                                    fat16.SectorsPerFat = BitConverter.ToUInt16(buffer, 22)
                                    ' A zero 16-bit field means the count is held in the 32-bit
                                    ' field instead; the same rule applies to the total sectors
                                    ' below.
                                    If fat16.SectorsPerFat = 0L Then
                                        fat16.SectorsPerFat = BitConverter.ToUInt32(buffer, 36)
                                    End If
                                    fat16.NumberOfFats = buffer(16)
                                    fat16.TotalSectors = BitConverter.ToUInt16(buffer, 19)
                                    If fat16.TotalSectors = 0L Then
                                        fat16.TotalSectors = BitConverter.ToUInt32(buffer, 32)
                                    End If
                                    ' Root directory size is entries × 32 bytes rounded up to
                                    ' whole sectors by Arithmetic.RoundUp; 512 entries at 512
                                    ' bytes per sector give 16384.
                                    Dim rootDirSize As Long = Arithmetic.RoundUp(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, fat16.BytesPerSector)
                                    fat16.FatOffset = fat16.BytesPerSector * fat16.ReservedSectors
                                    ' Data area start minus two clusters, so cluster N, counted
                                    ' from 2, sits at DataOffset + N × ClusterSize. With 512-byte
                                    ' sectors, 4 reserved, 2 FATs of 256 sectors, a 16384-byte
                                    ' root and ClusterSize 2048: 512 × 516 + 16384 − 4096 =
                                    ' 276480.
                                    fat16.DataOffset = fat16.BytesPerSector * (fat16.ReservedSectors + fat16.NumberOfFats * fat16.SectorsPerFat) + rootDirSize - 2L * fat16.ClusterSize
                                    ' Serial at 39 and label at 43 are the FAT12/16 extended boot
                                    ' record fields.
                                    fat16.VolumeSerial = BitConverter.ToUInt32(buffer, 39)
                                    fat16.VolumeLabel = Encoding.ASCII.GetString(buffer, 43, 11).Trim()
                                    Dim rootEntries As ULong = BitConverter.ToUInt16(buffer, 17)
                                    ' Root entries start right after the FATs; each 32-byte
                                    ' entry's byte position is turned into a cluster offset, and
                                    ' the HashSet keeps each distinct value once.
                                    Dim rootOffset As Long = fat16.BytesPerSector * (fat16.ReservedSectors + fat16.NumberOfFats * fat16.SectorsPerFat)
                                    Dim rootClusters As New HashSet(Of Long)()
                                    For rootEntry As Long = 0L To CLng(rootEntries) - 1L
                                        rootClusters.Add(AppEnvironment.ToClusterOffset(rootOffset + 32L * rootEntry, fat16.DataOffset, fat16.ClusterSize))
                                    Next
                                    ' With zero root entries the set is empty and
                                    ' RootDirectoryOffsets is left as it was.
                                    If rootClusters.Count > 0 Then
                                        fat16.RootDirectoryOffsets = rootClusters.ToArray()
                                    End If
                                    detected = True
                                End If
                                If Not detected Then
                                    ' Offset 82 holds the FAT32 type string. The shared BPB fields
                                    ' are read as for FAT16, while serial (67), label (71) and
                                    ' root cluster (44) come from the FAT32 extended fields.
                                    If Encoding.ASCII.GetString(buffer, 82, 8).Trim() = Strings.Lookup(1622450991) Then
                                        Dim fat32 As New PartitionInfo()
                                        fat32.SetFatBits(32)
                                        fat32.TypeName = Strings.Lookup(1622450991)
                                        stolen.FileSystem = fat32
                                        fat32.SectorsPerCluster = buffer(13)
                                        fat32.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                                        fat32.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                                        fat32.ReservedSectors = BitConverter.ToUInt16(buffer, 14)
                                        fat32.SectorsPerFat = BitConverter.ToUInt16(buffer, 22)
                                        If fat32.SectorsPerFat = 0L Then
                                            fat32.SectorsPerFat = BitConverter.ToUInt32(buffer, 36)
                                        End If
                                        fat32.NumberOfFats = buffer(16)
                                        fat32.TotalSectors = BitConverter.ToUInt16(buffer, 19)
                                        If fat32.TotalSectors = 0L Then
                                            fat32.TotalSectors = BitConverter.ToUInt32(buffer, 32)
                                        End If
                                        ' With a root entry count of 0 this size is 0, and
                                        ' DataOffset is just the FAT region end minus two
                                        ' clusters.
                                        Dim rootDirSize As Long = Arithmetic.RoundUp(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, fat32.BytesPerSector)
                                        fat32.FatOffset = fat32.BytesPerSector * fat32.ReservedSectors
                                        fat32.DataOffset = fat32.BytesPerSector * (fat32.ReservedSectors + fat32.NumberOfFats * fat32.SectorsPerFat) + rootDirSize - 2L * fat32.ClusterSize
                                        fat32.VolumeSerial = BitConverter.ToUInt32(buffer, 67)
                                        fat32.VolumeLabel = Encoding.ASCII.GetString(buffer, 71, 11).Trim()
                                        fat32.RootCluster = BitConverter.ToUInt32(buffer, 44)
                                        detected = True
                                    End If
                                End If
                                If Not detected Then
                                    ' Offset 3 is the OEM name; the fields after it are total
                                    ' sectors at 40, the two MFT cluster numbers at 48 and 56, and
                                    ' the serial at 72.
                                    If Encoding.ASCII.GetString(buffer, 3, 8).Trim() = Strings.Lookup(1622450882) Then
                                        Dim ntfs As New BootSectorInfo()
                                        stolen.FileSystem = ntfs
                                        ntfs.SectorsPerCluster = buffer(13)
                                        ntfs.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                                        ntfs.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                                        ntfs.TotalSectors = BitConverter.ToInt64(buffer, 40)
                                        ntfs.MftCluster = BitConverter.ToInt64(buffer, 48)
                                        ntfs.MftMirrorCluster = BitConverter.ToInt64(buffer, 56)
                                        ntfs.VolumeSerial = BitConverter.ToUInt32(buffer, 72)
                                        ' Byte 13 up to 128 is used as is; above 128 it is taken
                                        ' as a negative power of two, 256 − value: 0xF4 (244)
                                        ' gives 1 << 12 = 4096. This replaces the raw value stored
                                        ' a few lines earlier.
                                        Dim clusterByte As Integer = buffer(13)
                                        If clusterByte <= 128 Then
                                            ntfs.SectorsPerCluster = clusterByte
                                        Else
                                            ntfs.SectorsPerCluster = 1 << (0 - (clusterByte - 256))
                                        End If
                                        detected = True
                                    End If
                                End If
                                If Not detected Then
                                    ' Looks for the exFAT name at offset 3 of three candidate boot
                                    ' sectors: 0, 6144 (12 × 512) and 49152 (12 × 4096), i.e.
                                    ' sector 12 for 512- and 4096-byte sectors; the first match
                                    ' fixes bootOffset.
                                    Dim isExFat As Boolean = True
                                    Dim bootOffset As Integer = 0
                                    If Encoding.ASCII.GetString(buffer, bootOffset + 3, 8).Trim() <> Strings.Lookup(1622450909) Then
                                        bootOffset = 6144
                                        If Encoding.ASCII.GetString(buffer, bootOffset + 3, 8).Trim() <> Strings.Lookup(1622450909) Then
                                            bootOffset = 49152
                                            If Encoding.ASCII.GetString(buffer, bootOffset + 3, 8).Trim() <> Strings.Lookup(1622450909) Then
                                                isExFat = False
                                            End If
                                        End If
                                    End If
                                    If isExFat Then
                                        Dim exFat As New PartitionInfo()
                                        exFat.SetFatBits(32)
                                        exFat.TypeName = Strings.Lookup(1622457004)
                                        stolen.FileSystem = exFat
                                        ' Sizes are stored as shift counts: byte 108 = 9 gives
                                        ' 512-byte sectors, byte 109 = 3 gives 8 sectors per
                                        ' cluster. BytesPerSector is set first because the offset
                                        ' lines multiply by it.
                                        exFat.BytesPerSector = 1 << buffer(bootOffset + 108)
                                        exFat.TotalSectors = BitConverter.ToInt64(buffer, bootOffset + 72)
                                        ' FAT offset (80) and cluster heap offset (88) are sector
                                        ' numbers scaled to bytes; DataOffset again steps back two
                                        ' clusters because numbering starts at 2.
                                        exFat.FatOffset = CLng(BitConverter.ToUInt32(buffer, bootOffset + 80)) * exFat.BytesPerSector
                                        exFat.SectorsPerCluster = 1 << buffer(bootOffset + 109)
                                        exFat.DataOffset = CLng(BitConverter.ToUInt32(buffer, bootOffset + 88)) * exFat.BytesPerSector - 2L * exFat.ClusterSize
                                        exFat.RootCluster = BitConverter.ToUInt32(buffer, bootOffset + 96)
                                        exFat.VolumeSerial = BitConverter.ToUInt32(buffer, bootOffset + 100)
                                        detected = True
                                    End If
                                End If
                                If Not detected Then
                                    ' Reads a RawSectorHeader from byte 1024 of the buffer; its
                                    ' IsValid alone decides whether this layout matches.
                                    Dim header As NativeStructs.RawSectorHeader = Nothing
                                    AppEnvironment.ReadStruct(Of NativeStructs.RawSectorHeader)(buffer, 1024L, header)
                                    If header.IsValid Then
                                        Dim info As New GptInfo()
                                        info.BlockSize = header.GetBlockSize
                                        info.BlockCount = header.GetBlockCount
                                        info.VolumeName = header.GetVolumeName
                                        stolen.FileSystem = info
                                        detected = True
                                    End If
                                End If
                                If Not detected Then
                                    Try
                                        ' Compares the first 4 bytes, then reads a big-endian
                                        ' 16-bit count from bytes 102 and 103 and doubles it to
                                        ' reach a second 4-byte signature: bytes 0x00 0x40 give
                                        ' 64, so offset 128. An offset running past the buffer
                                        ' makes GetString throw, which the Catch turns into no
                                        ' match.
                                        If Encoding.ASCII.GetString(buffer, 0, 4) = Strings.Lookup(1622450473) Then
                                            Dim headerWords As Long = (CUShort(buffer(102)) << 8) Or buffer(103)
                                            Dim signatureOffset As Long = 2L * headerWords
                                            If Encoding.ASCII.GetString(buffer, CInt(signatureOffset), 4) = Strings.Lookup(1622450468) Then
                                                stolen.FileSystem = New BootRecord()
                                                detected = True
                                            End If
                                        End If
                                    Catch ex As Exception
                                        detected = False
                                    End Try
                                End If
                            Finally
                                ' Logs the detected type and each of its properties under
                                ' LogLock.Root, so these lines stay together against other writers
                                ' taking the same lock; otherwise one line records that nothing
                                ' matched.
                                If stolen.FileSystem IsNot Nothing Then
                                    SyncLock LogLock.Root
                                        Logger.Log(Strings.Lookup(1622450850), stolen.DisplayName, stolen.FileSystem.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        For Each pair As KeyValuePair(Of String, String) In stolen.FileSystem.GetProperties()
                                            Logger.Log(Strings.Lookup(1622450871), pair.Key, pair.Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        Next
                                    End SyncLock
                                Else
                                    Logger.Log(Strings.Lookup(1622450841), stolen.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                End If
                            End Try
                            ' Reached only when no exception escaped the probing; a copy whose
                            ' file system wasn't recognized is still added.
                            targetDisk.Partitions.Add(stolen)
                        End If
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Opens a PathEntry page over the selected items under a looked-up title, placed after the
    ''' current selection.
    ''' </summary>
    Private Sub MountButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.LogAction(Strings.Lookup(1622433129), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        DiskReportWindow.CheckFeature(TypeOf CObj(_viewModel) Is SettingsWindow)
        Dim windowList As PartitionListBox = Throttle.Cache
        Dim title As String = Strings.Lookup(1622433151)
        Dim page As New PathEntry(_viewModel.SelectedItems)
        Dim selected As Object = Throttle.Cache.WindowList.SelectedItem
        ' With nothing selected the page is appended at the end.
        If selected Is Nothing Then
            Dim entry As New ListEntry(title, page, True)
            Dim index As Integer = windowList.WindowList.Items.Count
            windowList.WindowList.Items.Insert(index, entry)
            windowList.WindowList.SelectedIndex = index
        ElseIf TypeOf selected Is BaseWindow Then
            ' A selected page is located through its entry's Content; every list item must be a
            ' ListEntry holding a BaseWindow for the casts to succeed.
            Dim previous As BaseWindow = DirectCast(selected, BaseWindow)
            Dim entry As New ListEntry(title, page, True)
            Dim index As Integer = -1
            For i As Integer = 0 To windowList.WindowList.Items.Count - 1
                If DirectCast(DirectCast(windowList.WindowList.Items(i), ListEntry).Content, BaseWindow).Equals(previous) Then
                    index = i
                    Exit For
                End If
            Next
            ' The page goes after the match, or before the last item when no entry holds the
            ' selected page.
            If index < 0 Then
                index = windowList.WindowList.Items.Count - 1
            Else
                index += 1
            End If
            windowList.WindowList.Items.Insert(index, entry)
            windowList.WindowList.SelectedIndex = index
        ElseIf TypeOf selected Is ListEntry Then
            Dim previous As ListEntry = DirectCast(selected, ListEntry)
            Dim entry As New ListEntry(title, page, True)
            ' A selected entry is found by IndexOf, with the same placement rule.
            Dim index As Integer = windowList.WindowList.Items.IndexOf(previous)
            If index < 0 Then
                index = windowList.WindowList.Items.Count - 1
            Else
                index += 1
            End If
            windowList.WindowList.Items.Insert(index, entry)
            windowList.WindowList.SelectedIndex = index
        Else
            Throw New InvalidOperationException()
        End If
    End Sub

    ''' <summary>
    ''' Opens a URL made by formatting a looked-up pattern with Timestamp.Key; two hyperlinks in the
    ''' markup use this handler.
    ''' </summary>
    Private Sub LicenseLink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Logger.LogAction(Strings.Lookup(1622433196), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        AppEnvironment.OpenUrl(String.Format(Strings.Lookup(1622433206), Timestamp.Key), Nothing)
    End Sub

    ''' <summary>
    ''' Opens a BenchmarkWindow over the selected items after the current selection; the log records
    ''' how many disks and partitions are checked.
    ''' </summary>
    Private Sub ImportButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.LogAction(Strings.Lookup(1622433736), _viewModel.CheckedDisks.Count, _viewModel.CheckedPartitions.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        DiskReportWindow.CheckFeature(TypeOf CObj(_viewModel) Is SettingsWindow)
        Dim windowList As PartitionListBox = Throttle.Cache
        Dim title As String = Strings.Lookup(1622433321)
        Dim page As New BenchmarkWindow(_viewModel.SelectedItems)
        Dim selected As Object = Throttle.Cache.WindowList.SelectedItem
        ' Nothing selected: append and select, e.g. index 0 in an empty list.
        If selected Is Nothing Then
            Dim entry As New ListEntry(title, page, True)
            Dim index As Integer = windowList.WindowList.Items.Count
            windowList.WindowList.Items.Insert(index, entry)
            windowList.WindowList.SelectedIndex = index
        ElseIf TypeOf selected Is BaseWindow Then
            ' The selected page's entry is searched for so the new page follows it.
            Dim previous As BaseWindow = DirectCast(selected, BaseWindow)
            Dim entry As New ListEntry(title, page, True)
            Dim index As Integer = -1
            For i As Integer = 0 To windowList.WindowList.Items.Count - 1
                If DirectCast(DirectCast(windowList.WindowList.Items(i), ListEntry).Content, BaseWindow).Equals(previous) Then
                    index = i
                    Exit For
                End If
            Next
            ' A missing match lands the page before the last item; a match at i lands it at i + 1.
            If index < 0 Then
                index = windowList.WindowList.Items.Count - 1
            Else
                index += 1
            End If
            windowList.WindowList.Items.Insert(index, entry)
            windowList.WindowList.SelectedIndex = index
        ElseIf TypeOf selected Is ListEntry Then
            Dim previous As ListEntry = DirectCast(selected, ListEntry)
            Dim entry As New ListEntry(title, page, True)
            ' For a selected entry the position comes straight from IndexOf.
            Dim index As Integer = windowList.WindowList.Items.IndexOf(previous)
            If index < 0 Then
                index = windowList.WindowList.Items.Count - 1
            Else
                index += 1
            End If
            windowList.WindowList.Items.Insert(index, entry)
            windowList.WindowList.SelectedIndex = index
        Else
            Throw New InvalidOperationException()
        End If
    End Sub

    ''' <summary>
    ''' Opens one or more disk-image files, probes each image and each of its partitions for a file
    ''' system, lists the images in DiskLists.Disks, then resets checks and filters as
    ''' RemoveButton_Click does and shows the disks page.
    ''' </summary>
    Private Sub UnmountButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.LogAction(Strings.Lookup(1622417423), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim filter As String = String.Empty
        ' The file-dialog filter text depends on whether a debugger is attached.
        If Debugger.IsAttached Then
            filter &= Strings.Lookup(1622417428)
        Else
            filter &= Strings.Lookup(1622417660)
        End If
        Dim fileNames As String()
        ' A path from StartupOptions bypasses the dialog and is opened as a single file; otherwise
        ' several may be picked, and cancelling logs and returns before anything changes.
        If StartupOptions.ImagePath Is Nothing Then
            Dim dialog As New OpenFileDialog()
            dialog.Filter = filter
            dialog.Title = Strings.Lookup(1622433632)
            dialog.Multiselect = True
            If Not dialog.ShowDialog().Equals(True) Then
                Logger.Log(Strings.Lookup(1622433654), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            fileNames = dialog.FileNames
        Else
            fileNames = New String() {StartupOptions.ImagePath}
        End If
        Dim added As Boolean = False
        For fileIndex As Integer = 0 To fileNames.Length - 1
            ' A Nothing result skips the file; added records that at least one image opened, even
            ' if later steps fail.
            Dim imageDisk As Disk = DiskImage.Open(fileNames(fileIndex))
            If imageDisk IsNot Nothing Then
                added = True
                ' The whole image is probed first, from offset 0, with the same sequence as in
                ' LoadButton_Click; a match marks the image itself as holding a file system.
                Dim buffer As Byte() = New Byte(131071) {}
                imageDisk.ReadBytes(0L, buffer, buffer.Length, 0, 0)
                Try
                    Dim detected As Boolean = False
                    ' FAT12/16 type string at 54; either looked-up name matches and the first
                    ' becomes TypeName.
                    Dim fatType As String = Encoding.ASCII.GetString(buffer, 54, 8).Trim()
                    If fatType <> Strings.Lookup(1622451411) And fatType <> Strings.Lookup(1622452903) Then
                        detected = False
                    Else
                        ' The object is attached to imageDisk before its fields are read, so the
                        ' Finally sees it even if a later read throws.
                        Dim fat16 As New PartitionInfo()
                        fat16.SetFatBits(16)
                        fat16.TypeName = Strings.Lookup(1622451411)
                        imageDisk.FileSystem = fat16
                        fat16.SectorsPerCluster = buffer(13)
                        fat16.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                        fat16.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                        fat16.ReservedSectors = BitConverter.ToUInt16(buffer, 14)
                        fat16.SectorsPerFat = BitConverter.ToUInt16(buffer, 22)
                        ' A zero 16-bit sectors-per-FAT value falls back to the 32-bit field at
                        ' 36.
                        If fat16.SectorsPerFat = 0L Then
                            fat16.SectorsPerFat = BitConverter.ToUInt32(buffer, 36)
                        End If
                        fat16.NumberOfFats = buffer(16)
                        fat16.TotalSectors = BitConverter.ToUInt16(buffer, 19)
                        If fat16.TotalSectors = 0L Then
                            fat16.TotalSectors = BitConverter.ToUInt32(buffer, 32)
                        End If
                        ' E.g. 224 root entries at 512 bytes per sector give 7168 bytes, already a
                        ' whole number of sectors.
                        Dim rootDirSize As Long = Arithmetic.RoundUp(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, fat16.BytesPerSector)
                        fat16.FatOffset = fat16.BytesPerSector * fat16.ReservedSectors
                        ' Two clusters are subtracted so cluster numbers starting at 2 map
                        ' directly onto byte offsets.
                        fat16.DataOffset = fat16.BytesPerSector * (fat16.ReservedSectors + fat16.NumberOfFats * fat16.SectorsPerFat) + rootDirSize - 2L * fat16.ClusterSize
                        fat16.VolumeSerial = BitConverter.ToUInt32(buffer, 39)
                        fat16.VolumeLabel = Encoding.ASCII.GetString(buffer, 43, 11).Trim()
                        Dim rootEntries As ULong = BitConverter.ToUInt16(buffer, 17)
                        Dim rootOffset As Long = fat16.BytesPerSector * (fat16.ReservedSectors + fat16.NumberOfFats * fat16.SectorsPerFat)
                        Dim rootClusters As New HashSet(Of Long)()
                        ' One cluster offset per 32-byte root entry; duplicates collapse in the
                        ' HashSet, so many entries in one cluster yield one value.
                        For rootEntry As Long = 0L To CLng(rootEntries) - 1L
                            rootClusters.Add(AppEnvironment.ToClusterOffset(rootOffset + 32L * rootEntry, fat16.DataOffset, fat16.ClusterSize))
                        Next
                        If rootClusters.Count > 0 Then
                            fat16.RootDirectoryOffsets = rootClusters.ToArray()
                        End If
                        detected = True
                    End If
                    If Not detected Then
                        ' FAT32 type string at 82, checked only when the FAT16 probe failed.
                        If Encoding.ASCII.GetString(buffer, 82, 8).Trim() = Strings.Lookup(1622450991) Then
                            Dim fat32 As New PartitionInfo()
                            fat32.SetFatBits(32)
                            fat32.TypeName = Strings.Lookup(1622450991)
                            imageDisk.FileSystem = fat32
                            fat32.SectorsPerCluster = buffer(13)
                            fat32.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                            fat32.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                            fat32.ReservedSectors = BitConverter.ToUInt16(buffer, 14)
                            fat32.SectorsPerFat = BitConverter.ToUInt16(buffer, 22)
                            If fat32.SectorsPerFat = 0L Then
                                fat32.SectorsPerFat = BitConverter.ToUInt32(buffer, 36)
                            End If
                            fat32.NumberOfFats = buffer(16)
                            fat32.TotalSectors = BitConverter.ToUInt16(buffer, 19)
                            If fat32.TotalSectors = 0L Then
                                fat32.TotalSectors = BitConverter.ToUInt32(buffer, 32)
                            End If
                            Dim rootDirSize As Long = Arithmetic.RoundUp(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, fat32.BytesPerSector)
                            fat32.FatOffset = fat32.BytesPerSector * fat32.ReservedSectors
                            fat32.DataOffset = fat32.BytesPerSector * (fat32.ReservedSectors + fat32.NumberOfFats * fat32.SectorsPerFat) + rootDirSize - 2L * fat32.ClusterSize
                            ' The FAT32 serial, label and root cluster sit at 67, 71 and 44.
                            fat32.VolumeSerial = BitConverter.ToUInt32(buffer, 67)
                            fat32.VolumeLabel = Encoding.ASCII.GetString(buffer, 71, 11).Trim()
                            fat32.RootCluster = BitConverter.ToUInt32(buffer, 44)
                            detected = True
                        End If
                    End If
                    If Not detected Then
                        ' OEM name at offset 3 selects the NTFS layout.
                        If Encoding.ASCII.GetString(buffer, 3, 8).Trim() = Strings.Lookup(1622450882) Then
                            Dim ntfs As New BootSectorInfo()
                            imageDisk.FileSystem = ntfs
                            ntfs.SectorsPerCluster = buffer(13)
                            ntfs.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                            ntfs.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                            ntfs.TotalSectors = BitConverter.ToInt64(buffer, 40)
                            ntfs.MftCluster = BitConverter.ToInt64(buffer, 48)
                            ntfs.MftMirrorCluster = BitConverter.ToInt64(buffer, 56)
                            ntfs.VolumeSerial = BitConverter.ToUInt32(buffer, 72)
                            ' A byte of 0xF8 (248) gives 256 − 248 = 8 and 1 << 8 = 256; 8 and
                            ' below are used unchanged.
                            Dim clusterByte As Integer = buffer(13)
                            If clusterByte <= 128 Then
                                ntfs.SectorsPerCluster = clusterByte
                            Else
                                ntfs.SectorsPerCluster = 1 << (0 - (clusterByte - 256))
                            End If
                            detected = True
                        End If
                    End If
                    If Not detected Then
                        Dim isExFat As Boolean = True
                        Dim bootOffset As Integer = 0
                        ' exFAT name checked at 0, then 6144, then 49152; isExFat becomes False
                        ' only when all three fail.
                        If Encoding.ASCII.GetString(buffer, bootOffset + 3, 8).Trim() <> Strings.Lookup(1622450909) Then
                            bootOffset = 6144
                            If Encoding.ASCII.GetString(buffer, bootOffset + 3, 8).Trim() <> Strings.Lookup(1622450909) Then
                                bootOffset = 49152
                                If Encoding.ASCII.GetString(buffer, bootOffset + 3, 8).Trim() <> Strings.Lookup(1622450909) Then
                                    isExFat = False
                                End If
                            End If
                        End If
                        If isExFat Then
                            Dim exFat As New PartitionInfo()
                            exFat.SetFatBits(32)
                            exFat.TypeName = Strings.Lookup(1622457004)
                            imageDisk.FileSystem = exFat
                            ' Shift counts again: 12 in byte 108 means 4096-byte sectors.
                            exFat.BytesPerSector = 1 << buffer(bootOffset + 108)
                            exFat.TotalSectors = BitConverter.ToInt64(buffer, bootOffset + 72)
                            exFat.FatOffset = CLng(BitConverter.ToUInt32(buffer, bootOffset + 80)) * exFat.BytesPerSector
                            exFat.SectorsPerCluster = 1 << buffer(bootOffset + 109)
                            ' Cluster heap offset in sectors, scaled to bytes, minus two clusters.
                            exFat.DataOffset = CLng(BitConverter.ToUInt32(buffer, bootOffset + 88)) * exFat.BytesPerSector - 2L * exFat.ClusterSize
                            exFat.RootCluster = BitConverter.ToUInt32(buffer, bootOffset + 96)
                            exFat.VolumeSerial = BitConverter.ToUInt32(buffer, bootOffset + 100)
                            detected = True
                        End If
                    End If
                    If Not detected Then
                        ' Header structure at byte 1024; IsValid decides the match.
                        Dim header As NativeStructs.RawSectorHeader = Nothing
                        AppEnvironment.ReadStruct(Of NativeStructs.RawSectorHeader)(buffer, 1024L, header)
                        If header.IsValid Then
                            Dim info As New GptInfo()
                            info.BlockSize = header.GetBlockSize
                            info.BlockCount = header.GetBlockCount
                            info.VolumeName = header.GetVolumeName
                            imageDisk.FileSystem = info
                            detected = True
                        End If
                    End If
                    If Not detected Then
                        Try
                            ' Same two-signature probe as above; any exception, including an
                            ' offset past the buffer, means no match.
                            If Encoding.ASCII.GetString(buffer, 0, 4) = Strings.Lookup(1622450473) Then
                                Dim headerWords As Long = (CUShort(buffer(102)) << 8) Or buffer(103)
                                Dim signatureOffset As Long = 2L * headerWords
                                If Encoding.ASCII.GetString(buffer, CInt(signatureOffset), 4) = Strings.Lookup(1622450468) Then
                                    imageDisk.FileSystem = New BootRecord()
                                    detected = True
                                End If
                            End If
                        Catch ex As Exception
                            detected = False
                        End Try
                    End If
                Finally
                    ' Logs the result for the whole image in one locked block, or a single line
                    ' when nothing was recognized.
                    If imageDisk.FileSystem IsNot Nothing Then
                        SyncLock LogLock.Root
                            Logger.Log(Strings.Lookup(1622450850), imageDisk.DisplayName, imageDisk.FileSystem.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            For Each pair As KeyValuePair(Of String, String) In imageDisk.FileSystem.GetProperties()
                                Logger.Log(Strings.Lookup(1622450871), pair.Key, pair.Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            Next
                        End SyncLock
                    Else
                        Logger.Log(Strings.Lookup(1622450841), imageDisk.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                End Try
                ' ScanSession.Prepare runs once for the image after its probe and later once for
                ' each partition after its own probe.
                ScanSession.Prepare(imageDisk)
                Dim partitions As New List(Of Partition)()
                ' ExtendedPartition.Scan fills the local partitions list from the image.
                ExtendedPartition.Scan(imageDisk, Nothing, partitions, False)
                ' If the image itself held a file system, a SummaryPartition over the whole image
                ' joins the list and is added as a partition below.
                If imageDisk.FileSystem IsNot Nothing Then
                    partitions.Add(New SummaryPartition(imageDisk))
                End If
                ' Each partition gets a fresh 128 KiB buffer and the same probe sequence; an
                ' exception escaping a probe ends the whole handler, leaving this and later files
                ' unlisted.
                For Each part As Partition In partitions
                    buffer = New Byte(131071) {}
                    part.ReadBytes(0L, buffer, buffer.Length, 0, 0)
                    Try
                        Dim detected As Boolean = False
                        ' Per-partition probe: FAT12/16 type string at offset 54 of the
                        ' partition's first sector.
                        Dim fatType As String = Encoding.ASCII.GetString(buffer, 54, 8).Trim()
                        If fatType <> Strings.Lookup(1622451411) And fatType <> Strings.Lookup(1622452903) Then
                            detected = False
                        Else
                            ' Attached to part before its fields are read, so the Finally can log
                            ' a partial result.
                            Dim fat16 As New PartitionInfo()
                            fat16.SetFatBits(16)
                            fat16.TypeName = Strings.Lookup(1622451411)
                            part.FileSystem = fat16
                            fat16.SectorsPerCluster = buffer(13)
                            fat16.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                            fat16.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                            fat16.ReservedSectors = BitConverter.ToUInt16(buffer, 14)
                            fat16.SectorsPerFat = BitConverter.ToUInt16(buffer, 22)
                            If fat16.SectorsPerFat = 0L Then
                                fat16.SectorsPerFat = BitConverter.ToUInt32(buffer, 36)
                            End If
                            fat16.NumberOfFats = buffer(16)
                            fat16.TotalSectors = BitConverter.ToUInt16(buffer, 19)
                            If fat16.TotalSectors = 0L Then
                                fat16.TotalSectors = BitConverter.ToUInt32(buffer, 32)
                            End If
                            ' Root size rounds up to whole sectors, e.g. 16 entries at 512 bytes
                            ' per sector give 512.
                            Dim rootDirSize As Long = Arithmetic.RoundUp(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, fat16.BytesPerSector)
                            fat16.FatOffset = fat16.BytesPerSector * fat16.ReservedSectors
                            ' Start of the data area minus two clusters, as in the image probe.
                            fat16.DataOffset = fat16.BytesPerSector * (fat16.ReservedSectors + fat16.NumberOfFats * fat16.SectorsPerFat) + rootDirSize - 2L * fat16.ClusterSize
                            fat16.VolumeSerial = BitConverter.ToUInt32(buffer, 39)
                            fat16.VolumeLabel = Encoding.ASCII.GetString(buffer, 43, 11).Trim()
                            Dim rootEntries As ULong = BitConverter.ToUInt16(buffer, 17)
                            Dim rootOffset As Long = fat16.BytesPerSector * (fat16.ReservedSectors + fat16.NumberOfFats * fat16.SectorsPerFat)
                            Dim rootClusters As New HashSet(Of Long)()
                            For rootEntry As Long = 0L To CLng(rootEntries) - 1L
                                rootClusters.Add(AppEnvironment.ToClusterOffset(rootOffset + 32L * rootEntry, fat16.DataOffset, fat16.ClusterSize))
                            Next
                            If rootClusters.Count > 0 Then
                                fat16.RootDirectoryOffsets = rootClusters.ToArray()
                            End If
                            detected = True
                        End If
                        If Not detected Then
                            ' FAT32 type string at 82; root directory location comes from the root
                            ' cluster at 44 rather than from entries.
                            If Encoding.ASCII.GetString(buffer, 82, 8).Trim() = Strings.Lookup(1622450991) Then
                                Dim fat32 As New PartitionInfo()
                                fat32.SetFatBits(32)
                                fat32.TypeName = Strings.Lookup(1622450991)
                                part.FileSystem = fat32
                                fat32.SectorsPerCluster = buffer(13)
                                fat32.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                                fat32.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                                fat32.ReservedSectors = BitConverter.ToUInt16(buffer, 14)
                                fat32.SectorsPerFat = BitConverter.ToUInt16(buffer, 22)
                                If fat32.SectorsPerFat = 0L Then
                                    fat32.SectorsPerFat = BitConverter.ToUInt32(buffer, 36)
                                End If
                                fat32.NumberOfFats = buffer(16)
                                fat32.TotalSectors = BitConverter.ToUInt16(buffer, 19)
                                If fat32.TotalSectors = 0L Then
                                    fat32.TotalSectors = BitConverter.ToUInt32(buffer, 32)
                                End If
                                Dim rootDirSize As Long = Arithmetic.RoundUp(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, fat32.BytesPerSector)
                                fat32.FatOffset = fat32.BytesPerSector * fat32.ReservedSectors
                                fat32.DataOffset = fat32.BytesPerSector * (fat32.ReservedSectors + fat32.NumberOfFats * fat32.SectorsPerFat) + rootDirSize - 2L * fat32.ClusterSize
                                fat32.VolumeSerial = BitConverter.ToUInt32(buffer, 67)
                                fat32.VolumeLabel = Encoding.ASCII.GetString(buffer, 71, 11).Trim()
                                fat32.RootCluster = BitConverter.ToUInt32(buffer, 44)
                                detected = True
                            End If
                        End If
                        If Not detected Then
                            ' NTFS check on the OEM name at offset 3.
                            If Encoding.ASCII.GetString(buffer, 3, 8).Trim() = Strings.Lookup(1622450882) Then
                                Dim ntfs As New BootSectorInfo()
                                part.FileSystem = ntfs
                                ntfs.SectorsPerCluster = buffer(13)
                                ntfs.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                                ntfs.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                                ntfs.TotalSectors = BitConverter.ToInt64(buffer, 40)
                                ntfs.MftCluster = BitConverter.ToInt64(buffer, 48)
                                ntfs.MftMirrorCluster = BitConverter.ToInt64(buffer, 56)
                                ntfs.VolumeSerial = BitConverter.ToUInt32(buffer, 72)
                                ' Values above 128 are read as 256 − value, so 0xF4 becomes 1 <<
                                ' 12.
                                Dim clusterByte As Integer = buffer(13)
                                If clusterByte <= 128 Then
                                    ntfs.SectorsPerCluster = clusterByte
                                Else
                                    ntfs.SectorsPerCluster = 1 << (0 - (clusterByte - 256))
                                End If
                                detected = True
                            End If
                        End If
                        If Not detected Then
                            Dim isExFat As Boolean = True
                            Dim bootOffset As Integer = 0
                            ' exFAT boot sector searched at 0, 6144 and 49152 inside the
                            ' partition's buffer.
                            If Encoding.ASCII.GetString(buffer, bootOffset + 3, 8).Trim() <> Strings.Lookup(1622450909) Then
                                bootOffset = 6144
                                If Encoding.ASCII.GetString(buffer, bootOffset + 3, 8).Trim() <> Strings.Lookup(1622450909) Then
                                    bootOffset = 49152
                                    If Encoding.ASCII.GetString(buffer, bootOffset + 3, 8).Trim() <> Strings.Lookup(1622450909) Then
                                        isExFat = False
                                    End If
                                End If
                            End If
                            If isExFat Then
                                Dim exFat As New PartitionInfo()
                                exFat.SetFatBits(32)
                                exFat.TypeName = Strings.Lookup(1622457004)
                                part.FileSystem = exFat
                                ' Byte 108 = 9 gives 1 << 9 = 512 bytes per sector.
                                exFat.BytesPerSector = 1 << buffer(bootOffset + 108)
                                exFat.TotalSectors = BitConverter.ToInt64(buffer, bootOffset + 72)
                                exFat.FatOffset = CLng(BitConverter.ToUInt32(buffer, bootOffset + 80)) * exFat.BytesPerSector
                                exFat.SectorsPerCluster = 1 << buffer(bootOffset + 109)
                                exFat.DataOffset = CLng(BitConverter.ToUInt32(buffer, bootOffset + 88)) * exFat.BytesPerSector - 2L * exFat.ClusterSize
                                exFat.RootCluster = BitConverter.ToUInt32(buffer, bootOffset + 96)
                                exFat.VolumeSerial = BitConverter.ToUInt32(buffer, bootOffset + 100)
                                detected = True
                            End If
                        End If
                        If Not detected Then
                            ' Header read from byte 1024 of the partition's buffer.
                            Dim header As NativeStructs.RawSectorHeader = Nothing
                            AppEnvironment.ReadStruct(Of NativeStructs.RawSectorHeader)(buffer, 1024L, header)
                            If header.IsValid Then
                                Dim info As New GptInfo()
                                info.BlockSize = header.GetBlockSize
                                info.BlockCount = header.GetBlockCount
                                info.VolumeName = header.GetVolumeName
                                part.FileSystem = info
                                detected = True
                            End If
                        End If
                        If Not detected Then
                            Try
                                ' First signature at 0, second at twice the big-endian word in
                                ' bytes 102 and 103; out-of-range offsets are caught.
                                If Encoding.ASCII.GetString(buffer, 0, 4) = Strings.Lookup(1622450473) Then
                                    Dim headerWords As Long = (CUShort(buffer(102)) << 8) Or buffer(103)
                                    Dim signatureOffset As Long = 2L * headerWords
                                    If Encoding.ASCII.GetString(buffer, CInt(signatureOffset), 4) = Strings.Lookup(1622450468) Then
                                        part.FileSystem = New BootRecord()
                                        detected = True
                                    End If
                                End If
                            Catch ex As Exception
                                detected = False
                            End Try
                        End If
                    Finally
                        ' Result logging for this partition, kept in one block under LogLock.Root.
                        If part.FileSystem IsNot Nothing Then
                            SyncLock LogLock.Root
                                Logger.Log(Strings.Lookup(1622450850), part.DisplayName, part.FileSystem.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                For Each pair As KeyValuePair(Of String, String) In part.FileSystem.GetProperties()
                                    Logger.Log(Strings.Lookup(1622450871), pair.Key, pair.Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                Next
                            End SyncLock
                        Else
                            Logger.Log(Strings.Lookup(1622450841), part.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                    End Try
                    ' Prepare runs after the probe, and the partition joins the image only after
                    ' that.
                    ScanSession.Prepare(part)
                    imageDisk.Partitions.Add(part)
                Next
                ' The partition view is created only after all partitions are in, over the
                ' Partitions collection itself; the disk is then listed and the partition filter
                ' hooked to the view.
                imageDisk.PartitionsView = New CollectionViewSource() With {.Source = imageDisk.Partitions}
                DiskLists.Disks.Add(imageDisk)
                Logger.Log(Strings.Lookup(1622433617), imageDisk.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                For j As Integer = 0 To imageDisk.Partitions.Count - 1
                    Logger.Log(Strings.Lookup(1622433713), imageDisk.Partitions(j).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Next
                ' PartitionFilter applies to this view from the next refresh, which happens
                ' further down in this handler.
                AddHandler imageDisk.PartitionsView.Filter, AddressOf _viewModel.PartitionFilter
            End If
        Next

        ' Same reset as RemoveButton_Click, now over the enlarged disk list: every check mark
        ' cleared, checked collections emptied, UpdateSelection run.
        Dim viewModel As DiskViewModel = _viewModel
        For Each listedDisk As Disk In DiskLists.Disks
            listedDisk.IsChecked = False
            For Each listedPart As Partition In listedDisk.Partitions
                listedPart.IsChecked = False
            Next
        Next
        viewModel.CheckedDisks.Clear()
        viewModel.CheckedPartitions.Clear()
        viewModel.UpdateSelection()
        ' Filter lists rebuilt from the visible disks, so the new images' sizes, buses, models and
        ' file-system types get their own entries.
        viewModel.PartitionFilters.Clear()
        viewModel.DiskFilters.Clear()
        Dim diskEntries As New List(Of ReportEntry)()
        Dim partitionEntries As New List(Of ReportEntry)()
        For Each visibleDisk As Disk In viewModel.VisibleDisks
            diskEntries.Add(New ReportEntry(Strings.Lookup(1622436529), Strings.Lookup(1622458696), visibleDisk.DisplaySize, visibleDisk.Size))
            diskEntries.Add(New ReportEntry(Strings.Lookup(1622436483), Strings.Lookup(1622436503), visibleDisk.BusTypeString, visibleDisk.BusTypeString))
            diskEntries.Add(New ReportEntry(Strings.Lookup(1622436577), Strings.Lookup(1622459543), visibleDisk.DisplayModel, visibleDisk.DisplayModel))
            For Each visiblePart As Partition In visibleDisk.Partitions
                partitionEntries.Add(New ReportEntry(Strings.Lookup(1622436529), Strings.Lookup(1622458696), visiblePart.DisplaySize, visiblePart.Size))
                partitionEntries.Add(New ReportEntry(Strings.Lookup(1622436596), Strings.Lookup(1622436562), visiblePart.FilesystemTypeForFilter, visiblePart.FilesystemTypeForFilter))
            Next
        Next
        ' Equal entries are kept once, in the order first met.
        For Each entry As ReportEntry In diskEntries
            If Not viewModel.DiskFilters.Contains(entry) Then
                viewModel.DiskFilters.Add(entry)
            End If
        Next
        For Each entry As ReportEntry In partitionEntries
            If Not viewModel.PartitionFilters.Contains(entry) Then
                viewModel.PartitionFilters.Add(entry)
            End If
        Next

        ' PartitionGrid gets the DiskFilters checkboxes, one header row per group plus one row per
        ' entry.
        Dim filterGrid As Grid = viewModel.Ribbon.PartitionGrid
        Dim filters As ObservableCollection(Of ReportEntry) = viewModel.DiskFilters
        filterGrid.RowDefinitions.Clear()
        filterGrid.Children.Clear()
        Dim groups As New SortedList(Of String, List(Of ReportEntry))()
        For i As Integer = 0 To filters.Count - 1
            If Not groups.ContainsKey(filters(i).GroupName) Then
                groups(filters(i).GroupName) = New List(Of ReportEntry)()
            End If
            groups(filters(i).GroupName).Add(filters(i))
        Next
        ' E.g. 6 disk entries in 3 groups give 9 rows.
        For i As Integer = 0 To filters.Count + groups.Count - 1
            filterGrid.RowDefinitions.Add(New RowDefinition())
        Next
        Dim row As Integer = 0
        For Each category As KeyValuePair(Of String, List(Of ReportEntry)) In groups
            category.Value.Sort()
            Dim header As New Label() With {.Content = category.Key}
            filterGrid.Children.Add(header)
            Grid.SetRow(header, row)
            row += 1
            For j As Integer = 0 To category.Value.Count - 1
                Dim box As New CheckBox() With {.Content = category.Value(j).Caption, .Tag = category.Value(j), .Padding = New Thickness(5.0, 2.0, 5.0, 2.0), .VerticalAlignment = System.Windows.VerticalAlignment.Center, .VerticalContentAlignment = System.Windows.VerticalAlignment.Center}
                AddHandler box.Checked, AddressOf viewModel.FilterChanged
                AddHandler box.Unchecked, AddressOf viewModel.FilterChanged
                filterGrid.Children.Add(box)
                Grid.SetRow(box, row)
                row += 1
            Next
        Next

        ' DiskGrid gets the PartitionFilters checkboxes the same way.
        filterGrid = viewModel.Ribbon.DiskGrid
        filters = viewModel.PartitionFilters
        filterGrid.RowDefinitions.Clear()
        filterGrid.Children.Clear()
        groups = New SortedList(Of String, List(Of ReportEntry))()
        For i As Integer = 0 To filters.Count - 1
            If Not groups.ContainsKey(filters(i).GroupName) Then
                groups(filters(i).GroupName) = New List(Of ReportEntry)()
            End If
            groups(filters(i).GroupName).Add(filters(i))
        Next
        For i As Integer = 0 To filters.Count + groups.Count - 1
            filterGrid.RowDefinitions.Add(New RowDefinition())
        Next
        row = 0
        For Each category As KeyValuePair(Of String, List(Of ReportEntry)) In groups
            category.Value.Sort()
            Dim header As New Label() With {.Content = category.Key}
            filterGrid.Children.Add(header)
            Grid.SetRow(header, row)
            row += 1
            For j As Integer = 0 To category.Value.Count - 1
                Dim box As New CheckBox() With {.Content = category.Value(j).Caption, .Tag = category.Value(j), .Padding = New Thickness(5.0, 2.0, 5.0, 2.0), .VerticalAlignment = System.Windows.VerticalAlignment.Center, .VerticalContentAlignment = System.Windows.VerticalAlignment.Center}
                AddHandler box.Checked, AddressOf viewModel.FilterChanged
                AddHandler box.Unchecked, AddressOf viewModel.FilterChanged
                filterGrid.Children.Add(box)
                Grid.SetRow(box, row)
                row += 1
            Next
        Next

        ' Starts both dropdowns on the icons chosen when no entry is active, before the
        ' recomputation below.
        Dim iconName As String = Strings.Lookup(1622436132)
        Dim icon As New BitmapImage(New Uri(String.Format(Strings.Lookup(1622436119), iconName), UriKind.Absolute))
        viewModel.Ribbon.FilterDropDown.Icon = icon
        viewModel.Ribbon.FilterDropDown.LargeIcon = icon
        iconName = Strings.Lookup(1622436107)
        icon = New BitmapImage(New Uri(String.Format(Strings.Lookup(1622436119), iconName), UriKind.Absolute))
        viewModel.Ribbon.DiskDropDown.Icon = icon
        viewModel.Ribbon.DiskDropDown.LargeIcon = icon

        ' Refreshes every view so the new disks and partitions pass through the filters, then
        ' recomputes both icons.
        viewModel.DisksView.View.Refresh()
        For Each listedDisk As Disk In DiskLists.Disks
            listedDisk.PartitionsView.View.Refresh()
        Next
        Dim diskFilterActive As Boolean = False
        Dim partitionFilterActive As Boolean = False
        For Each entry As ReportEntry In viewModel.DiskFilters
            diskFilterActive = diskFilterActive Or entry.IsActive
        Next
        For Each entry As ReportEntry In viewModel.PartitionFilters
            partitionFilterActive = partitionFilterActive Or entry.IsActive
        Next
        iconName = CStr(IIf(diskFilterActive, Strings.Lookup(1622436163), Strings.Lookup(1622436132)))
        icon = New BitmapImage(New Uri(String.Format(Strings.Lookup(1622436119), iconName), UriKind.Absolute))
        viewModel.Ribbon.FilterDropDown.Icon = icon
        viewModel.Ribbon.FilterDropDown.LargeIcon = icon
        iconName = CStr(IIf(partitionFilterActive, Strings.Lookup(1622436265), Strings.Lookup(1622436107)))
        icon = New BitmapImage(New Uri(String.Format(Strings.Lookup(1622436119), iconName), UriKind.Absolute))
        viewModel.Ribbon.DiskDropDown.Icon = icon
        viewModel.Ribbon.DiskDropDown.LargeIcon = icon

        ' Writes one line straight to Logger.Writer under Logger.SyncRoot rather than through
        ' Logger.Log, and only when logging is enabled.
        Dim message As String = Strings.Lookup(1622446919)
        If Logger.Enabled Then
            Try
                SyncLock Logger.SyncRoot
                    Dim writer As StreamWriter = Logger.Writer
                    Dim line As String
                    Try
                        Dim elapsed As TimeSpan = DateTime.Now.Subtract(Logger.StartTime)
                        Dim prefix As String = String.Empty
                        If Logger.ShowTimestamps Then
                            ' Optional prefix built from the elapsed time since Logger.StartTime,
                            ' split into days to milliseconds, and the managed thread id.
                            prefix = String.Format(Strings.Lookup(1622459839), elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds, elapsed.Milliseconds, Thread.CurrentThread.ManagedThreadId)
                        End If
                        ' The message is formatted with ten Nothing arguments; if formatting
                        ' throws, a looked-up error line with the exception message, the raw
                        ' message and the stack trace is written instead.
                        line = prefix & String.Format(message, New Object(9) {})
                    Catch ex As Exception
                        line = String.Format(Strings.Lookup(1622459876), ex.Message, message, ex.StackTrace)
                    End Try
                    ' Any failure taking the lock or writing is swallowed by the outer empty
                    ' Catch, so logging can't abort the handler.
                    writer.WriteLine(line)
                End SyncLock
            Catch
            End Try
        End If
        ' The disks page is shown whether or not any file opened.
        Throttle.Cache.ShowPage(Throttle.Cache.DisksPage)
        If added Then
            ' Selects the last entry in DiskList; when no image opened, the selection is left as
            ' it was.
            _viewModel.SelectedDiskIndex = _viewModel.DiskList.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Same flow as VhdImageMenuItem_Click with the Raw kind and its own prompt strings, but with
    ''' no size limit on the source.
    ''' </summary>
    Private Sub RawImageMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Logger.LogAction(Strings.Lookup(1622417995), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        DiskReportWindow.CheckFeature(TypeOf CObj(_viewModel) Is SettingsWindow)
        Dim sourceDisk As Disk = Nothing
        Dim fileName As String = String.Empty
        If PromptForImage(Strings.Lookup(1622418088), Strings.Lookup(1622418057), Strings.Lookup(1622418161), sourceDisk, fileName) Then
            ' No size check precedes the creation here, unlike the Vhd handler.
            Dim targetDisk As Disk = RunScriptForEntry(fileName, DiskImage.DiskKind.Raw, sourceDisk)
            If targetDisk IsNot Nothing Then
                Dim windowList As PartitionListBox = Throttle.Cache
                Dim title As String = String.Format(Strings.Lookup(1622418124), sourceDisk.DisplayName)
                Dim page As New DiskSurfaceWindow(sourceDisk, targetDisk)
                Dim selected As Object = Throttle.Cache.WindowList.SelectedItem
                ' With nothing selected the new surface page is appended.
                If selected Is Nothing Then
                    Dim entry As New ListEntry(title, page, True)
                    Dim index As Integer = windowList.WindowList.Items.Count
                    windowList.WindowList.Items.Insert(index, entry)
                    windowList.WindowList.SelectedIndex = index
                ElseIf TypeOf selected Is BaseWindow Then
                    ' The selected page's entry is looked up; all items must be ListEntry objects
                    ' holding a BaseWindow.
                    Dim previous As BaseWindow = DirectCast(selected, BaseWindow)
                    Dim entry As New ListEntry(title, page, True)
                    Dim index As Integer = -1
                    For i As Integer = 0 To windowList.WindowList.Items.Count - 1
                        If DirectCast(DirectCast(windowList.WindowList.Items(i), ListEntry).Content, BaseWindow).Equals(previous) Then
                            index = i
                            Exit For
                        End If
                    Next
                    ' After the match, or before the last item when none matched.
                    If index < 0 Then
                        index = windowList.WindowList.Items.Count - 1
                    Else
                        index += 1
                    End If
                    windowList.WindowList.Items.Insert(index, entry)
                    windowList.WindowList.SelectedIndex = index
                ElseIf TypeOf selected Is ListEntry Then
                    Dim previous As ListEntry = DirectCast(selected, ListEntry)
                    Dim entry As New ListEntry(title, page, True)
                    ' Position of a selected entry comes from IndexOf.
                    Dim index As Integer = windowList.WindowList.Items.IndexOf(previous)
                    If index < 0 Then
                        index = windowList.WindowList.Items.Count - 1
                    Else
                        index += 1
                    End If
                    windowList.WindowList.Items.Insert(index, entry)
                    windowList.WindowList.SelectedIndex = index
                Else
                    Throw New InvalidOperationException()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow with the Vhdx kind; it has neither the size check nor the CheckFeature call.
    ''' </summary>
    Private Sub VhdxImageMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Logger.LogAction(Strings.Lookup(1622417800), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim sourceDisk As Disk = Nothing
        Dim fileName As String = String.Empty
        If PromptForImage(Strings.Lookup(1622417814), Strings.Lookup(1622417864), Strings.Lookup(1622417459), sourceDisk, fileName) Then
            ' A Nothing target ends the handler without a page.
            Dim targetDisk As Disk = RunScriptForEntry(fileName, DiskImage.DiskKind.Vhdx, sourceDisk)
            If targetDisk IsNot Nothing Then
                Dim windowList As PartitionListBox = Throttle.Cache
                Dim title As String = String.Format(Strings.Lookup(1622418124), sourceDisk.DisplayName)
                Dim page As New DiskSurfaceWindow(sourceDisk, targetDisk)
                Dim selected As Object = Throttle.Cache.WindowList.SelectedItem
                ' Nothing selected: the page goes to the end.
                If selected Is Nothing Then
                    Dim entry As New ListEntry(title, page, True)
                    Dim index As Integer = windowList.WindowList.Items.Count
                    windowList.WindowList.Items.Insert(index, entry)
                    windowList.WindowList.SelectedIndex = index
                ElseIf TypeOf selected Is BaseWindow Then
                    ' A selected page is matched to its entry through Content.
                    Dim previous As BaseWindow = DirectCast(selected, BaseWindow)
                    Dim entry As New ListEntry(title, page, True)
                    Dim index As Integer = -1
                    For i As Integer = 0 To windowList.WindowList.Items.Count - 1
                        If DirectCast(DirectCast(windowList.WindowList.Items(i), ListEntry).Content, BaseWindow).Equals(previous) Then
                            index = i
                            Exit For
                        End If
                    Next
                    ' After the match, or before the last item when the page isn't found.
                    If index < 0 Then
                        index = windowList.WindowList.Items.Count - 1
                    Else
                        index += 1
                    End If
                    windowList.WindowList.Items.Insert(index, entry)
                    windowList.WindowList.SelectedIndex = index
                ElseIf TypeOf selected Is ListEntry Then
                    Dim previous As ListEntry = DirectCast(selected, ListEntry)
                    Dim entry As New ListEntry(title, page, True)
                    ' A selected entry's index comes straight from IndexOf.
                    Dim index As Integer = windowList.WindowList.Items.IndexOf(previous)
                    If index < 0 Then
                        index = windowList.WindowList.Items.Count - 1
                    Else
                        index += 1
                    End If
                    windowList.WindowList.Items.Insert(index, entry)
                    windowList.WindowList.SelectedIndex = index
                Else
                    Throw New InvalidOperationException()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens a fixed looked-up URL.
    ''' </summary>
    Private Sub WebsiteLink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Logger.LogAction(Strings.Lookup(1622433225), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        AppEnvironment.OpenUrl(Strings.Lookup(1622463810), Nothing)
    End Sub

    ''' <summary>
    ''' Hands the request to Timestamp.ShowHelp.
    ''' </summary>
    Private Sub HelpButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.LogAction(Strings.Lookup(1622433114), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Timestamp.ShowHelp()
    End Sub

#Region "Fields"

    ''' <summary>
    ''' Controls assigned by Connect while the markup loads; the handlers read them only after
    ''' InitializeComponent has run.
    ''' </summary>
    Friend WithEvents DisksGroup As Fluent.RibbonGroupBox
    Friend WithEvents AddButton As Fluent.Button
    Friend WithEvents RemoveButton As Fluent.Button
    Friend WithEvents LoadButton As Fluent.Button
    Friend WithEvents FilterGroup As Fluent.RibbonGroupBox
    Friend WithEvents FilterDropDown As Fluent.DropDownButton
    ''' <summary>
    ''' The handlers fill grids of these names reached through viewModel.Ribbon: PartitionGrid with
    ''' disk-filter checkboxes, DiskGrid with partition-filter checkboxes.
    ''' </summary>
    Friend WithEvents PartitionGrid As System.Windows.Controls.Grid
    Friend WithEvents DiskDropDown As Fluent.DropDownButton
    Friend WithEvents DiskGrid As System.Windows.Controls.Grid
    Friend WithEvents ActionGroup As Fluent.RibbonGroupBox
    Friend WithEvents OpenButton As Fluent.Button
    Friend WithEvents OpenScreenTip As Fluent.ScreenTip
    Friend WithEvents SaveButton As Fluent.Button
    Friend WithEvents SaveScreenTip As Fluent.ScreenTip
    Friend WithEvents ToolsGroup As Fluent.RibbonGroupBox
    Friend WithEvents ToolsDropDown As Fluent.DropDownButton
    Friend WithEvents ExportButton As Fluent.Button
    Friend WithEvents ImportButton As Fluent.Button
    Friend WithEvents MountButton As Fluent.Button
    Friend WithEvents UnmountButton As Fluent.Button
    Friend WithEvents SortDropDown As Fluent.DropDownButton
    Friend WithEvents InfoGroup As Fluent.RibbonGroupBox
    ''' <summary>
    ''' The labels and text blocks that Timestamp_Changed updates.
    ''' </summary>
    Friend WithEvents SizeLabel As System.Windows.Controls.Label
    Friend WithEvents ModelLabel As System.Windows.Controls.Label
    Friend WithEvents SizeText As System.Windows.Controls.TextBlock
    Friend WithEvents BusText As System.Windows.Controls.TextBlock
    Friend WithEvents FileSystemText As System.Windows.Controls.TextBlock
    Friend WithEvents HelpButton As Fluent.Button
    Friend WithEvents AboutButton As Fluent.Button

    ''' <summary>
    ''' Guards InitializeComponent so the markup loads only once per instance.
    ''' </summary>
    Private _contentLoaded As Boolean
#End Region ' Fields

    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),
     System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri(Strings.Lookup(1622433234), System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    ''' <summary>
    ''' Builds a delegate of the given type bound to this instance's method named handler;
    ''' CreateDelegate throws if no matching method exists.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),
     System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Friend Function CreateEventDelegate(ByVal delegateType As System.Type, ByVal handler As String) As [Delegate]
        Return [Delegate].CreateDelegate(delegateType, Me, handler)
    End Function

    ''' <summary>
    ''' Called by the markup loader with each element's connection id; stores the element in its
    ''' field and attaches its handler. Menu items 17, 18 and 24 to 26 and hyperlinks 31, 33 and 35
    ''' get handlers but no field.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),
     System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.DisksGroup = CType(target, Fluent.RibbonGroupBox)
            Return
        End If
        If (connectionId = 2) Then
            Me.AddButton = CType(target, Fluent.Button)
            AddHandler Me.AddButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.AddButton_Click)
            Return
        End If
        If (connectionId = 3) Then
            Me.RemoveButton = CType(target, Fluent.Button)
            AddHandler Me.RemoveButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.RemoveButton_Click)
            Return
        End If
        If (connectionId = 4) Then
            Me.LoadButton = CType(target, Fluent.Button)
            AddHandler Me.LoadButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.LoadButton_Click)
            Return
        End If
        If (connectionId = 5) Then
            Me.FilterGroup = CType(target, Fluent.RibbonGroupBox)
            Return
        End If
        ' Both dropdowns, 6 and 8, share FilterDropDown_DropDownClosed, so closing either
        ' re-applies every filter.
        If (connectionId = 6) Then
            Me.FilterDropDown = CType(target, Fluent.DropDownButton)
            AddHandler Me.FilterDropDown.DropDownClosed, New System.EventHandler(AddressOf Me.FilterDropDown_DropDownClosed)
            Return
        End If
        If (connectionId = 7) Then
            Me.PartitionGrid = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 8) Then
            Me.DiskDropDown = CType(target, Fluent.DropDownButton)
            AddHandler Me.DiskDropDown.DropDownClosed, New System.EventHandler(AddressOf Me.FilterDropDown_DropDownClosed)
            Return
        End If
        If (connectionId = 9) Then
            Me.DiskGrid = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 10) Then
            Me.ActionGroup = CType(target, Fluent.RibbonGroupBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.OpenButton = CType(target, Fluent.Button)
            AddHandler Me.OpenButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.OpenButton_Click)
            Return
        End If
        If (connectionId = 12) Then
            Me.OpenScreenTip = CType(target, Fluent.ScreenTip)
            Return
        End If
        If (connectionId = 13) Then
            Me.SaveButton = CType(target, Fluent.Button)
            AddHandler Me.SaveButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.SaveButton_Click)
            Return
        End If
        If (connectionId = 14) Then
            Me.SaveScreenTip = CType(target, Fluent.ScreenTip)
            Return
        End If
        If (connectionId = 15) Then
            Me.ToolsGroup = CType(target, Fluent.RibbonGroupBox)
            Return
        End If
        If (connectionId = 16) Then
            Me.ToolsDropDown = CType(target, Fluent.DropDownButton)
            Return
        End If
        ' Menu items are only wired, never stored, so no field refers to them.
        If (connectionId = 17) Then
            AddHandler CType(target, Fluent.MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.StatisticsMenuItem_Click)
            Return
        End If
        If (connectionId = 18) Then
            AddHandler CType(target, Fluent.MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ChecksumMenuItem_Click)
            Return
        End If
        If (connectionId = 19) Then
            Me.ExportButton = CType(target, Fluent.Button)
            AddHandler Me.ExportButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ExportButton_Click)
            Return
        End If
        If (connectionId = 20) Then
            Me.ImportButton = CType(target, Fluent.Button)
            AddHandler Me.ImportButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ImportButton_Click)
            Return
        End If
        If (connectionId = 21) Then
            Me.MountButton = CType(target, Fluent.Button)
            AddHandler Me.MountButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.MountButton_Click)
            Return
        End If
        If (connectionId = 22) Then
            Me.UnmountButton = CType(target, Fluent.Button)
            AddHandler Me.UnmountButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.UnmountButton_Click)
            Return
        End If
        If (connectionId = 23) Then
            Me.SortDropDown = CType(target, Fluent.DropDownButton)
            Return
        End If
        ' Ids 24 to 26 are the raw, VHD and VHDX image menu items.
        If (connectionId = 24) Then
            AddHandler CType(target, Fluent.MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RawImageMenuItem_Click)
            Return
        End If
        If (connectionId = 25) Then
            AddHandler CType(target, Fluent.MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.VhdImageMenuItem_Click)
            Return
        End If
        If (connectionId = 26) Then
            AddHandler CType(target, Fluent.MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.VhdxImageMenuItem_Click)
            Return
        End If
        If (connectionId = 27) Then
            Me.InfoGroup = CType(target, Fluent.RibbonGroupBox)
            Return
        End If
        If (connectionId = 28) Then
            Me.SizeLabel = CType(target, System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 29) Then
            Me.ModelLabel = CType(target, System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 30) Then
            Me.SizeText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        ' Hyperlinks 31 and 35 both open the license URL.
        If (connectionId = 31) Then
            AddHandler CType(target, System.Windows.Documents.Hyperlink).RequestNavigate, New System.Windows.Navigation.RequestNavigateEventHandler(AddressOf Me.LicenseLink_RequestNavigate)
            Return
        End If
        If (connectionId = 32) Then
            Me.BusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 33) Then
            AddHandler CType(target, System.Windows.Documents.Hyperlink).RequestNavigate, New System.Windows.Navigation.RequestNavigateEventHandler(AddressOf Me.WebsiteLink_RequestNavigate)
            Return
        End If
        If (connectionId = 34) Then
            Me.FileSystemText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 35) Then
            AddHandler CType(target, System.Windows.Documents.Hyperlink).RequestNavigate, New System.Windows.Navigation.RequestNavigateEventHandler(AddressOf Me.LicenseLink_RequestNavigate)
            Return
        End If
        If (connectionId = 36) Then
            Me.HelpButton = CType(target, Fluent.Button)
            AddHandler Me.HelpButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.HelpButton_Click)
            Return
        End If
        If (connectionId = 37) Then
            Me.AboutButton = CType(target, Fluent.Button)
            AddHandler Me.AboutButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.AboutButton_Click)
            Return
        End If
        ' An id with no match falls through to here and sets _contentLoaded.
        Me._contentLoaded = True
    End Sub
End Class
End Namespace
