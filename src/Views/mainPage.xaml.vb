' Runs one extraction session over one or more storage devices, either as a file-set scan
' (HostContext) or as an archive extraction (ArchiveExtraction); both are reached through Host()
' as a ScanTask. The constructor wires the scan's state, progress and completion events to
' handlers that swap the visible grids and restart the worker, and it starts a one-second timer
' that refreshes labels, progress bars and a pie graph. WriteHeader saves the session and
' ReadAndOpen rebuilds it. Both walk the same field order, with a sequence-numbered marker between
' sections. Tree handlers keep a multi-selection with separate mouse and keyboard anchors, and the
' nested ExtractJob counts and then copies entries to disk after asking the scan worker to stop.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports System.Windows.Threading

Namespace Views
Partial Public NotInheritable Class ExtractWindow
    Inherits RemoteControlBase

    ''' <summary>
    ''' Holds the counters that timer_Tick displays. It is created with this window as owner so its
    ''' run can reach Host() and the window's labels and grids.
    ''' </summary>
    Friend extract_job As New ExtractJob(Me)
    ''' <summary>
    ''' The constructor sets exactly one of these two fields, chosen by the extraction kind. Host()
    ''' and most handlers branch on which one is non-null.
    ''' </summary>
    Private fileset_extraction As HostContext
    Private archive_extraction As ArchiveExtraction
    ''' <summary>
    ''' The devices are kept in the order they were passed. Index i here names the i-th stage
    ''' instance in the constructor, and the array length is what WriteHeader saves as the device
    ''' count.
    ''' </summary>
    Private fslist As StorageDevice2()
    Friend Controls As New ExportRibbon(Me)
    Private page_state As Command = Command.None
    Private page_key As String = "extract"
    ''' <summary>
    ''' Drives timer_Tick once per second. The constructor enables it and Reset disables it and
    ''' detaches the handler.
    ''' </summary>
    Private analysis_timer As New DispatcherTimer()
    Public Entries As New ObservableCollection(Of EntryRow)()
    ''' <summary>
    ''' Throttles ReportFileProgress: its start time is moved forward each time an update is let
    ''' through.
    ''' </summary>
    Private progress_clock As New UptimeClock()
    ''' <summary>
    ''' The folder chosen in ArchiveTree. While it is chosen its files are flagged with
    ''' SetFilesState(True), and that flag is cleared when another folder replaces it.
    ''' </summary>
    Friend SelectedArchive As FolderNode = Nothing
    ''' <summary>
    ''' Keeps the refresh tip's disable reason while the options grid is visible, so the reason can
    ''' be restored when the grid hides.
    ''' </summary>
    Private previous_disable_reason As String = String.Empty
    ''' <summary>
    ''' The last percentages drawn by update_graph. The pie bitmap is rebuilt only when a new value
    ''' differs from these.
    ''' </summary>
    Private graph_done As Double
    Private graph_failed As Double
    Private graph_pending As Double
    Private graph_rest As Double
    ''' <summary>
    ''' The item whose context menu was opened last. acquire, verify and exportlistingdialog all act
    ''' on it, and it is reset to Nothing at each menu opening.
    ''' </summary>
    Private clicked_node As ArchiveFolder
    ''' <summary>
    ''' Mouse anchor for Shift ranges. The file value is an index into SelectedArchive.Files and the
    ''' entry value is 0 for the group row or k for group.GetEntry(k); a file value of -1 means no
    ''' anchor.
    ''' </summary>
    Private anchor_file As Integer = -1
    Private anchor_entry As Integer = 0
    ''' <summary>
    ''' Every item whose IsSelected this window set. clear_selection unsets them all, so anything
    ''' added here must also have been marked selected.
    ''' </summary>
    Private selection As New List(Of ViewItemBase)()
    ''' <summary>
    ''' Keyboard anchor, kept apart from the mouse anchor. It is fixed at the first Shift+arrow step
    ''' and cleared by a plain arrow step.
    ''' </summary>
    Private key_anchor_file As Integer = -1
    Private key_anchor_entry As Integer = 0

#Region "Graph Drawing Stuff"
    ''' <summary>
    ''' Shared read-only drawing resources for the progress pie: a 3-pixel outline, then one fill
    ''' each for done, pending, failed and remaining slices, in the order update_graph passes them.
    ''' </summary>
    Private Shared ReadOnly contoursBrush As New SolidColorBrush(Color.FromRgb(4, 3, 98))
    Private Shared ReadOnly contoursPen As New Pen(contoursBrush, 3)
    Private Shared ReadOnly graphColorB1 As New SolidColorBrush(Color.FromRgb(100, 255, 100))
    Private Shared ReadOnly graphColorB2 As New SolidColorBrush(Color.FromRgb(255, 253, 85))
    Private Shared ReadOnly graphColorB3 As New SolidColorBrush(Color.FromRgb(255, 100, 100))
    Private Shared ReadOnly graphColorB4 As New SolidColorBrush(Color.FromRgb(255, 255, 255))
#End Region

#Region "Initialization"

    ''' <summary>
    ''' The devices arrive as Object and are cast to StorageDevice2. A kind of None selects file-set
    ''' mode, which uses surfaces. When restored is True, Host().Initialize is skipped because
    ''' ReadAndOpen loads a saved snapshot instead.
    ''' </summary>
    Public Sub New(ByVal devices() As Object, ByVal surfaces() As KernelItem, ByVal kind As ArchiveExtraction.ExtractionKind, ByVal restored As Boolean)
        MyBase.New()

        Me.InitializeComponent()

        Me.ViewModeSelector._containerWindow = Me

        ' A VB array declaration gives the upper bound, so the array has exactly devices.Length
        ' slots. An empty input gives an empty array through New T(-1) {}.
        Me.fslist = New StorageDevice2(devices.Length - 1) {}
        For i As Integer = 0 To devices.Length - 1
            Me.fslist(i) = CType(devices(i), StorageDevice2)
        Next

        ' Only the file-set branch fills these, by reference through MeasureProgress. In archive
        ' mode they stay zero and are not read.
        Dim totalBytes As Long, doneBytes As Long

        ' Archive mode shows the archive grid in place of the root grid, shows the second view
        ' button instead of the first, and hides the file group.
        If kind <> ArchiveExtraction.ExtractionKind.None Then
            Me.archive_extraction = New ArchiveExtraction(Me, devices, kind)

            Me.RootGrid.Visibility = Visibility.Collapsed
            Me.ArchiveGrid.Visibility = Visibility.Visible

            Me.Controls.ViewZeroButton.Visibility = Visibility.Collapsed
            Me.Controls.ViewOneButton.Visibility = Visibility.Visible
            Me.Controls.FileGroup.Visibility = Visibility.Collapsed
        Else
            Me.fileset_extraction = New HostContext(Me, Me.fslist, surfaces)

            Me.Controls.ViewZeroButton.Visibility = Visibility.Visible
            Me.Controls.ViewOneButton.Visibility = Visibility.Collapsed

            ' A single device shows its display name. Several show a count, for example three
            ' devices give "3 file systems".
            Dim fs_name As String = If(Me.fslist.Length = 1, Me.fslist(0).DisplayName, String.Format("{0} file systems", Me.fslist.Length))

            ' Fills doneBytes and totalBytes by reference. Only totalBytes is used, in the status
            ' line.
            Me.fileset_extraction.MeasureProgress(doneBytes, totalBytes, Long.MaxValue)

            Me.StatusText.Text = String.Format("Acquiring {0} ({1})", fs_name, SizeFormatter.FormatSize(totalBytes))

            Me.EntryList.ItemsSource = Me.Entries

            ' Steps through the enum by numeric value from FAT to RAW inclusive. A stage whose
            ' _seenFlags entry is False gets no row.
            For stage As TimeConversion.FileSystemType = TimeConversion.FileSystemType.FAT To TimeConversion.FileSystemType.RAW
                If TimeConversion._seenFlags(stage) Then
                    For i As Integer = 0 To Me.fileset_extraction.Stages(stage).Length - 1
                        Dim fsdesc As String = Me.fileset_extraction.Stages(stage)(i).GetName()

                        ' When a stage has several instances, instance i is labeled with
                        ' fslist(i)'s name. This ties Stages(stage)(i) to device i; a stage with
                        ' one instance keeps its bare name.
                        If Me.fileset_extraction.Stages(stage).Length > 1 Then
                            fsdesc &= String.Format(" of {0}", Me.fslist(i).DisplayName)
                        End If

                        Me.Entries.Add(New EntryRow(Me.fileset_extraction.Stages(stage)(i), fsdesc))
                    Next
                End If
            Next

            ' Resets the columns after all rows are added, so the widths fit the new text.
            DisplayHelpers.ResetColumnWidths(Me.EntryList)
        End If

        ' These three subscriptions are matched by the three removals in Reset, which use
        ' delegates to the same methods.
        Me.Host().AddStateChanged(New ScanTask.StateChangedHandler(AddressOf progress_restore))
        Me.Host().AddProgressChanged(New ScanTask.ProgressChangedHandler(AddressOf progress_start))
        Me.Host().AddCompleted(New ScanTask.CompletedHandler(AddressOf progress_end1))
        ' A restored page skips Initialize. ReadAndOpen then reads the snapshot and calls
        ' progress_restore to resume the worker.
        If Not restored Then Me.Host().Initialize()

        Me.analysis_timer.Interval = New TimeSpan(0, 0, 1)
        AddHandler Me.analysis_timer.Tick, AddressOf timer_Tick
        Me.analysis_timer.IsEnabled = True
    End Sub

#End Region

#Region "Saved state"

    ''' <summary>
    ''' Written ahead of every saved section together with a running sequence number. check_marker
    ''' compares both, so a read that has fallen out of step stops with an error instead of
    ''' misreading later fields.
    ''' </summary>
    Private Const state_marker As UInteger = &HABCDEF00UI

    ''' <summary>
    ''' Writes the value least significant byte first through the shared BinaryIo.Buffer. For
    ''' example, &amp;H01020304 goes out as the bytes 04 03 02 01.
    ''' </summary>
    Private Shared Sub write_uint(ByVal value As UInteger)
        Dim buffer As Byte() = BinaryIo.Buffer
        buffer(0) = CByte(value And 255UI)
        buffer(1) = CByte((value >> 8) And 255UI)
        buffer(2) = CByte((value >> 16) And 255UI)
        buffer(3) = CByte((value >> 24) And 255UI)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
    End Sub

    ''' <summary>
    ''' The right shifts of Integer are arithmetic, but masking each byte with 255 keeps the result
    ''' in 0..255. For example, -1 is written as FF FF FF FF.
    ''' </summary>
    Private Shared Sub write_int(ByVal value As Integer)
        Dim buffer As Byte() = BinaryIo.Buffer
        buffer(0) = CByte(value And 255)
        buffer(1) = CByte((value >> 8) And 255)
        buffer(2) = CByte((value >> 16) And 255)
        buffer(3) = CByte((value >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
    End Sub

    ''' <summary>
    ''' Writes the marker and the current sequence, then advances the sequence. The And 65535 wraps
    ''' it, so 65535 is followed by 0.
    ''' </summary>
    Private Shared Sub write_marker()
        write_uint(state_marker)
        write_int(BinaryIo.Sequence)
        BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
    End Sub

    ''' <summary>
    ''' BitConverter reads in the machine's byte order, which matches write_uint's
    ''' least-significant-first layout on little-endian machines.
    ''' </summary>
    Private Shared Function read_uint() As UInteger
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Return BitConverter.ToUInt32(BinaryIo.Buffer, 0)
    End Function

    Private Shared Function read_int() As Integer
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Return BitConverter.ToInt32(BinaryIo.Buffer, 0)
    End Function

    ''' <summary>
    ''' Both the marker and the expected sequence must match. The reading side must therefore start
    ''' from the same BinaryIo.Sequence as the writer and pass markers in the same order. A mismatch
    ''' throws InvalidOperationException.
    ''' </summary>
    Private Shared Sub check_marker()
        Dim marker As UInteger = read_uint()
        Dim sequence As Integer = read_int()
        If Not (marker = state_marker) Or Not (sequence = BinaryIo.Sequence) Then
            Throw New InvalidOperationException("Saved state is corrupted.")
        End If
        BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
    End Sub

    ''' <summary>
    ''' Layout: marker, mode, device count, marker, each device header followed by a marker, the
    ''' mode's state snapshot, and a final marker. ReadAndOpen reads the same fields in this exact
    ''' order.
    ''' </summary>
    Friend Sub WriteHeader()
        write_marker()

        If Not Me.fileset_extraction Is Nothing Then
            ' File-set mode is saved as 0. ReadAndOpen casts this value to ExtractionKind and
            ' takes the file-set branch only when it equals ExtractionKind.None.
            write_int(0)
        Else
            write_int(CInt(Me.archive_extraction.Mode))
        End If
        write_int(Me.fslist.Length)
        write_marker()

        For i As Integer = 0 To Me.fslist.Length - 1
            Me.fslist(i).WriteHeader()
            write_marker()
        Next

        If Not Me.fileset_extraction Is Nothing Then
            Me.fileset_extraction.WriteStateSnapshot()
        ElseIf Not Me.archive_extraction Is Nothing Then
            Me.archive_extraction.WriteStateSnapshot()
        Else
            ' Reached only if neither mode object exists, which the constructor does not allow.
            Throw New Helpers.EngineException()
        End If

        write_marker()
    End Sub

    ''' <summary>
    ''' Rebuilds a saved page from BinaryIo and inserts it as a tab named title. Any marker mismatch
    ''' throws before the page is added.
    ''' </summary>
    Friend Shared Sub ReadAndOpen(ByVal title As String)
        check_marker()

        Dim mode As ArchiveExtraction.ExtractionKind = CType(read_int(), ArchiveExtraction.ExtractionKind)
        Dim count As Integer = read_int()
        check_marker()

        ' A saved count of 0 gives empty device and surface arrays.
        Dim sources As StorageDevice2() = New StorageDevice2(count - 1) {}
        For i As Integer = 0 To count - 1
            sources(i) = StorageDevice2.ReadDisk()
            check_marker()
        Next

        ' The surfaces are all Nothing. In file-set mode the restored state comes from
        ' ReadStateSnapshot rather than from these items.
        Dim surfaces As KernelItem() = New KernelItem(count - 1) {}
        ' Passing True keeps the constructor from calling Host().Initialize, so the snapshot read
        ' next is not overwritten.
        Dim page As New ExtractWindow(sources, surfaces, mode, True)
        If mode = ArchiveExtraction.ExtractionKind.None Then
            page.fileset_extraction.ReadStateSnapshot()
        Else
            page.archive_extraction.ReadStateSnapshot()
        End If
        check_marker()

        ' Shows the progress grid and restarts the worker from the restored state.
        page.progress_restore()

        Dim main As MainWindow2 = DisplayHelpers._currentDevice
        If main.GetPageTabs.Items.Count >= 3 Then
            main.SetBusy(True)
        End If

        main.AddPageToRibbon(page)
        Dim item As New TabEntry(title, page, True)
        ' With more than two tabs the page goes two places before the end, so the last two tabs
        ' stay after it. For example, five tabs give index 3, while zero to two tabs append at the
        ' end.
        Dim index As Integer = main.GetPageTabs.Items.Count
        If index > 2 Then
            index -= 2
        End If
        main.GetPageTabs.Items.Insert(index, item)
        main.GetPageTabs.SelectedIndex = index

        main.RaiseRefresh()
    End Sub

#End Region

#Region "Page"

    ''' <summary>
    ''' Returns the active mode object as a ScanTask, preferring the file-set one. It throws when
    ''' neither exists.
    ''' </summary>
    Friend Function Host() As ScanTask
        Dim scan_task As ScanTask
        If Not Me.fileset_extraction Is Nothing Then
            scan_task = Me.fileset_extraction
        ElseIf Not Me.archive_extraction Is Nothing Then
            scan_task = Me.archive_extraction
        Else
            Throw New InvalidOperationException()
        End If
        Return scan_task
    End Function

    Public Overrides Function GetRibbonTab() As RibbonPartitionTab
        Return Me.Controls
    End Function

    Friend Overrides Function GetCommand() As Command
        Return Me.page_state
    End Function

    Friend Overrides Function GetLabel() As String
        Return Me.page_key
    End Function

    ''' <summary>
    ''' Saving the page means writing its header and snapshot to BinaryIo.Output through
    ''' WriteHeader.
    ''' </summary>
    Friend Overrides Sub FlushState()
        WriteHeader()
    End Sub

    Friend Function GetResultsPanel() As PersistentNoticeView
        Return Me.ResultsPanel
    End Function

    Friend Function GetDetailProgress() As ProgressBar
        Return Me.DetailProgress
    End Function

    Friend Function GetDetailLabel() As Label
        Return Me.DetailLabel
    End Function

#End Region

#Region "Deinitialization"

    ''' <summary>
    ''' Stops the scan and detaches every handler the constructor attached. ExtractJob is only
    ''' flagged, so its thread stops at its next Cancelled check rather than here.
    ''' </summary>
    Public Overrides Sub Reset()
        Me.Host().IsCancelled = True
        Me.Host().StopWorker()

        Me.Host().RemoveStateChanged(New ScanTask.StateChangedHandler(AddressOf progress_restore))
        Me.Host().RemoveProgressChanged(New ScanTask.ProgressChangedHandler(AddressOf progress_start))
        Me.Host().RemoveCompleted(New ScanTask.CompletedHandler(AddressOf progress_end1))

        Me.analysis_timer.IsEnabled = False
        RemoveHandler Me.analysis_timer.Tick, AddressOf timer_Tick

        With Me.extract_job
            .Cancelled = True
        End With
    End Sub

    ''' <summary>
    ''' Returns False while any worker thread is present: the extract job's, the host's, or the
    ''' mode-specific one.
    ''' </summary>
    Public Overrides Function TryStart() As Boolean
        Dim can_start As Boolean
        If Not Me.extract_job.Worker Is Nothing Then
            can_start = False
        ElseIf Not Me.Host().Worker Is Nothing Then
            can_start = False
        ElseIf Not Me.fileset_extraction Is Nothing AndAlso Not Me.fileset_extraction._workerThread Is Nothing Then
            can_start = False
        ElseIf Not Me.archive_extraction Is Nothing AndAlso Not Me.archive_extraction.WorkerThread Is Nothing Then
            can_start = False
        Else
            can_start = True
        End If
        Return can_start
    End Function

    ''' <summary>
    ''' Returns True when idle. Otherwise a receives the reason, and the archive message wins when
    ''' both modes report a worker because it is assigned second.
    ''' </summary>
    Public Overrides Function TryGetKey(ByRef a As String) As Boolean
        a = String.Empty
        If Not Me.fileset_extraction Is Nothing AndAlso Not Me.fileset_extraction._workerThread Is Nothing Then
            a = "File extraction is in progress."
        End If
        If Not Me.archive_extraction Is Nothing AndAlso Not Me.archive_extraction.WorkerThread Is Nothing Then
            a = "Archive extraction is in progress."
        End If

        Dim idle As Boolean
        If a <> String.Empty Then
            idle = False
        Else
            idle = True
        End If
        Return idle
    End Function

    ''' <summary>
    ''' Adds the owners of every drive or source of the active mode to the set, and the HashSet
    ''' drops duplicates.
    ''' </summary>
    Public Overrides Sub CollectItems(ByVal a As HashSet(Of StorageDevice2))
        If Not Me.fileset_extraction Is Nothing Then
            For Each d As StorageDevice2 In Me.fileset_extraction.Drives
                d.CollectOwners(a)
            Next
        End If

        If Not Me.archive_extraction Is Nothing Then
            For Each d As StorageDevice2 In Me.archive_extraction.Sources
                d.CollectOwners(a)
            Next
        End If
    End Sub

#End Region

#Region "Periodic Interface Updating"

    ''' <summary>
    ''' Runs on the progress-changed event. Setting ItemsSource to Nothing before rebinding makes
    ''' the tree reload the Subdirs collection even when it is the same instance.
    ''' </summary>
    Private Sub progress_start()
        Me.Controls.StartButton.IsEnabled = False
        Me.Controls.RefreshButton.IsEnabled = True

        Me.RootGrid.Visibility = Visibility.Collapsed
        Me.ProgressGrid.Visibility = Visibility.Visible

        Me.ArchiveTree.ItemsSource = Nothing
        Me.ArchiveTree.ItemsSource = Me.Host().GetHostReference().Subdirs

        Me.Host().StartWorker()

        TraceLog.WriteToFile("progress_start", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Runs on completion. It shows the grid that belongs to the current mode again and clears the
    ''' activity bar and file text.
    ''' </summary>
    Private Sub progress_end1()
        Me.Controls.StartButton.IsEnabled = True
        Me.Controls.RefreshButton.IsEnabled = False

        If Not Me.fileset_extraction Is Nothing Then
            Me.RootGrid.Visibility = Visibility.Visible
        ElseIf Not Me.archive_extraction Is Nothing Then
            Me.ArchiveGrid.Visibility = Visibility.Visible
        Else
            Throw New Helpers.EngineException()
        End If
        Me.ProgressGrid.Visibility = Visibility.Collapsed

        Me.ActivityProgress.Value = 0
        Me.ActivityProgress.IsIndeterminate = False
        Me.FileText.Text = String.Empty

        TraceLog.WriteToFile("progress_end", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Runs on state changes and after ReadAndOpen. It hides both result grids, disables start and
    ''' refresh with a reason, and restarts the worker.
    ''' </summary>
    Private Sub progress_restore()
        Me.Controls.StartButton.IsEnabled = False
        Me.Controls.RefreshButton.IsEnabled = False
        Me.Controls.RefreshScreenTip.DisableReason = "Not available while extracting"

        Me.RootGrid.Visibility = Visibility.Collapsed
        Me.ArchiveGrid.Visibility = Visibility.Collapsed
        Me.ProgressGrid.Visibility = Visibility.Visible

        Me.ArchiveTree.ItemsSource = Nothing
        Me.ArchiveTree.ItemsSource = Me.Host().GetHostReference().Subdirs

        Me.Controls.ShowPanelButton.Visibility = Visibility.Visible

        Me.Host().StartWorker()
    End Sub

#End Region

#Region "Actions"

    ''' <summary>
    ''' Runs under ProgressRunner with the output stream in z. It pauses the workers and copies the
    ''' first entry of clicked_node to the stream, then restarts the workers whether or not the copy
    ''' failed.
    ''' </summary>
    Private Sub acquire(ByVal z As Object)
        Dim output As FileIo.NativeFileStream
        Dim writebuf As Byte()

        ProgressRunner.UpdateStatus("Saving")

        If Not Me.fileset_extraction Is Nothing Then Me.fileset_extraction.StopWorker()
        If Not Me.archive_extraction Is Nothing Then Me.archive_extraction.StopWorker()

        ' Only entry 0 is copied, and its size sets how many bytes are read.
        Dim group As ArchiveFolder = Me.clicked_node
        Dim pending As Task
        Dim pos, toread, fres As Long
        Dim first As FileEntry = group.GetEntry(0)

        output = CType(z, FileIo.NativeFileStream)
        ' Two 128 KiB buffers alternate: a chunk is read into one while the previous chunk is
        ' written from the other on a background task.
        Dim readbuf As Byte() = BufferPool.RentBuffer(131072)
        writebuf = BufferPool.RentBuffer(131072)

        Try
            pos = 0
            toread = first.GetSize()

            group.BeginRead(group.GetTag(), 0)
            group.PrepareRead(group.GetTag(), 0)

            pending = Nothing
            ' A 300000-byte entry is read as 131072, 131072 and then 37856 bytes.
            While toread > 0
                Dim writelen As Long

                ' Stops early once ProgressRunner reports it has finished, which leaves a partial
                ' file.
                If ProgressRunner._isFinished Then
                    Exit While
                End If

                ' The fraction is shown before pos advances. For the 300000-byte example it reads
                ' 0.00, then 0.44, then 0.87.
                ProgressRunner.UpdateStatus(String.Format("Page.acquire.reading {0} {1:0.00}", group.GetName(), pos / first.GetSize()))

                fres = Math.Min(131072L, toread)
                group.ReadData(group.GetTag(), pos, fres, readbuf, 0L, 0)
                pos += fres
                toread -= fres

                ' The previous write must finish before the buffers swap. Otherwise the next read
                ' would overwrite data that is still being written.
                If Not pending Is Nothing Then
                    pending.Wait()
                End If

                Dim tmpbuf As Byte() = readbuf
                readbuf = writebuf
                writebuf = tmpbuf

                ' After the swap, writelen holds the byte count of the chunk just read, which is
                ' the chunk the new task writes.
                Dim tmplen As Long = fres
                fres = writelen
                writelen = tmplen

                pending = Task.Run(Sub() output.Write(writebuf, 0, CInt(writelen)))
            End While

            ' Waits for the last write before ending the read and returning the buffers to the
            ' pool.
            If Not pending Is Nothing Then
                pending.Wait()
            End If

            group.EndRead(group.GetTag(), 0)
        Catch ex As Exception
            TraceLog.LogMessage("Page.acquire.2 {0}", ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dialogs.CreateMessage("The file could not be saved." & Environment.NewLine & ex.Message, "File Extraction", MessageBoxImage.Hand)
        Finally
            BufferPool.ReturnBuffer(readbuf)
            BufferPool.ReturnBuffer(writebuf)
        End Try

        If Not Me.fileset_extraction Is Nothing Then Me.fileset_extraction.StartWorker()
        If Not Me.archive_extraction Is Nothing Then Me.archive_extraction.StartWorker()
    End Sub

    ''' <summary>
    ''' Archive mode only. It exports clicked_node as an ArchiveSelection into the stream in a, with
    ''' the archive worker paused around the export.
    ''' </summary>
    Private Sub verify(ByVal a As Object)
        Trace.Assert(Not Me.archive_extraction Is Nothing)

        ProgressRunner.UpdateStatus("Saving")

        Me.archive_extraction.StopWorker()
        Try
            ' The cast holds when the item came from the context menu, because
            ' on_tree_context_menu_opening disables saving for anything that is not an
            ' ArchiveSelection.
            Me.archive_extraction.ExportSelection(CType(Me.clicked_node, ArchiveExtraction.ArchiveSelection), CType(a, FileIo.NativeFileStream))
        Catch ex As Exception
            Dialogs.CreateMessage("The file could not be saved." & Environment.NewLine & ex.Message, "File Extraction", MessageBoxImage.Hand)
        End Try
        Me.archive_extraction.StartWorker()
    End Sub

    ''' <summary>
    ''' Clears StopOnError after stopping the worker. Pause only sets StopOnError, which timer_Tick
    ''' shows as "Paused".
    ''' </summary>
    Friend Sub [Resume]()
        Me.Host().StopWorker()
        Me.Host().StopOnError = False
    End Sub

    Friend Sub Pause()
        Me.Host().StopOnError = True
    End Sub

#End Region

#Region "Progress Monitoring"

    ''' <summary>
    ''' Can be called off the UI thread. Calls less than a second after the last accepted update are
    ''' dropped, not queued. Accepted ones block on Dispatcher.Invoke until the UI is updated.
    ''' </summary>
    Friend Sub ReportFileProgress(ByVal il_cancellable As String, ByVal desc As String, ByVal frac As Double)
        Dim clock As UptimeClock = Me.progress_clock
        Dim due As Boolean

        If DateTime.UtcNow.Subtract(clock.StartedUtc).TotalSeconds >= 1 Then
            clock.StartedUtc = DateTime.UtcNow
            due = True
        Else
            due = False
        End If

        If due Then
            If desc Is Nothing Then
                desc = String.Empty
            End If

            Application.Current.Dispatcher.Invoke(New Action(
                        Sub()
                            If desc = String.Empty Then
                                Me.FileText.Text = String.Format("{0}", il_cancellable)
                            Else
                                Me.FileText.Text = String.Format("{0} ({1})", il_cancellable, desc)
                            End If

                            ' A negative fraction means the size is unknown and makes the bar
                            ' indeterminate. Otherwise the value is the fraction times 1000, so
                            ' 0.25 sets 250.
                            If frac < 0 Then
                                Me.ActivityProgress.Value = 0
                                Me.ActivityProgress.IsIndeterminate = True
                            Else
                                Me.ActivityProgress.IsIndeterminate = False

                                Me.ActivityProgress.Value = frac * 1000
                            End If
                        End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Splits TotalBlocks into four percentages: good blocks are done, scanned minus good are
    ''' failed, processed minus scanned are pending, and total minus processed are remaining. With
    ''' no total, the pie shows only the remaining slice.
    ''' </summary>
    Private Sub update_graph()
        Dim total As Long = Me.Host().Progress.TotalBlocks
        Dim done, failed, pending, rest As Double

        If total = 0 Then
            done = 0
            failed = 0
            pending = 0
            rest = 100
        Else
            Dim succeeded As Long = Me.Host().Progress.GoodBlocks
            Dim attempted As Long = Me.Host().Progress.ScannedBlocks
            Dim processed As Long = Me.Host().Progress.ProcessedBlocks

            ' Example: total 200, good 50, scanned 60 and processed 80 give 25 done, 5 failed, 10
            ' pending and 60 remaining.
            done = succeeded * 100.0 / total
            failed = (attempted - succeeded) * 100.0 / total
            pending = (processed - attempted) * 100.0 / total
            rest = (total - processed) * 100.0 / total
        End If

        ' Any floating-point shortfall or excess from 100 is folded into the pending slice, which
        ' is then clamped to the range 0..100.
        Dim sum As Double = done + failed + pending + rest
        Dim remainder As Double = 100 - sum
        Dim adjusted As Double = pending + remainder

        If adjusted <= 0 Then
            pending = 0
        ElseIf adjusted >= 100 Then
            pending = 100
        Else
            pending = adjusted
        End If

        ' Redraws only when a percentage changed, so unchanged ticks do not rebuild the bitmap.
        If done <> Me.graph_done OrElse failed <> Me.graph_failed OrElse pending <> Me.graph_pending OrElse rest <> Me.graph_rest Then
            Dim width As Integer = 48
            Dim height As Integer = 48

            Dim visual As New DrawingVisual()
            Dim dc As DrawingContext = visual.RenderOpen()
            Dim cx As Double = width / 2.0
            Dim cy As Double = height / 2.0
            ' The 48-pixel image holds a 20-pixel-radius pie. The outline is drawn at radius 21
            ' with the 3-pixel pen, so it wraps the slices.
            Dim radius As Double = 20
            Dim center As New Point(cx, cy)

            dc.DrawRectangle(Brushes.Transparent, Nothing, New Rect(0, 0, width, height))
            dc.DrawEllipse(Nothing, contoursPen, center, radius + 1, radius + 1)

            ' Slices start at the top (-90 degrees). The lambda captures angle and moves it
            ' forward, so each slice begins where the previous one ended.
            Dim angle As Double = -90

            ' Converts degrees to a point on the rim. Screen y grows downward, so a growing angle
            ' moves clockwise.
            Dim point_at As Func(Of Double, Point) =
                Function(deg As Double) New Point(cx + radius * Math.Cos(deg * Math.PI / 180), cy + radius * Math.Sin(deg * Math.PI / 180))

            ' A percent of 0 or less draws nothing and 100 or more draws a full disc. Otherwise
            ' the wedge spans percent times 3.6 degrees (25 gives 90 degrees), and sweeps over 180
            ' degrees use the large-arc flag.
            Dim draw_slice As Action(Of Integer, Brush) =
                Sub(percent As Integer, brush As Brush)
                    If percent > 0 Then
                        If percent >= 100 Then
                            dc.DrawEllipse(brush, Nothing, center, radius, radius)
                        Else
                            Dim sweep As Double = percent * 3.6
                            Dim end_angle As Double = angle + sweep

                            Dim geometry As New StreamGeometry()
                            Using ctx As StreamGeometryContext = geometry.Open()
                                ctx.BeginFigure(center, True, True)
                                ctx.LineTo(point_at(angle), False, False)
                                ctx.ArcTo(point_at(end_angle), New Size(radius, radius), 0, sweep > 180, SweepDirection.Clockwise, True, False)
                            End Using
                            geometry.Freeze()

                            dc.DrawGeometry(brush, Nothing, geometry)
                            angle = end_angle
                        End If
                    End If
                End Sub

            ' CInt rounds to the nearest integer with ties to even, for example 24.5 becomes 24
            ' and 25.5 becomes 26. The four slices then go clockwise as done, pending, failed,
            ' remaining.
            draw_slice(CInt(done), graphColorB1)
            draw_slice(CInt(pending), graphColorB2)
            draw_slice(CInt(failed), graphColorB3)
            draw_slice(CInt(rest), graphColorB4)

            dc.Close()

            ' The drawing is rendered at 96 dpi into a frozen bitmap so the ribbon image can use
            ' it.
            Dim bmp As New RenderTargetBitmap(width, height, 96, 96, PixelFormats.Pbgra32)
            bmp.Clear()
            bmp.Render(visual)
            bmp.Freeze()

            Me.Controls.PanelImage.Source = bmp

            ' The tooltip lists raw block counts that come from the same differences as the
            ' slices.
            Dim tip As String = "Extraction results" & vbCrLf
            tip = tip & String.Format("Extracted: {0}", Me.Host().Progress.GoodBlocks) & vbCrLf
            tip = tip & String.Format("Failed: {0}", Me.Host().Progress.ScannedBlocks - Me.Host().Progress.GoodBlocks) & vbCrLf
            tip = tip & String.Format("In progress: {0}", Me.Host().Progress.ProcessedBlocks - Me.Host().Progress.ScannedBlocks) & vbCrLf
            tip &= String.Format("Remaining: {0}", Me.Host().Progress.TotalBlocks - Me.Host().Progress.ProcessedBlocks)

            Me.Controls.PanelImage.ToolTip = tip

            Me.graph_done = done
            Me.graph_failed = failed
            Me.graph_pending = pending
            Me.graph_rest = rest
        End If
    End Sub

    ''' <summary>
    ''' Runs once per second on the UI thread. In file-set mode it updates the stage text, choosing
    ''' verifying first, then paused, then a ratio or stage label; it then updates the detail line
    ''' while verifying and each stage row. In every mode it then draws the graph and shows the
    ''' extract job's counts.
    ''' </summary>
    Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim stage_text As String
        Dim totaldesc As String
        Dim anychanges As Boolean

        If Not Me.fileset_extraction Is Nothing Then
            If Me.fileset_extraction.IsVerifying Then
                stage_text = "Verifying"
                Me.MainProgress.Value = Me.MainProgress.Maximum
            ElseIf Me.fileset_extraction.StopOnError Then
                stage_text = "Paused"
            ElseIf Me.fileset_extraction.GetLabel() = String.Empty Then
                ' For example, a ComputeRatio of 0.42 shows "Working 42%".
                stage_text = String.Format("Working {0:0%}", Me.fileset_extraction.ComputeRatio())
                Me.MainProgress.Value = Me.fileset_extraction.ComputeRatio() * Me.MainProgress.Maximum
            Else
                stage_text = String.Format("Working {0}", Me.fileset_extraction.GetLabel())
                Me.MainProgress.Value = Me.fileset_extraction.ComputeRatio() * Me.MainProgress.Maximum
            End If

            ' Content is assigned only when the text differs, so bindings are not refreshed
            ' needlessly every second.
            If CStr(Me.MainLabel.Content) <> stage_text Then
                Me.MainLabel.Content = stage_text
            End If

            If Me.fileset_extraction.IsVerifying Then
                If Me.fileset_extraction.StopOnError Then
                    totaldesc = "Paused"
                Else
                    ' Joins SeenPaths while holding a lock on the collection itself, so the join
                    ' does not run alongside code that locks the same object.
                    SyncLock Me.fileset_extraction.SeenPaths
                        totaldesc = String.Format("{0} {1:0.00%}", String.Join(" / ", Me.fileset_extraction.SeenPaths), Me.fileset_extraction.ComputeTotalRatio())
                    End SyncLock
                End If

                If CStr(Me.DetailLabel.Content) <> totaldesc Then
                    Me.DetailLabel.Content = totaldesc
                End If

                Me.DetailProgress.Value = Me.fileset_extraction.ComputeTotalRatio() * Me.MainProgress.Maximum
            End If

            anychanges = False
            For i As Integer = 0 To Me.Entries.Count - 1
                Dim v As EntryRow = Me.Entries(i)

                ' Or, unlike OrElse, evaluates both sides, so every row's RefreshMessage still
                ' runs after one has reported a change.
                anychanges = anychanges Or v.RefreshMessage()
            Next
            If anychanges Then
                DisplayHelpers.ResetColumnWidths(Me.EntryList)
            End If
        End If

        update_graph()

        ' Both totals must be positive before the job's figures are shown, which also keeps the
        ' two ratios from dividing by zero.
        If Me.extract_job.TotalFiles > 0 AndAlso Me.extract_job.TotalBytes > 0 Then
            Dim bytes_ratio As Double = Me.extract_job.DoneBytes / Me.extract_job.TotalBytes

            Dim bytes_text As String = String.Format("{0:0%} ({1}/{2})", bytes_ratio, SizeFormatter.FormatSize(Me.extract_job.DoneBytes), SizeFormatter.FormatSize(Me.extract_job.TotalBytes))
            If Me.BytesLabel.Content.ToString() <> bytes_text Then
                Me.BytesLabel.Content = bytes_text

                Me.BytesProgress.Value = bytes_ratio * Me.BytesProgress.Maximum
            End If

            Dim files_ratio As Double = Me.extract_job.DoneFiles / Me.extract_job.TotalFiles

            Dim files_text As String = String.Format("{0:0%} ({1}/{2})", files_ratio, Me.extract_job.DoneFiles, Me.extract_job.TotalFiles)
            If Me.FilesLabel.Content.ToString() <> files_text Then
                Me.FilesLabel.Content = files_text

                Me.FilesProgress.Value = files_ratio * Me.FilesProgress.Maximum
            End If

            Me.TotalLabel.Content = String.Format("Done {0} files, {1}", Me.extract_job.DoneFiles, SizeFormatter.FormatSize(Me.extract_job.DoneBytes))
            ' WPF labels treat a single underscore as an access-key marker, so underscores are
            ' doubled to show the path as it is.
            Me.PathLabel.Content = Me.extract_job.CurrentPath.Replace("_", "__")
        End If
    End Sub

#End Region

#Region "Treeviews"

    ''' <summary>
    ''' Changing the archive clears the multi-selection and its mouse anchor, clears the file flag
    ''' on the previous archive, sets it on the new one, and refills SelectionList from its Stats.
    ''' </summary>
    Private Sub list_selection_changed(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
        clear_selection(True)

        If Not Me.SelectedArchive Is Nothing Then
            Me.SelectedArchive.SetFilesState(False)
        End If

        Me.SelectedArchive = CType(Me.ArchiveTree.SelectedItem, FolderNode)

        Me.SelectionList.Items.Clear()
        If Not Me.SelectedArchive Is Nothing Then
            For Each item As ExportStatistic In Me.SelectedArchive.Stats
                Me.SelectionList.Items.Add(item)
            Next
            Me.SelectedArchive.SetFilesState(True)
        End If
    End Sub

    ''' <summary>
    ''' The ribbon's filter, view, more and help controls are usable only while the progress grid is
    ''' visible.
    ''' </summary>
    Private Sub ProgressGrid_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        Me.Controls.FilterGroup.IsEnabled = Me.ProgressGrid.IsVisible
        Me.Controls.ViewZeroButton.IsEnabled = Me.ProgressGrid.IsVisible
        Me.Controls.ViewTwoButton.IsEnabled = Me.ProgressGrid.IsVisible
        Me.Controls.ViewOneButton.IsEnabled = Me.ProgressGrid.IsVisible
        Me.Controls.MoreMenuButton.IsEnabled = Me.ProgressGrid.IsVisible
        Me.Controls.HelpMenuButton.IsEnabled = Me.ProgressGrid.IsVisible
    End Sub

    ''' <summary>
    ''' While the options grid is visible, the third view button is enabled, the file group is
    ''' disabled and the refresh tip shows its own reason. The tip's previous reason is saved when
    ''' the grid appears and restored when it hides.
    ''' </summary>
    Private Sub fs_show_unall_changed(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        Me.Controls.ViewThreeButton.IsEnabled = Me.OptionsGrid.IsVisible
        Me.Controls.FileGroup.IsEnabled = Not Me.OptionsGrid.IsVisible

        If Me.OptionsGrid.IsVisible Then
            Me.previous_disable_reason = Me.Controls.RefreshScreenTip.DisableReason
            Me.Controls.RefreshScreenTip.DisableReason = "Unallocated space view disabled"
        Else
            Me.Controls.RefreshScreenTip.DisableReason = Me.previous_disable_reason
        End If

        If Me.OptionsGrid.IsVisible Then
            Me.Controls.ViewZeroScreenTip.DisableReason = "Disabled when unallocated space view is enabled"
            Me.Controls.ViewTwoScreenTip.DisableReason = "Disabled when unallocated space view is enabled"
        End If
    End Sub

    ''' <summary>
    ''' Sets the same disable reasons on the first and second view tips, but only while the root
    ''' grid is visible.
    ''' </summary>
    Private Sub fu_show_raw_changed(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        If Me.RootGrid.IsVisible Then
            Me.Controls.ViewZeroScreenTip.DisableReason = "Disabled when unallocated space view is enabled"
            Me.Controls.ViewTwoScreenTip.DisableReason = "Disabled when unallocated space view is enabled"
        End If
    End Sub

    ''' <summary>
    ''' When the item under the pointer differs from ArchiveTree.SelectedItem, every file of the
    ''' selected folder is collapsed and the multi-selection is cleared along with its anchor.
    ''' </summary>
    Private Sub ArchiveTree_PreviewMouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If EnsureTreeViewItem(TryCast(e.OriginalSource, DependencyObject)) IsNot Me.ArchiveTree.SelectedItem Then
            If Not Me.ArchiveTree.SelectedItem Is Nothing Then
                Dim folder As FolderNode = CType(Me.ArchiveTree.SelectedItem, FolderNode)
                For i As Integer = 0 To folder.Files.Count - 1
                    folder.Files(i).IsExpanded = False
                Next
            End If
            clear_selection(True)
        End If
    End Sub

    ''' <summary>
    ''' Copies the tree's expanded state into the model. step_selection and select_range read
    ''' IsExpanded to know which entry rows are visible.
    ''' </summary>
    Private Sub FolderTree_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        CType(CType(e.OriginalSource, TreeViewItem).DataContext, ArchiveFolder).IsExpanded = True
    End Sub

    Private Sub FolderTree_Collapsed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        CType(CType(e.OriginalSource, TreeViewItem).DataContext, ArchiveFolder).IsExpanded = False
    End Sub

    ''' <summary>
    ''' Applies the checked state of the clicked row to every selected node, sets RetryPending on
    ''' the host, and refreshes the statistics list for the current archive.
    ''' </summary>
    Private Sub expandnode(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim treeViewItem As TreeViewItem = EnsureTreeViewItem(TryCast(e.OriginalSource, DependencyObject))

        If Not treeViewItem Is Nothing AndAlso treeViewItem.IsDescendantOf(Me.FolderTree) Then
            Dim cn As ViewItemBase = CType(treeViewItem.DataContext, ViewItemBase)

            If Not cn Is Nothing Then
                Dim b As Boolean? = cn.IsChecked
                For Each n As ViewItemBase In Me.selection
                    n.SetCheckedState(b)
                Next
            End If
        End If

        Me.Host().RetryPending = True

        Me.SelectionList.Items.Clear()
        If Not Me.SelectedArchive Is Nothing Then
            For Each item As ExportStatistic In Me.SelectedArchive.Stats
                Me.SelectionList.Items.Add(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ignores the hyperlink's own address and passes a fixed one to Helpers.SetFormCaption.
    ''' </summary>
    Private Sub analysis_requesting(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
        Helpers.SetFormCaption("https://help.example/extract", Nothing)
    End Sub

#End Region

#Region "Save as text"

    ''' <summary>
    ''' Asks for an output file, starting in the folder remembered under the "extract" settings
    ''' section. The chosen folder is saved there, FileIo is initialized, and acquire (RawFile) or
    ''' verify (Archive) runs with progress on the new file.
    ''' </summary>
    Private Sub exportlistingdialog(ByVal kind As SaveKind)
        Dim category As String = "extract"
        Dim key As String = "save_folder"
        Dim initial As String

        SyncLock SettingsCache.SyncRoot
            Dim keys As Dictionary(Of String, String) = Nothing
            Dim value As String = Nothing
            ' A missing section or key gives an empty starting folder.
            If Not SettingsCache.Sections.TryGetValue(category, keys) Then
                initial = String.Empty
            ElseIf Not keys.TryGetValue(key, value) Then
                initial = String.Empty
            Else
                initial = value
            End If
        End SyncLock

        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.Title = If(kind = SaveKind.RawFile, "Save file", "Export")
        dlg.OverwritePrompt = True
        dlg.InitialDirectory = initial
        dlg.ValidateNames = True
        dlg.FileName = Me.clicked_node.GetName()
        ' No extension is appended, so the suggested name, taken from clicked_node, is used
        ' exactly as typed.
        dlg.AddExtension = False

        If FileDialogHelper.ShowDialogSafely(dlg) Then
            Dim folder As String = IO.Path.GetDirectoryName(dlg.FileName)

            SyncLock SettingsCache.SyncRoot
                Dim keys As Dictionary(Of String, String) = Nothing
                If Not SettingsCache.Sections.TryGetValue(category, keys) Then
                    keys = New Dictionary(Of String, String)()
                    SettingsCache.Sections.Add(category, keys)
                End If
                keys(key) = folder
            End SyncLock

            Try
                ' Keeps retrying Initialize until it succeeds. Cancel in the retry dialog returns
                ' without creating any file.
                While Not FileIo.Initialized
                    FileIo.Initialize()
                    If Not FileIo.Initialized AndAlso MessageBoxResult.Cancel = Dialogs.CreateMessage("The output file cannot be created." & Environment.NewLine & "Click OK to try again.", "File Extraction", MessageBoxImage.Asterisk, MessageBoxButton.OKCancel, MessageBoxResult.OK) Then
                        Return
                    End If
                End While

                ' FileMode.Create replaces an existing file; the dialog's overwrite prompt has
                ' already confirmed that.
                Dim output As New FileIo.NativeFileStream(dlg.FileName, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                Select Case kind
                    Case SaveKind.RawFile
                        ProgressRunner.RunWithProgress(New ProgressRunner.WorkCallback(AddressOf acquire), output, True, String.Empty)
                    Case SaveKind.Archive
                        ProgressRunner.RunWithProgress(New ProgressRunner.WorkCallback(AddressOf verify), output, True, String.Empty)
                    Case Else
                        Throw New Helpers.EngineException()
                End Select
                output.Close()
            Catch ex As Exception
                Dialogs.CreateMessage("The file could not be saved." & Environment.NewLine & ex.Message, "File Extraction", MessageBoxImage.Hand)
            End Try
        End If
    End Sub

    Private Sub exportlistingascsv(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.exportlistingdialog(SaveKind.RawFile)
    End Sub

    Private Sub exportlistingastab(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.exportlistingdialog(SaveKind.Archive)
    End Sub

#End Region

#Region "File Systems Tree Context Menu"

    ''' <summary>
    ''' Prepares the tree item's menu. Without a Grid sender or an ArchiveFolder context, the menu
    ''' is cancelled and clicked_node stays Nothing.
    ''' </summary>
    Private Sub on_tree_context_menu_opening(ByVal sender As Object, ByVal e As ContextMenuEventArgs)
        Me.clicked_node = Nothing

        Dim g As Grid = TryCast(sender, Grid)
        If g Is Nothing Then
            e.Handled = True
            Exit Sub
        End If

        Dim itm As ArchiveFolder = TryCast(g.DataContext, ArchiveFolder)
        If itm Is Nothing Then
            e.Handled = True
            Exit Sub
        End If

        Me.clicked_node = itm

        Dim t As AccessChecks.AccessLevel = itm.GetAccessLevel()

        ' Item 0 is the copy entry and item 1 the save entry. Both require the current access
        ' level to be at least the item's, compared as integers.
        Trace.Assert(g.ContextMenu.Items.Count >= 2)
        Dim copy_menu_item As MenuItem = TryCast(g.ContextMenu.Items(0), MenuItem)
        Dim save_menu_item As MenuItem = TryCast(g.ContextMenu.Items(1), MenuItem)

        copy_menu_item.IsEnabled = CInt(AccessChecks.GetCurrentLevel()) >= CInt(t)
        save_menu_item.IsEnabled = CInt(AccessChecks.GetCurrentLevel()) >= CInt(t)

        ' Saving also requires an ArchiveSelection with more than one entry, so a single-entry
        ' item keeps save disabled.
        If Not TypeOf itm Is ArchiveExtraction.ArchiveSelection Then
            save_menu_item.IsEnabled = False
        End If

        If itm.GetEntryCount() <= 1 Then
            save_menu_item.IsEnabled = False
        End If
    End Sub

#End Region

#Region "Preview"

    ''' <summary>
    ''' Resets all five mode toggles, then enables the first four according to the bits of the
    ''' current model and checks the one that equals the primary model. The fifth toggle stays
    ''' disabled and unchecked here.
    ''' </summary>
    Private Sub show_preview(ByVal folder As ArchiveFolder, ByVal index As Integer)
        Me.ViewModeSelector.OnRefreshRequested()

        Me.Controls.ModeFirstToggle.IsEnabled = False
        Me.Controls.ModeSecondToggle.IsEnabled = False
        Me.Controls.ModeThirdToggle.IsEnabled = False
        Me.Controls.ModeFourthToggle.IsEnabled = False
        Me.Controls.ModeFifthToggle.IsEnabled = False

        Me.Controls.ModeFirstToggle.IsChecked = False
        Me.Controls.ModeSecondToggle.IsChecked = False
        Me.Controls.ModeThirdToggle.IsChecked = False
        Me.Controls.ModeFourthToggle.IsChecked = False
        Me.Controls.ModeFifthToggle.IsChecked = False

        If Not folder Is Nothing Then
            Me.ViewModeSelector.NotifyImageChanged(folder, index)

            ' A toggle is enabled only when its mode flag is set in the model's bit set.
            Me.Controls.ModeFirstToggle.IsEnabled = (Me.ViewModeSelector.GetCurrentModel() And PixelGridView.GridModel.MarkNone) <> 0
            Me.Controls.ModeSecondToggle.IsEnabled = (Me.ViewModeSelector.GetCurrentModel() And PixelGridView.GridModel.MarkAll) <> 0
            Me.Controls.ModeThirdToggle.IsEnabled = (Me.ViewModeSelector.GetCurrentModel() And PixelGridView.GridModel.MarkNotUsed) <> 0
            Me.Controls.ModeFourthToggle.IsEnabled = (Me.ViewModeSelector.GetCurrentModel() And PixelGridView.GridModel.MarkJustUsed) <> 0

            Me.Controls.ModeFirstToggle.IsChecked = Me.ViewModeSelector.GetPrimaryModel() = PixelGridView.GridModel.MarkNone
            Me.Controls.ModeSecondToggle.IsChecked = Me.ViewModeSelector.GetPrimaryModel() = PixelGridView.GridModel.MarkAll
            Me.Controls.ModeThirdToggle.IsChecked = Me.ViewModeSelector.GetPrimaryModel() = PixelGridView.GridModel.MarkNotUsed
            Me.Controls.ModeFourthToggle.IsChecked = Me.ViewModeSelector.GetPrimaryModel() = PixelGridView.GridModel.MarkJustUsed
        End If
    End Sub

#End Region

#Region "Tree selection"

    ''' <summary>
    ''' Turns a tree item into the group and version index for the preview. A FileEntry gives its
    ''' group and index, a group gives itself with index 0, and anything else gives Nothing, so
    ''' show_preview only resets the toggles.
    ''' </summary>
    Private Shared Sub selectednodetostartof(ByVal v As Object, ByRef a As ArchiveFolder, ByRef b As Integer)
        a = Nothing
        b = 0

        If Not v Is Nothing Then
            If TypeOf v Is FileEntry Then
                Dim fi As FileEntry = CType(v, FileEntry)

                a = fi._group
                b = a.IndexOfEntry(fi)
                Trace.Assert(b >= 0)
            ElseIf TypeOf v Is ArchiveFolder Then
                a = CType(v, ArchiveFolder)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A position is a file index into folder.Files plus an entry number, where 0 is the group row
    ''' and k is group.GetEntry(k). A file index out of range gives Nothing.
    ''' </summary>
    Private Function node_at(ByVal folder As FolderNode, ByVal file As Integer, ByVal entry As Integer) As ViewItemBase
        Dim node As ViewItemBase
        If file < 0 OrElse file >= folder.Files.Count Then
            node = Nothing
        Else
            Dim group As ArchiveFolder = folder.Files(file)
            If entry = 0 Then
                node = group
            Else
                node = group.GetEntry(entry)
            End If
        End If
        Return node
    End Function

    ''' <summary>
    ''' Entry 0 is the file's own row and entries 1 and up are its child rows, hence the index entry
    ''' minus 1. Returns Nothing when the container has not been generated, for example under a
    ''' collapsed row.
    ''' </summary>
    Private Function tree_item_at(ByVal file As Integer, ByVal entry As Integer) As TreeViewItem
        Dim item As TreeViewItem = TryCast(Me.FolderTree.ItemContainerGenerator.ContainerFromIndex(file), TreeViewItem)
        Dim result As TreeViewItem
        If item Is Nothing Then
            result = Nothing
        ElseIf entry = 0 Then
            result = item
        Else
            result = TryCast(item.ItemContainerGenerator.ContainerFromIndex(entry - 1), TreeViewItem)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Moves one visible row. Down goes to the next entry of an expanded group, or else to the next
    ''' file's row; up goes to the previous entry, or else to the previous file's last entry if that
    ''' file is expanded, or its row if not. At either end it returns False and leaves the position
    ''' unchanged.
    ''' </summary>
    Private Function step_selection(ByVal folder As FolderNode, ByVal file As Integer, ByVal entry As Integer, ByVal direction As Integer, ByRef new_file As Integer, ByRef new_entry As Integer) As Boolean
        new_file = file
        new_entry = entry

        Dim result As Boolean
        If direction > 0 Then
            Dim group As ArchiveFolder = folder.Files(file)
            ' Example: if file 0 is expanded with three entries, down from (0,2) gives (1,0) and
            ' up from (1,0) gives (0,2) again.
            If group.IsExpanded AndAlso entry < group.GetEntryCount() - 1 Then
                new_entry = entry + 1
                result = True
            ElseIf file < folder.Files.Count - 1 Then
                new_file = file + 1
                new_entry = 0
                result = True
            Else
                result = False
            End If
        ElseIf entry > 0 Then
            new_entry = entry - 1
            result = True
        ElseIf file > 0 Then
            new_file = file - 1
            Dim previous As ArchiveFolder = folder.Files(new_file)
            new_entry = If(previous.IsExpanded, previous.GetEntryCount() - 1, 0)
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Selects every visible row between two positions in tree order and adds each one to the
    ''' selection list without checking for duplicates, so callers clear the list first. Collapsed
    ''' groups contribute only their own row.
    ''' </summary>
    Private Sub select_range(ByVal folder As FolderNode, ByVal file1 As Integer, ByVal entry1 As Integer, ByVal file2 As Integer, ByVal entry2 As Integer)
        Dim first_file, first_entry, last_file, last_entry As Integer

        If file1 = file2 Then
            first_file = file1
            first_entry = Math.Min(entry1, entry2)
            last_file = file1
            last_entry = Math.Max(entry1, entry2)
        ElseIf file1 < file2 Then
            first_file = file1
            first_entry = entry1
            last_file = file2
            last_entry = entry2
        Else
            first_file = file2
            first_entry = entry2
            last_file = file1
            last_entry = entry1
        End If

        ' Example with expanded three-entry files: from (0,2) to (2,1) selects (0,2), (1,0),
        ' (1,1), (1,2), (2,0) and (2,1). Files after the first start again from entry 0.
        For f As Integer = first_file To last_file
            Dim group As ArchiveFolder = folder.Files(f)
            Dim last As Integer = group.GetEntryCount() - 1
            If f = last_file Then
                last = last_entry
            End If
            If Not group.IsExpanded Then
                last = 0
            End If

            For entry As Integer = first_entry To last
                If entry = 0 Then
                    group.IsSelected = True
                    Me.selection.Add(group)
                Else
                    Dim fe As FileEntry = group.GetEntry(entry)
                    fe.IsSelected = True
                    Me.selection.Add(fe)
                End If
            Next

            first_entry = 0
        Next
    End Sub

    ''' <summary>
    ''' The inverse of node_at. Nothing gives (-1,-1), and any node that is neither an entry nor a
    ''' group throws.
    ''' </summary>
    Private Sub node_position(ByVal node As ViewItemBase, ByRef file As Integer, ByRef entry As Integer)
        file = -1
        entry = -1

        If Not node Is Nothing Then
            If TypeOf node Is FileEntry Then
                Dim fe As FileEntry = CType(node, FileEntry)
                Dim group As ArchiveFolder = fe._group
                file = group.GetParent().Files.IndexOf(group)
                entry = group.IndexOfEntry(fe)
            ElseIf TypeOf node Is ArchiveFolder Then
                Dim group As ArchiveFolder = CType(node, ArchiveFolder)
                file = group.GetParent().Files.IndexOf(group)
                entry = 0
                Trace.Assert(file >= 0)
            Else
                Throw New Helpers.EngineException()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unsets IsSelected on every listed node and empties the list. With reset_anchor, the mouse
    ''' anchor is also forgotten; the keyboard anchor is left as it is.
    ''' </summary>
    Private Sub clear_selection(ByVal reset_anchor As Boolean)
        If reset_anchor Then
            Me.anchor_file = -1
            Me.anchor_entry = 0
        End If

        For i As Integer = 0 To Me.selection.Count - 1
            Me.selection(i).IsSelected = False
        Next
        Me.selection.Clear()
    End Sub

    ''' <summary>
    ''' Walks up the visual tree until it finds a TreeViewItem, stopping at the TreeView. Clicks on
    ''' empty tree space therefore give Nothing.
    ''' </summary>
    Private Function EnsureTreeViewItem(ByVal a As DependencyObject) As TreeViewItem
        While Not a Is Nothing AndAlso Not TypeOf a Is TreeViewItem AndAlso Not TypeOf a Is TreeView
            a = VisualTreeHelper.GetParent(a)
        End While
        Return TryCast(a, TreeViewItem)
    End Function

    ''' <summary>
    ''' Maintains the multi-selection by hand: a plain click selects one row and moves the anchor,
    ''' Shift selects a range from the anchor, Ctrl toggles one row, and a click on a checkbox
    ''' inside a multi-selection checks or unchecks all selected rows.
    ''' </summary>
    Private Sub tree_preview_mouse_down(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim item As TreeViewItem = EnsureTreeViewItem(TryCast(e.OriginalSource, DependencyObject))
        If item Is Nothing Then
            clear_selection(True)
            Return
        End If

        ' The new state is the opposite of the clicked row's state, so Nothing or False becomes
        ' True. Marking the event handled stops the checkbox from toggling itself a second time.
        If Me.selection.Count > 1 AndAlso Not find_checkbox(TryCast(e.OriginalSource, DependencyObject)) Is Nothing Then
            Dim clicked As ViewItemBase = TryCast(item.DataContext, ViewItemBase)
            If Not clicked Is Nothing AndAlso clicked.IsSelected Then
                Dim state As Boolean = Not clicked.IsChecked.Equals(True)
                For i As Integer = 0 To Me.selection.Count - 1
                    Me.selection(i).SetCheckedState(state)
                Next
                e.Handled = True
                Return
            End If
        End If

        ' This branch covers a missing anchor, a button other than left, or a click with neither
        ' Ctrl nor Shift.
        If Me.anchor_file < 0 OrElse e.LeftButton <> MouseButtonState.Pressed OrElse (Keyboard.Modifiers And (ModifierKeys.Control Or ModifierKeys.Shift)) = 0 Then
            clear_selection(True)
            Dim node As ViewItemBase = CType(item.DataContext, ViewItemBase)
            node.IsSelected = True
            node_position(node, Me.anchor_file, Me.anchor_entry)
            Me.selection.Add(node)
            item.IsSelected = True
            Return
        End If

        Dim folder As FolderNode
        Dim file As Integer, entry As Integer

        ' Shift alone rebuilds the range from the existing anchor without moving it. Holding both
        ' Ctrl and Shift matches neither branch and changes nothing.
        If e.LeftButton = MouseButtonState.Pressed AndAlso (Keyboard.Modifiers And ModifierKeys.Shift) <> 0 AndAlso (Keyboard.Modifiers And ModifierKeys.Control) = 0 Then
            clear_selection(False)
            node_position(CType(item.DataContext, ViewItemBase), file, entry)
            folder = CType(Me.ArchiveTree.SelectedItem, FolderNode)
            select_range(folder, Me.anchor_file, Me.anchor_entry, file, entry)
        End If

        ' Ctrl alone toggles one row and moves the anchor to it, so a following Shift-click ranges
        ' from there.
        If e.LeftButton = MouseButtonState.Pressed AndAlso (Keyboard.Modifiers And ModifierKeys.Control) <> 0 AndAlso (Keyboard.Modifiers And ModifierKeys.Shift) = 0 Then
            Dim node As ViewItemBase = CType(item.DataContext, ViewItemBase)
            If node.IsSelected Then
                node.IsSelected = False
                Me.selection.Remove(node)
            Else
                node.IsSelected = True
                Me.selection.Add(node)
            End If
            node_position(node, Me.anchor_file, Me.anchor_entry)
        End If
    End Sub

    ''' <summary>
    ''' The preview follows the tree's own selected item rather than the multi-selection.
    ''' </summary>
    Private Sub FolderTree_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
        Dim folder As ArchiveFolder = Nothing
        Dim index As Integer
        selectednodetostartof(e.NewValue, folder, index)
        show_preview(folder, index)
    End Sub

    ''' <summary>
    ''' Up and Down move the selection through the files and their shown versions; with Shift they
    ''' select the range from where the keys started.
    ''' </summary>
    Private Sub FolderTree_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Any key other than Up or Down, or no selected archive or row, leaves the key to the
        ' tree.
        Dim folder As FolderNode = CType(Me.ArchiveTree.SelectedItem, FolderNode)
        If (e.Key <> Key.Up AndAlso e.Key <> Key.Down) OrElse folder Is Nothing OrElse Me.FolderTree.SelectedItem Is Nothing Then Return

        Dim file, entry, new_file, new_entry As Integer
        node_position(CType(Me.FolderTree.SelectedItem, ViewItemBase), file, entry)
        ' The event is marked handled before the move is tried, so at the first or last row the
        ' tree's own navigation still does not run.
        e.Handled = True
        If Not step_selection(folder, file, entry, If(e.Key = Key.Down, 1, -1), new_file, new_entry) Then Return

        If (Keyboard.Modifiers And ModifierKeys.Shift) <> 0 Then
            ' The first Shift step keeps the starting row as the keyboard anchor, and later steps
            ' widen the range from it.
            If Me.key_anchor_file < 0 Then
                Me.key_anchor_file = file
                Me.key_anchor_entry = entry
            End If
            clear_selection(False)
            select_range(folder, Me.key_anchor_file, Me.key_anchor_entry, new_file, new_entry)
        Else
            ' A plain step drops the keyboard anchor and moves the mouse anchor to the new row, so
            ' a later Shift-click ranges from it.
            Me.key_anchor_file = -1
            clear_selection(True)
            Dim node As ViewItemBase = node_at(folder, new_file, new_entry)
            node.IsSelected = True
            Me.selection.Add(node)
            node_position(node, Me.anchor_file, Me.anchor_entry)
        End If

        ' When the row's container has not been generated, the model selection moves but the
        ' visible highlight and scroll position do not.
        Dim item As TreeViewItem = tree_item_at(new_file, new_entry)
        If Not item Is Nothing Then
            item.IsSelected = True
            item.BringIntoView()
        End If
    End Sub

    ''' <summary>
    ''' Like EnsureTreeViewItem, but returns the CheckBox that was hit. It stops at the enclosing
    ''' TreeViewItem, so a checkbox on an ancestor row is not found.
    ''' </summary>
    Private Function find_checkbox(ByVal a As DependencyObject) As CheckBox
        While Not a Is Nothing AndAlso Not TypeOf a Is CheckBox AndAlso Not TypeOf a Is TreeViewItem AndAlso Not TypeOf a Is TreeView
            a = VisualTreeHelper.GetParent(a)
        End While
        Return TryCast(a, CheckBox)
    End Function

#End Region

#Region "Nested types"

    ''' <summary>
    ''' One row of EntryList per stage instance. Msg raises PropertyChanged so the bound list
    ''' updates, while FsName is set once and does not notify.
    ''' </summary>
    Public NotInheritable Class EntryRow
        Implements INotifyPropertyChanged

        Friend Source As StorageDevice
        Private _msg As String

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New(ByVal src As StorageDevice, ByVal name As String)
            FsName = name
            Msg = String.Empty
            Source = src
        End Sub

        ''' <summary>
        ''' Fetches the source's state text and reports whether it changed. timer_Tick uses the
        ''' result to decide whether to resize the columns.
        ''' </summary>
        Friend Function RefreshMessage() As Boolean
            Dim message As String = Source.DescribeState()
            Dim changed As Boolean
            If Msg <> message Then
                Msg = message
                changed = True
            Else
                changed = False
            End If
            Return changed
        End Function

        Public Property FsName As String

        Public Property Msg As String
            Get
                Return _msg
            End Get
            Set(ByVal value As String)
                _msg = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Msg"))
            End Set
        End Property
    End Class

    Partial Friend NotInheritable Class ExtractJob
        ''' <summary>
        ''' Filled by count_items and extract_entry on the job thread and read by timer_Tick for the
        ''' labels and bars.
        ''' </summary>
        Friend TotalFiles As Long
        Friend TotalBytes As Long
        Friend DoneFiles As Long
        Friend DoneBytes As Long
        ''' <summary>
        ''' Checked between folders, entries, naming attempts and chunks. Setting it stops work at
        ''' the next such check.
        ''' </summary>
        Friend Cancelled As Boolean = False
        Friend CurrentPath As String = String.Empty
        ''' <summary>
        ''' Rename is the default; in extract_entry, Ask behaves the same as Rename.
        ''' </summary>
        Friend Conflict As ConflictChoice = ConflictChoice.Rename
        Friend Scope As ExtractScope = ExtractScope.All
        Friend RootPath As String = String.Empty
        ''' <summary>
        ''' Cleared as the last step of run, so TryStart keeps returning False until the UI has been
        ''' restored.
        ''' </summary>
        Friend Worker As Thread
        Private owner As ExtractWindow

        Public Sub New(ByVal a As ExtractWindow)
            owner = a
        End Sub

        ''' <summary>
        ''' Counts the files and bytes extract_folder would write. A subfolder is skipped only when
        ''' CheckedOnly is in effect and its IsChecked is exactly False, so partly checked folders
        ''' are still visited.
        ''' </summary>
        Private Sub count_items(ByVal folder As FolderNode)
            For i As Integer = 0 To folder.Subdirs.Count - 1
                If Me.Cancelled Then
                    Exit Sub
                End If

                Dim subdir As FolderNode = folder.Subdirs(i)
                If Not subdir.IsChecked.Equals(False) OrElse Me.Scope <> ExtractScope.CheckedOnly Then
                    count_items(subdir)
                End If
            Next

            For j As Integer = 0 To folder.Files.Count - 1
                If Me.Cancelled Then
                    Exit For
                End If

                Dim group As ArchiveFolder = folder.Files(j)
                Dim count As Integer = group.GetEntryCount()
                ' FirstOnly counts entry 0 of each file. CheckedOnly counts only entries whose
                ' IsChecked is exactly True.
                If Me.Scope = ExtractScope.FirstOnly Then
                    count = 1
                End If

                For k As Integer = 0 To count - 1
                    If Me.Scope = ExtractScope.CheckedOnly Then
                        If Not group.GetEntry(k).IsChecked.Equals(True) Then
                            Continue For
                        End If
                    End If

                    Me.TotalBytes += group.GetEntry(k).GetSize()
                    Me.TotalFiles += 1
                Next
            Next
        End Sub

        ''' <summary>
        ''' Writes one version of a file into folder, using the same filters as count_items. It
        ''' tries up to 100 names; if all of them are taken, the entry is not written and not
        ''' counted.
        ''' </summary>
        Private Sub extract_entry(ByVal source As Object, ByVal group As ArchiveFolder, ByVal index As Integer, ByVal folder As String)
            If Not Me.Cancelled Then
                Dim entry As FileEntry = group.GetEntry(index)

                If Me.Scope <> ExtractScope.CheckedOnly OrElse entry.IsChecked.Equals(True) Then
                    If Me.Scope <> ExtractScope.FirstOnly OrElse index <= 0 Then
                        TraceLog.WriteToFile("extract_entry {0} {1} {2} {3} {4}", folder, group.GetName(), index, entry.GetSize(), SizeFormatter.FormatSize(entry.GetSize()), Nothing, Nothing, Nothing, Nothing, Nothing)

                        Dim name As String = entry_name(group.GetName())
                        Dim base_name As String = IO.Path.GetFileNameWithoutExtension(name)
                        Dim ext As String = IO.Path.GetExtension(name)
                        ' Names combine base, version and attempt. For example, "report.txt" at
                        ' index 2 on attempt 1 becomes "report (2) [1].txt", and index 0 on
                        ' attempt 0 stays "report.txt".
                        Dim version As String = If(index = 0, String.Empty, String.Format(" ({0})", index))

                        For attempt As Integer = 0 To 99
                            If Me.Cancelled Then
                                Exit For
                            End If

                            Dim suffix As String = If(attempt = 0, String.Empty, String.Format(" [{0}]", attempt))
                            Me.CurrentPath = String.Format("{0}{1}{2}{3}", base_name, version, suffix, ext)
                            TraceLog.WriteToFile("extract_entry name {0}", Me.CurrentPath, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                            Dim exists As Boolean
                            SyncLock ExtractionCache.SyncRoot
                                ' The existence check uses the names ExtractionCache holds for the
                                ' folder, compared in upper-invariant form, so names differing
                                ' only in case collide.
                                exists = ExtractionCache.GetNames(folder.ToUpperInvariant()).Contains(Me.CurrentPath.ToUpperInvariant())
                            End SyncLock

                            If exists Then
                                Select Case Me.Conflict
                                    Case ConflictChoice.Ask, ConflictChoice.Rename
                                        ' try the next name
                                    Case ConflictChoice.Skip
                                        Exit For
                                    Case Else
                                        Throw New Helpers.EngineException()
                                End Select
                            Else
                                Dim output As FileIo.NativeFileStream
                                If Not FileIo.Initialized Then FileIo.Initialize()
                                Try
                                    ' A file the system refuses to create is counted as done and
                                    ' skipped. Other exceptions propagate to run, which ends the
                                    ' whole job.
                                    output = ExtractionCache.CreateFile(folder, Me.CurrentPath, New DateTime(group.GetEntry(index).GetCreateTime()), New DateTime(group.GetEntry(index).GetModifyTime()))
                                Catch ex As UnauthorizedAccessException
                                    Me.DoneFiles += 1
                                    Exit For
                                End Try

                                ' If BeginRead fails, the output is closed before rethrowing. Once
                                ' reading has begun, the Finally block ends the read and closes
                                ' the file, including on cancellation.
                                Try
                                    group.BeginRead(source, index)
                                Catch
                                    ExtractionCache.CloseFile(output)
                                    Throw
                                End Try
                                Try
                                    group.PrepareRead(source, index)
                                    Dim remaining As Long = entry.GetSize()
                                    Dim position As Long = 0
                                    While remaining > 0
                                        ' Cancelling mid-file returns through the Finally block
                                        ' with a partial file and without increasing DoneFiles.
                                        If Me.Cancelled Then
                                            Return
                                        End If

                                        ' Copies in chunks of at most 1 MiB, so a 2.5 MiB entry is
                                        ' read as 1 MiB, 1 MiB and then 0.5 MiB. DoneBytes grows
                                        ' after each chunk.
                                        Dim chunk As Long = Math.Min(remaining, 1048576L)
                                        Dim buffer As Byte() = BufferPool.RentBuffer(CInt(chunk))
                                        Dim state As ArchiveFolder.SelectionState = group.ReadBlock(source, position, chunk, buffer, 0L, index)
                                        ExtractionCache.WriteChunk(output, state, buffer, chunk)
                                        position += chunk
                                        remaining -= chunk
                                        Me.DoneBytes += chunk
                                    End While
                                Finally
                                    group.EndRead(source, index)
                                    ExtractionCache.CloseFile(output)
                                End Try

                                Me.DoneFiles += 1
                                Return
                            End If
                        Next
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Replaces characters that are invalid in file names with underscores. A name made only of
        ''' dots gets its first dot replaced, so ".." becomes "_.", and an empty name stays empty.
        ''' </summary>
        Private Shared Function entry_name(ByVal name As String) As String
            For Each c As Char In IO.Path.GetInvalidFileNameChars()
                name = name.Replace(c, "_"c)
            Next
            If name.Length > 0 AndAlso name.Trim("."c).Length = 0 Then
                name = "_" & name.Substring(1)
            End If
            Return name
        End Function

        ''' <summary>
        ''' Recreates the tree under path depth-first. Each subfolder's directory is created before
        ''' it is entered, and its files are written afterwards. The source tag of the folder is
        ''' passed to every entry read.
        ''' </summary>
        Private Sub extract_folder(ByVal folder As FolderNode, ByVal path As String)
            If Not Me.Cancelled Then
                Dim source As Object = folder.GetTag()
                TraceLog.WriteToFile("extract_folder {0} {1} {2}", path, folder.Subdirs.Count, folder.Files.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                For i As Integer = 0 To folder.Subdirs.Count - 1
                    If Me.Cancelled Then
                        Exit Sub
                    End If

                    Dim subdir As FolderNode = folder.Subdirs(i)
                    If Not subdir.IsChecked.Equals(False) OrElse Me.Scope <> ExtractScope.CheckedOnly Then
                        Dim attempt As Integer = 0
                        Dim created As Boolean = False
                        Dim name As String = String.Empty

                        ' Tries up to 100 names, adding " [n]" for each retry. A failed name that
                        ' starts with a dot is retried once with a leading underscore. Every name
                        ' that succeeds is registered in ExtractionCache under the parent path in
                        ' upper-invariant form.
                        Do While attempt < 100 AndAlso Not created
                            name = entry_name(subdir.GetName())
                            If attempt > 0 Then
                                name &= String.Format(" [{0}]", attempt)
                            End If

                            If ExtractionCache.CreateDirectory(Helpers.ResolveString(path & name)) Then
                                ExtractionCache.GetNames(path.ToUpperInvariant()).Add(name.ToUpperInvariant())
                                created = True
                            ElseIf name.Substring(0, 1) = "." Then
                                name = "_" & name.Substring(1)
                                If ExtractionCache.CreateDirectory(Helpers.ResolveString(path & name)) Then
                                    ExtractionCache.GetNames(path.ToUpperInvariant()).Add(name.ToUpperInvariant())
                                    created = True
                                End If
                            End If

                            attempt += 1
                        Loop

                        ' The recursion uses the last name tried, including when none of the
                        ' attempts created a directory.
                        extract_folder(subdir, Helpers.ResolveString(path & name))
                    End If
                Next

                For j As Integer = 0 To folder.Files.Count - 1
                    If Me.Cancelled Then
                        Exit For
                    End If

                    Dim group As ArchiveFolder = folder.Files(j)
                    ' Entry 0 is written first and then versions 1 and up, each through
                    ' extract_entry with its own index.
                    extract_entry(source, group, 0, path)

                    For k As Integer = 1 To group.GetEntryCount() - 1
                        If Me.Cancelled Then
                            Exit Sub
                        End If
                        extract_entry(source, group, k, path)
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Job thread body. It asks the host worker to stop and polls every 100 ms until it has
        ''' exited, counts, shows the title, resets ExtractionCache, creates the root and extracts.
        ''' Errors are kept as a message, the host worker is restarted unless the host was
        ''' cancelled, and the UI is restored on the dispatcher.
        ''' </summary>
        Private Sub run()
            Dim error_message As String = String.Empty

            Try
                Me.owner.Host().StopRequested = True
                TraceLog.WriteToFile("extract: waiting for worker", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                While Not Me.owner.Host().Worker Is Nothing
                    Thread.Sleep(100)
                    TraceLog.WriteToFile("extract: still waiting for worker", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End While
                TraceLog.WriteToFile("extract: counting", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                count_items(Me.owner.Host().GetHostReference())
                TraceLog.LogMessage("extract: {0} in {1} files", SizeFormatter.FormatSize(Me.TotalBytes), Me.TotalFiles, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                Application.Current.Dispatcher.Invoke(New Action(
                    Sub()
                        ' The title shows RootPath before it is passed through ResolveString.
                        Me.owner.TitleLabel.Content = String.Format("Extracting {0} files ({1}) to {2}", Me.TotalFiles, SizeFormatter.FormatSize(Me.TotalBytes), Me.RootPath)
                    End Sub))

                Me.RootPath = Helpers.ResolveString(Me.RootPath)
                ' Clears the cached directory and file records before the root is created and its
                ' id taken, so names from an earlier run do not collide.
                ExtractionCache.Directories.Clear()
                ExtractionCache.Files.Clear()
                ExtractionCache.CreateDirectory(Me.RootPath)
                ExtractionCache.RootId = ExtractionCache.GetRootId(Me.RootPath)

                extract_folder(Me.owner.Host().GetHostReference(), Me.RootPath)
            Catch ex As Exception
                error_message = ex.Message
            Finally
                ' Finish runs on success, error or cancellation alike, before the host worker is
                ' restarted.
                ExtractionCache.Finish()
                TraceLog.LogMessage("extract: finished {0}", error_message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End Try

            If Not Me.owner.Host().IsCancelled Then
                Me.owner.Host().StartWorker()
            End If

            ' Runs on the UI thread: shows any error, then brings back the progress grid and hides
            ' the options grid.
            Application.Current.Dispatcher.Invoke(New Action(
                Sub()
                    If error_message <> String.Empty Then
                        Dialogs.CreateMessage("Extraction failed." & Environment.NewLine & error_message, "File Extraction", MessageBoxImage.Hand)
                    End If

                    Me.owner.ProgressGrid.Visibility = Visibility.Visible
                    Me.owner.OptionsGrid.Visibility = Visibility.Collapsed
                    Me.owner.Controls.MoreMenuButton.IsEnabled = True
                End Sub))

            Me.Worker = Nothing
        End Sub
    End Class

#End Region
End Class
End Namespace
