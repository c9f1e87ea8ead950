' Drives a detail view from the ribbon: it refreshes it, switches between its list and tree
' displays, opens shortcuts, and copies or exports a text summary. The copy/export handler reads a
' two-letter menu tag and builds the summary in one StringBuilder. The summary holds the current
' device header, then the list grid's displayed cells, then a recursive walk of the device's log
' entries through AppendEntry. It then puts the text on the clipboard or saves it to a file. Every
' handler uses the detail view given to the constructor.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports Microsoft.Win32
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace App
Partial Public NotInheritable Class ExportRibbonPage
    Inherits RibbonPageBase

    ''' <summary>
    ''' Set only by the constructor and shared by every click handler; each handler dereferences it
    ''' without a null check.
    ''' </summary>
    Private detailView As DetailViewBase

    Public Sub New(detailView As DetailViewBase)
        InitializeComponent()
        Me.detailView = detailView
    End Sub

    Private Sub OnBackClicked(Sender As Object, e As RoutedEventArgs)
        Logger.LogAction("RibbonRefresh_Click", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The back button only logs and asks the detail view to refresh; this page keeps no state
        ' of its own to reset.
        detailView.RefreshView()
    End Sub

    Private Sub OnCopyExportClicked(Sender As Object, e As RoutedEventArgs)
        Dim menuItem As System.Windows.Controls.MenuItem = CType(Sender, System.Windows.Controls.MenuItem)
        Dim currentDevice As Device = detailView.CurrentDevice

        ' The first tag character picks the delivery ("M" clipboard, "R" save to file) and the
        ' second the format ("R" semicolon, "C" comma, "M" markdown pipes), so a tag "RM" saves
        ' markdown. A tag shorter than two characters makes Substring throw.
        Dim action As String = menuItem.Tag.ToString().Substring(0, 1).ToUpperInvariant
        Dim outputFormat As String = menuItem.Tag.ToString().Substring(1, 1).ToUpperInvariant
        Logger.LogAction("RibbonSmartLogSummaryCopyExport_Click", action, outputFormat, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim separator As String
        Dim extension As String
        Dim fileFilter As String
        ' The separator doubles as the format flag later, because AppendEntry treats "|" as
        ' markdown.
        Select Case outputFormat
            Case "R"
                separator = ";"
                extension = "txt"
                fileFilter = "Text (*.txt)|*.txt|All files (*.*)|*.*"
            Case "C"
                separator = ","
                extension = "txt"
                fileFilter = "Text (*.txt)|*.txt|All files (*.*)|*.*"
            Case "M"
                separator = "|"
                extension = "md"
                fileFilter = "Markdown (*.md)|*.md|Text (*.txt)|*.txt|All files (*.*)|*.*"
            Case Else
                Throw New BenchMath.InvalidStateException
        End Select

        Dim output As New StringBuilder
        ' Markdown values are wrapped in double quotes with embedded quotes doubled, so a model
        ' My"Disk becomes "My""Disk".
        If outputFormat = "M" Then
            output.AppendLine(String.Format("Smart Log Summary={0}", String.Format("""{0}""", currentDevice.DisplayModel.Trim.Replace("""", """"""))))
            output.AppendLine(String.Format("Serial={0}", String.Format("""{0}""", currentDevice.Serial.Replace("""", """"""))))
        Else
            ' Plain formats bracket the label with the separator, e.g. ";Smart Log Summary;
            ' ModelName" for the semicolon format.
            output.AppendLine(String.Format("{0}Smart Log Summary{0} {1}", separator, currentDevice.DisplayModel.Trim))
            output.AppendLine(String.Format("{0}Serial{0} {1}", separator, currentDevice.Serial))
        End If
        output.AppendLine()

        ' Cells are read from the rendered visual tree rather than the bound items, so the export
        ' holds the text as displayed.
        Dim dataListView As ListView = detailView.GetListView()

        Dim columnsView As GridView = CType(dataListView.View, GridView)

        Dim columnCount As Integer = columnsView.Columns.Count
        Dim headers(columnCount - 1) As String
        Dim rows As New List(Of String())

        For columnIndex As Integer = 0 To columnCount - 1
            headers(columnIndex) = columnsView.Columns(columnIndex).Header.ToString
        Next

        Dim rowCount As Integer = dataListView.Items.Count
        For rowIndex As Integer = 0 To dataListView.Items.Count - 1
            ' A row without a generated container is scrolled into view so one is generated. Rows
            ' still without one are left out of the output.
            Dim item As ListViewItem = CType(dataListView.ItemContainerGenerator.ContainerFromIndex(rowIndex), ListViewItem)
            If item Is Nothing Then
                dataListView.ScrollIntoView(dataListView.Items(rowIndex))
                dataListView.UpdateLayout()
                item = CType(dataListView.ItemContainerGenerator.ContainerFromIndex(rowIndex), ListViewItem)
            End If
            If item Is Nothing Then
                Continue For
            End If

            ' Each presenter child at a column's index is read as that column's TextBlock; a
            ' Nothing child yields an empty cell.
            Dim presenter As GridViewRowPresenter = ListUtil.FindVisualChild(Of GridViewRowPresenter)(item)
            Dim cells(columnCount - 1) As String
            For columnIndex As Integer = 0 To columnCount - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(presenter, columnIndex)
                Dim cell As TextBlock = CType(child, TextBlock)
                If cell Is Nothing Then
                    cells(columnIndex) = String.Empty
                Else
                    cells(columnIndex) = cell.Text
                End If
            Next
            rows.Add(cells)
        Next
        ' Skipped rows are not in the list, so the count is reset to the rows actually gathered
        ' before formatting.
        rowCount = rows.Count

        Select Case outputFormat
            Case "M"
                For rowIndex As Integer = 0 To rowCount - 1
                    For columnIndex As Integer = 0 To columnCount - 1
                        ' Each cell gets the same quote-wrapping as the header values.
                        rows(rowIndex)(columnIndex) = String.Format("""{0}""", rows(rowIndex)(columnIndex).Replace("""", """"""))
                    Next
                Next
            Case "R", "C"

                ' Each column is padded to the widest of its header and cells: header "ID" with
                ' cells "7" and "123" gives width 3, producing "ID ", "7  " and "123".
                For columnIndex As Integer = 0 To columnCount - 1
                    Dim width As Integer = headers(columnIndex).Length
                    For rowIndex As Integer = 0 To rowCount - 1
                        width = Math.Max(width, rows(rowIndex)(columnIndex).Length)
                    Next

                    headers(columnIndex) = headers(columnIndex).PadRight(width)

                    For rowIndex As Integer = 0 To rowCount - 1
                        rows(rowIndex)(columnIndex) = rows(rowIndex)(columnIndex).PadRight(width)
                    Next
                Next
            Case Else
                Throw New BenchMath.InvalidStateException
        End Select

        ' Headers and rows are joined with the separator only, with no leading or trailing
        ' separator.
        output.AppendLine(String.Join(separator, headers))
        For rowIndex As Integer = 0 To rowCount - 1
            output.AppendLine(String.Join(separator, rows(rowIndex)))
        Next
        output.AppendLine()

        ' The log tree follows after a blank line, starting at depth 0 for each top-level entry.
        For Each entry As LogEntry In detailView.CurrentDevice.SmartLog
            AppendEntry(entry, 0, separator, output)
        Next

        Select Case action
            Case "M"
                Clipboard.SetText(output.ToString)
            Case "R"
                Dim saveDialog = New SaveFileDialog
                saveDialog.Filter = fileFilter
                saveDialog.DefaultExt = extension ' Required file extension 
                saveDialog.Title = "Export Smart Log Summary To File"
                saveDialog.OverwritePrompt = True
                ' Model and serial pass through ToSafeFileName before being placed in the
                ' suggested file name.
                saveDialog.FileName = String.Format("Smart Log Summary For {0} With Serial {1}.{2}", BenchMath.ToSafeFileName(currentDevice.DisplayModel), BenchMath.ToSafeFileName(currentDevice.Serial), extension)
                saveDialog.FilterIndex = 0

                ' ShowDialog returns a nullable result, and Equals(True) writes only when the user
                ' confirmed; False or Nothing skips the write.
                Dim result As Boolean? = saveDialog.ShowDialog
                If result.Equals(True) Then
                    File.WriteAllText(saveDialog.FileName, output.ToString)
                End If
            Case Else
                Throw New BenchMath.InvalidStateException
        End Select
    End Sub

    ''' <summary>
    ''' Writes one line per entry, then recurses into its children with level + 1, so depth appears
    ''' as leading separators. With ";" at level 2, a line reads ";;Name;Value". In markdown the
    ''' line is level pipes plus "Name"|"Value"|, both quoted.
    ''' </summary>
    Private Sub AppendEntry(ByVal entry As LogEntry, ByVal level As Integer, ByVal separator As String, ByVal output As StringBuilder)
        If separator = "|" Then
            output.AppendLine(String.Format("{0}{1}|{2}|", StrDup(level, "|"), String.Format("""{0}""", entry.Name.Replace("""", """""")), String.Format("""{0}""", entry.Value.Replace("""", """"""))))
        Else
            output.AppendLine(String.Format("{0}{1}{2}{3}", StrDup(level, separator), entry.Name, separator, entry.Value))
        End If

        For Each child As LogEntry In entry.Children
            AppendEntry(child, level + 1, separator, output)
        Next
    End Sub

    Private Sub OnShortcutClicked(Sender As Object, e As RoutedEventArgs)
        Logger.LogAction("RibbonShortcutButton_Click", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim shortcut As String = CType(CType(Sender, Fluent.Button).Tag, String)
        Logger.LogValue("AppClientShortcutButton", shortcut, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The tag is wrapped as "App:" + tag + ";" before being opened.
        BenchMath.OpenShortcut("App:" + shortcut + ";", Nothing)
    End Sub

    Private Sub OnGridModeClicked(Sender As Object, e As RoutedEventArgs)
        ' Grid mode shows the tree view and collapses the list view; both toggles are set by hand
        ' so exactly one stays checked.
        GridModeToggle.IsChecked = True
        TextModeToggle.IsChecked = False
        detailView.GetListView().Visibility = Visibility.Collapsed
        detailView.GetTreeView().Visibility = Visibility.Visible
        Logger.LogAction("RibbonSmartLogSummarySummaryToggleButton_Checked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub OnTextModeClicked(Sender As Object, e As RoutedEventArgs)
        ' Text mode is the reverse: it shows the list view that the export reads and collapses the
        ' tree.
        GridModeToggle.IsChecked = False
        TextModeToggle.IsChecked = True
        detailView.GetListView().Visibility = Visibility.Visible
        detailView.GetTreeView().Visibility = Visibility.Collapsed
        Logger.LogAction("RibbonSmartLogSummaryDataToggleButton_Checked", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub
End Class
End Namespace
