' Runs a window that lets the user pick scanned folders and entries and copy them to a destination
' folder, while showing scan and copy progress. The constructor creates a TransferJob, starts its
' scan thread and a one-second timer whose ticks call UpdateProgress, and job callbacks swap the
' busy and idle grids. RunCopy waits for pending job work, totals the selected entries with
' CountFiles, then walks the tree with CopyFolder and CopyEntry, which stream each entry through
' one shared buffer. The copy loops poll StopRequested, which RequestStop sets, and UpdateProgress
' turns the counters they update into percentages.
Imports System.Threading
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports System.Collections.ObjectModel

Namespace App.Analysis
Partial Public NotInheritable Class TransferWindow
    Inherits OptionsPageBase

    ''' <summary>
    ''' Totals filled by CountFiles before copying. UpdateProgress divides the running counters by
    ''' them, and only once both are above zero.
    ''' </summary>
    Friend FileCount As Long
    Friend TotalBytes As Long
    ''' <summary>
    ''' Counts entries that CopyEntry finished, including ones it gave up on after
    ''' UnauthorizedAccessException. It is the numerator of the file-based progress ratio.
    ''' </summary>
    Friend SkippedCount As Long
    Friend CopiedBytes As Long
    ''' <summary>
    ''' Checked at the head of every counting and copying loop and set by RequestStop.
    ''' </summary>
    Friend StopRequested As Boolean = False
    ''' <summary>
    ''' The name CopyEntry is currently trying, which UpdateProgress displays.
    ''' </summary>
    Friend CurrentPath As String = String.Empty

    Friend Enum RunState2
        Unset
        Rename
        Skip
    End Enum

    Friend Enum Phase2
        Idle
        Scanning
        Copying
        Done
    End Enum

    ''' <summary>
    ''' Decides what CopyEntry does when a candidate name already exists. Unset and Rename move on
    ''' to the next numbered name, Skip abandons the entry, and any other value throws.
    ''' </summary>
    Friend RunState As RunState2 = RunState2.Rename
    Friend Phase As Phase2 = Phase2.Idle

    ''' <summary>
    ''' When True, counting and copying ignore check marks and take every folder and entry.
    ''' </summary>
    Friend IncludeUnchecked As Boolean = False
    ''' <summary>
    ''' RunCopy makes this end with a separator before the copy uses it as the root prefix.
    ''' </summary>
    Friend DestinationPath As String = String.Empty
    ''' <summary>
    ''' RunCopy clears this when it ends, and CanClose refuses to close while it is set.
    ''' </summary>
    Friend WorkerThread As Thread

    ''' <summary>
    ''' A single 1,048,576-byte chunk buffer, reused for every read and write in CopyEntry.
    ''' </summary>
    Private _buffer(1024 * 1024 - 1) As Byte
    Friend Views As New ViewBinder(Me)
    Friend Job As TransferJob

    Dim _refreshTimer As New DispatcherTimer()
    Public StatusRows As New ObservableCollection(Of StatusRow)
    Dim _selectedFolder As FolderNode = Nothing

    ''' <summary>
    ''' Holds the recover group's disable reason while the options panel is shown, so it can be
    ''' restored when the panel hides.
    ''' </summary>
    Dim _savedDisableReason As String = String.Empty

    ''' <summary>
    ''' The source must be a Channel, because the cast fails for anything else. The scan thread is
    ''' started before the timer and the job callbacks are wired up.
    ''' </summary>
    Public Sub New(ByVal source As Object, ByVal args As ItemWindowArgs)
        Me.InitializeComponent()
        Views.RibbonTab.Tag = StringTable.Get(-423695173)
        Me.Options._hostPanel = Me

        Dim sourceChannel As Channel = CType(source, Channel)
        Job = New TransferJob(Me, sourceChannel, args)

        Me.StatusText.Text = String.Format(StringTable.Get(-423695222), sourceChannel.DisplayName, ByteFormatter.Format(sourceChannel.Size))

        Job.ScanThread.Start()

        ' Ticks once a second on the dispatcher and refreshes every progress display through
        ' UpdateProgress.
        Me._refreshTimer.Interval = New TimeSpan(0, 0, 1)
        AddHandler Me._refreshTimer.Tick, AddressOf Me.UpdateProgress
        Me._refreshTimer.IsEnabled = True

        ' On completion the resume and pause buttons are disabled, the idle grid replaces the busy
        ' one, and the folder tree is rebound to the finished tree.
        Job.SetCompletedCallback(
            Sub()
                Me.Views.ResumeButton.IsEnabled = False
                Me.Views.PauseButton.IsEnabled = False
                Me.Views.RecoverGroup.DisableReason = StringTable.Get(-423696077)
                Me.BusyGrid.Visibility = Visibility.Collapsed
                Me.IdleGrid.Visibility = Visibility.Visible
                ' Clearing ItemsSource first makes the tree reload even when the same collection
                ' object is assigned again.
                Me.FolderTree.ItemsSource = Nothing
                Me.FolderTree.ItemsSource = Job.Root.Folders

                Job.Release()
            End Sub)

        Job.SetReadyHandler(AddressOf Me.OnReady)
        Job.SetStoppedHandler(AddressOf Me.OnStopped)

        Me.FsStatusList.ItemsSource = Me.StatusRows

        ' Adds one row per slot in enum order. UpdateProgress indexes StatusRows by slot value, so
        ' this order has to match.
        For fs As OptionState.Slot = OptionState.Slot.FAT To CType(6, OptionState.Slot)
            Me.StatusRows.Add(New StatusRow(Job.Slots(fs).Name, StringTable.Get(-423645074)))
        Next

        ListRefresher.Refresh(Me.FsStatusList)
    End Sub

    Friend Sub NotifyPauseChanged(ByVal paused As Boolean)
        Me.UpdatePauseState()
    End Sub

    Friend Sub NotifyStopChanged(ByVal stopped As Boolean)
        Me.UpdateProgress(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first, adding the length of each qualifying entry to TotalBytes and one
    ''' per entry to FileCount. A folder is entered unless its check state is exactly False, so an
    ''' indeterminate (Nothing) folder is still searched. An entry counts only when its state is
    ''' True, because GetValueOrDefault turns Nothing into False. IncludeUnchecked overrides both
    ''' tests, and IsSingleSegment filters the same folders that CopyFolder will create.
    ''' </summary>
    Private Sub CountFiles(ByVal folder As FolderNode)
        For i As Integer = 0 To folder.Folders.Count - 1
            If Me.StopRequested Then
                Exit For
            End If
            Dim nb = folder.Folders(i)
            If (nb.IsChecked.Equals(False) = False OrElse Me.IncludeUnchecked) AndAlso IsSingleSegment(nb.Name) Then
                Me.CountFiles(nb)
            End If
        Next

        For i As Integer = 0 To folder.Files.Count - 1
            If Me.StopRequested Then
                Exit For
            End If
            Dim lp = folder.Files(i)
            For j As Integer = 0 To lp.EntryCount - 1
                If lp.Entry(j).IsChecked.GetValueOrDefault OrElse Me.IncludeUnchecked Then
                    Me.TotalBytes += lp.Entry(j).Length
                    Me.FileCount += 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes one entry of a group under folder fn, and only when its check state is True or
    ''' IncludeUnchecked is set. The name joins the group's base name, an index suffix (empty for
    ''' index 0), a frame suffix (empty for attempt 0) and the extension. Up to 100 names are tried.
    ''' Under Rename, if all 100 exist, nothing is written or counted.
    ''' </summary>
    Private Sub CopyEntry(ByVal target As CopyTarget, ByVal lp As FileGroup, ByVal index As Integer, ByVal fn As String)
        If Me.StopRequested Then
            Exit Sub
        End If
        Dim dt As FileEntry = lp.Entry(index)
        If dt.IsChecked.Equals(True) Or Me.IncludeUnchecked Then
            Logger.Write(StringTable.Get(-423695696), fn, lp.Name, index, dt.Length, ByteFormatter.Format(dt.Length))
            Dim f = lp.Name
            Dim baseName = IO.Path.GetFileNameWithoutExtension(f)
            Dim ext = IO.Path.GetExtension(f)
            ' For example, index 0 on attempt 0 yields just the group's base name and extension.
            ' Later attempts change only the frame part.
            Dim indexPreStr = CStr(IIf(index = 0, String.Empty, String.Format(StringTable.Get(-423695646), index)))
            For frameIdx As Integer = 0 To 99
                If Me.StopRequested Then
                    Exit For
                End If
                Dim frameIdxPreStr = CStr(IIf(frameIdx = 0, String.Empty, String.Format(StringTable.Get(-423695629), frameIdx)))
                Me.CurrentPath = String.Format(StringTable.Get(-423675898), baseName, indexPreStr, frameIdxPreStr, ext)
                Logger.Write(StringTable.Get(-423695618), fn, Me.CurrentPath)
                If FileOps.Exists(fn, Me.CurrentPath) Then
                    Select Case Me.RunState
                        Case RunState2.Unset, RunState2.Rename
                        Case RunState2.Skip
                            Exit For
                        Case Else
                            Throw New AppState.AccessFailure
                    End Select
                Else
                    Logger.Write(StringTable.Get(-423695579))
                    Dim fi As Resolution.Action
                    Try
                        'Any exception should not break the loop, continue for next file
                        fi = FileOps.CreateFile(fn, Me.CurrentPath, New DateTime(lp.Entry(index).CreationTicks), New DateTime(lp.Entry(index).WriteTicks))
                    Catch ex As UnauthorizedAccessException
                        ' A create refused for access rights still counts the entry as done and
                        ' stops trying further names.
                        Me.SkippedCount += 1
                        Exit For
                    End Try
                    Logger.Write(StringTable.Get(-423695554))
                    ' The Finally closes both the source entry and the output file, even when a
                    ' stop request returns early from the read loop or a read or write throws.
                    Try
                        lp.Open(target, index)
                        Logger.Write(StringTable.Get(-423695590))
                        lp.Prepare(target, index)
                        Dim l As Long = dt.Length
                        Dim offset As Long = 0
                        While l > 0
                            If Me.StopRequested Then
                                ' Returning here still runs the Finally below but skips the
                                ' counter increment, so a stopped entry is not counted.
                                Return
                            End If
                            ' Chunks are at most the buffer size. A 2,500,000-byte entry is read
                            ' as 1,048,576, then 1,048,576, then 402,848 bytes, with offset
                            ' advancing by each chunk.
                            Dim toread = Math.Min(l, Me._buffer.Length)
                            Logger.Write(StringTable.Get(-423695498), offset, l, toread)
                            lp.Read(target, offset, toread, Me._buffer, 0, index)
                            Logger.Write(StringTable.Get(-423695426), offset, l, toread)
                            FileOps.Write(fi, Me._buffer, toread)
                            Logger.Write(StringTable.Get(-423695418), offset, l, toread)
                            offset += toread
                            l -= toread
                            Me.CopiedBytes += toread
                        End While
                    Finally
                        Logger.Write(StringTable.Get(-423696371))
                        lp.Close(target, index)
                        Logger.Write(StringTable.Get(-423696282))
                        Logger.Write(StringTable.Get(-423696318))
                        FileOps.CloseFile(fi)
                        Logger.Write(StringTable.Get(-423696295))
                    End Try
                    ' Counted only after the data loop completes. The Exit For ends the name
                    ' search once one file has been written.
                    Me.SkippedCount += 1
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the tree under parentPath, recursing into qualifying subfolders first and then
    ''' copying every entry of each file group. parentPath ends with a separator, because RunCopy
    ''' and the recursive call both pass it through WithSeparator. Every entry in this folder is
    ''' read through the folder's Target.
    ''' </summary>
    Private Sub CopyFolder(ByVal folder As FolderNode, ByVal parentPath As String)
        If Me.StopRequested Then
            Exit Sub
        Else
            Dim target = folder.Target
            Logger.Write(StringTable.Get(-423696211), parentPath, folder.Folders.Count, folder.Files.Count)
            For i As Integer = 0 To folder.Folders.Count - 1
                If Me.StopRequested Then
                    Exit For
                Else
                    Dim nb = folder.Folders(i)
                    If (nb.IsChecked.Equals(False) = False OrElse Me.IncludeUnchecked) AndAlso IsSingleSegment(nb.Name) Then
                        Dim fn = nb.Name
                        ' If creating the folder fails and its name starts with one particular
                        ' character, that character is swapped for a substitute string and
                        ' creation is retried. The recursion then uses the substituted name.
                        If FileOps.CreateFolder(AppState.WithSeparator(parentPath + fn)) = False AndAlso (fn.Substring(0, 1) = StringTable.Get(-423629766)) Then
                            fn = StringTable.Get(-423632873) + fn.Substring(1)
                            FileOps.CreateFolder(AppState.WithSeparator(parentPath + fn))
                        End If
                        Me.CopyFolder(nb, AppState.WithSeparator(parentPath + fn))
                    End If

                End If
            Next
            For i As Integer = 0 To folder.Files.Count - 1
                If Me.StopRequested Then
                    Exit For
                Else
                    Dim lp = folder.Files(i)
                    ' Entry 0 is copied first, then entries 1 to EntryCount-1 with a stop check
                    ' before each, so each index is visited once.
                    Me.CopyEntry(target, lp, 0, parentPath)
                    For j As Integer = 1 To lp.EntryCount - 1
                        If Me.StopRequested Then
                            Exit For
                        Else
                            Me.CopyEntry(target, lp, j, parentPath)
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Accepts only a plain name that cannot leave the current folder. Nothing, "." and ".." are
    ''' rejected, as is any name holding either directory separator or the volume separator. On
    ''' Windows "data" passes, while "a\b" and "C:x" fail.
    ''' </summary>
    Private Shared Function IsSingleSegment(ByVal name As String) As Boolean
        If name Is Nothing OrElse name = "." OrElse name = ".." Then
            Return False
        End If
        Return name.IndexOfAny(New Char() {IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar, IO.Path.VolumeSeparatorChar}) < 0
    End Function

    ''' <summary>
    ''' Meant to run off the UI thread, since every UI change goes through Dispatcher.Invoke. Any
    ''' exception ends the copy and keeps its message for the error box, and FileOps.Finish runs
    ''' whether or not the copy failed.
    ''' </summary>
    Private Sub RunCopy()
        Dim recPath As String = String.Empty
        Try
            Try
                ' Asks the scan to stop, then polls every 100 ms until the job has no pending
                ' task, so the tree is not changing while it is counted and copied.
                Me.Job.AbortScan = True
                While Me.Job.PendingTask IsNot Nothing
                    Thread.Sleep(100)
                End While

                Me.CountFiles(Me.Job.Root)
                Logger.Write(StringTable.Get(-423696226), ByteFormatter.Format(Me.TotalBytes), Me.FileCount)
                System.Windows.Application.Current.Dispatcher.Invoke(
                    Sub()
                        ' The summary shows DestinationPath before the separator is appended
                        ' below.
                        Me.SummaryLabel.Content = String.Format(StringTable.Get(-423696707), Me.FileCount, ByteFormatter.Format(Me.TotalBytes), Me.DestinationPath)
                    End Sub)

                Me.DestinationPath = AppState.WithSeparator(Me.DestinationPath)
                ' Reset comes before any folder or file is created, and Finish in the outer
                ' Finally is its counterpart.
                FileOps.Reset()
                FileOps.CreateFolder(Me.DestinationPath)
                Me.CopyFolder(Me.Job.Root, Me.DestinationPath)

            Catch ex As Exception
                recPath = ex.Message
            End Try
        Finally
            FileOps.Finish()
        End Try

        ' The job is released here only when it was not cancelled through RequestStop.
        If Me.Job.Cancelled = False Then
            Me.Job.Release()
        End If

        System.Windows.Application.Current.Dispatcher.Invoke(
            Sub()
                If recPath <> String.Empty Then
                    System.Windows.MessageBox.Show(StringTable.Get(-423695235) + System.Environment.NewLine + recPath, StringTable.Get(-423630888), MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                Me.IdleGrid.Visibility = Visibility.Visible
                Me.OptionsPanel.Visibility = Visibility.Collapsed
                Me.Views.RecoverButton.IsEnabled = True
            End Sub)

        ' Clearing the thread reference is what lets CanClose return True.
        Me.WorkerThread = Nothing
    End Sub

    Public Overrides Function GetViewBinder() As ElementNode
        Return Me.Views
    End Function

    ''' <summary>
    ''' Flags cancellation, suspends the job, makes each copy loop stop at its next check and stops
    ''' the progress timer. It does not wait for the worker thread.
    ''' </summary>
    Public Overrides Sub RequestStop()
        Me.Job.Cancelled = True
        Me.Job.Suspend()
        Me.StopRequested = True
        Me._refreshTimer.Stop()
    End Sub

    Public Overrides Function CanClose() As Boolean
        If Me.WorkerThread IsNot Nothing Then
            Return False
        ElseIf Me.Job.PendingTask IsNot Nothing Then
            Return False
        ElseIf Me.Job.ScanThread IsNot Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Pausing suspends the job and marks it not running. Resuming only sets Running back to True.
    ''' </summary>
    Friend Sub PauseJob()
        Me.Job.Suspend()
        Me.Job.Running = False
    End Sub

    Friend Sub ResumeJob()
        Me.Job.Running = True
    End Sub

    ''' <summary>
    ''' Shows the tree once the job reports it is ready, leaves pause available, and releases the
    ''' job.
    ''' </summary>
    Private Sub OnReady()
        Me.Views.ResumeButton.IsEnabled = False
        Me.Views.PauseButton.IsEnabled = True
        Me.BusyGrid.Visibility = Visibility.Collapsed
        Me.IdleGrid.Visibility = Visibility.Visible
        Me.FolderTree.ItemsSource = Nothing
        Me.FolderTree.ItemsSource = Job.Root.Folders

        Job.Release()
        Logger.Write(StringTable.Get(-423696180))
    End Sub

    ''' <summary>
    ''' Puts the window back into the busy state, with only resume enabled.
    ''' </summary>
    Private Sub OnStopped()
        Me.Views.ResumeButton.IsEnabled = True
        Me.Views.PauseButton.IsEnabled = False
        Me.BusyGrid.Visibility = Visibility.Visible
        Me.IdleGrid.Visibility = Visibility.Collapsed

        Logger.Write(StringTable.Get(-423696162))
    End Sub

    ''' <summary>
    ''' Runs on each timer tick and when the stop state changes. Labels and bars are rewritten only
    ''' when the formatted text differs. A non-empty StatusOverride replaces the job percentage
    ''' text.
    ''' </summary>
    Private Sub UpdateProgress(ByVal sender As Object, ByVal e As EventArgs)
        Dim taskMsg = String.Format(StringTable.Get(-423696024), Me.Job.Progress)
        If Me.StatusLabel.Content.ToString <> taskMsg Then
            Me.StatusLabel.Content = IIf(Me.Job.StatusOverride = String.Empty, taskMsg, Me.Job.StatusOverride)
            Me.OverallProgress.Value = Me.Job.Progress * Me.OverallProgress.Maximum
        End If

        Dim needRefreshCollectionView As Boolean = False
        For fp As OptionState.Slot = OptionState.Slot.FAT To CType(6, OptionState.Slot)
            Dim status = Me.Job.Slots(fp).Status
            ' The row index is the slot's numeric value, which matches the order in which the
            ' constructor added the rows.
            Dim row = Me.StatusRows(fp)
            If row.Msg <> status Then
                row.Msg = status
                needRefreshCollectionView = True
            End If
        Next
        ' The list view is refreshed at most once per call, and only when some status changed.
        If needRefreshCollectionView Then
            ListRefresher.Refresh(Me.FsStatusList)
        End If

        If Me.Job.ScanDone Then
            Me.Views.ScanProgress.Visibility = Visibility.Collapsed
            Me.Views.ScanProgressLabel.Content = StringTable.Get(-423696009)
        Else
            Dim qV As Double = 0
            ' A zero total leaves the value at 0 instead of dividing by zero. For 250 of 1,000
            ' units, qV is 0.25 and the bar sits at a quarter of its maximum.
            If Me.Job.TotalUnits > 0 Then
                qV = Me.Job.ScannedUnits / Me.Job.TotalUnits
            End If
            Dim msg = String.Format(StringTable.Get(-423696024), qV)
            If Me.Views.ScanProgressLabel.Content.ToString <> msg Then
                Me.Views.ScanProgressLabel.Content = msg
                Me.Views.ScanProgress.Value = qV * Me.Views.ScanProgress.Maximum
            End If
        End If

        Dim fV As Double = 0
        Dim dV As Double = 0

        ' fV is found over scanned and dV is valid over found. Each stays 0 when its divisor is
        ' zero.
        If Me.Job.ScannedUnits > 0 Then
            fV = Me.Job.FoundUnits / Me.Job.ScannedUnits
        End If

        If Me.Job.FoundUnits > 0 Then
            dV = Me.Job.ValidUnits / Me.Job.FoundUnits
        End If
        Me.Views.ValidLabel.Content = String.Format(StringTable.Get(-423696047), Me.Job.ValidUnits, dV, Me.Job.FoundUnits)
        Me.Views.FoundLabel.Content = String.Format(StringTable.Get(-423695948), Me.Job.FoundUnits, fV, Me.Job.ScannedUnits)

        If Me.FileCount > 0 AndAlso Me.TotalBytes > 0 Then
            ' Progress is the lower of the file ratio and the byte ratio. With 3 of 10 files (0.3)
            ' and 600 of 1,000 MB copied (0.6), it shows 0.3.
            Dim recV = Math.Min(Me.SkippedCount / Me.FileCount, Me.CopiedBytes / Me.TotalBytes)

            Dim msg = String.Format(StringTable.Get(-423696024), recV)
            If Me.PercentLabel.Content.ToString <> msg Then
                Me.PercentLabel.Content = msg
                Me.FileProgress.Value = recV * Me.FileProgress.Maximum
            End If

            Me.CopiedLabel.Content = String.Format(StringTable.Get(-423695972), Me.SkippedCount, ByteFormatter.Format(Me.CopiedBytes))
            ' Shows the current name with the substitute string that CopyFolder may insert
            ' replaced by another display string.
            Me.PathLabel.Content = Me.CurrentPath.Replace(StringTable.Get(-423632873), StringTable.Get(-423695935))
        End If
    End Sub

    ''' <summary>
    ''' Moves the highlight from the previously selected folder to the new one and lists the new
    ''' folder's stats. With no selection, the stats list stays empty.
    ''' </summary>
    Private Sub FolderTree_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))

        If Me._selectedFolder IsNot Nothing Then
            Me._selectedFolder.SetHighlight(False)
        End If
        Me._selectedFolder = Me.FolderTree.SelectedItem
        Me.FolderStats.Items.Clear()
        If Me._selectedFolder IsNot Nothing Then
            For Each item In Me._selectedFolder.Stats
                Me.FolderStats.Items.Add(item)
            Next
            Me._selectedFolder.SetHighlight(True)
        End If
    End Sub

    ''' <summary>
    ''' The tree-editing, recover and destination buttons are usable only while the idle grid is
    ''' visible.
    ''' </summary>
    Private Sub IdleGrid_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        Me.Views.CheckAllButton.IsEnabled = Me.IdleGrid.IsVisible
        Me.Views.UncheckAllButton.IsEnabled = Me.IdleGrid.IsVisible
        Me.Views.ExpandButton.IsEnabled = Me.IdleGrid.IsVisible
        Me.Views.RecoverButton.IsEnabled = Me.IdleGrid.IsVisible
        Me.Views.DestinationButton.IsEnabled = Me.IdleGrid.IsVisible

    End Sub

    ''' <summary>
    ''' The reason is saved before it is overwritten, so hiding the panel restores it. The scan and
    ''' view groups are only given disable reasons here and are never re-enabled by this handler.
    ''' </summary>
    Private Sub OptionsPanel_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        Me.Views.StopCopyButton.IsEnabled = Me.OptionsPanel.IsVisible
        Me.Views.StartCopyButton.IsEnabled = Not Me.OptionsPanel.IsVisible

        If Me.OptionsPanel.IsVisible Then
            Me._savedDisableReason = Me.Views.RecoverGroup.DisableReason
            Me.Views.RecoverGroup.DisableReason = StringTable.Get(-423695928)
        Else
            Me.Views.RecoverGroup.DisableReason = Me._savedDisableReason
        End If

        If Me.OptionsPanel.IsVisible Then
            Me.Views.ScanGroup.DisableReason = StringTable.Get(-423696847)
            Me.Views.ViewGroup.DisableReason = StringTable.Get(-423696847)
        End If
    End Sub

    ''' <summary>
    ''' Sets the reasons only when the busy grid appears, and clears nothing when it hides.
    ''' </summary>
    Private Sub BusyGrid_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        If Me.BusyGrid.IsVisible Then
            Me.Views.ScanGroup.DisableReason = StringTable.Get(-423696884)
            Me.Views.ViewGroup.DisableReason = StringTable.Get(-423696884)
        End If
    End Sub

    ''' <summary>
    ''' All four view toggles are disabled and unchecked first, so a cleared selection leaves them
    ''' all off. A selected FileEntry maps to its group and its position within it, while a selected
    ''' FileGroup uses index 0. A toggle is enabled when its flag is in the secondary series mask,
    ''' and checked when it equals the primary series.
    ''' </summary>
    Private Sub OptionTree_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
        Me.Options.RefreshChart()
        Me.Views.RawToggle.IsEnabled = False
        Me.Views.TextToggle.IsEnabled = False
        Me.Views.ImageToggle.IsEnabled = False
        Me.Views.GraphToggle.IsEnabled = False
        Me.Views.RawToggle.IsChecked = False
        Me.Views.TextToggle.IsChecked = False
        Me.Views.ImageToggle.IsChecked = False
        Me.Views.GraphToggle.IsChecked = False

        If e.NewValue IsNot Nothing Then
            Dim lp As FileGroup = Nothing
            Dim ndaIdx As Integer = 0
            If TypeOf e.NewValue Is FileEntry Then
                Dim nda = CType(e.NewValue, FileEntry)
                lp = nda.Group
                ndaIdx = lp.IndexOf(nda)
                Trace.Assert(ndaIdx >= 0)
            Else
                lp = CType(e.NewValue, FileGroup)
            End If
            Me.Options.UpdateNode(lp, ndaIdx)
            Me.Views.RawToggle.IsEnabled = (Me.Options.GetSecondarySeries() And ChartHostControl.ChartSeries.Raw) <> 0
            Me.Views.TextToggle.IsEnabled = (Me.Options.GetSecondarySeries() And ChartHostControl.ChartSeries.Text) <> 0
            Me.Views.ImageToggle.IsEnabled = (Me.Options.GetSecondarySeries() And ChartHostControl.ChartSeries.Image) <> 0
            Me.Views.GraphToggle.IsEnabled = (Me.Options.GetSecondarySeries() And ChartHostControl.ChartSeries.Graph) <> 0
            Me.Views.RawToggle.IsChecked = Me.Options.GetPrimarySeries() = ChartHostControl.ChartSeries.Raw
            Me.Views.TextToggle.IsChecked = Me.Options.GetPrimarySeries() = ChartHostControl.ChartSeries.Text
            Me.Views.ImageToggle.IsChecked = Me.Options.GetPrimarySeries() = ChartHostControl.ChartSeries.Image
            Me.Views.GraphToggle.IsChecked = Me.Options.GetPrimarySeries() = ChartHostControl.ChartSeries.Graph
        End If
    End Sub

    ''' <summary>
    ''' Checking or unchecking items can change the selected folder's stats, so the list is rebuilt.
    ''' </summary>
    Private Sub ItemCheckBox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.ReloadFolderStats()
    End Sub

    ''' <summary>
    ''' Rebuilds the stats list for the current folder without touching any highlight.
    ''' </summary>
    Friend Sub ReloadFolderStats()
        Me.FolderStats.Items.Clear()
        If Me._selectedFolder IsNot Nothing Then
            For Each item In Me._selectedFolder.Stats
                Me.FolderStats.Items.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A row bound in the file-system status list, which refreshes through the PropertyChanged
    ''' event that Msg raises.
    ''' </summary>
    Public NotInheritable Class StatusRow
        Implements INotifyPropertyChanged

        Private _msg As String

        Public Sub New(ByVal name As String, ByVal message As String)
            Me.FsName = name
            Me.Msg = message
        End Sub

        Public Property FsName As String

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property Msg As String
            Get
                Return _msg
            End Get
            Set(ByVal value As String)
                _msg = value
                ' Raised on every assignment, even of the same text. UpdateProgress assigns only
                ' when the text changes.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(StringTable.Get(-423695245)))
            End Set
        End Property
    End Class

End Class
End Namespace
