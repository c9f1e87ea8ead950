' Drives a WPF window that scans a source device, lets the user tick directories and file versions
' in a tree, and copies the ticked versions to a target folder on a worker thread. The constructor
' wires a CopySession to the window, starts its scan thread and a one-second DispatcherTimer that
' polls session and copy counters into the labels and progress bars. CopyWorker waits for any
' active session task, sizes the selection with CountSelected, then walks the tree through
' CopyDirectory and CopyVersion. Copy counters and _cancelRequested are written by the worker
' thread and read by the timer or set by Shutdown; the copy loops poll the flag between steps.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Namespace App
Partial Public NotInheritable Class BackupWindow
    Inherits ConfigWindowBase

    ''' <summary>
    ''' Counts selected file versions rather than bytes: CountSelected adds one per chosen version,
    ''' and the timer divides _filesCopied by it.
    ''' </summary>
    Friend _totalBytes As Long
    ''' <summary>
    ''' Sum of the sizes of all chosen versions, filled by CountSelected before copying starts.
    ''' </summary>
    Friend _selectedBytes As Long
    Friend _filesCopied As Long
    Friend _bytesCopied As Long
    ''' <summary>
    ''' Polled by every copy and count loop so Shutdown can stop a running copy between chunks,
    ''' files and directories.
    ''' </summary>
    Friend _cancelRequested As Boolean = False
    ''' <summary>
    ''' Candidate file name currently being written; the worker sets it and the timer reads it for
    ''' display.
    ''' </summary>
    Friend _currentPath As String = String.Empty
    ''' <summary>
    ''' Chooses what CopyVersion does when a candidate name already exists in the target directory.
    ''' </summary>
    Friend _mode As CopyMode = CopyMode.Rename
    Friend _state As CopyState = CopyState.Idle
    ''' <summary>
    ''' When true, the checkbox state of directories and versions is ignored and everything is
    ''' counted and copied.
    ''' </summary>
    Friend _forceAll As Boolean = False
    Friend _lastPath As String = String.Empty
    Friend _workerThread As Thread
    ''' <summary>
    ''' Reusable copy buffer of 1,048,576 bytes; CopyVersion moves each version through it one chunk
    ''' at a time.
    ''' </summary>
    Private _buffer As Byte() = New Byte(1048575) {}
    Friend _buttonPanel As MainRibbon = New MainRibbon(Me)
    Friend _session As CopySession
    Private _timer As DispatcherTimer = New DispatcherTimer()
    Public _entries As ObservableCollection(Of FileEntry) = New ObservableCollection(Of FileEntry)()
    Private _selectedNode As DirectoryNode = Nothing

    Public Sub New(device As Object, parent As ParentContext)

        InitializeComponent()

        ' The session is created before the timer and callbacks below, because they all read from
        ' it.
        _buttonPanel.GetHelpButton.Tag = ""

        Dim source As ChunkWriter = CType(device, ChunkWriter)
        _session = New CopySession(Me, source, parent)

        GetHeaderLabel.Content = String.Format("", source.DisplayName, SizeFormatter.FormatSize(source.GetSize()))
        ' The tree is bound to the root's subdirectory list, so the root node itself is never
        ' shown.
        SourceTree.ItemsSource = _session.GetRoot()._subdirectories

        ' The scan starts before the UI is fully wired; results only surface through the timer and
        ' the callbacks set below.
        _session.ScanThread.Start()

        _timer.Interval = New TimeSpan(0, 0, 1)
        ' Tick runs on the dispatcher thread, so it cannot fire before this constructor finishes
        ' adding the entries further down. Each label is rewritten only when its text changes,
        ' which avoids needless layout work once a second.
        AddHandler _timer.Tick, Sub(sender As Object, e As EventArgs)
                                    Dim progressText As String = String.Format("", _session.GetProgress())
                                    If GetFileLabel.Content.ToString() <> progressText Then
                                        GetFileLabel.Content = progressText
                                        GetFileProgress.Value = _session.GetProgress() * GetFileProgress.Maximum
                                    End If

                                    Dim changed As Boolean = False
                                    ' Indexes _entries by CInt(fsType), which relies on FAT being
                                    ' 0 and the types being consecutive, matching the order
                                    ' entries are appended in the constructor loop.
                                    For fsType As PreferenceFlags.FileSystemType = PreferenceFlags.FileSystemType.FAT To PreferenceFlags.FileSystemType.Ext
                                        Dim context As DragContext = _session.Contexts(CInt(fsType))
                                        Dim status As String = context.GetStatusText()
                                        Dim entry As FileEntry = _entries(CInt(fsType))
                                        If entry.Msg <> status Then
                                            entry.Msg = status
                                            changed = True
                                        End If
                                    Next
                                    ' Column widths are recomputed only when some status text
                                    ' changed, since a longer message may need a wider column.
                                    If changed Then
                                        AppContext.AutoSizeColumns(GetEntryList)
                                    End If

                                    If _session.Finished Then
                                        _buttonPanel.GetTaskProgressBar.Visibility = Visibility.Collapsed
                                        _buttonPanel.GetCountLabel.Content = ""
                                    Else
                                        Dim ratio As Double = 0
                                        ' Guards against division by zero before the scan has
                                        ' counted any items.
                                        If _session.TotalCount > 0 Then
                                            ratio = _session.ScannedCount / _session.TotalCount
                                        End If
                                        Dim ratioText As String = String.Format("", ratio)
                                        If _buttonPanel.GetCountLabel.Content.ToString() <> ratioText Then
                                            _buttonPanel.GetCountLabel.Content = ratioText
                                            _buttonPanel.GetTaskProgressBar.Value = ratio * _buttonPanel.GetTaskProgressBar.Maximum
                                        End If
                                    End If

                                    Dim foundRatio As Double = 0
                                    Dim validRatio As Double = 0
                                    ' Both ratios stay 0 until their denominators are positive:
                                    ' found over scanned, and valid over found.
                                    If _session.ScannedCount > 0 Then
                                        foundRatio = _session.FoundCount / _session.ScannedCount
                                    End If
                                    If _session.FoundCount > 0 Then
                                        validRatio = _session.ValidCount / _session.FoundCount
                                    End If
                                    _buttonPanel.GetStatusLabel.Content = String.Format("", _session.ValidCount, validRatio, _session.FoundCount)
                                    _buttonPanel.GetDetailLabel.Content = String.Format("", _session.FoundCount, foundRatio, _session.ScannedCount)

                                    ' Copy progress is shown only once CountSelected has produced
                                    ' non-zero totals. The displayed fraction is the smaller of
                                    ' the version ratio and the byte ratio. For example, 4 of 10
                                    ' versions and 60 of 100 MB gives min(0.4, 0.6) = 0.4.
                                    If _totalBytes > 0 AndAlso _selectedBytes > 0 Then
                                        Dim copied As Double = Math.Min(_filesCopied / _totalBytes, _bytesCopied / _selectedBytes)
                                        Dim copiedText As String = String.Format("", copied)
                                        If GetSpeedLabel.Content.ToString() <> copiedText Then
                                            GetSpeedLabel.Content = copiedText
                                            GetTotalProgress.Value = copied * GetTotalProgress.Maximum
                                        End If
                                        GetBytesLabel.Content = String.Format("", _filesCopied, SizeFormatter.FormatSize(_bytesCopied))
                                        GetPathLabel.Content = _currentPath.Replace("", "")
                                    End If
                                End Sub
        _timer.IsEnabled = True

        ' When a scan starts, both ribbon buttons are disabled and the running view replaces the
        ' setup view.
        _session.SetStartCallback(Sub()
                                      _buttonPanel.GetStopButton.IsEnabled = False
                                      _buttonPanel.GetStartButton.IsEnabled = False
                                      SetupGrid.Visibility = Visibility.Collapsed
                                      GetRunningGrid.Visibility = Visibility.Visible
                                      _session.UpdateState()
                                  End Sub)
        _session.SetFinishedCallback(AddressOf OnScanFinished)
        _session.SetStoppedCallback(AddressOf OnScanStopped)

        GetEntryList.ItemsSource = _entries
        ' One row per file-system context, in enum order, with an empty status that the timer
        ' fills in later.
        For fsType As PreferenceFlags.FileSystemType = PreferenceFlags.FileSystemType.FAT To PreferenceFlags.FileSystemType.Ext
            _entries.Add(New FileEntry(_session.Contexts(CInt(fsType)).GetDisplayName(), ""))
        Next
        AppContext.AutoSizeColumns(GetEntryList)
    End Sub

    ''' <summary>
    ''' Recursively adds the size and count of every chosen version under the node. A directory is
    ''' skipped only when IsChecked is exactly False, so an indeterminate (Nothing) directory is
    ''' still searched. A version counts only when its IsChecked is True, because GetValueOrDefault
    ''' treats Nothing as unchecked.
    ''' </summary>
    Private Sub CountSelected(node As DirectoryNode)
        For i As Integer = 0 To node._subdirectories.Count - 1
            If _cancelRequested Then Return
            Dim child As DirectoryNode = node._subdirectories(i)
            If child.IsChecked.Equals(False) AndAlso Not _forceAll Then Continue For
            CountSelected(child)
        Next

        For j As Integer = 0 To node._files.Count - 1
            If _cancelRequested Then Exit For
            Dim file As FileVersionNode = node._files(j)
            For k As Integer = 0 To file.GetVersionCount() - 1
                If file.GetVersions().GetItem(k).IsChecked.GetValueOrDefault() OrElse _forceAll Then
                    _selectedBytes += file.GetVersions().GetItem(k).GetSizeBytes()
                    _totalBytes += 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes one version of a file into targetDir, trying up to 100 candidate names until one is
    ''' free. Version 0 keeps the plain name, and later versions get a version suffix. Each further
    ''' attempt adds an attempt suffix before the extension.
    ''' </summary>
    Private Sub CopyVersion(context As DragContext, file As FileVersionNode, versionIndex As Integer, targetDir As String)
        If _cancelRequested Then Return

        Dim version = file.GetVersions().GetItem(versionIndex)
        ' Nullable Equals(True) holds only for a definite True, so an indeterminate version is not
        ' copied unless _forceAll is set.
        If Not (version.IsChecked.Equals(True) Or _forceAll) Then Return

        DiagnosticLog.Write("", targetDir, file.GetName(), versionIndex, version.GetSizeBytes(), SizeFormatter.FormatSize(version.GetSizeBytes()))

        If TypeOf file Is OrphanFileNode Then
            Dim orphan As OrphanFileNode = CType(file, OrphanFileNode)
            DiagnosticLog.Write("", orphan)
        End If

        Dim fileName As String = file.GetName()
        Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
        Dim extension As String = Path.GetExtension(fileName)
        Dim versionSuffix As String = CStr(IIf(versionIndex = 0, String.Empty, String.Format("", versionIndex)))

        For attempt As Integer = 0 To 99
            If _cancelRequested Then Exit For

            Dim attemptSuffix As String = CStr(IIf(attempt = 0, String.Empty, String.Format("", attempt)))
            _currentPath = String.Format("", baseName, versionSuffix, attemptSuffix, extension)

            ' On a name clash, KeepBoth and Rename fall through to the next attempt suffix. Skip
            ' abandons this version. Any other mode throws CancelException, which CopyWorker
            ' catches and reports.
            If Teardown.FileExists(targetDir, _currentPath) Then
                Select Case _mode
                    Case CopyMode.KeepBoth, CopyMode.Rename
                    Case CopyMode.Skip
                        Exit For
                    Case Else
                        Throw New AppState.CancelException()
                End Select
            Else
                Dim handle As WriteHandle
                Try
                    handle = Teardown.CreateFile(targetDir, _currentPath, New DateTime(file.GetVersions().GetItem(versionIndex).GetCreationTicks()), New DateTime(file.GetVersions().GetItem(versionIndex).GetModifiedTicks()))
                Catch ex As UnauthorizedAccessException
                    _filesCopied += 1
                    Exit For
                End Try

                file.AddVersionRef(context, versionIndex)
                file.RemoveVersionRef(context, versionIndex)
                Try
                    Dim remaining As Long = version.GetSizeBytes()
                    Dim offset As Long = 0
                    ' Copies in buffer-sized chunks read at a growing offset. For example, a 2.5
                    ' MiB version is moved as 1 MiB, 1 MiB, then 0.5 MiB.
                    While remaining > 0
                        ' This exits the surrounding attempt loop. The Finally block still
                        ' releases the version and closes the handle, and the file is not counted
                        ' as copied.
                        If _cancelRequested Then Exit For
                        Dim chunk As Long = Math.Min(remaining, CLng(_buffer.Length))
                        file.WriteVersionData(context, offset, chunk, _buffer, 0, versionIndex)
                        Teardown.WriteData(handle, _buffer, chunk)
                        offset += chunk
                        remaining -= chunk
                        _bytesCopied += chunk
                    End While
                Finally
                    file.ReleaseVersion(context, versionIndex)
                    Teardown.CloseFile(handle)
                End Try

                _filesCopied += 1
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates targetDir, recurses into selected subdirectories first, then copies each file's
    ''' version 0 followed by its later versions. The context for reading files is taken from the
    ''' directory node being copied.
    ''' </summary>
    Private Sub CopyDirectory(node As DirectoryNode, targetDir As String)
        If _cancelRequested Then Return

        Dim context As DragContext = node.GetContext()
        Teardown.CreateDirectory(targetDir)

        DiagnosticLog.Write("", targetDir, node._subdirectories.Count, node._files.Count)

        For i As Integer = 0 To node._subdirectories.Count - 1
            If _cancelRequested Then Return
            Dim child As DirectoryNode = node._subdirectories(i)
            ' Same tri-state rule as CountSelected: only an explicit False prunes the branch.
            If child.IsChecked.Equals(False) AndAlso Not _forceAll Then Continue For
            ' Names holding a separator, "." or ".." are skipped, so a child path stays one level
            ' below targetDir.
            If Not IsSingleNameComponent(child.GetName()) Then Continue For
            CopyDirectory(child, AppState.EnsureTrailingSlash(targetDir & child.GetName()))
        Next

        For j As Integer = 0 To node._files.Count - 1
            If _cancelRequested Then Exit For
            Dim file As FileVersionNode = node._files(j)
            CopyVersion(context, file, 0, targetDir)
            For k As Integer = 1 To file.GetVersionCount() - 1
                If _cancelRequested Then Return
                CopyVersion(context, file, k, targetDir)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns False for Nothing, for "." and "..", and for any name containing either the primary
    ''' or the alternate directory separator.
    ''' </summary>
    Private Shared Function IsSingleNameComponent(name As String) As Boolean
        If name Is Nothing Then Return False
        If name = "." OrElse name = ".." Then Return False
        Return name.IndexOfAny(New Char() {Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar}) < 0
    End Function

    ''' <summary>
    ''' Runs on _workerThread. Any exception from counting or copying is kept as a message and shown
    ''' after pending writes are flushed. The UI is then returned to the running view.
    ''' </summary>
    Private Sub CopyWorker()
        Dim errorMessage As String = String.Empty

        Try
            Try
                _session.CopyInProgress = True
                ' Polls every 100 ms until the session has no active task, so copying does not
                ' overlap with it.
                While _session.ActiveTask IsNot Nothing
                    Thread.Sleep(100)
                End While

                CountSelected(_session.GetRoot())

                DiagnosticLog.Write("", SizeFormatter.FormatSize(_selectedBytes), _totalBytes)

                ' Invoke is synchronous, so the summary is on screen before copying starts.
                Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                     SummaryLabel.Content = String.Format("", _totalBytes, SizeFormatter.FormatSize(_selectedBytes), _lastPath)
                                                                 End Sub))

                ' The normalised path is stored back into _lastPath, and the same trailing-slash
                ' rule is applied to the root target.
                _lastPath = AppState.EnsureTrailingSlash(_lastPath)
                CopyDirectory(_session.GetRoot(), AppState.EnsureTrailingSlash(_lastPath))
            Catch ex As Exception
                errorMessage = ex.Message
            End Try
        Finally
            ' Flushes pending writes even when the copy failed or was cancelled.
            Teardown.FlushAll()
        End Try

        ' Skips the state update while the window is closing, which is set by Shutdown.
        If Not _session.IsClosing Then
            _session.UpdateState()
        End If

        Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                             If errorMessage <> String.Empty Then
                                                                 MessageBox.Show("" & Environment.NewLine & errorMessage, "", MessageBoxButton.OK, MessageBoxImage.Hand)
                                                             End If
                                                             GetRunningGrid.Visibility = Visibility.Visible
                                                             GetOptionsGrid.Visibility = Visibility.Collapsed
                                                             _buttonPanel.GetModeGroup.IsEnabled = True
                                                         End Sub))

        ' Clearing the reference lets CanClose return True once the session is also idle.
        _workerThread = Nothing
    End Sub

    Public Overrides ReadOnly Property Ribbon As ConnectorBase
        Get
            Return _buttonPanel
        End Get
    End Property

    ''' <summary>
    ''' IsClosing is set before stopping, so a worker that finishes afterwards skips UpdateState.
    ''' The cancel flag then makes the copy loops return at their next check.
    ''' </summary>
    Public Overrides Sub Shutdown()
        _session.IsClosing = True
        _session.StopAll()
        Me._cancelRequested = True
    End Sub

    ''' <summary>
    ''' The window may close only when no copy worker, no active session task and no scan thread
    ''' exist.
    ''' </summary>
    Public Overrides Function CanClose() As Boolean
        Dim result As Boolean
        If _workerThread IsNot Nothing Then
            result = False
        ElseIf _session.ActiveTask IsNot Nothing Then
            result = False
        ElseIf _session.ScanThread IsNot Nothing Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Stops all session work and marks it not running; Resume only restores the running flag.
    ''' </summary>
    Friend Sub Pause()
        _session.StopAll()
        _session.IsRunning = False
    End Sub

    Friend Sub [Resume]()
        _session.IsRunning = True
    End Sub

    ''' <summary>
    ''' Callback for a completed scan: it re-enables Start and marks each context that produced
    ''' results as complete before refreshing the session state.
    ''' </summary>
    Private Sub OnScanFinished()
        _buttonPanel.GetStopButton.IsEnabled = False
        _buttonPanel.GetStartButton.IsEnabled = True
        SetupGrid.Visibility = Visibility.Collapsed
        GetRunningGrid.Visibility = Visibility.Visible

        For fsType As PreferenceFlags.FileSystemType = PreferenceFlags.FileSystemType.FAT To PreferenceFlags.FileSystemType.Ext
            If _session.Contexts(CInt(fsType)).HasResults() Then
                _session.Contexts(CInt(fsType)).SetComplete(True)
            End If
        Next

        _session.UpdateState()

        DiagnosticLog.Write("")
    End Sub

    ''' <summary>
    ''' Callback for a stopped scan: the reverse button state of OnScanFinished, returning the user
    ''' to the setup view.
    ''' </summary>
    Private Sub OnScanStopped()
        _buttonPanel.GetStopButton.IsEnabled = True
        _buttonPanel.GetStartButton.IsEnabled = False
        SetupGrid.Visibility = Visibility.Visible
        GetRunningGrid.Visibility = Visibility.Collapsed

        DiagnosticLog.Write("")
    End Sub

    ''' <summary>
    ''' The previously selected node is cleared with ApplyToFiles(False) before the new one gets
    ''' ApplyToFiles(True), so only one node is applied at a time.
    ''' </summary>
    Private Sub SourceTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        If _selectedNode IsNot Nothing Then
            _selectedNode.ApplyToFiles(False)
        End If
        _selectedNode = CType(SourceTree.SelectedItem, DirectoryNode)
        If _selectedNode IsNot Nothing Then
            _selectedNode.ApplyToFiles(True)
        End If
    End Sub

    ''' <summary>
    ''' Refresh, clear, mode and filter controls are usable only while the running view is visible.
    ''' </summary>
    Private Sub RunningGrid_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        _buttonPanel.GetRefreshButton.IsEnabled = GetRunningGrid.IsVisible
        _buttonPanel.GetClearButton.IsEnabled = GetRunningGrid.IsVisible
        _buttonPanel.GetModeGroup.IsEnabled = GetRunningGrid.IsVisible
        _buttonPanel.GetFilterGroup.IsEnabled = GetRunningGrid.IsVisible
    End Sub

    Private Sub OptionsGrid_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        _buttonPanel.GetSettingsButton.IsEnabled = GetOptionsGrid.IsVisible
        _buttonPanel.GetToolsGroup.IsEnabled = Not GetOptionsGrid.IsVisible
    End Sub

    ''' <summary>
    ''' Every filter toggle is first disabled and unchecked, so an empty selection leaves them all
    ''' off.
    ''' </summary>
    Private Sub TargetTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        GetFilterOptions.RefreshView()

        _buttonPanel.GetAllFilterToggle.IsEnabled = False
        _buttonPanel.GetActiveFilterToggle.IsEnabled = False
        _buttonPanel.GetClosedFilterToggle.IsEnabled = False
        _buttonPanel.GetPendingFilterToggle.IsEnabled = False

        _buttonPanel.GetAllFilterToggle.IsChecked = New Nullable(Of Boolean)(False)
        _buttonPanel.GetActiveFilterToggle.IsChecked = New Nullable(Of Boolean)(False)
        _buttonPanel.GetClosedFilterToggle.IsChecked = New Nullable(Of Boolean)(False)
        _buttonPanel.GetPendingFilterToggle.IsChecked = New Nullable(Of Boolean)(False)

        If e.NewValue Is Nothing Then Return

        Dim item As FileVersionNode = CType(e.NewValue, FileVersionNode)
        GetFilterOptions.NotifyItemChanged(item, 0)

        ' Bits 1, 2, 4 and 8 of the secondary view enable the All, Active, Closed and Pending
        ' toggles respectively. For example, a value of 5 enables All and Closed.
        _buttonPanel.GetAllFilterToggle.IsEnabled = (GetFilterOptions.GetSecondaryView() And 1) <> 0
        _buttonPanel.GetActiveFilterToggle.IsEnabled = (GetFilterOptions.GetSecondaryView() And 2) <> 0
        _buttonPanel.GetClosedFilterToggle.IsEnabled = (GetFilterOptions.GetSecondaryView() And 4) <> 0
        _buttonPanel.GetPendingFilterToggle.IsEnabled = (GetFilterOptions.GetSecondaryView() And 8) <> 0

        ' At most one toggle ends up checked: the one matching the primary view.
        _buttonPanel.GetAllFilterToggle.IsChecked = New Nullable(Of Boolean)(GetFilterOptions.GetPrimaryView() = DetailPanel.ViewElement.All)
        _buttonPanel.GetActiveFilterToggle.IsChecked = New Nullable(Of Boolean)(GetFilterOptions.GetPrimaryView() = DetailPanel.ViewElement.Active)
        _buttonPanel.GetClosedFilterToggle.IsChecked = New Nullable(Of Boolean)(GetFilterOptions.GetPrimaryView() = DetailPanel.ViewElement.Closed)
        _buttonPanel.GetPendingFilterToggle.IsChecked = New Nullable(Of Boolean)(GetFilterOptions.GetPrimaryView() = DetailPanel.ViewElement.Pending)
    End Sub

    ''' <summary>
    ''' Row model for the file-system status list; the timer updates Msg and the binding refreshes
    ''' through PropertyChanged.
    ''' </summary>
    Public NotInheritable Class FileEntry
        Implements INotifyPropertyChanged

        Private _msg As String

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New(name As String, message As String)
            FsName = name
            Msg = message
        End Sub

        Public Property FsName As String

        Public Property Msg As String
            Get
                Return _msg
            End Get
            Set(value As String)
                ' Raises the change notification on every set, even when the value is the same, so
                ' callers compare before assigning.
                _msg = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
            End Set
        End Property
    End Class

End Class
End Namespace
