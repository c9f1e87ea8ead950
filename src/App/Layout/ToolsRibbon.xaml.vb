' Ribbon handlers that act on the DetailsViewBase given to the constructor. CopyList reads a
' two-letter menu tag whose first letter picks the destination and whose second picks the format.
' It gathers the disk's name and serial, the list view's header and realized rows with their
' status flags, and the disk's SmartLog tree flattened by BuildSmartData. All three are passed to
' ReportWriter.bur, and the result goes to the clipboard or a chosen file. The toggle handlers
' swap which of the view's two child controls is visible, and the other handlers log and then
' forward to ToolRunner or the view.
Option Explicit On
Option Strict On

Imports System.Windows

Namespace App.Layout
Partial Public NotInheritable Class ToolsRibbon
    Inherits IControlHost

    ''' <summary>
    ''' Set once in the constructor; every handler reaches the disk and both child views through it.
    ''' </summary>
    Private disklistusercontrol As DetailsViewBase

    Public Sub New(view As DetailsViewBase)
        InitializeComponent()
        disklistusercontrol = view
    End Sub

    Private Sub CopyList(sender As Object, e As RoutedEventArgs)
        Dim control As System.Windows.Controls.MenuItem
        Dim tag As String
        Dim sext As String
        Dim sfilter As String

        Dim diskinfo As Disk
        Dim payloadRows As List(Of ReportWriter.ExportRecord)
        Dim payloadSmart As List(Of ReportWriter.ExportRecord)



        'UI Thread//
        control = DirectCast(sender, System.Windows.Controls.MenuItem)
        diskinfo = disklistusercontrol.cwa
        ' The tag needs at least two characters: the first picks the destination (C clipboard, S
        ' file) and the second the format, so "SC" saves CSV.
        tag = control.Tag.ToString.Substring(0, 1).ToUpperInvariant

        Dim cout As String = control.Tag.ToString.Substring(1, 1).ToUpperInvariant

        Logger.ggf(Strings.ahm(1821475849), tag, cout, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' S and T share the extension and filter, and only buildType below tells them apart; any
        ' other letter throws CancelException before anything is gathered.
        Select Case cout
            Case "C"
                sext = ".csv"
                sfilter = Strings.ahm(1821476247)

            Case "S"
                sext = ".txt"
                sfilter = Strings.ahm(1821475925)
            Case "T"
                sext = ".txt"
                sfilter = Strings.ahm(1821475925)

            Case "H"
                sext = ".html"
                sfilter = Strings.ahm(1821476297)

            Case Else
                Throw New AppState.CancelException
        End Select

        payloadRows = New List(Of ReportWriter.ExportRecord)
        payloadRows.Add(New ReportWriter.ExportRecord From {"Name", diskinfo.DisplayModel.Trim})
        payloadRows.Add(New ReportWriter.ExportRecord From {"Serial", diskinfo.Serial})

        Dim lvdata As List(Of ReportWriter.ExportRecord)
        ' The header record carries the Header scope and gets one cell per grid column, taken from
        ' the column headers in column order.
        Dim headerRow As New ReportWriter.ExportRecord With {.bus = ReportWriter.ExportScope.Header}
        Dim listView As Controls.ListView = disklistusercontrol.__n06e6bb2f5415d63158835fde()
        Dim gridView As Controls.GridView = DirectCast(listView.View, Controls.GridView)
        Dim columnCount As Integer = gridView.Columns.Count

        For c = 0 To columnCount - 1
            headerRow.Add(gridView.Columns(c).Header.ToString)
        Next

        lvdata = New List(Of ReportWriter.ExportRecord) From {headerRow}

        ' A row whose container has not been generated is scrolled into view so one is generated.
        ' Rows still without one are left out of the export.
        For i = 0 To listView.Items.Count - 1
            Dim thread = DirectCast(listView.ItemContainerGenerator.ContainerFromIndex(i), Controls.ListViewItem)
            If thread Is Nothing Then
                listView.ScrollIntoView(listView.Items(i))
                ' UpdateLayout makes the container exist before the second lookup runs, instead of
                ' waiting for the next layout pass.
                listView.UpdateLayout()
                thread = DirectCast(listView.ItemContainerGenerator.ContainerFromIndex(i), Controls.ListViewItem)
            End If


            If Not thread Is Nothing Then
                Dim row As Controls.GridViewRowPresenter
                row = AppRoot.fwc(Of Controls.GridViewRowPresenter)(thread)

                Dim lvditem = New ReportWriter.ExportRecord

                For j = 0 To columnCount - 1
                    ' The flags come from the row's content, not from the cell, and are ORed into
                    ' bus, so each column pass leaves the same bits.
                    Dim smlog = DirectCast(row.Content, RowStatus)

                    If smlog.egq Then lvditem.bus = lvditem.bus Or ReportWriter.ExportScope.CellChanged
                    If smlog.egt() Then lvditem.bus = lvditem.bus Or ReportWriter.ExportScope.RowError

                    ' Cell j is read as child j of the row presenter, and a Nothing child is
                    ' written as an empty string to keep the columns aligned.
                    Dim myTextBlock As Controls.TextBlock = DirectCast(Media.VisualTreeHelper.GetChild(row, j), Controls.TextBlock)

                    If (myTextBlock Is Nothing) Then
                        lvditem.Add(String.Empty)
                    Else
                        lvditem.Add(myTextBlock.Text)
                    End If
                Next

                lvdata.Add(lvditem)
            End If

        Next

        'End UI Thread//

        Dim buildType As ReportWriter.ExportFormat
        ' Maps the same format letter to the ReportWriter format: T gives tab-delimited output and
        ' S space-delimited.
        Select Case cout
            Case "C"
                buildType = ReportWriter.ExportFormat.CSV

            Case "S"
                buildType = ReportWriter.ExportFormat.SpaceDelimited

            Case "T"
                buildType = ReportWriter.ExportFormat.TabDelimited

            Case "H"
                buildType = ReportWriter.ExportFormat.HTML

            Case Else
                Throw New AppState.CancelException
        End Select

        payloadSmart = New List(Of ReportWriter.ExportRecord)

        ' Each top-level SmartLog entry starts at indent 0, and BuildSmartData appends it and its
        ' descendants.
        For Each smartData In disklistusercontrol.cwa.SmartLog
            BuildSmartData(smartData, 0, payloadSmart)
        Next

        ' The destination letter is checked only here, after all the data has been collected.
        Select Case tag
            Case "C"

                'UI thread
                Windows.Clipboard.SetText(
                    ReportWriter.bur(
                    buildType, payloadRows, lvdata, payloadSmart)
                    )


            Case "S"

                Dim dialog As New Microsoft.Win32.SaveFileDialog()

                dialog.Filter = sfilter
                dialog.DefaultExt = sext
                dialog.Title = "Export Smart Table"

                dialog.OverwritePrompt = True

                ' The default name joins the model and the serial, each passed through
                ' AppState.itq, with the chosen extension, giving model_serial.csv for CSV.
                dialog.FileName = String.Format("{0}_{1}{2}", AppState.itq(diskinfo.DisplayModel), AppState.itq(diskinfo.Serial), sext)

                dialog.FilterIndex = 0
                ' ShowDialog returns a nullable Boolean, and Equals(True) is false for both False
                ' and Nothing, so a file is written only on confirmation.
                If dialog.ShowDialog().Equals(True) Then
                    IO.File.WriteAllText(dialog.FileName, ReportWriter.bur(buildType, payloadRows, lvdata, payloadSmart))
                End If
            Case Else
                Throw New AppState.CancelException
        End Select

    End Sub


    ''' <summary>
    ''' Pre-order depth-first: a node is added before its children, and but holds its depth, so a
    ''' grandchild of a top-level entry gets 2.
    ''' </summary>
    Private Sub BuildSmartData(item As ConfigNode, nindent As Integer, sdata As List(Of ReportWriter.ExportRecord))
        Dim xdata As New ReportWriter.ExportRecord From {item.Name, item.Value}
        xdata.but = nindent
        sdata.Add(xdata)

        For Each itm In item.Subitems
            BuildSmartData(itm, nindent + 1, sdata)
        Next
    End Sub

    Private Sub OpenCPULog(sender As Object, e As RoutedEventArgs) Handles CopyButton.Click

        Logger.ggf(Strings.ahm(1821476181), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' The clicked button's Tag becomes the title, so a Tag of "settings" logs and announces
        ' that section.
        ToolRunner.RunTool(CStr(CType(sender, Fluent.Button).Tag))
    End Sub

    Private Sub OnDetailsButtonClick(sender As Object, e As RoutedEventArgs)
        Logger.ggf(Strings.ahm(1821475899), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        disklistusercontrol.__n89d3ce8927a731aabc8a9cef()
    End Sub

    Private Sub TreeViewToggle_Click(sender As Object, e As RoutedEventArgs) Handles TreeViewToggle.Click
        ' The two toggles are kept exclusive by hand, and the two views are swapped by visibility
        ' only; nothing is rebuilt.
        TreeViewToggle.IsChecked = True
        ListViewToggle.IsChecked = False

        disklistusercontrol.__n06e6bb2f5415d63158835fde().Visibility = Visibility.Collapsed
        disklistusercontrol.__nbe8f450164d43db5ede66e4b().Visibility = Visibility.Visible

        Logger.ggf(Strings.ahm(1821477540), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub ListViewToggle_Click(sender As Object, e As RoutedEventArgs) Handles ListViewToggle.Click
        ' The reverse of the tree toggle: the list view, which CopyList exports from, becomes
        ' visible again.
        TreeViewToggle.IsChecked = False
        ListViewToggle.IsChecked = True


        disklistusercontrol.__n06e6bb2f5415d63158835fde().Visibility = Visibility.Visible
        disklistusercontrol.__nbe8f450164d43db5ede66e4b().Visibility = Visibility.Collapsed
        Logger.ggf(Strings.ahm(1821477559), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

End Class
End Namespace
