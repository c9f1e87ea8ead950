' Gives a ribbon page over a disk report tree that exports the selected drive's entries to CSV or
' HTML, bulk-sets entry check marks with a search filter, and passes view, mode and panel buttons
' on to the shared ReportHost. Exporting and filtering share one pattern: the UI thread gathers
' input (a save dialog or preset path, or the range boxes and combos), then queues the real work
' on BackgroundTasks. The queued work walks the ReportNode tree recursively. The export reads the
' IsChecked flags that ApplyFilter writes, so a filter run changes what a checked-only export
' contains.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Namespace App.DiskManagement.Views
Partial Public NotInheritable Class ExportRibbonPage

    ''' <summary>
    ''' Shared report state used by every handler below; it is assigned only after
    ''' InitializeComponent, so events raised while the XAML loads would still see Nothing here.
    ''' </summary>
    Friend ReadOnly Host As ReportHost

    Public Sub New(dataContext As ReportHost)
        InitializeComponent()
        Host = dataContext
    End Sub

    ''' <summary>
    ''' Appends one nine-field row per exported entry to allEntries, depth first, so the rows of a
    ''' node's children come before the rows of the node's own cells. diskName is the running label;
    ''' each level combines it with its own DisplayName, so nested rows carry a label built from the
    ''' whole chain of names.
    ''' </summary>
    Friend Sub CollectRows(allEntries As List(Of CsvRecord), diskName As String, drive As ReportNode, includeAll As Boolean)
        diskName = Common.AppendSpaceIfNotNullOrEmpty(diskName) & drive.DisplayName
        ' Checked before recursing and before reporting progress, so a stop request prunes the
        ' whole remaining subtree.
        If BackgroundTasks.AreWeStopping Then Exit Sub
        BackgroundTasks.ThreadSetAction(diskName)

        For Each partition As ReportNode In drive.Contents
            CollectRows(allEntries, diskName, partition, includeAll)
        Next

        ' A node with child nodes but no cells contributes only through its children.
        If drive.Cells.Count = 0 Then Exit Sub 'all done

        Dim row As CsvRecord
        For Each cell As ReportCell In drive.Cells
            If BackgroundTasks.AreWeStopping Then Exit For

            Dim cellName As String = cell.DisplayName
            For j = 0 To cell.EntryCount - 1
                Dim entry As ReportEntry = cell.Entry(j)
                ' Unless includeAll is set, an entry whose IsChecked is False is skipped; for
                ' example, with includeAll False and three entries marked True, False, True, only
                ' indexes 0 and 2 become rows.
                If Not (includeAll OrElse entry.IsChecked) Then Continue For

                ' Field order must match the header built in SaveFileListing: Checked, Deleted,
                ' Disk, Name, Index, Size, Created, Modified, Attributes. Index is the entry's
                ' position within its cell. The dates are read as tick counts through New
                ' Date(Long).
                row = New CsvRecord(9) From {If(entry.IsChecked.GetValueOrDefault(), CheckedSymbol, UncheckedSymbol), If(entry.IsDeleted, CheckedSymbol, UncheckedSymbol), diskName, cellName, CStr(j), CStr(entry.FileData), New Date(entry.CreatedDate).ToString(UserInterfaceFileDateFormatString), New Date(entry.ModifiedDate).ToString(UserInterfaceFileDateFormatString), entry.Attributes.ToString}
                allEntries.Add(row)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Picks the output path, then queues the export of the currently selected drive. allRowsFlag
    ''' chooses between every entry and checked entries only.
    ''' </summary>
    Private Sub SaveFileListing(allRowsFlag As Boolean, exportFormatValue As ExportFormat)
        Dim filePath As String = String.Empty

        ' A preset ExportSettings.OutputFile skips the dialog entirely, so the format is not
        ' validated on this path. Cancelling the dialog returns before any work is queued.
        If String.IsNullOrEmpty(ExportSettings.OutputFile) Then
            Dim saveDialog As New SaveFileDialog()
            saveDialog.Title = String.Format("Save {0} File Listing", If(allRowsFlag, "Full", "Checked"))
            Select Case exportFormatValue
                Case ExportFormat.CSV
                    saveDialog.Filter = "CSV (Comma Separated) file|*.csv|All files|*.*"
                    saveDialog.DefaultExt = "csv"
                Case ExportFormat.HTML
                    saveDialog.Filter = "HTML file|*.html|All files|*.*"
                    saveDialog.DefaultExt = "html"
                Case Else
                    ' Only CSV and HTML have a dialog filter; any other format stops here before a
                    ' file is created.
                    Throw New Common.ExportException()
            End Select
            saveDialog.FilterIndex = 0
            saveDialog.AddExtension = True
            If Not DialogService.ShowDialog(saveDialog) Then Exit Sub
            filePath = saveDialog.FileName
        Else
            filePath = ExportSettings.OutputFile
            Telemetry.WriteDebug("Saving the file listing to the preset file", allRowsFlag, filePath, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        ' filePath, allRowsFlag and exportFormatValue are captured by the lambda, so the
        ' background work uses the values fixed at click time.
        BackgroundTasks.ThreadQueueAdd(
            Sub(state)
                Dim rows As List(Of CsvRecord)
                Dim drive As ReportNode
                Dim stream As FileStream
                Dim rowCapacity As Long
                Dim header As CsvRecord
                Dim timing As New ExportResult()
                Try
                    drive = Host.FullDriveList.GetSelectedDrive()
                    ' FileMode.Create overwrites an existing file, and FileShare.Read lets other
                    ' readers open it while it is being written.
                    stream = New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.Read)
                    Dim nodeCount As Long = 0
                    Dim entryCount As Long = 0
                    Dim folderCount As Long = 0
                    Dim checkedCount As Long = 0
                    Dim deletedCount As Long = 0
                    ' GetCounts fills the five counters through ByRef arguments. Only the node
                    ' count and either the entry or checked count are used, to pre-size the list.
                    drive.GetCounts(nodeCount, entryCount, folderCount, checkedCount, deletedCount)
                    If allRowsFlag Then
                        rowCapacity = nodeCount + entryCount
                    Else
                        rowCapacity = nodeCount + checkedCount
                    End If
                    ' Capacity example: 3 nodes and 40 entries with 10 checked gives 43 for a full
                    ' export and 13 for a checked-only one. The header row is one extra and simply
                    ' grows the list. CInt throws OverflowException above Int32.MaxValue, which
                    ' the Catch below reports.
                    rows = New List(Of CsvRecord)(CInt(rowCapacity))
                    header = New CsvRecord() From {"Checked", "Deleted", "Disk", "Name", "Index", "Size", "Created", "Modified", "Attributes"}
                    header.Kind = RecordKind.Header
                    ' The header is added first and tagged RecordKind.Header, so it precedes all
                    ' rows that CollectRows appends.
                    rows.Add(header)
                    CollectRows(rows, "", drive, allRowsFlag)
                    ExportTools.WriteRecords(exportFormatValue, stream, Nothing, rows, Nothing)
                    stream.Close()
                Catch ex As Exception
                    stream?.Close()
                    Telemetry.WriteInfo("ERR: Saving the file listing failed", ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Dialogs.Show("The file listing could not be saved." & Environment.NewLine & "Details:" & Environment.NewLine & ex.Message, PublicConstants.ApplicationName, MessageBoxImage.Error)
                End Try
                Telemetry.WriteInfo("File listing saved", exportFormatValue, timing.Elapsed, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Sub, Nothing, True, Nothing)
    End Sub

    ''' <summary>
    ''' The menu item's Tag is read as two characters. The first is "D" for a full listing (any
    ''' other letter gives checked only), and the second is "C" for CSV or "H" for HTML. For
    ''' example, "DH" exports all rows as HTML. Any other second character leaves type at the
    ''' ExportFormat default value.
    ''' </summary>
    Private Sub ShowContexMenuItemClicked(sender As Object, e As RoutedEventArgs)
        Dim menuItem As Fluent.MenuItem = TryCast(sender, Fluent.MenuItem)
        Dim menuItemType As Char = CStr(menuItem.Tag)(1)
        Dim type As ExportFormat
        Select Case menuItemType
            Case "C"c
                type = ExportFormat.CSV
            Case "H"c
                type = ExportFormat.HTML
        End Select

        SaveFileListing(CStr(CStr(menuItem.Tag)(0)) = "D", type)
    End Sub

    Private Sub SelectAllClicked(sender As Object, e As RoutedEventArgs)
        SelectAll(True)
    End Sub

    Private Sub SelectNoneClicked(sender As Object, e As RoutedEventArgs)
        SelectAll(False)
    End Sub

    Private Sub DeactivateButton_Clicked(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("Cancel Mount was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Host.DeactivateSelectedDevice()
    End Sub

    Private Sub ReloadButton_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("Reload was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ReloadButton.IsEnabled = False
        Host.ReloadSelectedDevice()
    End Sub

    Private Sub ExpandButton_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("Expand was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Host.ViewState.SetViewMode(ReportHost.ReportViewState.ViewMode.Expanded)
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("Save view was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Host.ViewState.SetViewMode(ReportHost.ReportViewState.ViewMode.Saved)
    End Sub

    Private Sub CollapseButton_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("Collapse was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Host.ViewState.SetViewMode(ReportHost.ReportViewState.ViewMode.Collapsed)
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("Delete was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Host.ViewState.DeleteRequested = True
    End Sub

    ' Refs: http://blogs.msdn.com/b/delay/archive/2009/03/23/ribbon-basics-state-management-with-dropdownbuttons.aspx
    Private Sub SetSelectedViewItem_NotFromListbox(selectedToggleButton As Fluent.ToggleButton)
        ModeAllToggle.IsChecked = False
        ModeSelectedToggle.IsChecked = False
        ModeCheckedToggle.IsChecked = False
        ModeUncheckedToggle.IsChecked = False
        ModeRangeToggle.IsChecked = False
        selectedToggleButton.IsChecked = True
    End Sub

    ''' <summary>
    ''' Each view button below pairs one ReportActionKind with its toggle: tree is All, pic is
    ''' Selected, timeline is Checked, drive is Unchecked and files is Range.
    ''' </summary>
    Private Sub ButtonTreeView_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("Tree view was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Host.FileListing.ChangeViewerType(ReportAction.ReportActionKind.All)
        SetSelectedViewItem_NotFromListbox(ModeAllToggle)
    End Sub

    Private Sub ButtonPicView_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("Pic view was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Host.FileListing.ChangeViewerType(ReportAction.ReportActionKind.Selected)
        SetSelectedViewItem_NotFromListbox(ModeSelectedToggle)
    End Sub

    Private Sub ButtonTimeView_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("Timeline was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Host.FileListing.ChangeViewerType(ReportAction.ReportActionKind.Checked)
        SetSelectedViewItem_NotFromListbox(ModeCheckedToggle)
    End Sub

    Private Sub ButtonDriveView_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("Drive view was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Host.FileListing.ChangeViewerType(ReportAction.ReportActionKind.Unchecked)
        SetSelectedViewItem_NotFromListbox(ModeUncheckedToggle)
    End Sub

    Private Sub ButtonFilesView_Click(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("File view was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Host.FileListing.ChangeViewerType(ReportAction.ReportActionKind.Range)

        SetSelectedViewItem_NotFromListbox(ModeRangeToggle)
    End Sub

    ''' <summary>
    ''' The null test guards against SelectionChanged firing while the XAML is still being loaded,
    ''' before ProfileNameBox exists. Index 0 disables the profile name box, and every other choice
    ''' enables it.
    ''' </summary>
    Private Sub VariantComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If ProfileNameBox IsNot Nothing Then
            ProfileNameBox.IsEnabled = VariantComboBox.SelectedIndex <> 0
        End If
    End Sub

    ''' <summary>
    ''' Sets IsChecked on entries of the node and all its descendants. Children are handled first,
    ''' then each of the node's cells is tested against the filter. Entries that fail a test keep
    ''' their current state, so repeated runs accumulate.
    ''' </summary>
    Private Sub ApplyFilter(node As ReportNode, filter As ExportFilter)
        For i = 0 To node.Contents.Count - 1
            ApplyFilter(node.Contents(i), filter)
        Next

        For j = 0 To node.Cells.Count - 1
            Dim cell As ReportCell = node.Cells(j)
            Dim cellPath As String = cell.FullPath

            ' An empty SearchText matches every cell; otherwise it must occur in the
            ' upper-invariant form of the cell's full path.
            If String.IsNullOrEmpty(filter.SearchText) OrElse cellPath.ToUpperInvariant().Contains(filter.SearchText) Then
                Dim matched As Boolean = False
                ' No patterns means every cell passes; otherwise the first pattern that matches
                ' the path is enough.
                If filter.Patterns Is Nothing OrElse filter.Patterns.Count = 0 Then
                    matched = True
                Else
                    For k = 0 To filter.Patterns.Count - 1
                        If filter.Patterns(k).IsMatch(cellPath) Then
                            matched = True
                            Exit For
                        End If
                    Next
                End If

                If matched Then
                    Dim checkValue As Boolean = True
                    ' Uncheck mode clears the marks of the matched entries; every other mode sets
                    ' them.
                    If filter.Mode = ExportFilter.FilterMode.Uncheck Then
                        checkValue = False
                    End If
                    Trace.Assert(TraceSettings.Level = 0)

                    ' Cells with a single entry, or the All field, test every entry against the
                    ' inclusive range on FileData. Example: with Min 100 and Max 200, entries of
                    ' 150 and 200 are set, while 99 and 250 are left as they were.
                    If cell.EntryCount = 1 Or filter.Field = ExportFilter.FilterField.All Then
                        For k = 0 To cell.EntryCount - 1
                            Dim entry As ReportEntry = cell.Entry(k)
                            If entry.FileData >= filter.MinValue AndAlso entry.FileData <= filter.MaxValue Then
                                entry.IsChecked = checkValue
                            End If
                        Next
                    Else
                        ' With several entries, First and Last test only index 0 or the final
                        ' index; any other field value throws.
                        Select Case filter.Field
                            Case ExportFilter.FilterField.First
                                Dim firstEntry As ReportEntry = cell.Entry(0)
                                If firstEntry.FileData >= filter.MinValue AndAlso firstEntry.FileData <= filter.MaxValue Then
                                    firstEntry.IsChecked = checkValue
                                End If
                            Case ExportFilter.FilterField.Last
                                Dim lastEntry As ReportEntry = cell.Entry(cell.EntryCount - 1)
                                If lastEntry.FileData >= filter.MinValue AndAlso lastEntry.FileData <= filter.MaxValue Then
                                    lastEntry.IsChecked = checkValue
                                End If
                            Case Else
                                Throw New Common.ExportException()
                        End Select
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the optional range bounds, builds an ExportFilter, chooses the target node and queues
    ''' ApplyFilter; every input error closes the dropdown, shows a message and returns before
    ''' anything is queued.
    ''' </summary>
    Private Sub SearchButtonSearchClicked(sender As Object, e As RoutedEventArgs)
        Telemetry.WriteToEventLog("Apply filter was clicked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim changeParams As ExportContext
        Dim minValue As Long
        Dim maxValue As Long
        Dim timing As New ExportResult()
        ' Open defaults: an unticked bound leaves the range unlimited on that side.
        minValue = 0
        maxValue = Long.MaxValue

        Try
            If IncludeFirstCheck.IsChecked = True Then
                Dim DateRangeTextBox As TextBox = MinValueBox
                Dim DateRangeComboBox As ComboBox = MinUnitComboBox

                Dim parsedDateValue As Long = 0
                If Not Long.TryParse(DateRangeTextBox.Text.Trim, parsedDateValue) Then
                    Throw New Exception($"""{DateRangeTextBox.Text}"" was not in a number.")
                End If
                If DateRangeComboBox.SelectedItem Is Nothing Then
                    Throw New Exception($"No units were selected for ""{DateRangeTextBox.Text}"".")
                End If

                Dim dateRangeComboText As String = CStr(CType(DateRangeComboBox.SelectedItem, ComboBoxItem).Tag)
                ' The unit combo's Tag is parsed as a Long multiplier. Example: text "3" with a
                ' Tag of "1024" gives a bound of 3072. A non-numeric Tag, a non-ComboBoxItem
                ' selection or an overflowing product also throws into the Catch below.
                Dim unixDayNumber As Long = Long.Parse(dateRangeComboText)

                minValue = parsedDateValue * unixDayNumber
            End If

            ' Same parsing as the lower bound, using the Max controls.
            If IncludeSecondCheck.IsChecked = True Then
                Dim DateRangeTextBox As TextBox = MaxValueBox
                Dim DateRangeComboBox As ComboBox = MaxUnitComboBox

                Dim parsedDateValue As Long = 0
                If Not Long.TryParse(DateRangeTextBox.Text.Trim, parsedDateValue) Then
                    Throw New Exception($"""{DateRangeTextBox.Text}"" was not in a number.")
                End If
                If DateRangeComboBox.SelectedItem Is Nothing Then
                    Throw New Exception($"No units were selected for ""{DateRangeTextBox.Text}"".")
                End If

                Dim dateRangeComboText As String = CStr(CType(DateRangeComboBox.SelectedItem, ComboBoxItem).Tag)
                Dim unixDayNumber As Long = Long.Parse(dateRangeComboText)

                maxValue = parsedDateValue * unixDayNumber
            End If
        Catch ex As Exception
            QueryDropDown.IsDropDownOpen = False
            Dialogs.Show(String.Format("There was an error with your size range:{0}{1}", Environment.NewLine, ex.Message), PublicConstants.ApplicationName, MessageBoxImage.Error)
            Telemetry.WriteToEventLog("ERR: The size range could not be read", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End Try

        ' Equal bounds are allowed and match only that exact FileData value.
        If maxValue < minValue Then
            QueryDropDown.IsDropDownOpen = False
            Dialogs.Show(
                "Your timeframe is in the future. Logically, this can't be. Change your timeframes to older dates.",
                PublicConstants.ApplicationName, MessageBoxImage.Error)
            Telemetry.WriteToEventLog("ERR: Timeframe is in future; explaining this to the user if they don't know already", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End If

        changeParams = New ExportContext()
        Try
            ' The constructor receives the raw combo indexes, and anything it throws is reported
            ' as a filter error.
            changeParams.Filter = New ExportFilter(FieldComboBox.SelectedIndex, TryComboBox.SelectedIndex,
                                    VariantComboBox.SelectedIndex,
                                    ProfileNameBox.Text, minValue,
                                    maxValue, SortComboBox.SelectedIndex, IncludeHeaderCheck.IsChecked = True)
        Catch ex As Exception
            QueryDropDown.IsDropDownOpen = False
            Dialogs.Show(String.Format("There was an error with your search filters:{0}{1}", Environment.NewLine, ex.Message), PublicConstants.ApplicationName, MessageBoxImage.Error)
            Telemetry.WriteToEventLog("ERR: Some other sort of problem with the search filters", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End Try

        ' TryComboBox index 1 filters the node picked in Host.cBoxFoldersList2 and requires a
        ' selection. Any other index uses the drive currently selected in the full drive list.
        If TryComboBox.SelectedIndex = 1 Then
            If Host.cBoxFoldersList2.SelectedItem Is Nothing Then
                QueryDropDown.IsDropDownOpen = False
                Dialogs.Show("Would you please select a disk to perform the search against, otherwise I'd be spinning aimlessly.", PublicConstants.ApplicationName, MessageBoxImage.Error)
                Telemetry.WriteToEventLog("WRN: Whoops forgot to select a disk; reminding the user", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Exit Sub
            Else
                changeParams.SelectedNode = CType(Host.cBoxFoldersList2.SelectedItem, ReportNode)
            End If
        Else
            changeParams.SelectedNode = Host.FullDriveList.GetSelectedDrive()
        End If

        QueryDropDown.IsDropDownOpen = False

        ' changeParams is passed as the queue's state object and cast back inside the lambda, so
        ' ApplyFilter gets the node and filter bundled in ExportContext.
        BackgroundTasks.ThreadQueueAdd(
           Sub(searchParams)
               Dim context As ExportContext = CType(searchParams, ExportContext)
               ApplyFilter(context.SelectedNode, context.Filter)
           End Sub, changeParams, False, Nothing)

        ' The statistics list is rebuilt from Host.Statistics right after the queue call returns;
        ' a Nothing Statistics leaves it empty.
        Host.StatsList.Items.Clear()
        If Host.Statistics IsNot Nothing Then
            For Each stat As ExportedStat In Host.Statistics.Stats
                Host.StatsList.Items.Add(stat)
            Next
        End If

        Telemetry.WriteToEventLog("INFO: User clicked on Search button", timing.Elapsed, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Showing and hiding swap the two buttons' visibility, so only the button that reverses the
    ''' current panel state is visible.
    ''' </summary>
    Private Sub ShowPanelButton_Click(sender As Object, e As RoutedEventArgs)
        Host.FullDriveList.ShowPanel = True
        ShowPanelButton.Visibility = Visibility.Collapsed
        HidePanelButton.Visibility = Visibility.Visible
    End Sub

    Private Sub HidePanelButton_Click(sender As Object, e As RoutedEventArgs)
        Host.FullDriveList.HidePanel()
        ShowPanelButton.Visibility = Visibility.Visible
        HidePanelButton.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Carries the target node and filter as a single object, because the queued work receives one
    ''' state argument.
    ''' </summary>
    Private NotInheritable Class ExportContext
        Friend SelectedNode As ReportNode
        Friend Filter As ExportFilter
    End Class
End Class
End Namespace
