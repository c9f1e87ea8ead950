' Drives a recovery page. The constructor builds a CopyJob over the given disks, starts its scan,
' wires the scan events and a one-second refresh timer, and lists one row per copy source. The
' timer tick polls job counters and the copy counters shared with the worker thread, then pushes
' them into labels and progress bars. SaveAll, run on WorkerThread, waits for the scan thread to
' clear, counts the checked results with CountSelected, then walks the directory tree with
' SaveFolder and SaveFile inside one FileStore session. IsCancelled, set by Cancel or Shutdown, is
' polled in each copy loop so the walk returns early.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace App.Layout
    Partial Public NotInheritable Class RecoveryPage

        ''' <summary>
        ''' Totals set by CountSelected before copying; FileCount counts results rather than
        ''' FileNodes, because each checked result of a file adds one.
        ''' </summary>
        Friend FileCount As Long
        Friend TotalBytes As Long
        ''' <summary>
        ''' Progress counters advanced by SaveFile on the worker thread and read by the timer tick;
        ''' FilesDone also counts a file whose target creation was denied.
        ''' </summary>
        Friend FilesDone As Long
        Friend BytesDone As Long

        ' Отмена работы
        Friend IsCancelled As Boolean = False

        ' Последняя операция
        Friend CurrentTarget As String = String.Empty

        ' Режим работы с файлами
        Friend Conflict As ConflictMode = ConflictMode.KeepBoth ' По умолчанию - сохраняются оба

        ' Режим перезаписи
        Friend Mode As DisplayMode = DisplayMode.Always

        ''' <summary>
        ''' When True, CountSelected, SaveFolder and SaveFile ignore check state and process every
        ''' folder and result.
        ''' </summary>
        Friend IncludeUnchecked As Boolean = False

        ' Папка для сохранения
        Friend DestinationRoot As String = String.Empty

        ' Рабочий поток
        Friend WorkerThread As Thread

        ' Буфер данных
        Private CopyBuffer As Byte() = New Byte(1024 * 1024 - 1) {}

        ' Панель управления
        Friend Controls As New ExportWindow(Me)
        ''' <summary>
        ''' Created in the constructor; every other member uses it without a null check.
        ''' </summary>
        Friend Job As CopyJob

        ' Таймер обновления
        Private RefreshTimer As New DispatcherTimer
        ''' <summary>
        ''' Bound to SourceList in the constructor; each row's status is refreshed on every timer
        ''' tick.
        ''' </summary>
        Public Rows As New ObservableCollection(Of CopyRow)
        ''' <summary>
        ''' The folder whose files were last checked through tree selection; its files are unchecked
        ''' again when another item is selected.
        ''' </summary>
        Private SelectedFolder As DirectoryNode = Nothing
        ''' <summary>
        ''' Holds the start tooltip's disable reason while the modal panel replaces it, so the
        ''' reason can be restored when the panel hides.
        ''' </summary>
        Private SavedStartReason As String = String.Empty

        ''' <summary>
        ''' Each element of sources is cast to Disk, so any other type throws; the array order also
        ''' decides which disk name disks(sourceIndex) adds to a row.
        ''' </summary>
        Public Sub New(ByVal sources As Object(), ByVal targets As Target())
            InitializeComponent()

            Controls.HelpButton.Tag = "recover"
            Options.OwnerPage = Me

            Dim disks As Disk() = New Disk(sources.Length - 1) {}
            For index As Integer = 0 To sources.Length - 1
                disks(index) = CType(sources(index), Disk)
            Next
            Job = New CopyJob(Me, disks, targets)

            ' With one disk the title is that disk's display name; with three disks it is the
            ' multi-area text with the count 3.
            Dim title As String = IIf(disks.Length = 1, disks(0).DisplayName, String.Format("Несколько областей памяти ({0})", disks.Length))
            StatusText.Text = String.Format("Сканирование {0}... {1}", title, SizeFormatter.FormatSize(Job.SourceSize))

            Job.StartScan()
            ' A DispatcherTimer ticks on the UI dispatcher, so RefreshTimer_Tick may touch
            ' controls directly.
            RefreshTimer.Interval = New TimeSpan(0, 0, 1)
            AddHandler RefreshTimer.Tick, AddressOf RefreshTimer_Tick
            RefreshTimer.IsEnabled = True
            Job.AddFailedHandler(AddressOf OnScanCancelled)
            Job.AddFinishedHandler(AddressOf OnScanFinished)
            Job.AddRunningHandler(AddressOf OnScanInterrupted)

            SourceList.ItemsSource = Rows

            ' Walks file system type indices from FAT up to 7 and adds rows only for enabled
            ' types; each type has one source entry per disk it was found on.
            For typeIndex As Integer = FeatureFlags.FileSystemType.FAT To 7
                If FeatureFlags.Enabled(typeIndex) Then
                    For sourceIndex As Integer = 0 To Job.Sources(typeIndex).Length - 1
                        Dim name As String = Job.Sources(typeIndex)(0).GetFileSystemName()
                        ' When a type has more than one source, the disk's display name is
                        ' appended after " on " so the rows can be told apart.
                        If Job.Sources(typeIndex).Length > 1 Then
                            name &= String.Format(" on {0}", disks(sourceIndex).DisplayName)
                        End If
                        Rows.Add(New CopyRow(Job.Sources(typeIndex)(sourceIndex), name))
                    Next
                End If
            Next
            ' Columns are sized once the rows exist; the timer resizes again only when a row's
            ' status changes.
            AppRoot.ResizeColumns(SourceList)
        End Sub

        ''' <summary>
        ''' Passes the page and the new state to the runner's current command.
        ''' </summary>
        Friend Sub NotifyPausedChanged(ByVal state As Boolean)
            CommandRunner.GetInstance().Execute(CommandRunner.GetCommand(), "", New Object() {Me, state})
        End Sub

        Friend Sub NotifyStateChanged(ByVal state As Boolean)
            CommandRunner.GetInstance().Execute(CommandRunner.GetCommand(), "", New Object() {Me, state})
        End Sub

        ' Прерывание работы
        Friend Sub Cancel()
            ' Only sets the flag; the worker notices it at its next loop check, so a running copy
            ' stops between chunks.
            IsCancelled = True
        End Sub

        ' Подсчёт статистики
        Private Sub CountSelected(ByVal folder As DirectoryNode)
            ' Recurses into qualifying subfolders first, then adds one to FileCount and the size
            ' to TotalBytes for each qualifying result of this folder's files.
            For index As Integer = 0 To folder.Subdirectories.Count - 1
                If IsCancelled Then Exit Sub

                Dim subfolder As DirectoryNode = folder.Subdirectories.Item(index)
                ' Equals(False) is False for both True and Nothing, so a partly checked folder is
                ' entered as well as a checked one.
                If Not subfolder.IsChecked.Equals(False) OrElse IncludeUnchecked Then
                    CountSelected(subfolder)
                End If
            Next

            For index As Integer = 0 To folder.Files.Count - 1
                If IsCancelled Then Exit For

                Dim file As FileNode = folder.Files.Item(index)
                For resultIndex As Integer = 0 To file.GetResultCount() - 1
                    ' GetValueOrDefault makes an undetermined result count as unchecked.
                    If file.GetResult(resultIndex).IsChecked.GetValueOrDefault OrElse IncludeUnchecked Then
                        TotalBytes += file.GetResult(resultIndex).GetSizeBytes()
                        FileCount += 1
                    End If
                Next
            Next
        End Sub

        ' Запись файла
        Private Sub SaveFile(ByVal source As CopySource, ByVal file As FileNode, ByVal index As Integer, ByVal folder As String)
            ' Writes result number index of file into folder, picking a target name according to
            ' Conflict; index 0 is the file's main result.
            If IsCancelled Then Exit Sub

            Dim result As TestResultItem = file.GetResult(index)

            ' Only an explicit True qualifies; a result whose state is Nothing is written only
            ' when IncludeUnchecked is set.
            If result.IsChecked.Equals(True) Or IncludeUnchecked Then
                ' Запишем в лог
                Logger.Write("Восстановление файла", folder, file.GetName(), CType(index, Object), result.GetSizeBytes(), SizeFormatter.FormatSize(result.GetSizeBytes()),
                             Nothing, Nothing, Nothing, Nothing, Nothing)

                ' The name is reduced to a single folder entry before it is split into base name
                ' and extension.
                Dim fileName As String = ToEntryName(file.GetName())
                Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
                Dim extension As String = Path.GetExtension(fileName)

                ' Results after the first get an index suffix, so result 2 of report.txt becomes
                ' "report (2).txt".
                Dim indexSuffix As String = IIf(index = 0, String.Empty, String.Format(" ({0})", index))

                ' Up to 100 names are tried. With KeepBoth each existing name moves on to the next
                ' attempt, such as "report (2) 1.txt" and then "report (2) 2.txt"; if all 100
                ' exist, the loop ends without writing or counting the file.
                For attempt As Integer = 0 To 99
                    If IsCancelled Then Exit Sub

                    Dim attemptSuffix As String = IIf(attempt = 0, String.Empty, String.Format(" {0}", attempt))
                    CurrentTarget = String.Format("{0}{1}{2}{3}", baseName, indexSuffix, attemptSuffix, extension)

                    Logger.Write("Полное имя файла", folder, CurrentTarget, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    If FileStore.FileExists(folder, CurrentTarget) Then
                        ' Файл с таким именем уже есть
                        Select Case Conflict
                            Case ConflictMode.KeepBoth
                                Continue For
                            Case ConflictMode.Rewrite
                                ' Файл перезаписывается ниже
                            Case ConflictMode.Skip
                                Exit For
                            Case Else
                                Throw New AppState.CancelException
                        End Select
                    End If

                    ' Откроем файл для записи
                    Logger.Write("Создание файла", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                                 Nothing, Nothing)

                    Dim stream As Archive.ArchiveStream
                    Try
                        ' The new file's creation and modification times are taken from the
                        ' result's stored tick counts.
                        stream = FileStore.CreateFile(folder, CurrentTarget, New DateTime(file.GetResult(index).GetCreatedTicks()), New DateTime(file.GetResult(index).GetModifiedTicks()))
                    Catch ex As UnauthorizedAccessException
                        FilesDone += 1
                        Exit Sub
                    End Try

                    ' If BeginRead fails, the stream just created is closed before the error
                    ' propagates; after this point the Finally below closes it.
                    Try
                        file.BeginRead(source, index)
                    Catch
                        FileStore.CloseFile(stream)
                        Throw
                    End Try

                    ' Запишем файл
                    Try
                        ' Copies in chunks no larger than the 1 MiB buffer; a 2.5 MiB result is
                        ' read as 1 MiB, 1 MiB and 0.5 MiB at positions 0, 1 MiB and 2 MiB.
                        file.PrepareRead(source, index)
                        Dim remaining As Long = result.GetSizeBytes()
                        Dim position As Long = 0
                        While remaining > 0
                            ' Exiting here still runs the Finally, so the read is ended and the
                            ' stream closed, but FilesDone is not advanced.
                            If IsCancelled Then Exit Sub

                            Dim chunk As Long = Math.Min(remaining, CopyBuffer.Length)

                            file.ReadData(source, position, chunk, CopyBuffer, 0, index)
                            FileStore.WriteBytes(stream, CopyBuffer, chunk)
                            position += chunk
                            remaining -= chunk

                            ' Counted per chunk, so the timer's byte progress moves while a large
                            ' file is being written.
                            BytesDone += chunk
                        End While
                    Finally
                        file.EndRead(source, index)
                        FileStore.CloseFile(stream)
                    End Try

                    ' Exit Sub ends the attempt loop after the first successful write.
                    FilesDone += 1
                    Exit Sub
                Next
            End If
        End Sub

        ' Имя элемента в пределах одной папки
        Private Shared Function ToEntryName(ByVal name As String) As String
            ' Makes a name a single folder entry: both separator characters become underscores,
            ' and a name made only of dots and spaces, such as "..", becomes "__" so it cannot
            ' name the current or parent folder. Nothing is returned unchanged.
            If name Is Nothing Then Return name
            Dim result As String = name.Replace(Path.DirectorySeparatorChar, "_"c).Replace(Path.AltDirectorySeparatorChar, "_"c)
            If result.Length > 0 AndAlso result.Trim().Trim("."c).Length = 0 Then
                result = result.Replace("."c, "_"c)
            End If
            Return result
        End Function

        ' Сохранение папки и файлов в папку
        Private Sub SaveFolder(ByVal folder As DirectoryNode, ByVal targetPath As String)
            ' Depth-first: qualifying subfolders are created and recursed into before this
            ' folder's files are written, and every file here is read through this folder's
            ' source.
            If IsCancelled Then Exit Sub

            Dim source As CopySource = folder.GetSource()

            ' Запишем в лог
            Logger.Write("Восстановление подкаталога", targetPath, folder.Subdirectories.Count, folder.Files.Count, Nothing, Nothing, Nothing, Nothing, Nothing,
                         Nothing, Nothing)

            ' Папки
            For index As Integer = 0 To folder.Subdirectories.Count - 1
                If IsCancelled Then Exit Sub

                Dim subfolder As DirectoryNode = folder.Subdirectories.Item(index)

                If Not subfolder.IsChecked.Equals(False) OrElse IncludeUnchecked Then
                    Dim name As String = ToEntryName(subfolder.GetName())
                    ' When the directory cannot be created and its name starts with ChrW(2), that
                    ' first character is replaced by the "Directory Junction" prefix and creation
                    ' is tried once more.
                    If Not FileStore.CreateDirectory(AppState.NormalizePath(targetPath & name)) AndAlso name.Substring(0, 1) = ChrW(2) Then
                        name = "Directory Junction" & name.Substring(1)
                        FileStore.CreateDirectory(AppState.NormalizePath(targetPath & name))
                    End If
                    SaveFolder(subfolder, AppState.NormalizePath(targetPath & name))
                End If
            Next

            Dim file As FileNode
            For fileIndex As Integer = 0 To folder.Files.Count - 1
                If IsCancelled Then Exit For

                ' Файл
                file = folder.Files.Item(fileIndex)
                ' Result 0 is saved first and the file's other results after it, which SaveFile
                ' names with " (n)" suffixes.
                SaveFile(source, file, 0, targetPath)

                ' Связанные файлы
                For resultIndex As Integer = 1 To file.GetResultCount() - 1
                    If IsCancelled Then Exit Sub

                    SaveFile(source, file, resultIndex, targetPath)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Runs on WorkerThread and sets it to Nothing only at the very end, which is what lets
        ''' CanClose return True afterwards.
        ''' </summary>
        Private Sub SaveAll()
            Dim errorMessage As String = String.Empty
            Try
                ' Подождём завершения сканирования
                Job.FinishScan = True
                While Job.ScanThread IsNot Nothing
                    Sleep(100)
                End While

                ' Totals must be known before copying starts, because the timer divides the done
                ' counters by them.
                CountSelected(Job.GetRoot())

                ' Сохраняем результаты
                Logger.Write("Сохранение файлов", SizeFormatter.FormatSize(TotalBytes), FileCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
                             Nothing)

                ' This runs off the UI thread, so the label is set through the dispatcher; Invoke
                ' waits until it has run.
                Application.Current.Dispatcher.Invoke(Sub()
                                                          SummaryLabel.Content = String.Format("Найдено {0} файл(ов) общим объёмом {1}. Нажмите Продолжить для сохранения файлов в папку {2} или Отменить для выбора другой папки.",
                                                                                               FileCount, SizeFormatter.FormatSize(TotalBytes), DestinationRoot)
                                                      End Sub)
                DestinationRoot = AppState.NormalizePath(DestinationRoot)
                ' All writes happen inside one FileStore session, and the Finally ends it even
                ' when counting or copying throws.
                FileStore.BeginSession()
                FileStore.CreateDirectory(DestinationRoot)
                SaveFolder(Job.GetRoot(), DestinationRoot)
            Catch ex As Exception
                ' Any exception, including CancelException from an unmatched conflict mode, stops
                ' the copy; its message is shown to the user after the session ends.
                errorMessage = ex.Message
            Finally
                FileStore.EndSession()
            End Try

            ' Завершение работы
            If Not Job.IsShutdown Then Job.Complete()

            ' Shows any error, restores the results view and re-enables the recover button on the
            ' UI thread.
            Application.Current.Dispatcher.Invoke(Sub()
                                                      If errorMessage <> String.Empty Then
                                                          MessageBox.Show("Ошибка при сохранении файлов." & Environment.NewLine & errorMessage, "Ошибка", MessageBoxButton.OK, MessageBoxImage.Hand)
                                                      End If
                                                      ResultsPanel.Visibility = Visibility.Visible
                                                      ModalPanel.Visibility = Visibility.Collapsed
                                                      Controls.RecoverButton.IsEnabled = True
                                                  End Sub)
            WorkerThread = Nothing
        End Sub

        Public Overrides Function GetControls() As IControlHost
            Return Controls
        End Function

        ''' <summary>
        ''' Flags the job as shut down and signals it, sets IsCancelled for the copy, stops the
        ''' timer and detaches every handler the constructor attached.
        ''' </summary>
        Public Overrides Sub Shutdown()
            ' Завершим работу сканирования
            Job.IsShutdown = True
            Job.Signal()

            ' А теперь прервём работу
            Cancel()

            ' Закончим работу таймера
            RefreshTimer.IsEnabled = False

            Job.RemoveFailedHandler(AddressOf OnScanCancelled)
            Job.RemoveFinishedHandler(AddressOf OnScanFinished)
            Job.RemoveRunningHandler(AddressOf OnScanInterrupted)
            RemoveHandler RefreshTimer.Tick, AddressOf RefreshTimer_Tick
        End Sub

        ''' <summary>
        ''' The page may close only while no copy, scan or stop thread reference is held.
        ''' </summary>
        Public Overrides Function CanClose() As Boolean
            If WorkerThread IsNot Nothing Then
                ' Операция восстановления не закончена
                Return False
            End If

            If Job.ScanThread IsNot Nothing Then
                ' Операция сканирования не закончена
                Return False
            End If

            If Job.StopThread IsNot Nothing Then
                ' Выполняется прерывание
                Return False
            End If

            ' Сканирование готово
            Return True
        End Function

        ''' <summary>
        ''' Adds every disk the job reads from to the caller's set.
        ''' </summary>
        Public Overrides Sub CollectDisks(ByVal disks As HashSet(Of Disk))
            For Each disk As Disk In Job.Disks
                disk.AddTo(disks)
            Next
        End Sub

        ''' <summary>
        ''' Resuming both signals the job and clears IsPaused, while Pause only sets the flag.
        ''' </summary>
        Friend Sub [Resume]()
            Job.Signal()
            Job.IsPaused = False
        End Sub

        Friend Sub Pause()
            Job.IsPaused = True
        End Sub

        ' Сканирование завершено
        Private Sub OnScanFinished()
            ' Switches to the results view: continue is disabled, start is enabled, and the tree
            ' is bound to the root folder's subdirectories.
            Controls.ContinueButton.IsEnabled = False
            Controls.StartButton.IsEnabled = True

            ProgressPanel.Visibility = Visibility.Collapsed
            ResultsPanel.Visibility = Visibility.Visible

            ' Clearing ItemsSource first makes the tree rebuild even when the same collection
            ' instance is assigned again.
            FolderTree.ItemsSource = Nothing
            FolderTree.ItemsSource = Job.GetRoot().Subdirectories

            ' Завершение работы
            Job.Complete()

            Logger.Write("Сканирование завершено", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ' Сканирование прервано
        Private Sub OnScanInterrupted()
            ' An interrupted scan keeps the progress view visible and offers continue instead of
            ' start.
            Controls.ContinueButton.IsEnabled = True
            Controls.StartButton.IsEnabled = False

            ProgressPanel.Visibility = Visibility.Visible
            ResultsPanel.Visibility = Visibility.Collapsed

            Logger.Write("Сканирование прервано", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ' Сканирование отменено пользователем
        Private Sub OnScanCancelled()
            ' After cancellation both buttons stay disabled and the start tooltip gives the
            ' reason, but the partial tree is still shown.
            Controls.ContinueButton.IsEnabled = False
            Controls.StartButton.IsEnabled = False

            Controls.StartTip.DisableReason = "Сканирование отменено пользователем"

            ProgressPanel.Visibility = Visibility.Collapsed
            ResultsPanel.Visibility = Visibility.Visible

            FolderTree.ItemsSource = Nothing
            FolderTree.ItemsSource = Job.GetRoot().Subdirectories

            Job.Complete()
        End Sub

        ' Таймер обновления
        Private Sub RefreshTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            ' A paused job shows a fixed status text; otherwise the job's last message is shown if
            ' there is one, and if not the analysis fraction as a percent, so 0.42 reads as 42%.
            Dim isPaused As Boolean = Job.IsPaused

            Dim text As String
            If isPaused Then
                text = "Сканирование файловой системы"
            ElseIf Job.GetLastMessage = String.Empty Then
                text = String.Format("Завершено {0:0%}", Job.GetAnalysisProgress)
                StatusProgress.Value = Job.GetAnalysisProgress * StatusProgress.Maximum
            Else
                ' Текст последней команды при сканировании
                text = Job.GetLastMessage
                StatusProgress.Value = Job.GetAnalysisProgress * StatusProgress.Maximum
            End If

            ' Проверка обновления
            If CStr(ScanStatusLabel.Content) <> text Then ScanStatusLabel.Content = text

            ' Обновляем информацию в списке
            Dim changed As Boolean = False
            ' Or rather than OrElse, so every row is refreshed even after an earlier row has
            ' changed.
            For index As Integer = 0 To Rows.Count - 1
                Dim row As CopyRow = Rows.Item(index)
                changed = changed Or row.RefreshStatus
            Next
            If changed Then AppRoot.ResizeColumns(SourceList)

            ' Прогресс-бар сканирования
            If Job.IsIndeterminate Then
                Controls.ProgressIndicator.Visibility = Visibility.Collapsed
                Controls.PercentLabel.Content = "Сканирование файловой системы"
            Else
                Dim progress As Double = 0
                ' With zero total blocks the fraction stays 0 instead of dividing by zero.
                If Job.TotalBlocks > 0 Then progress = Job.ScannedBlocks / Job.TotalBlocks
                Dim percentText As String = String.Format("Завершено {0:0%}", progress)
                ' The label and bar are updated only when the rounded percent text changes.
                If Controls.PercentLabel.Content.ToString <> percentText Then
                    Controls.PercentLabel.Content = percentText
                    Controls.ProgressIndicator.Value = progress * Controls.ProgressIndicator.Maximum
                End If
            End If

            ' Просканированные элементы
            Dim entryShare As Double = 0
            Dim fileShare As Double = 0
            ' Each ratio stays 0 when its divisor is zero.
            If Job.ScannedBlocks > 0 Then entryShare = Job.FoundEntries / Job.ScannedBlocks
            If Job.FoundEntries > 0 Then fileShare = Job.FoundFiles / Job.FoundEntries
            Controls.ProgressLabel.Content = String.Format("Просканировано {0} файл(ов) ({1:0%}) и {2} подкаталог(ов)", Job.FoundFiles, fileShare,
                                                           Job.FoundEntries)
            Controls.StatusLabel.Content = String.Format("Найдено {0} файл(ов) общим объёмом {1}", Job.FoundEntries, entryShare, Job.ScannedBlocks)

            ' Восстановление
            If FileCount > 0 AndAlso TotalBytes > 0 Then
                ' Shows the lower of the file and byte fractions, so neither many small files nor
                ' one large file can run the bar ahead; 5 of 10 files with 200 of 1000 MB shows
                ' 20%.
                Dim done As Double = Math.Min(FilesDone / FileCount, BytesDone / TotalBytes)
                Dim doneText As String = String.Format("Завершено {0:0%}", done)
                If TotalPercentLabel.Content.ToString <> doneText Then
                    TotalPercentLabel.Content = doneText
                    TotalProgress.Value = done * TotalProgress.Maximum
                End If

                ProgressLabel.Content = String.Format("Сохранено {0} файл(ов) общим объёмом {1}", FilesDone,
                                                      SizeFormatter.FormatSize(BytesDone))

                ' Показываем последний выполненный файл
                CurrentFileLabel.Content = CurrentTarget.Replace("Directory Junction", "Directory Junction")
            End If
        End Sub

        ' Изменён выбор пункта в дереве
        Private Sub FolderTree_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
            ' Сброс элементов выбора
            If SelectedFolder IsNot Nothing Then SelectedFolder.SetFilesChecked(False)
            ' The previous folder's files were unchecked above and this folder's are checked
            ' below, so only the files of the folder in view stay checked by this handler.
            SelectedFolder = CType(FolderTree.SelectedItem, DirectoryNode)

            ' Удаляем предыдущие элементы статистики
            StatsList.Items.Clear()

            If SelectedFolder IsNot Nothing Then
                ' Элементы статистики
                For Each item As StatItem In SelectedFolder.Stats
                    StatsList.Items.Add(item)
                Next

                ' Элементы выбора
                SelectedFolder.SetFilesChecked(True)
            End If
        End Sub

        ' Изменение видимости панели просматриваемого каталога
        Private Sub ResultsPanel_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
            ' The results-only controls follow the results panel's visibility.
            Controls.FilterGroup.IsEnabled = ResultsPanel.IsVisible
            Controls.EnableAllButton.IsEnabled = ResultsPanel.IsVisible
            Controls.DisableAllButton.IsEnabled = ResultsPanel.IsVisible
            Controls.RecoverButton.IsEnabled = ResultsPanel.IsVisible
            Controls.FormatGroup.IsEnabled = ResultsPanel.IsVisible
        End Sub

        Private Sub ProgressPanel_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
            If ProgressPanel.IsVisible Then
                ' When the progress panel becomes visible, the select-all tooltips give the reason
                ' those buttons are unavailable.
                Controls.EnableAllTip.DisableReason = "Восстановление отменено пользователем"
                Controls.DisableAllTip.DisableReason = "Восстановление отменено пользователем"
            End If
        End Sub

        ''' <summary>
        ''' Clears the option panel and all preset toggles, then for a selected file or result shows
        ''' it and enables each toggle whose bit is set in GetAvailablePresets (1, 2, 4, 8),
        ''' checking the toggle that matches the current preset.
        ''' </summary>
        Private Sub OptionsTree_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
            Options.ClearSelection()
            Controls.PresetAllToggle.IsEnabled = False
            Controls.PresetOneToggle.IsEnabled = False
            Controls.PresetTwoToggle.IsEnabled = False
            Controls.PresetFourToggle.IsEnabled = False
            Controls.PresetAllToggle.IsChecked = False
            Controls.PresetOneToggle.IsChecked = False
            Controls.PresetTwoToggle.IsChecked = False
            Controls.PresetFourToggle.IsChecked = False

            If e.NewValue IsNot Nothing Then
                Dim file As FileNode = Nothing
                Dim index As Integer = 0
                If TypeOf e.NewValue Is TestResultItem Then
                    Dim result As TestResultItem = CType(e.NewValue, TestResultItem)
                    file = result.Parent
                    ' A selected result is shown at its index within its parent file, while a
                    ' selected file is shown as result 0.
                    index = file.IndexOfResult(result)
                    Trace.Assert(index >= 0)
                Else
                    file = CType(e.NewValue, FileNode)
                End If

                Options.ShowResult(file, index)
                Controls.PresetAllToggle.IsEnabled = (Options.GetAvailablePresets() And 1) <> 0
                Controls.PresetOneToggle.IsEnabled = (Options.GetAvailablePresets() And 2) <> 0
                Controls.PresetTwoToggle.IsEnabled = (Options.GetAvailablePresets() And 4) <> 0
                Controls.PresetFourToggle.IsEnabled = (Options.GetAvailablePresets() And 8) <> 0
                Controls.PresetAllToggle.IsChecked = Options.GetPreset() = OptionsPanel.PresetKind.All
                Controls.PresetOneToggle.IsChecked = Options.GetPreset() = OptionsPanel.PresetKind.One
                Controls.PresetTwoToggle.IsChecked = Options.GetPreset() = OptionsPanel.PresetKind.Two
                Controls.PresetFourToggle.IsChecked = Options.GetPreset() = OptionsPanel.PresetKind.Four
            End If
        End Sub

        ''' <summary>
        ''' While the modal panel is visible the refresh button is enabled, the main group is
        ''' disabled and the start tooltip is replaced; the previous reason is saved and put back
        ''' when the panel hides.
        ''' </summary>
        Private Sub ModalPanel_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
            Controls.RefreshButton.IsEnabled = ModalPanel.IsVisible
            Controls.MainGroup.IsEnabled = Not ModalPanel.IsVisible
            If ModalPanel.IsVisible Then
                SavedStartReason = Controls.StartTip.DisableReason
                Controls.StartTip.DisableReason = "Дождитесь завершения восстановления файлов"
            Else
                Controls.StartTip.DisableReason = SavedStartReason
            End If
            If ModalPanel.IsVisible Then
                Controls.EnableAllTip.DisableReason = "Выполняется восстановление файлов"
                Controls.DisableAllTip.DisableReason = "Выполняется восстановление файлов"
            End If
        End Sub

        Private Sub ItemCheckBox_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            RefreshStats()
        End Sub

        ''' <summary>
        ''' Rebuilds the stats list from the selected folder; each item check box click calls it so
        ''' the figures follow check changes.
        ''' </summary>
        Friend Sub RefreshStats()
            ' Удаляем предыдущие элементы статистики
            StatsList.Items.Clear()

            If SelectedFolder IsNot Nothing Then
                ' Элементы статистики
                For Each item As StatItem In SelectedFolder.Stats
                    StatsList.Items.Add(item)
                Next
            End If
        End Sub

    End Class
End Namespace
