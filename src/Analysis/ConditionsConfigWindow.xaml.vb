' Builds export rows and applies check filters over a tree of FolderNode groups whose leaves each
' hold SourceFile summary boxes, and routes ribbon button clicks to the RecoveryView passed in at
' construction. Export starts in StatisticsSaveMenuItem_Click, which decodes the menu Tag into a
' format and an all-items flag. SaveConditionsStatistics then picks a target path and queues work
' through QueueCounter.iqs that writes a header row plus the rows CollectExportLines gathers.
' Filtering follows the same queued pattern: ButtonApplyTreeFilters_Click validates the ribbon
' inputs, packs a root and an ExportFilter into a FilterRequest, and RunFilterRequest hands them
' to FilterListsOperation. Both walks start from _viewModel.net.feq() unless the filter is limited
' to the tree's selected node.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Namespace Analysis
Partial Public NotInheritable Class ExportRibbonView
    Inherits ControlHelper

    ''' <summary>
    ''' Set once in the constructor; every handler reaches the tree root, the source tree, the copy
    ''' options and the stats list through this reference.
    ''' </summary>
    Friend ReadOnly _viewModel As RecoveryView

    ''' <summary>
    ''' InitializeComponent runs before the view model is stored, so no XAML-triggered handler can
    ''' rely on _viewModel while the control is being built.
    ''' </summary>
    Public Sub New(ByVal parent_dialog As RecoveryView)
        InitializeComponent()
        _viewModel = parent_dialog
    End Sub

#Region "Private methods"

    ''' <summary>
    ''' Walks one group depth-first and appends one row per summary box to print_list, visiting
    ''' child groups before this group's own leaves. count_only receives all_items from
    ''' SaveConditionsStatistics: when True every box is written; when False a box is skipped only
    ''' if IsChecked is False, because a null IsChecked makes the Not expression null and the If
    ''' treats that as false.
    ''' </summary>
    Friend Sub CollectExportLines(ByVal print_list As List(Of aps.ExportLine), ByVal ped_Path As String, ByVal cond_list As FolderNode, ByVal count_only As Boolean)
        ' Each level's path is built from its parent's path through GcStats.gyg plus its own
        ' DisplayName, and that result is what the children receive as ped_Path.
        ped_Path = GcStats.gyg(ped_Path) + cond_list.DisplayName

        ' If the user aborted the operation, just return
        If QueueCounter.iqj Then
            ' Returning here also skips all children and leaves of this group, so a set flag stops
            ' the whole remaining subtree.
            Return
        End If

        QueueCounter.iqt(ped_Path)

        ' Recurse for all the children groups
        For i As Integer = 0 To cond_list.mmw.Count - 1
            ' Child groups are written before this group's leaves, so their rows come first in the
            ' output.
            Me.CollectExportLines(print_list, ped_Path, cond_list.mmw.Item(i), count_only)
        Next

        If cond_list.mmx.Count = 0 Then
            ' A group with no leaves adds nothing of its own; its children were already handled
            ' above.
            Return
        End If
        For i As Integer = 0 To cond_list.mmx.Count - 1

            ' Should the user cancel the operation, exit
            If QueueCounter.iqj Then
                ' Exit For stops only this group's leaf loop; the flag is checked again at the top
                ' of each recursive call.
                Exit For
            End If

            ' Get the next item to be searched
            Dim leaf_obj = cond_list.mmx.Item(i)

            ' Loop through all present statistics for the leaf
            Dim condition_name As String = leaf_obj.DisplayName
            ' j runs from 0 to count minus 1 and is also written as the row's index column, so
            ' rows for one leaf are numbered 0, 1, 2 and so on.
            For j As Integer = 0 To leaf_obj.__n42f7f423a457f6de16cc98b5() - 1

                ' Get the next summary box
                Dim summary_box As SourceFile = leaf_obj.__n8c14a0f467a4eefc2292854c(j)

                ' If by the user choice we should output only selected summaries and the current one is not, skip it
                If Not (count_only OrElse summary_box.IsChecked) Then
                    Continue For
                End If

                ' Fill the list with the statistics data
                Dim print_statistic As New aps.ExportLine(9)
                ' GetValueOrDefault(True) makes a null IsChecked print the same string as a
                ' checked box.
                print_statistic.Add(IIf(summary_box.IsChecked.GetValueOrDefault(True), StringTable.jpu(-1552317644), StringTable.jpu(-1552317649)))
                print_statistic.Add(IIf(summary_box.__n5c0a6b5ab40bb7ec222ed4a1(), StringTable.jpu(-1552317644), StringTable.jpu(-1552317649)))
                ' The nine values are added in the same order as the nine header entries built in
                ' SaveConditionsStatistics, so column positions must be changed in both places
                ' together.
                print_statistic.Add(ped_Path)
                print_statistic.Add(condition_name)
                print_statistic.Add(j)
                print_statistic.Add(summary_box.mly())
                ' New Date with one integral argument treats the value as ticks; both date columns
                ' use the same format string from the table.
                print_statistic.Add(New Date(summary_box.mma()).ToString(StringTable.jpu(-1552358401)))
                print_statistic.Add(New Date(summary_box.mmc()).ToString(StringTable.jpu(-1552358401)))
                print_statistic.Add(summary_box.mmg().ToString())
                print_list.Add(print_statistic)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Picks the output path, then queues the write so the file work runs through QueueCounter.iqs.
    ''' A non-empty ActionQueue.hrr skips the dialog and is logged along with all_items.
    ''' </summary>
    Private Sub SaveConditionsStatistics(ByVal all_items As Boolean, ByVal format_output_type As aps.ExportFormat)
        Dim file_path As String = String.Empty

        ' Only the dialog branch needs the format; the preset-path branch writes whatever format
        ' was requested to the given name.
        If String.IsNullOrEmpty(ActionQueue.hrr) Then
            Dim save_dialog As New Microsoft.Win32.SaveFileDialog()
            save_dialog.Title = String.Format(StringTable.jpu(-1552317661), IIf(all_items, StringTable.jpu(-1552318260), StringTable.jpu(-1552318212)))
            Select Case format_output_type

                Case aps.ExportFormat.CSV

                    save_dialog.Filter = StringTable.jpu(-1552318225)
                    save_dialog.DefaultExt = StringTable.jpu(-1552318333)

                Case aps.ExportFormat.HTML

                    save_dialog.Filter = StringTable.jpu(-1552318283)
                    save_dialog.DefaultExt = StringTable.jpu(-1552318344)

                Case Else

                    ' Formats other than CSV and HTML abort before any dialog is shown.
                    Throw New GcStats.PathException()
            End Select
            save_dialog.FilterIndex = 0
            save_dialog.AddExtension = True

            ' If the user dismissed the dialog, just return
            If Not save_dialog.ShowDialog() Then
                Return
            End If
            ' file_path is captured by the lambda below; it is only set once a name is known, so
            ' the queued work never sees an empty path from this branch.
            file_path = save_dialog.FileName
        Else
            file_path = ActionQueue.hrr
            Logger.ftk(StringTable.jpu(-1552318349), all_items, file_path, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        ' The lambda ignores its state argument; everything it needs comes from the captured
        ' file_path, all_items and format_output_type.
        QueueCounter.iqs(Sub(state As Object)
                             Dim export_lines As List(Of aps.ExportLine) = Nothing
                             Dim out_stream As FileStream = Nothing
                             Dim line_count As Long = 0
                             Dim header_line As aps.ExportLine = Nothing
                             Dim totals As New ExportTotals()
                             Try
                                 ' FileMode.Create truncates an existing file, and FileShare.Read
                                 ' lets other readers open it while it is being written.
                                 out_stream = New FileStream(file_path, FileMode.Create, FileAccess.Write, FileShare.Read)

                                 Dim node_count As Long = 0
                                 Dim item_count As Long = 0
                                 Dim partial_count As Long = 0
                                 Dim selected_count As Long = 0
                                 Dim other_count As Long = 0
                                 ' The five counters start at zero and are handed to mmy on the
                                 ' same root that CollectExportLines walks below.
                                 Me._viewModel.net.feq().mmy(node_count, item_count, partial_count, selected_count, other_count)
                                 If all_items Then
                                     ' The list capacity is nodes plus either all items or
                                     ' selected items, for example 3 nodes and 40 items give 43;
                                     ' the header row makes the count one higher, which List
                                     ' simply grows to fit.
                                     line_count = node_count + item_count
                                 Else
                                     line_count = node_count + selected_count
                                 End If

                                 export_lines = New List(Of aps.ExportLine)(CInt(line_count))
                                 header_line = New aps.ExportLine() From {StringTable.jpu(-1552318406), StringTable.jpu(-1552318417), StringTable.jpu(-1552317987), StringTable.jpu(-1552318006), StringTable.jpu(-1552317958), StringTable.jpu(-1552403929), StringTable.jpu(-1552317976), StringTable.jpu(-1552318050), StringTable.jpu(-1552318067)}
                                 ' Marking the first row as Header lets aps.lhw tell it apart from
                                 ' the data rows that follow.
                                 header_line.lik = aps.ExportLineKind.Header
                                 export_lines.Add(header_line)

                                 ' The starting path comes from the string table, and each group
                                 ' appends its name to it through GcStats.gyg.
                                 Me.CollectExportLines(export_lines, StringTable.jpu(-1552381978), Me._viewModel.net.feq(), all_items)
                                 ' The rows are written only after the whole tree has been
                                 ' collected, so an exception during collection leaves a truncated
                                 ' empty file rather than partial rows.
                                 aps.lhw(format_output_type, out_stream, Nothing, export_lines, Nothing)
                                 out_stream.Close()

                             Catch ex As Exception
                                 ' The stream may still be Nothing if the FileStream constructor
                                 ' itself failed, hence the check before closing.
                                 If out_stream IsNot Nothing Then
                                     out_stream.Close()
                                 End If
                                 Logger.ftf(StringTable.jpu(-1552318018), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                 MessageBox.Show(StringTable.jpu(-1552318117) & Environment.NewLine & StringTable.jpu(-1552318103) & Environment.NewLine & ex.Message, StringTable.jpu(-1552382130), MessageBoxButton.OK, MessageBoxImage.Error)
                             End Try

                             ' This log line sits outside the Try, so it runs after both a
                             ' successful write and a handled failure.
                             Logger.ftf(StringTable.jpu(-1552318195), format_output_type, totals.nni, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                         End Sub, Nothing, True, Nothing)
    End Sub

    ''' <summary>
    ''' The menu Tag is read as a string where character 1 chooses the format and character 0
    ''' chooses all items. For example, a Tag whose second character is "H" exports HTML, and a Tag
    ''' whose first character equals the table string exports all items.
    ''' </summary>
    Private Sub StatisticsSaveMenuItem_Click(sender As Object, e As RoutedEventArgs)

        Dim menu_x As Fluent.MenuItem = TryCast(sender, Fluent.MenuItem)
        Dim menuType As Char = CType(menu_x.Tag, String)(1)
        Dim format_output_type As aps.ExportFormat
        Select Case menuType

            Case "C"c

                format_output_type = aps.ExportFormat.CSV

            Case "H"c

                format_output_type = aps.ExportFormat.HTML

            Case Else

                ' Any other second character throws before a dialog is shown or a file is touched.
                Throw New NotImplementedException
        End Select

        Me.SaveConditionsStatistics((CType(menu_x.Tag, String)(0) = StringTable.jpu(-1552316706)), format_output_type)
    End Sub

    ''' <summary>
    ''' Both check handlers pass a fixed Boolean to CheckAllTreeNodes and ignore the event
    ''' arguments.
    ''' </summary>
    Private Sub CheckAllNodes(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.CheckAllTreeNodes(True)
    End Sub

    Private Sub UncheckAllNodes(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.CheckAllTreeNodes(False)
    End Sub
#End Region

#Region "Ribbon - Button handlers"

    Private Sub ButtonHelp_Click(sender As Object, e As RoutedEventArgs)

        Logger.fto(StringTable.jpu(-1552316714), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The help button only logs and calls ResumeCopy on the view model.
        Me._viewModel.ResumeCopy()
    End Sub

    Private Sub ButtonLoadConfig_Click(sender As Object, e As RoutedEventArgs)
        Logger.fto(StringTable.jpu(-1552316676), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The cancel button is disabled before PauseCopy is called.
        Me.CancelButton.IsEnabled = False
        Me._viewModel.PauseCopy()
    End Sub

    Private Sub ButtonSaveConfig_Click(sender As Object, e As RoutedEventArgs)
        Logger.fto(StringTable.jpu(-1552316780), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The save and export buttons differ only in the Boolean passed to NotifyChecked: False
        ' here, True in ExportButton_Click.
        Me._viewModel.NotifyChecked(False)
    End Sub

    Private Sub ExportButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.fto(StringTable.jpu(-1552316695), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Me._viewModel.NotifyChecked(True)
    End Sub

    Private Sub ButtonDefaultPreset_Click(sender As Object, e As RoutedEventArgs)
        Logger.fto(StringTable.jpu(-1552316793), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The preset name is the button's Tag, logged, then placed between two table strings to
        ' build the argument for GcStats.gyf.
        Dim presetName As String = CType(CType(sender, Fluent.Button).Tag, String)
        Logger.ftf(StringTable.jpu(-1552409401), presetName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        GcStats.gyf(StringTable.jpu(-1552409357) + presetName + StringTable.jpu(-1552409414), Nothing)
    End Sub

    Private Sub ButtonTriState_Click(sender As Object, e As RoutedEventArgs)
        Logger.fto(StringTable.jpu(-1552316746), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Only sets the flag on the view model; nothing here waits for it to be acted on.
        Me._viewModel._cancelRequested = True
    End Sub

    Private Sub ButtonToggleView_Click(sender As Object, e As RoutedEventArgs)
        Logger.fto(StringTable.jpu(-1552316766), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Each of the four view buttons passes its own flag to mip and then checks exactly one of
        ' the four toggles, so the toggles behave as a single exclusive group set from code.
        Me._viewModel.GetCopyOptions().mip(CopyOptions.CopyOptionFlag.m_tree_view)

        Me.AllItemsToggle.IsChecked = True
        Me.CheckedItemsToggle.IsChecked = False
        Me.UncheckedItemsToggle.IsChecked = False
        Me.MixedItemsToggle.IsChecked = False
    End Sub

    Private Sub ButtonToggleChrono_Click(sender As Object, e As RoutedEventArgs)
        Logger.fto(StringTable.jpu(-1552316856), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Me._viewModel.GetCopyOptions().mip(CopyOptions.CopyOptionFlag.m_chrono_view)

        Me.AllItemsToggle.IsChecked = False
        Me.CheckedItemsToggle.IsChecked = True
        Me.UncheckedItemsToggle.IsChecked = False
        Me.MixedItemsToggle.IsChecked = False
    End Sub

    Private Sub ButtonToggleAnnual_Click(sender As Object, e As RoutedEventArgs)
        Logger.fto(StringTable.jpu(-1552316809), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Me._viewModel.GetCopyOptions().mip(CopyOptions.CopyOptionFlag.m_annual_view)

        Me.AllItemsToggle.IsChecked = False
        Me.CheckedItemsToggle.IsChecked = False
        Me.UncheckedItemsToggle.IsChecked = True
        Me.MixedItemsToggle.IsChecked = False
    End Sub

    Private Sub _ButtonToggleSearch_Click(sender As Object, e As RoutedEventArgs)
        Logger.fto(StringTable.jpu(-1552316897), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Me._viewModel.GetCopyOptions().mip(CopyOptions.CopyOptionFlag.search_view)

        Me.AllItemsToggle.IsChecked = False
        Me.CheckedItemsToggle.IsChecked = False
        Me.UncheckedItemsToggle.IsChecked = False
        Me.MixedItemsToggle.IsChecked = True
    End Sub

    Private Sub BoxSpecificStage_SelChanged(sender As Object, e As SelectionChangedEventArgs)
        If Me.SearchTextBox IsNot Nothing Then
            ' The search box is enabled for every SortDirectionCombo selection except index 0. The
            ' null check stops the handler from failing when selection changes fire before
            ' SearchTextBox is assigned.
            Me.SearchTextBox.IsEnabled = Not (Me.SortDirectionCombo.SelectedIndex = 0)
        End If
    End Sub

    ''' <summary>
    ''' Applies one ExportFilter to every leaf under node, child groups first, setting the checked
    ''' state of the summary boxes that pass. A leaf must pass the name test, then the pattern test,
    ''' and only then are its boxes compared with the inclusive dnb..dnc range.
    ''' </summary>
    Private Sub FilterListsOperation(node As FolderNode, filters As ExportFilter)
        ' Recurse for all the children groups 
        For i As Integer = 0 To node.mmw.Count - 1
            Me.FilterListsOperation(node.mmw.Item(i), filters)
        Next

        ' Loop through all children leaves
        For i As Integer = 0 To node.mmx.Count - 1

            ' Get the next leaf to be checked
            Dim leaf_obj = node.mmx.Item(i)

            With filters
                ' Filter name pattern
                Dim condition_name As String = leaf_obj.__ndff36148a7a7ba7e09907175()
                ' The name is uppercased before Contains, so dmz only matches if it is uppercase
                ' itself; "ABC" matches a name "xabcx", but "abc" matches nothing. An empty dmz
                ' lets every name through.
                If (String.IsNullOrEmpty(.dmz)) OrElse (condition_name.ToUpperInvariant().Contains(.dmz)) Then

                    ' Filter condition group
                    Dim add_knob As Boolean = False
                    ' A null or empty dna list admits every name; otherwise the first entry whose
                    ' IsMatch accepts the name is enough.
                    If (.dna Is Nothing) OrElse (.dna.Count = 0) Then
                        add_knob = True
                    Else
                        For j As Integer = 0 To .dna.Count - 1
                            If (.dna(j).IsMatch(condition_name)) Then
                                add_knob = True
                                Exit For
                            End If
                        Next
                    End If

                    If add_knob Then

                        Dim bool_to_be_checked As Boolean = True
                        ' The same test either checks or unchecks matching boxes: check_kill sets
                        ' them to False, every other action to True.
                        If (.dmx = ExportFilter.FilterAction.check_kill) Then
                            bool_to_be_checked = False
                        End If

                        System.Diagnostics.Trace.Assert(hz.die = 0)

                        ' Filter by size range
                        If (leaf_obj.__n42f7f423a457f6de16cc98b5() = 1) Or (.dnd = ExportFilter.FilterScope.single_date) Then
                            Dim date_len As Integer = leaf_obj.__n42f7f423a457f6de16cc98b5() - 1
                            For j As Integer = 0 To date_len
                                Dim summary_box As SourceFile = leaf_obj.__n8c14a0f467a4eefc2292854c(j)
                                If (summary_box.mly() >= .dnb) AndAlso (summary_box.mly() <= .dnc) Then
                                    summary_box.__nde779fe17a69a09931da183c(bool_to_be_checked)
                                End If
                            Next
                        Else
                            Select Case .dnd

                                ' For leaves with several boxes, between_dates_excl tests only the
                                ' last box and before_date only the first; every other box keeps
                                ' its state.
                                Case ExportFilter.FilterScope.between_dates_excl

                                    ' Check placement of the last stat
                                    Dim date_stat_box As SourceFile = leaf_obj.__n8c14a0f467a4eefc2292854c(leaf_obj.__n42f7f423a457f6de16cc98b5() - 1)
                                    If (date_stat_box.mly() >= .dnb) AndAlso (date_stat_box.mly() <= .dnc) Then
                                        date_stat_box.__nde779fe17a69a09931da183c(bool_to_be_checked)
                                    End If

                                Case ExportFilter.FilterScope.before_date

                                    ' Check placement of the first stat
                                    Dim date_stat_box As SourceFile = leaf_obj.__n8c14a0f467a4eefc2292854c(0)
                                    If (date_stat_box.mly() >= .dnb) AndAlso (date_stat_box.mly() <= .dnc) Then
                                        date_stat_box.__nde779fe17a69a09931da183c(bool_to_be_checked)
                                    End If

                                Case Else

                                    ' Any other scope throws from inside the queued walk.
                                    Throw New GcStats.PathException()
                            End Select
                        End If

                    End If
                End If
            End With

        Next

    End Sub

    Private Sub ButtonApplyTreeFilters_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Logger.fto(StringTable.jpu(-1552316532), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Missing bounds stay open: min starts at 0 and max at Long.MaxValue, so an unchecked
        ' range box does not limit the filter.
        Dim filter_totals As New ExportTotals()
        Dim th_min_sz As Long = 0
        Dim th_max_sz As Long = Long.MaxValue

        Try

            ' If a specific size is required, set min or max size according to the min/max selection
            If (Me.MinRangeCheck.IsChecked) Then

                Dim th_min_size_txt As TextBox = Me.MinValueTextBox
                Dim th_min_size_combo As ComboBox = Me.MinUnitCombo
                Dim th_value As Long = 0
                ' Each bound is trimmed text times the unit taken from the selected ComboBoxItem's
                ' Tag. For example, text "5" with a Tag of "1024" gives 5120.
                If Not Long.TryParse(th_min_size_txt.Text.Trim(), th_value) Then
                    Throw New Exception(String.Format(StringTable.jpu(-1552316461), th_min_size_txt.Text))
                End If
                If th_min_size_combo.SelectedItem Is Nothing Then
                    Throw New Exception(String.Format(StringTable.jpu(-1552316436), th_min_size_txt.Text))
                End If
                Dim th_unit As Long = Long.Parse(CStr(CType(th_min_size_combo.SelectedItem, ComboBoxItem).Tag))
                th_min_sz = th_value * th_unit
            End If
            If (Me.MaxRangeCheck.IsChecked) Then

                Dim th_max_size_txt As TextBox = Me.MaxValueTextBox
                Dim th_max_size_combo As ComboBox = Me.MaxUnitCombo
                Dim th_value As Long = 0
                If Not Long.TryParse(th_max_size_txt.Text.Trim(), th_value) Then
                    Throw New Exception(String.Format(StringTable.jpu(-1552316461), th_max_size_txt.Text))
                End If
                If th_max_size_combo.SelectedItem Is Nothing Then
                    Throw New Exception(String.Format(StringTable.jpu(-1552316436), th_max_size_txt.Text))
                End If
                Dim th_unit As Long = Long.Parse(CStr(CType(th_max_size_combo.SelectedItem, ComboBoxItem).Tag))
                th_max_sz = th_value * th_unit
            End If

        Catch ex As Exception

            ' Every rejection below follows the same steps: close the drop-down, show the error,
            ' log, and return without queuing anything.
            Me.FilterDropDown.IsDropDownOpen = False
            MessageBox.Show(String.Format(StringTable.jpu(-1552316500), Environment.NewLine, ex.Message), StringTable.jpu(-1552382130), MessageBoxButton.OK, MessageBoxImage.Error)
            Logger.fto(StringTable.jpu(-1552316556), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End Try

        ' Discordant size?
        If (th_max_sz < th_min_sz) Then
            Me.FilterDropDown.IsDropDownOpen = False
            MessageBox.Show(StringTable.jpu(-1552316649), StringTable.jpu(-1552382130), MessageBoxButton.OK, MessageBoxImage.Error)
            Logger.fto(StringTable.jpu(-1552317227), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If

        Dim params As New FilterRequest
        Try
            With params

                Dim limit_offset As Integer = Me.SortFieldCombo.SelectedIndex
                Dim limit_type As Integer = Me.SourceCombo.SelectedIndex
                Dim limit_producer As Integer = Me.SortDirectionCombo.SelectedIndex
                Dim limit_name As String = Me.SearchTextBox.Text
                Dim limit_min_size As Long = th_min_sz
                Dim limit_max_size As Long = th_max_sz
                Dim limit_stage As Integer = Me.TimeUnitCombo.SelectedIndex
                ' A null IsChecked makes .Value throw, and that exception is handled by the Catch
                ' below like any constructor failure.
                Dim inverse_filters As Boolean = Me.IncludeFilterCheck.IsChecked.Value

                ._filter = New ExportFilter(limit_offset, limit_type, limit_producer, limit_name, limit_min_size, limit_max_size, limit_stage, inverse_filters)

            End With

        Catch ex As Exception

            Me.FilterDropDown.IsDropDownOpen = False
            MessageBox.Show(String.Format(StringTable.jpu(-1552317200), Environment.NewLine, ex.Message), StringTable.jpu(-1552382130), MessageBoxButton.OK, MessageBoxImage.Error)
            Logger.fto(StringTable.jpu(-1552317255), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End Try

        ' Apply either to the selected folder or to the whole tree
        If (Me.SourceCombo.SelectedIndex = 1) Then
            If Me._viewModel.GetSourceTree().SelectedItem Is Nothing Then
                Me.FilterDropDown.IsDropDownOpen = False
                MessageBox.Show(StringTable.jpu(-1552317356), StringTable.jpu(-1552382130), MessageBoxButton.OK, MessageBoxImage.Error)
                Logger.fto(StringTable.jpu(-1552317411), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If
            params._root = CType(Me._viewModel.GetSourceTree().SelectedItem, FolderNode)
        Else
            params._root = Me._viewModel.net.feq()
        End If

        Me.FilterDropDown.IsDropDownOpen = False
        ' The request is queued with params as its state argument, and iqs's third argument is
        ' False here but True for the export.
        QueueCounter.iqs(AddressOf Me.RunFilterRequest, params, False, Nothing)

        ' The stats list is cleared and refilled from _selectedFolder.Stats; if no folder is
        ' selected it is left empty.
        Me._viewModel.__nc907e99f56cceb063e3b4db3().Items.Clear()
        If Me._viewModel._selectedFolder IsNot Nothing Then
            For Each s As StatLine In Me._viewModel._selectedFolder.Stats

                Me._viewModel.__nc907e99f56cceb063e3b4db3().Items.Add(s)
            Next
        End If

        Logger.fto(StringTable.jpu(-1552317384), filter_totals.nni, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Adapts the queued call's single argument back into the two parameters FilterListsOperation
    ''' needs.
    ''' </summary>
    Private Sub RunFilterRequest(ByVal request As FilterRequest)
        Me.FilterListsOperation(request._root, request._filter)
    End Sub
#End Region

    ''' <summary>
    ''' Carries the root and filter as one object because iqs passes only one state value to
    ''' RunFilterRequest.
    ''' </summary>
    Private NotInheritable Class FilterRequest
        Friend _root As FolderNode
        Friend _filter As ExportFilter
    End Class

End Class
End Namespace
