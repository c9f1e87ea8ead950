' Drives a recovery window: the constructor wraps the passed devices as disks, builds an
' extraction job, starts its scan thread and lists one row per reader of each supported
' file-system kind. A one-second timer copies the job's counters into labels and progress bars.
' Job events switch between the progress grid and the result grid, where the user picks folders
' and files in a tree. RunExtraction runs on _worker: it stops the scan, counts the chosen
' versions with CountSelected, then copies them with ExtractFolder and ExtractFile, updating
' fields that the timer reads on the UI thread. CanClose refuses while any worker or scan thread
' reference is set, and Stop cancels the work, detaches the handlers and halts the timer.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Namespace App
    Partial Public NotInheritable Class ExtractionWindow
        Inherits ComponentBase

#Region "recovering"
        ''' <summary>
        ''' Totals for the current extraction. CountSelected fills the selected pair before copying,
        ''' and ExtractFile grows the processed pair. The timer divides processed by selected for
        ''' the file progress, and skips that step when either selected total is zero.
        ''' </summary>
        Friend _selectedFileCount, _selectedBytes, _processedFileCount, _processedBytes As Long
        ''' <summary>
        ''' Set by Stop and checked by every recursion and copy loop. A cancel therefore halts the
        ''' walk at the next folder, file, version, name attempt or buffer chunk.
        ''' </summary>
        Friend _cancelRequested As Boolean = False
        ''' <summary>
        ''' Name of the file being written, built by ExtractFile. The timer shows it after a string
        ''' substitution.
        ''' </summary>
        Friend _currentFile As String = String.Empty
        ''' <summary>
        ''' Decides what ExtractFile does when the target name already exists. Rename and AutoRename
        ''' try the next numbered name, Skip drops that version, and any other value throws an
        ''' invalid-state exception.
        ''' </summary>
        Friend _overwriteMode As ExtractionWindow.OverwriteMode = ExtractionWindow.OverwriteMode.AutoRename
        Friend _stage As ExtractionWindow.ExtractionStage = ExtractionWindow.ExtractionStage.Idle
        ''' <summary>
        ''' When True, CountSelected, ExtractFolder and ExtractFile ignore check marks and take
        ''' every folder and version.
        ''' </summary>
        Friend _selectAll As Boolean = False
        ''' <summary>
        ''' Root folder the extraction writes into. RunExtraction normalizes it before creating it.
        ''' </summary>
        Friend _destinationPath As String = String.Empty
        ''' <summary>
        ''' Thread running RunExtraction. That method sets it to Nothing at its end, which lets
        ''' CanClose return True.
        ''' </summary>
        Friend _worker As Thread
#End Region

        ''' <summary>
        ''' A 1,048,576-byte copy buffer reused for every chunk. For example, a 2.5 MiB version is
        ''' copied as two full chunks and one chunk of 524,288 bytes.
        ''' </summary>
        Private _buffer(1024 * 1024 - 1) As Byte

        ''' <summary>
        ''' Holds the buttons, labels and groups that this window enables and labels. GetControlHost
        ''' returns it.
        ''' </summary>
        Friend _controls As New ControlHost(Me)

        ''' <summary>
        ''' Scan job that owns the disks, readers, scan threads, record counters and the recovered
        ''' folder tree.
        ''' </summary>
        Friend _job As ExtractionJob
        ''' <summary>
        ''' Ticks once a second while enabled and copies job and extraction counters into the UI.
        ''' Stop disables it.
        ''' </summary>
        Private _refreshTimer As New DispatcherTimer
        ''' <summary>
        ''' One row per file-system reader, bound to ItemList in the constructor.
        ''' </summary>
        Public _items As New ObservableCollection(Of ExtractionItem)
        ''' <summary>
        ''' Folder currently chosen in FolderTree. It is kept so its selected flag can be cleared
        ''' when another folder is picked, and so RefreshStats can refill its statistics.
        ''' </summary>
        Private _selectedFolder As FolderNode = Nothing
        ''' <summary>
        ''' The action group's DisableReason, saved while the warning grid is shown and restored
        ''' when the grid hides.
        ''' </summary>
        Private _savedDisableReason As String = String.Empty

        ''' <summary>
        ''' The scan thread is started before the error, completed and ready handlers are added, and
        ''' before the item rows are built.
        ''' </summary>
        Public Sub New(ByVal devices As Object(), ByVal partitions As DiskPartition())
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            _controls.TabHeader.Tag = Global.Resources.GetString(-162094065)

            ' 将当前窗体对象暴露出去。
            Selection.HostWindow = Me

            ' Copies the untyped device array into a Disk array. Any element that is not a Disk
            ' makes the cast throw.
            Dim disks() As Disk = New Disk(devices.Length - 1) {}
            Dim index As Integer
            For index = 0 To devices.Length - 1
                disks(index) = CType(devices(index), Disk)
            Next
            _job = New ExtractionJob(Me, disks, partitions)

            ' With one disk the title is that disk's display name. With several disks a formatted
            ' resource text receives the disk count, for example 3.
            Dim title As String = CStr(IIf(disks.Length = 1, disks(0).DisplayName, String.Format(Global.Resources.GetString(-162094050), disks.Length)))
            SummaryText.Text = String.Format(Global.Resources.GetString(-162094036), title, DiskMath.FormatSize(_job.TotalSize))

            With Me._job
                .ScanThread.Start()
            End With

            ' The Tick handler is attached before the timer is enabled, so the first tick is
            ' already handled.
            _refreshTimer.Interval = New TimeSpan(0, 0, 1)
            AddHandler _refreshTimer.Tick, AddressOf RefreshTimer_Tick
            _refreshTimer.IsEnabled = True

            ' These job events switch between the progress and result grids. Stop removes the same
            ' three delegates.
            _job.AddErrorHandler(AddressOf OnError)
            _job.AddCompletedHandler(AddressOf OnCompleted)
            _job.AddReadyHandler(AddressOf OnReady)
            Me.ItemList.ItemsSource = _items
            ' Walks file-system kinds from FAT up to the kind with value 7. A row is added only
            ' for kinds the catalog reports as supported.
            For kind As FileSystemCatalog.FileSystemKind = FileSystemCatalog.FileSystemKind.FAT To CType(7, FileSystemCatalog.FileSystemKind)
                If FileSystemCatalog.Supported(kind) Then
                    ' Adds one row per reader of the kind. When a kind has more than one reader,
                    ' the display name of the disk at the same index is appended to the name.
                    For itemIndex = 0 To Me._job.Readers(kind).Length - 1
                        Dim fsName As String = _job.Readers(kind)(0).GetFileSystemName()

                        If _job.Readers(kind).Length > 1 Then
                            fsName = fsName & String.Format(Global.Resources.GetString(-162094012), disks(itemIndex).DisplayName)
                        End If
                        _items.Add(New ExtractionItem(Me._job.Readers(kind)(itemIndex), fsName))
                    Next
                End If
            Next
            ' Columns are sized once here, and again by the timer whenever a row's message
            ' changes.
            AppShell.AutoSizeColumns(ItemList)
        End Sub

        Friend Sub NotifyPauseChanged(ByVal paused As Boolean)
            ' Sends this window and the pause flag to whatever the call router resolves for this
            ' type and key.
            CallRouter.Instance.Invoke(Me.GetType(), "/1iJ-8LZ-u", New Object() {Me, paused})
        End Sub

        Friend Sub NotifyVisibilityChanged(ByVal visible As Boolean)
            ' Uses the same routing as NotifyPauseChanged, but carries the visibility flag.
            CallRouter.Instance.Invoke(Me.GetType(), "/1`D,*@WIt", New Object() {Me, visible})
        End Sub

        ' 扫描整个tree，确定哪些文件需要恢复，从而计算总文件数、总的字节数
        Private Sub CountSelected(ByVal folder As FolderNode)
            ' Depth-first: subfolders are counted before this folder's files. Each qualifying
            ' version counts on its own, so a file with versions 0 and 2 checked adds 2 to the
            ' file count and both sizes to the byte total.
            Dim folderIndex As Integer
            For folderIndex = 0 To folder.SubFolders.Count - 1
                ' A cancel exits only this level. Each caller checks the flag again on its next
                ' loop pass.
                If Me._cancelRequested Then
                    Exit Sub
                End If

                Dim child As FolderNode = folder.SubFolders(folderIndex)
                ' 只有当child文件也需要复原或者child的flag是indeterminate的时候才会遍历到
                If (Not child.IsChecked.Equals(False)) OrElse Me._selectAll Then
                    CountSelected(child)
                End If
            Next
            Dim fileIndex As Integer
            For fileIndex = 0 To folder.Files.Count - 1
                If Me._cancelRequested Then
                    Exit For
                End If

                Dim record As FileRecord = folder.Files(fileIndex)
                For j = 0 To record.VersionCount - 1
                    ' Applies the same test that ExtractFile uses, so the totals match what will
                    ' be written.
                    If record.GetVersion(j).IsChecked OrElse Me._selectAll Then
                        Me._selectedBytes = Me._selectedBytes + record.GetVersion(j).Size
                        Me._selectedFileCount = Me._selectedFileCount + 1
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Writes one version of a record into folderPath. The name is built from base name,
        ''' version suffix, copy suffix and extension; version 0 and attempt 0 add no suffix. On
        ''' success the whole version is streamed through the shared buffer and counted. A Skip, 100
        ''' taken names or an access denial end the call without writing anything.
        ''' </summary>
        Private Sub ExtractFile(ByVal reader As ArchiveReader, ByVal record As FileRecord, ByVal versionIndex As Integer, ByVal folderPath As String)
            If Me._cancelRequested Then
                Return
            End If
            Dim entry As FileEntry = record.GetVersion(versionIndex)
            If entry.IsChecked.Equals(True) Or Me._selectAll Then
                WriteLog(Global.Resources.GetString(-162088416), folderPath, record.GetName(), versionIndex, entry.Size, DiskMath.FormatSize(entry.Size))
                Dim fileName As String = record.GetName()
                Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
                Dim extension As String = Path.GetExtension(fileName)
                Dim versionSuffix As String = CStr(IIf(versionIndex = 0, String.Empty, String.Format(Global.Resources.GetString(-162088362), versionIndex)))
                Dim attempt As Integer
                ' Up to 100 names are tried, attempts 0 through 99. For example, if the plain name
                ' exists under Rename, attempt 1 builds the first numbered copy name. If all 100
                ' names are taken, the version is dropped without being counted.
                For attempt = 0 To 99
                    If Me._cancelRequested Then
                        Exit For
                    End If
                    Dim copySuffix As String = CStr(IIf(attempt = 0, String.Empty, String.Format(Global.Resources.GetString(-162088345), attempt)))

                    Me._currentFile = String.Format(Global.Resources.GetString(-162088334), baseName, versionSuffix, copySuffix, extension)
                    WriteLog(Global.Resources.GetString(-162088057), folderPath, Me._currentFile)
                    ' Under the rename modes an existing file just falls through to the next
                    ' attempt.
                    If FileOperations.FileExists(folderPath, Me._currentFile) Then
                        Select Case Me._overwriteMode
                            Case OverwriteMode.Rename, OverwriteMode.AutoRename
                            Case OverwriteMode.Skip
                                Exit For
                            Case Else
                                Throw New DiskReader.InvalidStateException()
                        End Select
                    Else
                        WriteLog(Global.Resources.GetString(-162088022))
                        Dim output As StreamFactory.OutputStream
                        Try
                            ' The output receives the creation and modification times stored with
                            ' the version. An access denial still counts the version as processed,
                            ' so the processed count can reach the selected total. No other name
                            ' is tried after it.
                            output = FileOperations.CreateFile(folderPath, Me._currentFile, New DateTime(record.GetVersion(versionIndex).CreatedTicks), New DateTime(record.GetVersion(versionIndex).ModifiedTicks))
                        Catch ex As UnauthorizedAccessException
                            Me._processedFileCount += 1
                            Exit For
                        End Try
                        Try
                            ' If opening the version fails, the output just created is closed
                            ' before the exception propagates. RunExtraction then aborts the whole
                            ' walk and reports the message.
                            record.OpenVersion(reader, versionIndex)
                        Catch
                            FileOperations.CloseFile(output)
                            Throw
                        End Try
                        Try
                            ' The Finally closes both the version and the output even when a
                            ' cancel returns in the middle of the copy. In that case the file is
                            ' not counted.
                            record.SeekStart(reader, versionIndex)
                            Dim remaining As Long = entry.Size
                            Dim offset As Long = 0
                            While remaining > 0
                                If Me._cancelRequested Then
                                    Return
                                End If
                                ' Each chunk is at most the buffer length, 1,048,576. Reads start
                                ' at offset 0 and advance by the chunk size.
                                Dim chunk As Long = Math.Min(remaining, Me._buffer.Length)
                                record.ReadVersion(reader, offset, chunk, Me._buffer, 0, versionIndex)
                                FileOperations.WriteData(output, Me._buffer, chunk)
                                offset += chunk
                                remaining -= chunk
                                ' Bytes are counted per chunk, so the timer can show progress
                                ' inside a large file.
                                Me._processedBytes += chunk
                            End While
                        Finally
                            record.CloseVersion(reader, versionIndex)
                            FileOperations.CloseFile(output)
                        End Try
                        ' The file is counted only after a full copy. Return ends the attempt
                        ' loop, so no further names are tried.
                        Me._processedFileCount += 1
                        Return
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Mirrors the tree under targetPath. For each subfolder that CountSelected would enter, it
        ''' creates the directory and recurses. It then writes this folder's files: version 0 first,
        ''' then versions 1 onward, all through the reader taken from this folder.
        ''' </summary>
        Private Sub ExtractFolder(ByVal folder As FolderNode, ByVal targetPath As String)
            If Me._cancelRequested Then
                Return
            End If
            Dim reader As ArchiveReader = folder.GetReader()
            Dim childName As String
            WriteLog(Global.Resources.GetString(-162087993), targetPath, folder.SubFolders.Count, folder.Files.Count)
            Dim folderIndex As Integer
            For folderIndex = 0 To folder.SubFolders.Count - 1
                If Me._cancelRequested Then
                    Exit Sub
                End If
                Dim child As FolderNode = folder.SubFolders(folderIndex)
                If (Not child.IsChecked.Equals(False)) OrElse Me._selectAll Then
                    ' 创建目录
                    childName = child.GetName()
                    ' If creating the directory fails and the name starts with one particular
                    ' resource string, that first character is replaced by another resource string
                    ' and creation is tried again. The recursion then uses the replaced name.
                    If (Not FileOperations.CreateDirectory(DiskReader.NormalizePath(targetPath & childName))) AndAlso childName.Substring(0, 1) = Global.Resources.GetString(-162027368) Then
                        childName = Global.Resources.GetString(-162028486) & childName.Substring(1)
                        FileOperations.CreateDirectory(DiskReader.NormalizePath(targetPath & childName))
                    End If

                    ExtractFolder(child, DiskReader.NormalizePath(targetPath & childName))
                End If
            Next

            Dim fileIndex As Integer
            For fileIndex = 0 To folder.Files.Count - 1
                If Me._cancelRequested Then
                    Exit For
                End If

                Dim record As FileRecord = folder.Files(fileIndex)
                ' Version 0 has no cancel check here because ExtractFile checks the flag on entry.
                ExtractFile(reader, record, 0, targetPath)
                For j = 1 To record.VersionCount - 1
                    If Me._cancelRequested Then
                        Return
                    End If

                    ExtractFile(reader, record, j, targetPath)
                Next
            Next
        End Sub

        Private Sub RunExtraction()
            Dim errorText As String = String.Empty
            Try
                ' Requests the scan to stop, then polls every 100 ms until the job's ScanWorker is
                ' Nothing. Only after that is the tree counted and copied.
                _job.StopRequested = True
                While _job.ScanWorker IsNot Nothing
                    Thread.Sleep(100)
                End While

                ' 遍地图，计算各种总数
                CountSelected(Me._job.RootFolder)

                ' Logs the selected totals before any copying starts.
                WriteLog(Global.Resources.GetString(-162087948), DiskMath.FormatSize(Me._selectedBytes), Me._selectedFileCount)

                ' Controls can only be changed on the dispatcher thread, so the label is set
                ' through a synchronous Invoke. It shows the destination before normalization,
                ' which happens on the next statement.
                System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                         Me.TimeLabel.Content = String.Format(Global.Resources.GetString(-162088454), _selectedFileCount, DiskMath.FormatSize(_selectedBytes), _destinationPath)
                                                                     End Sub)

                _destinationPath = DiskReader.NormalizePath(_destinationPath)

                ' BeginBatch and EndBatch bracket all file operations. EndBatch sits in the
                ' Finally, so it runs even after an exception.
                FileOperations.BeginBatch()
                FileOperations.CreateDirectory(_destinationPath)
                ExtractFolder(_job.RootFolder, _destinationPath)
            Catch ex As Exception
                ' Any exception, including one rethrown from ExtractFile, stops the whole walk.
                ' Only its message is kept, for the dialog.
                errorText = ex.Message
            Finally
                FileOperations.EndBatch()
            End Try

            ' The job is closed here unless Stop has already marked it stopped.
            If Not Me._job.Stopped Then
                _job.Close()
            End If

            ' Back on the UI thread, an error dialog is shown only when a message was captured.
            ' The window then returns to the result grid and re-enables the extract button.
            System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                     If errorText <> String.Empty Then
                                                                         System.Windows.MessageBox.Show(Global.Resources.GetString(-162093875) & Environment.NewLine & errorText, Global.Resources.GetString(-162028678), MessageBoxButton.OK, MessageBoxImage.Hand)
                                                                     End If
                                                                     Me.ResultGrid.Visibility = Visibility.Visible
                                                                     Me.WarningGrid.Visibility = Visibility.Collapsed
                                                                     Me._controls.ExtractButton.IsEnabled = True
                                                                 End Sub)
            ' This is reached whether or not the walk failed, so CanClose can return True again.
            Me._worker = Nothing
        End Sub

        Public Overrides Function GetControlHost() As ReportView
            Return Me._controls
        End Function

        Public Overrides Sub [Stop]()
            ' Marks the job stopped, interrupts it and raises the cancel flag that every
            ' extraction loop checks. The timer is halted, and the delegates added in the
            ' constructor are removed, so neither the job nor the timer calls into this window
            ' afterwards.
            Me._job.Stopped = True
            Me._job.Interrupt()
            Me._cancelRequested = True
            Me._refreshTimer.IsEnabled = False
            Me._job.RemoveErrorHandler(AddressOf OnError)
            Me._job.RemoveCompletedHandler(AddressOf OnCompleted)
            Me._job.RemoveReadyHandler(AddressOf OnReady)
            RemoveHandler Me._refreshTimer.Tick, AddressOf RefreshTimer_Tick
        End Sub

        Public Overrides Function CanClose() As Boolean
            ' Closing is refused while the extraction worker, the job's scan worker or its scan
            ' thread reference is set. Any one of them blocks it.
            If Me._worker IsNot Nothing Then
                Return False
            ElseIf _job.ScanWorker IsNot Nothing Then
                Return False
            ElseIf _job.ScanThread IsNot Nothing Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Overrides Sub CollectVolumes(ByVal volumes As HashSet(Of Disk))
            ' Adds the volumes of every disk in the job to the caller's set.
            For Each disk As Disk In _job.Disks
                disk.AddVolumes(volumes)
            Next
        End Sub

        Friend Sub PauseJob()
            ' Pausing interrupts the job and clears Busy, while ResumeJob only sets Busy again.
            ' While Busy is True, the timer shows a fixed status text instead of a percentage.
            Me._job.Interrupt()
            Me._job.Busy = False
        End Sub

        Friend Sub ResumeJob()
            Me._job.Busy = True
        End Sub

        Private Sub OnCompleted()
            ' The scan has finished, so the progress grid gives way to the result grid.
            ' ItemsSource is set to Nothing first, which makes the tree rebuild even though the
            ' same collection instance is assigned again.
            Me._controls.PauseButton.IsEnabled = False
            Me._controls.ResultsButton.IsEnabled = True
            Me.ProgressGrid.Visibility = Visibility.Collapsed
            Me.ResultGrid.Visibility = Visibility.Visible

            Me.FolderTree.ItemsSource = Nothing

            Me.FolderTree.ItemsSource = Me._job.RootFolder.SubFolders

            Me._job.Close()
            WriteLog(Global.Resources.GetString(-162088154))
        End Sub

        Private Sub OnReady()
            Me._controls.PauseButton.IsEnabled = True
            Me._controls.ResultsButton.IsEnabled = False
            Me.ProgressGrid.Visibility = Visibility.Visible
            Me.ResultGrid.Visibility = Visibility.Collapsed
            WriteLog(Global.Resources.GetString(-162088140))
        End Sub

        Private Sub OnError()
            ' After a job error the tree still shows whatever was recovered. The pause and results
            ' buttons are turned off, and the action group receives a disable reason.
            Me._controls.PauseButton.IsEnabled = False
            Me._controls.ResultsButton.IsEnabled = False
            Me._controls.ActionGroup.DisableReason = Global.Resources.GetString(-162088119)
            Me.ProgressGrid.Visibility = Visibility.Collapsed
            Me.ResultGrid.Visibility = Visibility.Visible
            Me.FolderTree.ItemsSource = Nothing
            Me.FolderTree.ItemsSource = Me._job.RootFolder.SubFolders
            Me._job.Close()
        End Sub

        Private Sub RefreshTimer_Tick(ByVal sender As Object, ByVal args As EventArgs)
            Dim status As String
            ' Runs on the UI thread once a second. While the job is not busy, the status is a
            ' formatted percentage or the job's own text. Progress is a fraction, so 0.25 on a bar
            ' with Maximum 100 gives 25.
            If Me._job.Busy Then
                status = Global.Resources.GetString(-162088830)
            Else
                If Me._job.StatusText = String.Empty Then
                    status = String.Format(Global.Resources.GetString(-162088795), Me._job.Progress)
                    Me.OverallProgress.Value = Me._job.Progress * Me.OverallProgress.Maximum
                Else
                    status = Me._job.StatusText
                    Me.OverallProgress.Value = Me._job.Progress * Me.OverallProgress.Maximum
                End If
            End If
            ' The label is reassigned only when the text differs.
            If CStr(Me.StatusLabel.Content) <> status Then
                Me.StatusLabel.Content = status
            End If

            Dim index As Integer
            Dim changed As Boolean = False
            For index = 0 To Me._items.Count - 1
                Dim item As ExtractionItem = Me._items(index)
                changed = changed Or item.UpdateMessage()
            Next
            If changed Then
                AppShell.AutoSizeColumns(Me.ItemList)
            End If

            If Me._job.VolumeScanned Then
                Me._controls.ScanProgress.Visibility = Visibility.Collapsed
                Me._controls.ScanPercentLabel.Content = Global.Resources.GetString(-162088784)
            Else
                ' The scan fraction is ScannedRecords divided by TotalRecords, and stays 0 while
                ' the total is zero. For example, 3,000 of 12,000 records gives 0.25.
                Dim scanFraction As Double = 0.0
                If Me._job.TotalRecords > 0 Then
                    scanFraction = CDbl(Me._job.ScannedRecords) / CDbl(Me._job.TotalRecords)
                End If

                Dim scanText As String = String.Format(Global.Resources.GetString(-162088795), scanFraction)
                If Me._controls.ScanPercentLabel.Content.ToString <> scanText Then
                    Me._controls.ScanPercentLabel.Content = scanText
                    Me._controls.ScanProgress.Value = scanFraction * Me._controls.ScanProgress.Maximum
                End If
            End If

            ' Found is a share of scanned records, and filtered is a share of found records. Each
            ' stays zero when its denominator is zero; for example, 50 found of 200 scanned gives
            ' 0.25.
            Dim foundFraction As Double = 0.0
            Dim filteredFraction As Double = 0.0
            If Me._job.ScannedRecords > 0 Then
                foundFraction = CDbl(Me._job.FoundRecords) / CDbl(Me._job.ScannedRecords)
            End If
            If Me._job.FoundRecords > 0 Then
                filteredFraction = CDbl(Me._job.FilteredRecords) / CDbl(Me._job.FoundRecords)
            End If
            Me._controls.FilteredLabel.Content = String.Format(Global.Resources.GetString(-162088754), Me._job.FilteredRecords, filteredFraction, Me._job.FoundRecords)
            Me._controls.FoundLabel.Content = String.Format(Global.Resources.GetString(-162088719), Me._job.FoundRecords, foundFraction, Me._job.ScannedRecords)

            ' Extraction progress takes the smaller of the file share and the byte share. For
            ' example, 5 of 10 files but 100 MB of 1,000 MB gives 0.1. VB's / operator divides as
            ' floating point here.
            If Me._selectedFileCount > 0 AndAlso Me._selectedBytes > 0 Then
                Dim done As Double = Math.Min(Me._processedFileCount / Me._selectedFileCount, Me._processedBytes / Me._selectedBytes)
                Dim percentText As String = String.Format(Global.Resources.GetString(-162088795), done)
                If Me.PercentLabel.Content.ToString <> percentText Then
                    Me.PercentLabel.Content = percentText
                    Me.FileProgress.Value = done * Me.FileProgress.Maximum
                End If

                Me.SpeedLabel.Content = String.Format(Global.Resources.GetString(-162088935), Me._processedFileCount, DiskMath.FormatSize(Me._processedBytes))
                ' Occurrences of the string that ExtractFolder uses as a replacement prefix are
                ' swapped for another resource string before display.
                Me.PathLabel.Content = Me._currentFile.Replace(Global.Resources.GetString(-162028486), Global.Resources.GetString(-162088898))
            End If
        End Sub

        Private Sub ProgressGrid_IsVisibleChanged(ByVal sender As Object, ByVal args As DependencyPropertyChangedEventArgs)
            ' Disable reasons are set only when the grid becomes visible. Hiding it leaves them
            ' unchanged.
            If Me.ProgressGrid.IsVisible Then
                Me._controls.SaveGroup.DisableReason = Global.Resources.GetString(-162088567)
                Me._controls.ViewGroup.DisableReason = Global.Resources.GetString(-162088567)
            End If
        End Sub

        Private Sub ResultGrid_IsVisibleChanged(ByVal sender As Object, ByVal args As DependencyPropertyChangedEventArgs)
            ' The selection, extract and destination buttons follow the result grid's visibility
            ' one for one.
            Me._controls.SelectAllButton.IsEnabled = Me.ResultGrid.IsVisible
            Me._controls.SelectNoneButton.IsEnabled = Me.ResultGrid.IsVisible
            Me._controls.InvertSelectionButton.IsEnabled = Me.ResultGrid.IsVisible
            Me._controls.ExtractButton.IsEnabled = Me.ResultGrid.IsVisible
            Me._controls.DestinationButton.IsEnabled = Me.ResultGrid.IsVisible
        End Sub

        Private Sub FolderTree_SelectedItemChanged(ByVal sender As Object, ByVal args As RoutedPropertyChangedEventArgs(Of Object))
            ' Clears the selected flag on the previous folder, marks the new one and refills the
            ' contents list with its stats. An item that is not a FolderNode makes the cast throw.
            If Me._selectedFolder IsNot Nothing Then
                Me._selectedFolder.SetSelected(False)
            End If
            Me._selectedFolder = CType(Me.FolderTree.SelectedItem, FolderNode)
            Me.ContentsList.Items.Clear()
            If Me._selectedFolder IsNot Nothing Then
                For Each stat As StatItem In Me._selectedFolder.Stats
                    Me.ContentsList.Items.Add(stat)
                Next
                Me._selectedFolder.SetSelected(True)
            End If
        End Sub

        Private Sub SourceTree_SelectedItemChanged(ByVal sender As Object, ByVal args As RoutedPropertyChangedEventArgs(Of Object))
            ' Resets all four toggles. For a FileEntry it resolves the record and the version
            ' index, which is asserted to be non-negative; any other item is cast to a record at
            ' version 0. Each toggle is enabled from one bit of AvailableFlags (1, 2, 4, 8), so 5
            ' enables the first and third. A toggle is checked only when CurrentFlag equals its
            ' single bit.
            Me.Selection.ClearTarget()
            Me._controls.FirstToggle.IsEnabled = False
            Me._controls.SecondToggle.IsEnabled = False
            Me._controls.ThirdToggle.IsEnabled = False
            Me._controls.FourthToggle.IsEnabled = False
            Me._controls.FirstToggle.IsChecked = False
            Me._controls.SecondToggle.IsChecked = False
            Me._controls.ThirdToggle.IsChecked = False
            Me._controls.FourthToggle.IsChecked = False
            If args.NewValue IsNot Nothing Then
                Dim record As FileRecord = Nothing
                Dim versionIndex As Integer = 0
                If TypeOf args.NewValue Is FileEntry Then
                    Dim entry As FileEntry = CType(args.NewValue, FileEntry)
                    record = entry.Record
                    versionIndex = record.IndexOfVersion(entry)
                    Trace.Assert(versionIndex >= 0)
                Else
                    record = CType(args.NewValue, FileRecord)
                End If
                Me.Selection.SetTarget(record, versionIndex)
                Me._controls.FirstToggle.IsEnabled = (CInt(Me.Selection.AvailableFlags) And 1) <> 0
                Me._controls.SecondToggle.IsEnabled = (CInt(Me.Selection.AvailableFlags) And 2) <> 0
                Me._controls.ThirdToggle.IsEnabled = (CInt(Me.Selection.AvailableFlags) And 4) <> 0
                Me._controls.FourthToggle.IsEnabled = (CInt(Me.Selection.AvailableFlags) And 8) <> 0
                Me._controls.FirstToggle.IsChecked = (Me.Selection.CurrentFlag = CType(1, SelectionState.SelectionFlags))
                Me._controls.SecondToggle.IsChecked = (Me.Selection.CurrentFlag = CType(2, SelectionState.SelectionFlags))
                Me._controls.ThirdToggle.IsChecked = (Me.Selection.CurrentFlag = CType(4, SelectionState.SelectionFlags))
                Me._controls.FourthToggle.IsChecked = (Me.Selection.CurrentFlag = CType(8, SelectionState.SelectionFlags))
            End If
        End Sub

        Private Sub WarningGrid_IsVisibleChanged(ByVal sender As Object, ByVal args As DependencyPropertyChangedEventArgs)
            ' The start button always has the opposite state of the cancel button. The action
            ' group's reason is saved when the warning appears and restored when it goes, so a
            ' reason set by OnError survives the warning.
            Me._controls.CancelExtractButton.IsEnabled = Me.WarningGrid.IsVisible
            Me._controls.StartExtractButton.IsEnabled = Not Me.WarningGrid.IsVisible
            If Me.WarningGrid.IsVisible Then
                Me._savedDisableReason = Me._controls.ActionGroup.DisableReason
                Me._controls.ActionGroup.DisableReason = Global.Resources.GetString(-162088891)
            Else
                Me._controls.ActionGroup.DisableReason = Me._savedDisableReason
            End If
            If Me.WarningGrid.IsVisible Then
                Me._controls.SaveGroup.DisableReason = Global.Resources.GetString(-162088850)
                Me._controls.ViewGroup.DisableReason = Global.Resources.GetString(-162088850)
            End If
        End Sub

        Private Sub CheckBox_Click(ByVal sender As Object, ByVal args As RoutedEventArgs)
            ' Checking a box can change the stats of the selected folder, so the list is rebuilt.
            Me.RefreshStats()
        End Sub

        Friend Sub RefreshStats()
            ' Rebuilds the contents list from the selected folder's Stats. With no folder
            ' selected, the list stays empty.
            Me.ContentsList.Items.Clear()

            If Me._selectedFolder IsNot Nothing Then
                For Each stat As StatItem In Me._selectedFolder.Stats
                    Me.ContentsList.Items.Add(stat)
                Next
            End If
        End Sub

        Private Shared Sub WriteLog(ByVal format As String, Optional ByVal arg0 As Object = Nothing, Optional ByVal arg1 As Object = Nothing, Optional ByVal arg2 As Object = Nothing, Optional ByVal arg3 As Object = Nothing, Optional ByVal arg4 As Object = Nothing, Optional ByVal arg5 As Object = Nothing, Optional ByVal arg6 As Object = Nothing, Optional ByVal arg7 As Object = Nothing, Optional ByVal arg8 As Object = Nothing, Optional ByVal arg9 As Object = Nothing)
            ' Formats up to ten arguments into one line under Logger.SyncRoot, so worker and UI
            ' threads write whole lines. Arguments left out are passed as Nothing. A bad format is
            ' caught and its message, format and stack trace are logged instead. A failure while
            ' writing is swallowed and does not reach the caller.
            If Logger.Enabled Then
                Try
                    SyncLock Logger.SyncRoot
                        Dim writer As StreamWriter = Logger.Writer
                        Dim line As String
                        Try
                            Dim elapsed As TimeSpan = DateTime.Now.Subtract(Logger.StartTime)
                            Dim prefix As String = String.Empty
                            If Logger.ShowTimestamps Then
                                ' The optional prefix holds the time elapsed since
                                ' Logger.StartTime and the managed thread id.
                                prefix = String.Format(Global.Resources.GetString(-162020404), elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds, elapsed.Milliseconds, Thread.CurrentThread.ManagedThreadId)
                            End If
                            line = prefix & String.Format(format, New Object() {arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9})
                        Catch ex As Exception
                            line = String.Format(Global.Resources.GetString(-162020601), ex.Message, format, ex.StackTrace)
                        End Try
                        writer.WriteLine(line)
                    End SyncLock
                Catch ex As Exception
                End Try
            End If
        End Sub

#Region "item source"
        ''' <summary>
        ''' Row for one reader in ItemList. It holds a fixed file-system name and a status message
        ''' that UpdateMessage pulls from the reader.
        ''' </summary>
        Public NotInheritable Class ExtractionItem
            Implements INotifyPropertyChanged

            Friend _source As ArchiveReader
            Private _fsName As String
            Private _message As String
            Public Sub New(ByVal source As ArchiveReader, ByVal name As String)
                Me.FsName = name
                Me.Msg = Me.Msg
                Me._source = source
            End Sub

            Friend Function UpdateMessage() As Boolean
                ' Returns True only when the reader's message differs from the current one. The
                ' timer uses that result to resize the columns.
                Dim message As String = _source.GetStatusMessage()
                If Me.Msg <> message Then
                    Me.Msg = message
                    Return True
                End If
                Return False
            End Function

            ''' <summary>
            ''' Raises no change notification, so a later change would not reach the bound list.
            ''' </summary>
            Public Property FsName As String
                Get
                    Return Me._fsName
                End Get
                Set(ByVal value As String)
                    Me._fsName = value
                End Set
            End Property
            Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

            Public Property Msg As String
                Get
                    Return Me._message
                End Get
                Set(ByVal value As String)
                    Me._message = value
                    ' The property name passed is a resource string. The binding refreshes only if
                    ' it matches the name of the bound property.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Global.Resources.GetString(-162093881)))
                End Set
            End Property
        End Class
#End Region
    End Class
End Namespace
