' Builds the export, filter and scan-control window that sits over a RecoveryView and drives it
' through its public calls. Report export runs in three steps: ExportReport picks a target path,
' either from ActionQueue.ihf or from a save dialog. It then hands WriteReport to AppState2.gdx,
' and WriteReport fills a header plus one record per file result by walking the directory tree
' recursively in AddRecords. GenerateButton_Click first validates size bounds and builds an
' ExportOptions. It then passes that and a root node to CollectFiles through AppState2.gdx,
' bundled in an ExportJob. The remaining handlers log an event and forward a single command to the
' view, or keep the preset toggles mutually exclusive.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Microsoft.Win32

Namespace App.Layout
Partial Public NotInheritable Class ExportWindow
    Inherits IControlHost

    ''' <summary>
    ''' The view whose job tree, folder tree, options and run state every handler reads or changes;
    ''' it is set once in the constructor and never replaced.
    ''' </summary>
    Private ReadOnly _view As RecoveryView

    Public Sub New(view As RecoveryView)
        InitializeComponent()
        ' The view is stored after InitializeComponent, so event handlers that fire while the XAML
        ' loads cannot use _view yet.
        _view = view
    End Sub

    ''' <summary>
    ''' Walks one node depth-first and appends its rows to records. All subdirectories are handled
    ''' before the node's own files, so a folder's rows come after those of its descendants. The
    ''' walk stops early whenever AppState2.gdo is true, leaving records partly filled.
    ''' </summary>
    Private Sub AddRecords(records As List(Of ReportWriter.ExportRecord), folderPath As String, node As DirectoryNode, includeAll As Boolean)

        ' The path is rebuilt at each level by passing the parent path through AppState.itm and
        ' then appending this node's name, so each recursion level extends the previous prefix.
        folderPath = AppState.itm(folderPath) & node.DisplayName
        ' This check also ends every later sibling call, so once AppState2.gdo turns true the rest
        ' of the tree is skipped without further work.
        If AppState2.gdo Then Exit Sub
        AppState2.gdy(folderPath)

        For index = 0 To node.Subdirectories.Count - 1
            AddRecords(records, folderPath, node.Subdirectories(index), includeAll)
        Next

        If Not node.Files.Count = 0 Then
            For Each file In node.Files
                If AppState2.gdo Then Exit Sub
                Dim fileName = file.DisplayName
                ' A file can hold several results, and each chosen result becomes its own row,
                ' keyed by its position resultIndex within that file.
                For resultIndex = 0 To file.__na548ac4f07c3d16ac7da2257() - 1
                    Dim result = file.__nf1c0589e498b6d14f1ad2e80(resultIndex)
                    ' A result whose IsChecked is unset (Nothing) counts as checked, both for this
                    ' filter and for the first column. With includeAll False, a result that is
                    ' explicitly False is left out.
                    If includeAll OrElse (result.IsChecked).GetValueOrDefault(True) Then
                        ' The nine fields added below follow the same order as the nine header
                        ' columns built in WriteReport; add or remove in both places together.
                        Dim record As New ReportWriter.ExportRecord(9)
                        record.Add(CStr(IIf(result.IsChecked.GetValueOrDefault(True), wced("Lang.001"), wced("Lang.002"))))
                        record.Add(CStr(IIf(result.__n48782f722d928c6cbc6dc722(), wced("Lang.001"), wced("Lang.002"))))
                        record.Add(folderPath)
                        record.Add(fileName)
                        record.Add(CStr(resultIndex))
                        record.Add(CStr(result.GetSizeBytes()))
                        ' The stored tick counts are turned into Date values, and both timestamps
                        ' use the same localized format string.
                        record.Add(New Date(result.GetCreatedTicks()).ToString(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.001")))
                        record.Add(New Date(result.GetModifiedTicks()).ToString(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.001")))
                        record.Add(result.GetValidationState().ToString())
                        records.Add(record)
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Decides where the report goes and then queues the actual writing. When ActionQueue.ihf
    ''' already holds a path, no dialog is shown and that path is logged and used directly.
    ''' </summary>
    Private Sub ExportReport(includeAll As Boolean, format As ReportWriter.ExportFormat)

        Dim filePath As String
        If String.IsNullOrEmpty(ActionQueue.ihf) Then
            Dim dialog As New SaveFileDialog
            dialog.Title = String.Format(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.002"), IIf(includeAll, wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.003"), wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.004")))
            Select Case format
                Case ReportWriter.ExportFormat.CSV
                    dialog.Filter = wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.005")
                    dialog.DefaultExt = wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.006")
                Case ReportWriter.ExportFormat.HTML
                    dialog.Filter = wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.007")
                    dialog.DefaultExt = wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.008")
                ' Only CSV and HTML have a filter and extension, so any other format aborts here
                ' with AppState.CancelException before a dialog appears.
                Case Else
                    Throw New AppState.CancelException
            End Select
            dialog.FilterIndex = 0
            dialog.AddExtension = True
            ' A cancelled dialog returns False, which ends the export without creating a file.
            If Not dialog.ShowDialog() Then Exit Sub
            filePath = dialog.FileName
        Else
            filePath = ActionQueue.ihf
            Logger.ggb(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.009"), includeAll, filePath, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        ' The lambda captures includeAll, format and filePath, so the writer gets the values
        ' chosen here and not any later state.
        AppState2.gdx(New AppState2.WorkCallback(Sub(state) WriteReport(includeAll, format, filePath)), Nothing, True, Nothing)
    End Sub

    ''' <summary>
    ''' Writes the whole report to filePath. Any exception from opening, collecting or writing is
    ''' logged and shown in a message box rather than passed on. The elapsed-time log after the Try
    ''' runs in both the success and the failure paths.
    ''' </summary>
    Private Sub WriteReport(includeAll As Boolean, format As ReportWriter.ExportFormat, filePath As String)

        Dim started As Date = Now

        Try

            ' FileMode.Create replaces an existing file at this path, and FileShare.Read still
            ' lets other readers open it while the write is in progress.
            Using stream As New IO.FileStream(filePath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
            Dim count1 As Long = 0
            Dim count2 As Long = 0
            Dim count3 As Long = 0
            Dim count4 As Long = 0
            Dim count5 As Long = 0

            ' The five counters are filled by CollectStatistics on the job's root node. Only
            ' count1 with count2, or count1 with count4, are used below.
            _view.Job.gwx.CollectStatistics(count1, count2, count3, count4, count5)
            Dim total As Long
            If includeAll Then
                ' The sum only sets the list's starting capacity: the header row and any miscount
                ' are absorbed as the list grows. A sum above Int32.MaxValue makes CInt throw, and
                ' the Catch below handles that.
                total = count1 + count2
            Else
                total = count1 + count4
            End If

            Dim records As New List(Of ReportWriter.ExportRecord)(CInt(total))
            Dim header As New ReportWriter.ExportRecord()
            header.Add(wced("Lang.010"))
            header.Add(wced("Lang.011"))
            header.Add(wced("Lang.012"))
            header.Add(wced("Lang.013"))
            header.Add(wced("Lang.014"))
            header.Add(wced("Lang.015"))
            header.Add(wced("Lang.016"))
            header.Add(wced("Lang.017"))
            header.Add(wced("Lang.018"))
            ' Marking this record with ExportScope.Header lets ReportWriter.bue tell the column
            ' titles apart from data rows.
            header.bus = ReportWriter.ExportScope.Header
            records.Add(header)

            ' The walk starts from a localized root label, and AddRecords prefixes that label to
            ' every folder path.
            AddRecords(records, wced("Lang.066"), _view.Job.gwx, includeAll)

            ReportWriter.bue(format, stream, Nothing, records, Nothing)

            stream.Close()
            End Using

        Catch ex As Exception
            Logger.gfw(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.010"), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            MessageBox.Show(wced("Lang.069") & Environment.NewLine & wced("Lang.071") & Environment.NewLine & ex.Message, wced("Lang.067"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        Logger.gfw(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.011"), format, (Now.Subtract(started)).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The menu item's Tag encodes both choices: the second character picks the format and the
    ''' first decides the scope. For example, Tag "EC" exports all results as CSV, and "XH" exports
    ''' only checked results as HTML. A Tag shorter than two characters throws before any export
    ''' starts.
    ''' </summary>
    Private Sub ExportMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim item = TryCast(sender, Fluent.MenuItem)
        Dim kind As Char = CStr(item.Tag)(1)
        Dim format As ReportWriter.ExportFormat
        Select Case kind
            Case "C"c
                format = ReportWriter.ExportFormat.CSV
            Case "H"c
                format = ReportWriter.ExportFormat.HTML
            Case Else
                Throw New NotImplementedException
        End Select
        ExportReport(CStr(CStr(item.Tag)(0)) = "E", format)
    End Sub

    Private Sub SummaryAllMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' True here and False in the next handler select all results versus only checked ones,
        ' matching the includeAll flag used by ExportReport.
        ExportSummary(True)
    End Sub

    Private Sub SummaryCheckedMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ExportSummary(False)
    End Sub

    Private Sub StartButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.012"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _view.[Resume]()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.013"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The button is disabled before the view is paused, so a second click cannot issue another
        ' pause.
        CancelButton.IsEnabled = False
        _view.Pause()
    End Sub

    Private Sub EnableAllButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.014"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _view.NotifyPausedChanged(True)
    End Sub

    Private Sub DisableAllButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.015"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _view.NotifyPausedChanged(False)
    End Sub

    Private Sub HelpButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.016"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The button's Tag names the tool to run, so each help button picks its target in XAML,
        ' not here.
        ToolRunner.RunTool(CStr(DirectCast(sender, Fluent.Button).Tag))
    End Sub

    Private Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.017"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _view.Cancel()
    End Sub

    ''' <summary>
    ''' Each of the four preset handlers sets one ScanSettings.PresetKind on the view's options and
    ''' then checks only its own toggle. A new preset toggle must be unchecked in all the other
    ''' handlers too.
    ''' </summary>
    Private Sub PresetAllToggle_Click(sender As Object, e As RoutedEventArgs)
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.018"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _view.GetOptions().jlz(ScanSettings.PresetKind.NoBackup)
        PresetAllToggle.IsChecked = True
        PresetCustomToggle.IsChecked = False
        PresetTwoToggle.IsChecked = False
        PresetFourToggle.IsChecked = False
    End Sub

    Private Sub PresetCustomToggle_Click(sender As Object, e As RoutedEventArgs)
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.028"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _view.GetOptions().jlz(ScanSettings.PresetKind.Custom)
        PresetAllToggle.IsChecked = False
        PresetCustomToggle.IsChecked = True
        PresetTwoToggle.IsChecked = False
        PresetFourToggle.IsChecked = False
    End Sub

    Private Sub PresetTwoToggle_Click(sender As Object, e As RoutedEventArgs)
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.019"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _view.GetOptions().jlz(ScanSettings.PresetKind.Sequential)
        PresetAllToggle.IsChecked = False
        PresetCustomToggle.IsChecked = False
        PresetTwoToggle.IsChecked = True
        PresetFourToggle.IsChecked = False
    End Sub

    Private Sub PresetFourToggle_Click(sender As Object, e As RoutedEventArgs)
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.029"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _view.GetOptions().jlz(ScanSettings.PresetKind.Extended)
        PresetAllToggle.IsChecked = False
        PresetCustomToggle.IsChecked = False
        PresetTwoToggle.IsChecked = False
        PresetFourToggle.IsChecked = True
    End Sub

    Private Sub GroupingBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' SelectionChanged can fire while the XAML is still loading, before FilterTextBox exists,
        ' hence the null check. The filter text is enabled only when a grouping other than the
        ' first entry is chosen.
        If FilterTextBox IsNot Nothing Then FilterTextBox.IsEnabled = (GroupingBox.SelectedIndex <> 0)
    End Sub

    ''' <summary>
    ''' Bundles the root node and options into the single state object that AppState2.gdx passes to
    ''' its callback.
    ''' </summary>
    Private NotInheritable Class ExportJob
        Friend _root As DirectoryNode
        Friend _options As ExportOptions
    End Class

    ''' <summary>
    ''' Feeds every file under node to options.cwk, handling all subdirectories recursively before
    ''' the node's own files.
    ''' </summary>
    Private Sub CollectFiles(node As DirectoryNode, options As ExportOptions)

        For index = 0 To node.Subdirectories.Count - 1
            CollectFiles(node.Subdirectories(index), options)
        Next

        For index = 0 To node.Files.Count - 1
            options.cwk(node.Files(index))
        Next

    End Sub

    ''' <summary>
    ''' Returns the entered size times the byte multiplier stored as text in the chosen unit item's
    ''' Tag. For example, "5" with a Tag of "1024" gives 5120. Bad text, no unit, a non-numeric Tag
    ''' or a Long overflow in the product all throw, and the caller catches them.
    ''' </summary>
    Private Shared Function ParseSize(sizeBox As TextBox, unitBox As ComboBox) As Long

        Dim value As Long
        If Long.TryParse(sizeBox.Text.Trim, value) = False Then _
            Throw New Exception(String.Format(wced("Lang.021"), sizeBox.Text))
        If unitBox.SelectedItem Is Nothing Then _
            Throw New Exception(String.Format(wced("Lang.022"), sizeBox.Text))

        Dim multiplier As Long = Long.Parse(CStr(DirectCast(unitBox.SelectedItem, ComboBoxItem).Tag))
        Return value * multiplier

    End Function

    Private Sub GenerateButton_Click(sender As Object, e As RoutedEventArgs)
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.021"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim started = Now
        ' Unchecked bounds fall back to 0 and Long.MaxValue, so a missing bound never filters
        ' anything out.
        Dim minSize As Long = 0
        Dim maxSize As Long = Long.MaxValue
        Try
            If MinSizeCheck.IsChecked Then minSize = ParseSize(MinSizeBox, MinUnitBox)
            If MaxSizeCheck.IsChecked Then maxSize = ParseSize(MaxSizeBox, MaxUnitBox)
        Catch ex As Exception
            FilterDropDown.IsDropDownOpen = False
            MessageBox.Show(String.Format(wced("Lang.023"), Environment.NewLine, ex.Message), wced("Lang.067"), MessageBoxButton.OK, MessageBoxImage.Error)
            Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.022"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End Try

        ' Equal bounds are accepted (min 100, max 100 keeps only files of exactly 100 bytes). Only
        ' a maximum below the minimum is rejected.
        If maxSize < minSize Then
            FilterDropDown.IsDropDownOpen = False
            MessageBox.Show(wced("Lang.076"), wced("Lang.067"), MessageBoxButton.OK, MessageBoxImage.Error)
            Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.023"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End If

        Dim job As New ExportJob

        Try
            ' The ExportOptions constructor can reject the entered values, so it is guarded
            ' separately; its message is shown with its own localized prefix.
            job._options = New ExportOptions(SortFieldBox.SelectedIndex,
                        SortOrderBox.SelectedIndex,
                        GroupingBox.SelectedIndex,
                        FilterTextBox.Text,
                        minSize, maxSize, SortDirectionBox.SelectedIndex,
                        IncludeDeletedCheck.IsChecked)
        Catch ex As Exception
            FilterDropDown.IsDropDownOpen = False
            MessageBox.Show(String.Format(wced("Lang.077"), Environment.NewLine, ex.Message), wced("Lang.067"), MessageBoxButton.OK, MessageBoxImage.Error)
            Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.024"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End Try

        ' Sort order index 1 limits collection to the folder selected in the view's tree and
        ' requires a selection. Any other index uses the job's whole root tree.
        If SortOrderBox.SelectedIndex = 1 Then
            If _view.GetFolderTree().SelectedItem Is Nothing Then
                FilterDropDown.IsDropDownOpen = False
                MessageBox.Show(wced("Lang.079"), wced("Lang.067"), MessageBoxButton.OK, MessageBoxImage.Error)
                Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.025"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Exit Sub
            Else
                job._root = DirectCast(_view.GetFolderTree().SelectedItem, DirectoryNode)
            End If
        Else
            job._root = _view.Job.gwx
        End If

        ' The drop-down is closed on every exit path, error or success, before the work is handed
        ' off.
        FilterDropDown.IsDropDownOpen = False
        AppState2.gdx(New AppState2.WorkCallback(
               Sub(state)
                   CollectFiles(DirectCast(state, ExportJob)._root, DirectCast(state, ExportJob)._options)
               End Sub), job, False, Nothing)
        ' Statistics are refreshed right after AppState2.gdx returns, and the elapsed time logged
        ' next covers validation, collection and the refresh.
        _view.RefreshStats()
        Logger.ggf(wced("dje_zU5AYFESCNZBZC2RE4HAHWJHWGNN2FWGMQLP34NUV_ejd.026"), (Now.Subtract(started)).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub
End Class
End Namespace
