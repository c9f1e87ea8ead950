' Provides the ribbon's handlers, which act on the BackupWindow passed to the constructor: toolbar
' buttons log an event through DiagnosticLog and then pause, resume, notify, open a help link or
' set a flag on that window. Export walks the session's directory tree from its root and writes
' one line per file version to a text file. The target path comes from ActionQueue.ExportPath when
' that is set, and otherwise from a save dialog. The four filter toggles set the window's primary
' view and keep exactly one toggle checked.
Imports Fluent
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO
Namespace App
Partial Public NotInheritable Class MainRibbon
    Inherits ConnectorBase

    ''' <summary>
    ''' Set once in the constructor; every handler reaches the session tree, filter options and run
    ''' control through this reference.
    ''' </summary>
    Private ReadOnly _backupWindow As BackupWindow

    Public Sub New(context As BackupWindow)

        InitializeComponent()
        _backupWindow = context
    End Sub

    ''' <summary>
    ''' Writes depth-first: all subdirectories, sorted by sort name, come before this directory's
    ''' own files, sorted the same way. Each call appends its display name to the path in name, so a
    ''' file line carries its full path from the export root. When isSelectedDir is True, every
    ''' version is written; otherwise only versions whose IsChecked is not False are written.
    ''' </summary>
    Private Sub WriteDirectory(sw As StreamWriter, name As String, dir As DirectoryNode, isSelectedDir As Boolean)

        name = AppState.AddPathSeparator(name) & dir.DisplayName

        ' With no subdirectories these become zero-length arrays, so the loops below run zero
        ' times and no early return is needed here.
        Dim dirNames(dir._subdirectories.Count - 1) As String
        Dim dirOrder(dir._subdirectories.Count - 1) As Integer

        For o As Integer = 0 To dir._subdirectories.Count - 1
            dirNames(o) = dir._subdirectories(o).GetSortName()
            dirOrder(o) = o
        Next

        ' Sorts the index array in step with the keys, so dirOrder(o) gives the original position
        ' of the o-th name. Array.Sort is not stable, so subdirectories with equal sort names may
        ' be written in either order.
        Array.Sort(dirNames, dirOrder)

        For o As Integer = 0 To dir._subdirectories.Count - 1
            WriteDirectory(sw, name, dir._subdirectories(dirOrder(o)), isSelectedDir)
        Next

        ' Returns only after the subdirectories have been recursed, so a directory without files
        ' still contributes its children's lines.
        If dir._files.Count = 0 Then
            Return
        End If

        Dim fileNames(dir._files.Count - 1) As String
        Dim fileOrder(dir._files.Count - 1) As Integer

        For o As Integer = 0 To dir._files.Count - 1
            fileNames(o) = dir._files(o).GetSortName()
            fileOrder(o) = o
        Next

        Array.Sort(fileNames, fileOrder)

        For o As Integer = 0 To dir._files.Count - 1

            Dim fileInfo As FileVersionNode = dir._files(fileOrder(o))

            Dim fileName As String = fileInfo.DisplayName

            For i As Integer = 0 To fileInfo.GetVersionCount() - 1

                Dim cb As VersionEntry = fileInfo.GetVersions().GetItem(i)
                ' Trace of the double negation: with isSelectedDir True, state is True, then
                ' False, so the line is written. With IsChecked False, state becomes True and the
                ' line is skipped. With IsChecked Nothing, Not keeps Nothing, GetValueOrDefault
                ' gives False, and the line is written.
                Dim state As Boolean? = If(isSelectedDir, True, cb.IsChecked)

                state = Not state
                If Not state.GetValueOrDefault() Then

                    ' Joins two formatted parts. The first holds a checked flag (Nothing counts as
                    ' checked), a deleted flag, the directory path and the file name. The second
                    ' holds the version index, the size, the creation and modification times
                    ' rebuilt from ticks, and the test state.
                    sw.WriteLine(String.Format(Strings2.GetString(-1211201510), IIf(cb.IsChecked.GetValueOrDefault(True), Strings2.GetString(-1211201295), Strings2.GetString(-1211201308)), IIf(cb.GetIsDeleted(), Strings2.GetString(-1211201295), Strings2.GetString(-1211201308)), name, fileName) & String.Format(Strings2.GetString(-1211201304), i, cb.GetSizeBytes(), New DateTime(cb.GetCreationTicks()), New DateTime(cb.GetModifiedTicks()), cb.GetTestState()))
                End If
            Next

        Next

    End Sub

    ''' <summary>
    ''' run_from_menu is True for the "all" menu items and False for the "checked" ones. It picks
    ''' the dialog title and is passed on as WriteDirectory's isSelectedDir.
    ''' </summary>
    Private Sub ExportFileList(run_from_menu As Boolean)

        Dim filePath As String
        If String.IsNullOrEmpty(ActionQueue.ExportPath) Then
            Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog()
            saveFileDialog.Title = String.Format(Strings2.GetString(-1211201336), IIf(run_from_menu, Strings2.GetString(-1211201351), Strings2.GetString(-1211201367)))
            saveFileDialog.Filter = Strings2.GetString(-1211201404)
            saveFileDialog.FilterIndex = 0
            saveFileDialog.DefaultExt = Strings2.GetString(-1211201176)
            saveFileDialog.AddExtension = True
            Dim getSaveFileNameResult As Boolean? = saveFileDialog.ShowDialog()
            ' A cancelled or closed dialog yields False or Nothing; both stop the export without
            ' touching any file.
            If Not True = getSaveFileNameResult Then
                Return
            End If

            filePath = saveFileDialog.FileName
        Else
            filePath = ActionQueue.ExportPath
            Dim logFormat As String = Strings2.GetString(-1211201186)
            ' Logs only when a preset path is used. The lock on SyncRoot keeps lines from other
            ' threads from interleaving in the shared writer.
            If DiagnosticLog.Enabled Then
                Try
                    SyncLock DiagnosticLog.SyncRoot
                        Dim logWriter As StreamWriter = DiagnosticLog.Writer
                        Dim line As String
                        Try
                            Dim elapsed As TimeSpan = DateTime.Now.Subtract(DiagnosticLog.StartTime)
                            Dim prefix As String = String.Empty
                            If DiagnosticLog.ShowTimestamps Then
                                prefix = String.Format(Strings2.GetString(-1211207208), New Object() {elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds, elapsed.Milliseconds, System.Threading.Thread.CurrentThread.ManagedThreadId})
                            End If
                            ' Only the first two format arguments carry values; the remaining
                            ' Nothing slots fill out the fixed ten-argument array.
                            line = prefix & String.Format(logFormat, New Object() {run_from_menu, filePath, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing})
                        Catch ex As Exception
                            ' If formatting throws, a fallback line holding the message, the raw
                            ' format and the stack trace is logged instead.
                            line = String.Format(Strings2.GetString(-1211207275), ex.Message, logFormat, ex.StackTrace)
                        End Try
                        logWriter.WriteLine(line)
                    End SyncLock
                Catch
                End Try
            End If
        End If

        ' The False argument overwrites any existing file. Any failure in opening or writing is
        ' reported in a message box instead of propagating to the click handler.
        Try
            Using writer As New StreamWriter(filePath, False)

                writer.WriteLine(Strings2.GetString(-1211201239))
                ' The root is written with a fixed starting name, and every path in the output
                ' grows from it.
                WriteDirectory(writer, Strings2.GetString(-1211224617), _backupWindow._session.GetRoot(), run_from_menu)
                writer.Close()
            End Using
        Catch ex As Exception
            MessageBox.Show(Strings2.GetString(-1211201088) & Environment.NewLine & Strings2.GetString(-1211201134) & Environment.NewLine & ex.Message, Strings2.GetString(-1211224689), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub ExportAllMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ExportFileList(True)
    End Sub

    Private Sub ExportCheckedMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ExportFileList(False)
    End Sub

    ''' <summary>
    ''' The import pair passes the same all/checked flag to ImportFileList as the export pair does.
    ''' </summary>
    Private Sub ImportAllMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ImportFileList(True)
    End Sub

    Private Sub ImportCheckedMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ImportFileList(False)
    End Sub

    ''' <summary>
    ''' Each run-control button logs its own fixed event before it calls into the shared window.
    ''' </summary>
    Private Sub StartButton_Click(sender As Object, e As RoutedEventArgs)
        DiagnosticLog.LogEvent(Strings2.GetString(-1211200906), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _backupWindow.Pause()
    End Sub

    Private Sub StopButton_Click(sender As Object, e As RoutedEventArgs)
        DiagnosticLog.LogEvent(Strings2.GetString(-1211200928), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _backupWindow.Resume()
    End Sub

    Private Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs)
        DiagnosticLog.LogEvent(Strings2.GetString(-1211200931), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Refresh passes True to NotifyStateChanged and Clear passes False; apart from the logged
        ' event, that flag is their only difference.
        _backupWindow.NotifyStateChanged(True)
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        DiagnosticLog.LogEvent(Strings2.GetString(-1211200952), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _backupWindow.NotifyStateChanged(False)
    End Sub

    Private Sub HelpButton_Click(sender As Object, e As RoutedEventArgs)
        DiagnosticLog.LogEvent(Strings2.GetString(-1211200985), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The help topic comes from the clicked button's Tag and is wrapped between two fixed
        ' strings to form the link that is opened.
        Dim name = CType(CType(sender, Fluent.Button).Tag, String)
        DiagnosticLog.LogFormat(Strings2.GetString(-1211210586), name, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        AppState.OpenLink(Strings2.GetString(-1211210606) & name & Strings2.GetString(-1211210387), Nothing)
    End Sub

    Private Sub SettingsButton_Click(sender As Object, e As RoutedEventArgs)
        DiagnosticLog.LogEvent(Strings2.GetString(-1211201002), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' Beyond logging, this click only sets the window's _cancelRequested field to True.
        With _backupWindow

            ._cancelRequested = True
        End With
    End Sub

    ''' <summary>
    ''' Each filter handler sets all four toggles by hand, so exactly one stays checked. Adding a
    ''' new toggle means updating every one of these handlers.
    ''' </summary>
    Private Sub AllFilterToggle_Click(sender As Object, e As RoutedEventArgs)
        DiagnosticLog.LogEvent(Strings2.GetString(-1211201022), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _backupWindow.GetFilterOptions().SetPrimaryView(DetailPanel.ViewElement.All)

        AllFilterToggle.IsChecked = True
        ActiveFilterToggle.IsChecked = False
        ClosedFilterToggle.IsChecked = False
        PendingFilterToggle.IsChecked = False
    End Sub

    Private Sub ActiveFilterToggle_Click(sender As Object, e As RoutedEventArgs)
        DiagnosticLog.LogEvent(Strings2.GetString(-1211200772), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _backupWindow.GetFilterOptions().SetPrimaryView(DetailPanel.ViewElement.Active)

        AllFilterToggle.IsChecked = False
        ActiveFilterToggle.IsChecked = True
        ClosedFilterToggle.IsChecked = False
        PendingFilterToggle.IsChecked = False
    End Sub

    Private Sub ClosedFilterToggle_Click(sender As Object, e As RoutedEventArgs)
        DiagnosticLog.LogEvent(Strings2.GetString(-1211200809), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _backupWindow.GetFilterOptions().SetPrimaryView(DetailPanel.ViewElement.Closed)

        AllFilterToggle.IsChecked = False
        ActiveFilterToggle.IsChecked = False
        ClosedFilterToggle.IsChecked = True
        PendingFilterToggle.IsChecked = False
    End Sub

    Private Sub PendingFilterToggle_Click(sender As Object, e As RoutedEventArgs)
        DiagnosticLog.LogEvent(Strings2.GetString(-1211200817), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        _backupWindow.GetFilterOptions().SetPrimaryView(DetailPanel.ViewElement.Pending)

        AllFilterToggle.IsChecked = False
        ActiveFilterToggle.IsChecked = False
        ClosedFilterToggle.IsChecked = False
        PendingFilterToggle.IsChecked = True
    End Sub
End Class
End Namespace
