' Code-behind for a ribbon tab of the extract window. It writes archive entries to CSV or HTML
' tables, marks or unmarks entries through a name-and-size filter, and forwards view-mode, scope,
' pause, resume and append-panel actions to the owning window. For an export, SaveTable picks a
' target path and then runs work under ProgressRunner; that work sizes a row list, adds a header
' row and calls CollectRows to walk the FolderNode tree into TableRows for TableWriter. For
' filtering, ApplyButton_Click validates the size bounds and builds a FileFilter. It packs the
' filter and a root node into an ExportRequest, and ApplyFilter then walks the tree under
' ProgressRunner. Both walks stop early once ProgressRunner._isFinished becomes set, and all
' handlers reach the window through Presenter.
Imports Fluent
Imports Microsoft.Win32

Namespace Views
Partial Public NotInheritable Class ExportRibbon
    Inherits RibbonPartitionTab
    ''' <summary>
    ''' Owning window, set once in the constructor. Every handler below dereferences it, so it must
    ''' not be Nothing.
    ''' </summary>
    Friend ReadOnly Presenter As ExtractWindow
    ''' <summary>
    ''' InitializeComponent runs before Presenter is assigned, so any handler that fires while the
    ''' XAML is loading must not depend on Presenter.
    ''' </summary>
    Sub New(ownerWindow As ExtractWindow)
        InitializeComponent()
        Presenter = ownerWindow
    End Sub
    ''' <summary>
    ''' Walks one folder depth-first and appends one nine-column row per selected entry. Subfolders
    ''' are visited before this folder's own archives. For a/b with archive x in a and archive y in
    ''' a/b, the rows for y come before the rows for x. With includeAll True every entry gets a row;
    ''' otherwise only entries whose IsChecked is True do.
    ''' </summary>
    Friend Sub CollectRows(rows As List(Of TableWriter.TableRow), path As String, folder As FolderNode, includeAll As Boolean)
        ' Each level adds its own name to the path received from its parent, so nested folders
        ' build their path cumulatively as the recursion goes deeper.
        path = Helpers.ResolveString(path) & folder.GetName()
        ' Stops descending once the progress run is finished. Rows already collected stay in the
        ' list and are still written by SaveTable.
        If ProgressRunner._isFinished Then : Exit Sub : End If
        ProgressRunner.UpdateStatus(path) 'display progress
        For i As Integer = 0 To folder.Subdirs.Count - 1
            CollectRows(rows, path, folder.Subdirs(i), includeAll)
        Next
        ' A folder with no archives adds nothing itself, but its subfolders have already been
        ' visited above.
        If folder.Files.Count = 0 Then Exit Sub
        Dim archive As ArchiveFolder
        Dim entry As FileEntry
        Dim state As Boolean?
        For i As Integer = 0 To folder.Files.Count - 1
            If ProgressRunner._isFinished Then : Exit For : End If
            archive = folder.Files(i)
            Dim name As String = archive.GetName()
            For j As Integer = 0 To archive.GetEntryCount() - 1
                entry = archive.GetEntry(j)
                ' The double negation lets a row through exactly when the selected flag is True:
                ' includeAll, or else the entry's own IsChecked.
                state = If(includeAll, True, entry.IsChecked)
                state = Not state
                If Not state.GetValueOrDefault() Then
                    ' The capacity of 9 matches the nine header cells built in SaveTable. The
                    ' column order below must stay in step with that header.
                    Dim item As TableWriter.TableRow = New TableWriter.TableRow(9)
                    item.Add(If(entry.IsChecked, StringResolver.Lookup(-2108156096), StringResolver.Lookup(-2108156036)))
                    item.Add(If(entry.IsDeleted(), StringResolver.Lookup(-2108156096), StringResolver.Lookup(-2108156036)))
                    item.Add(path)
                    item.Add(name)
                    ' The entry's zero-based position inside its archive, not a count across the
                    ' whole tree.
                    item.Add(j)
                    item.Add(entry.GetSize())
                    ' The time values are used as tick counts for the Date constructor, and each
                    ' date is formatted without a time part.
                    item.Add(New Date(entry.GetCreateTime()).ToString("yyyy. MMM. dd. "))
                    item.Add(New Date(entry.GetModifyTime()).ToString("yyyy. MMM. dd. "))
                    item.Add(entry.GetValidationState().ToString)
                    rows.Add(item)
                End If
            Next
        Next
    End Sub
#Region "Backup"
    ''' <summary>
    ''' selectedOnly is passed to CollectRows as includeAll, so True exports every entry and False
    ''' exports only checked ones. A configured path replaces the save dialog and is logged instead.
    ''' </summary>
    Private Sub SaveTable(selectedOnly As Boolean, tableFormat As TableWriter.TableFormat)
        Dim filePath As String = String.Empty
        If String.IsNullOrEmpty(ActionFileLoader._configPath) Then
            Dim dlg As New SaveFileDialog With {.Title = String.Format("Save focused {0}", If(selectedOnly, "all items", "drive"))}
            Select Case tableFormat
                Case TableWriter.TableFormat.CSV : dlg.Filter = "CSV E/X/C/E/L files|*.csv" : dlg.DefaultExt = ".csv"
                Case TableWriter.TableFormat.HTML : dlg.Filter = "HyperText Markup Language (HTML)|*.html" : dlg.DefaultExt = ".html"
                ' Only CSV and HTML have dialog settings. Any other format stops here before a
                ' file is chosen.
                Case Else : Throw New Helpers.EngineException
            End Select
            dlg.FilterIndex = 0
            dlg.AddExtension = True
            ' If the dialog is cancelled, nothing is written and no progress run starts.
            If Not FileDialogHelper.ShowDialogSafely(dlg) Then Return
            filePath = dlg.FileName
        Else
            filePath = ActionFileLoader._configPath
            TraceLog.WriteToFile(StringResolver.Lookup(-2108155973), selectedOnly, filePath, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
        ' Everything that touches the file and the tree runs inside the progress runner's
        ' callback. The closing elapsed-time log runs whether or not the export failed.
        ProgressRunner.RunWithProgress(Sub(arg As Object)
                                           Dim rows As List(Of TableWriter.TableRow) = Nothing
                                           Dim root As FolderNode = Nothing
                                           Dim stream As IO.FileStream = Nothing
                                           Dim firstCount As Long = 0, total As Long = 0
                                           Dim header As TableWriter.TableRow = Nothing
                                           Dim clock As UptimeClock = Nothing
                                           Dim secondCount As Long = 0, fourthCount As Long = 0, thirdCount As Long = 0, fifthCount As Long = 0
                                           clock = New UptimeClock
                                           Try
                                               root = Presenter.Host().GetHostReference()
                                               ' FileMode.Create truncates an existing file, so a
                                               ' failed run can leave a partly written or empty
                                               ' file behind.
                                               stream = New IO.FileStream(filePath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
                                               firstCount = 0 : secondCount = 0 : thirdCount = 0 : fourthCount = 0 : fifthCount = 0
                                               ' AccumulateStats fills the five counters by
                                               ' reference. They are reset to zero first so the
                                               ' totals come only from this call.
                                               root.AccumulateStats(firstCount, secondCount, thirdCount, fourthCount, fifthCount)
                                               If selectedOnly Then
                                                   total = firstCount + secondCount
                                               Else
                                                   total = firstCount + fourthCount
                                               End If
                                               ' The total is only a starting capacity; the list
                                               ' still grows as needed. CInt throws
                                               ' OverflowException above Integer.MaxValue, which
                                               ' lands in the catch below.
                                               rows = New List(Of TableWriter.TableRow)(CInt(total))
                                               header = New TableWriter.TableRow From {StringResolver.Lookup(-2108156302), StringResolver.Lookup(-2108156345), StringResolver.Lookup(-2108156331), StringResolver.Lookup(-2108156382), StringResolver.Lookup(-2108156366), StringResolver.Lookup(-2108060077), StringResolver.Lookup(-2108156416), StringResolver.Lookup(-2108156394), StringResolver.Lookup(-2108156187)}
                                               header.Style = TableWriter.RowStyle.HeaderLine
                                               rows.Add(header)
                                               ' The header must be added before CollectRows so it
                                               ' stays the first row in the written table.
                                               CollectRows(rows, StringResolver.Lookup(-2108087135), root, selectedOnly)
                                               TableWriter.WriteFormat(tableFormat, stream, Nothing, rows, Nothing)
                                               stream.Close()
                                           Catch ex As Exception
                                               ' The stream may still be Nothing if the failure
                                               ' happened before it was opened, such as in
                                               ' GetHostReference.
                                               If stream IsNot Nothing Then
                                                   stream.Close()
                                               End If
                                               TraceLog.LogMessage(StringResolver.Lookup(-2108156170), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                               Dialogs.CreateMessage(StringResolver.Lookup(-2108156205) & Environment.NewLine & StringResolver.Lookup(-2108156287) & Environment.NewLine & ex.Message, StringResolver.Lookup(-2108086407), System.Windows.MessageBoxImage.Error)
                                           End Try
                                           TraceLog.LogMessage(StringResolver.Lookup(-2108159643), tableFormat, clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                       End Sub, Nothing, True, Nothing)
    End Sub

    ''' <summary>
    ''' The menu item's Tag is read as a string of at least two characters. Character 0 equal to A
    ''' means every entry, and character 1 chooses the format. For example, Tag "AC" exports every
    ''' entry as CSV, while "xH" exports only checked entries as HTML.
    ''' </summary>
    Private Sub ExportMenu_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim m As MenuItem = TryCast(sender, MenuItem), f As TableWriter.TableFormat
        Select Case CType(m.Tag, String)(1)
            Case "C"c : f = TableWriter.TableFormat.CSV
            Case "H"c : f = TableWriter.TableFormat.HTML
            Case Else : Throw New NotImplementedException
        End Select
        SaveTable(CType(m.Tag, String)(0) = "A"c, f)
    End Sub

    ''' <summary>
    ''' Shows or hides the page's results notice.
    ''' </summary>
    Private Sub ChangeAllPanels(shown As Boolean)
        ' Collapsed is used rather than Hidden, so the hidden panel takes no layout space.
        Presenter.GetResultsPanel().Visibility = If(shown, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
    End Sub
#End Region
    Private Sub RefreshButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159650), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Presenter.[Resume]()
    End Sub

    Private Sub ViewZeroButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159743), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Presenter.extract_job.NotifyScopeChanged(ExtractWindow.ExtractJob.ExtractScope.All)
    End Sub

    Private Sub ViewTwoButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159716), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Presenter.extract_job.NotifyScopeChanged(ExtractWindow.ExtractJob.ExtractScope.CheckedOnly)
    End Sub

    Private Sub ViewOneButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159505), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Presenter.extract_job.NotifyScopeChanged(ExtractWindow.ExtractJob.ExtractScope.FirstOnly)
    End Sub

    Private Sub ViewThreeButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159547), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Only sets the job's Cancelled flag; the job decides when to observe it.
        With Presenter.extract_job
            .Cancelled = True
        End With
    End Sub

    ''' <summary>
    ''' Makes the five mode toggles behave like a radio group. The selected toggle is set last
    ''' because it is one of the five just cleared.
    ''' </summary>
    Private Sub ResetModeToggles(selected As ToggleButton)
        ModeFirstToggle.IsChecked = False
        ModeSecondToggle.IsChecked = False
        ModeThirdToggle.IsChecked = False
        ModeFourthToggle.IsChecked = False
        ModeFifthToggle.IsChecked = False
        selected.IsChecked = True
    End Sub

    Private Sub ModeSecondToggle_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159569), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Presenter.ViewModeSelector.SetCurrentModel(PixelGridView.GridModel.MarkAll)
        ResetModeToggles(ModeSecondToggle)
    End Sub

    Private Sub ModeThirdToggle_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159610), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Presenter.ViewModeSelector.SetCurrentModel(PixelGridView.GridModel.MarkNotUsed)
        ResetModeToggles(ModeThirdToggle)
    End Sub

    Private Sub ModeFourthToggle_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159586), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Presenter.ViewModeSelector.SetCurrentModel(PixelGridView.GridModel.MarkJustUsed)
        ResetModeToggles(ModeFourthToggle)
    End Sub

    Private Sub ModeFifthToggle_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159884), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Presenter.ViewModeSelector.SetCurrentModel(PixelGridView.GridModel.MarkFiltered)
        ResetModeToggles(ModeFifthToggle)
    End Sub

    Private Sub SelectionCombo_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs)
        ' SelectionChanged can fire while the XAML is still loading, before ValueTextBox is
        ' connected, hence the Nothing check. Index 0 disables value entry.
        If ValueTextBox IsNot Nothing Then ValueTextBox.IsEnabled = (SelectionCombo.SelectedIndex <> 0)
    End Sub
    Private Sub EnsurePrepared(node As FolderNode)
        Throw New InvalidOperationException("Machine not prepared")
    End Sub
    ''' <summary>
    ''' Recurses into subfolders first. An archive whose name does not match (with Invert, that
    ''' matches) is left as it is; it is never unmarked.
    ''' </summary>
    Private Sub ApplyFilter(folder As FolderNode, filter As FileFilter)
        ' Child folders are processed before this folder's archives. A mark set on an entry by a
        ' child pass is never revisited here, because each archive belongs to one folder.
        For Each child As FolderNode In folder.Subdirs : ApplyFilter(child, filter) : Next
        For Each archive As ArchiveFolder In folder.Files
            With filter
                Dim mark As Boolean = False, matched As Boolean = False
                Dim entry As FileEntry = Nothing, lastEntry As FileEntry = Nothing, firstEntry As FileEntry = Nothing
                Dim name As String = Nothing
                name = archive.GetName()
                ' The plain substring test is case-insensitive through upper-casing the name. If
                ' it fails, matched stays False and the regex list is not consulted.
                If String.IsNullOrEmpty(.UpperPattern) OrElse name.ToUpperInvariant.Contains(.UpperPattern) Then
                    matched = False
                    ' With no regex patterns, passing the substring test alone counts as a match.
                    ' Otherwise any one matching pattern is enough.
                    If .Patterns Is Nothing OrElse .Patterns.Count = 0 Then
                        matched = True
                    Else
                        For index As Integer = 0 To .Patterns.Count - 1
                            If (.Patterns(index).IsMatch(name)) Then
                                matched = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                ' Invert marks the names that the plain filter leaves.
                If matched <> .Invert Then
                    mark = True
                    ' A negative-source filter unmarks the archives it selects instead of marking
                    ' them.
                    If (.Source = FileFilter.SourceKind.Negative) Then
                        mark = False
                    End If
                    Diagnostics.Trace.Assert(ViewItemBase.Counter = 0)
                    ' A single-entry archive always takes the All path, so First and Last only
                    ' matter for archives with two or more entries. Or evaluates both sides.
                    If (archive.GetEntryCount() = 1) Or (.Output = FileFilter.OutputKind.All) Then
                        For j As Integer = 0 To archive.GetEntryCount() - 1
                            entry = archive.GetEntry(j)
                            ' The size bounds are inclusive. Entries outside them keep whatever
                            ' mark they had. For example, with MinSize 0 and MaxSize 1024, an
                            ' entry of 1024 is changed and one of 1025 is not.
                            If (entry.GetSize() >= .MinSize AndAlso entry.GetSize() <= .MaxSize) Then entry.IsChecked = mark
                        Next
                    Else
                        Select Case .Output 'which to mark
                            Case FileFilter.OutputKind.First
                                firstEntry = archive.GetEntry(0)
                                If firstEntry.GetSize() >= .MinSize AndAlso firstEntry.GetSize() <= .MaxSize Then firstEntry.IsChecked = mark
                            Case FileFilter.OutputKind.Last
                                lastEntry = archive.GetEntry(archive.GetEntryCount() - 1)
                                If lastEntry.GetSize() >= .MinSize AndAlso lastEntry.GetSize() <= .MaxSize Then lastEntry.IsChecked = mark
                            ' Any output kind other than All, First or Last is rejected for
                            ' multi-entry archives.
                            Case Else : Throw New Helpers.EngineException()
                        End Select
                    End If
                End If
            End With
        Next
    End Sub
    Private Sub ApplyButton_Click(sender As System.Object, e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159796), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim request As New ExportRequest
        Dim clock As New UptimeClock
        ' Defaults make an unchecked bound open. With only From set to 5 and a unit tag of 1024,
        ' low is 5120 and high stays Long.MaxValue.
        Dim low As Long = 0, high As Long = Long.MaxValue, bd As Boolean?
        Dim box As Windows.Controls.TextBox, unit As Windows.Controls.ComboBox
        Try
            bd = UseFromCheck.IsChecked
            ' A Nothing checkbox state counts as unchecked here, so the bound keeps its default.
            If bd Then
                box = FromValueBox : unit = FromUnitCombo
                Dim num As Long = Nothing, mult As Long = Nothing
                num = 0 : mult = 0
                If Long.TryParse(box.Text.Trim, num) Then
                Else : Throw New Exception(String.Format("Cannot parse '{0}'", box.Text))
                End If
                If unit.SelectedItem IsNot Nothing Then
                Else : Throw New Exception(String.Format("The unit is not selected for '{0}'", box.Text))
                End If
                ' The multiplier comes from the selected unit item's Tag. A Tag that does not
                ' parse as a Long throws, and the exception is reported by the catch below like
                ' the other input errors.
                mult = Long.Parse(CType(unit.SelectedItem, Windows.Controls.ComboBoxItem).Tag)
                low = num * mult
            End If
            bd = UseToCheck.IsChecked
            If bd Then
                box = ToValueBox : unit = ToUnitCombo
                Dim num As Long = Nothing, mult As Long = Nothing
                num = 0 : mult = 0
                If Long.TryParse(box.Text.Trim, num) Then
                Else : Throw New Exception(String.Format("Cannot parse '{0}'", box.Text))
                End If
                If unit.SelectedItem IsNot Nothing Then
                Else : Throw New Exception(String.Format("The unit is not selected for '{0}'", box.Text))
                End If
                mult = Long.Parse(CType(unit.SelectedItem, Windows.Controls.ComboBoxItem).Tag)
                high = num * mult
            End If
        Catch exc As Exception
            ' Each failure path closes the dropdown before showing the message, so the dialog is
            ' not hidden behind it.
            FormatDropDown.IsDropDownOpen = False
            Dialogs.CreateMessage(String.Format("I cannot make the filter because{0}{1}{0}The action is skipped.{0}You should mark/unmark by changing original mark/unmark conditions of the all items.", Environment.NewLine, exc.Message), StringResolver.Lookup(-2108086407), System.Windows.MessageBoxImage.Error)
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108159132), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End Try
        ' An equal low and high is allowed and selects sizes of exactly that value.
        If (high < low) Then
            FormatDropDown.IsDropDownOpen = False
            Dialogs.CreateMessage("The 'first' size is bigger than the 'last' size.", StringResolver.Lookup(-2108086407), System.Windows.MessageBoxImage.Error)
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108159227), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End If

        Try
            With request
                ' The Invert box is passed as a plain Boolean. A Nothing checkbox state becomes
                ' False.
                .Filter = New FileFilter(SortByCombo.SelectedIndex, GroupByCombo.SelectedIndex, SelectionCombo.SelectedIndex, ValueTextBox.Text, low, high, TimeZoneCombo.SelectedIndex, If(IncludeHiddenCheck.IsChecked, True, False))
            End With
        Catch exc As Exception
            FormatDropDown.IsDropDownOpen = False
            Dialogs.CreateMessage(String.Format("I cannot make the filter because{0}{1}{0}The action is skipped.{0}You should mark/unmark by changing original mark/unmark conditions of the all items.", Environment.NewLine, exc.Message), StringResolver.Lookup(-2108086407), System.Windows.MessageBoxImage.Error)
            TraceLog.LogPrefixed(StringResolver.Lookup(-2108159015), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End Try

        ' Group index 1 limits filtering to the node selected in the archive tree. Any other index
        ' uses the whole host tree.
        If GroupByCombo.SelectedIndex = 1 Then
            If Presenter.ArchiveTree.SelectedItem Is Nothing Then
                FormatDropDown.IsDropDownOpen = False
                Dialogs.CreateMessage("The machine is not selected.", StringResolver.Lookup(-2108086407), Windows.MessageBoxImage.Error)
                TraceLog.LogPrefixed(StringResolver.Lookup(-2108159363), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Exit Sub
            Else
                request.RootNode = DirectCast(Presenter.ArchiveTree.SelectedItem, FolderNode)
            End If
        Else
            request.RootNode = Presenter.Host().GetHostReference()
        End If
        ' The request object carries the root and the filter into the runner's callback as its
        ' single argument, so the callback reads nothing from the controls.
        FormatDropDown.IsDropDownOpen = False : ProgressRunner.RunWithProgress(Sub(job As ExportRequest) ApplyFilter(job.RootNode, job.Filter), request, False, Nothing)
        With Presenter
            ' After the run, the statistics list is rebuilt from the currently selected archive so
            ' it shows the new marks. It is left empty when no archive is selected.
            .SelectionList.Items.Clear()
            If .SelectedArchive IsNot Nothing Then
                For Each stat As ExportStatistic In .SelectedArchive.Stats : .SelectionList.Items.Add(stat) : Next
            End If
        End With
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159400), clock.ElapsedSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub ShowPanelButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        ' AppendMode is switched on and the button pair is swapped so that only the matching
        ' opposite action is visible.
        Presenter.Host().AppendMode = True
        ShowPanelButton.Visibility = Windows.Visibility.Collapsed : HidePanelButton.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub HidePanelButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        ' FinishAppend ends the append mode started by ShowPanelButton, and the buttons return to
        ' their initial pair.
        Presenter.Host().FinishAppend()
        ShowPanelButton.Visibility = Windows.Visibility.Visible : HidePanelButton.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub StartButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159692), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The button is disabled before Pause is called, so a second click cannot issue another
        ' pause while this one is in progress.
        StartButton.IsEnabled = False
        Presenter.Pause()
    End Sub

    Private Sub ModeFirstToggle_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        TraceLog.LogPrefixed(StringResolver.Lookup(-2108159535), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Presenter.ViewModeSelector.SetCurrentModel(PixelGridView.GridModel.MarkNone)
        ResetModeToggles(ModeFirstToggle)
    End Sub

    Private Sub ShowAllItem_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        ChangeAllPanels(True)
    End Sub

    Private Sub HideAllItem_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        ChangeAllPanels(False)
    End Sub

    ''' <summary>
    ''' Holder passed as the state argument to ProgressRunner.RunWithProgress, so ApplyFilter gets
    ''' its root node and filter in one object.
    ''' </summary>
    Private NotInheritable Class ExportRequest
        Friend RootNode As FolderNode
        Friend Filter As FileFilter
    End Class
End Class
End Namespace
