' Drives a recovery window for one source disk: a one-second dispatcher timer polls counters on
' Job and on the window into labels, progress bars and StatusRows, while Job callbacks switch
' between RunPanel and ResultPanel. The copy path runs in RunCopy, which waits for Job.etl to
' clear, totals the checked items with CountSelection, then walks the folder tree with CopyFolder
' and CopyFile into TargetRoot. The worker writes TotalFiles, TotalBytes, CompletedFiles,
' CompletedBytes and CurrentPath, and the timer reads them on the UI thread. StopRequested, set by
' RequestStop, ends every loop of the walk at its next check.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Namespace App.Benchmarking
Partial Public NotInheritable Class MainWindow2
    Inherits BaseWindow

    ''' <summary>
    ''' Grand totals filled by CountSelection before copying starts; the timer shows the main
    ''' progress only once both are above zero.
    ''' </summary>
    Friend TotalFiles As Long
    Friend TotalBytes As Long
    ''' <summary>
    ''' Advanced by CopyFile: bytes after each chunk is written, files once per finished or
    ''' access-denied item.
    ''' </summary>
    Friend CompletedFiles As Long
    Friend CompletedBytes As Long
    ''' <summary>
    ''' Set by RequestStop and tested at the top of every loop in CountSelection, CopyFolder and
    ''' CopyFile, including the chunk loop, so a stop takes effect within one chunk.
    ''' </summary>
    Friend StopRequested As Boolean = False
    Friend CurrentPath As String = String.Empty
    ''' <summary>
    ''' Used when FileOps.dvp returns True for a candidate name: Retry and Rename both move on to
    ''' the next numbered name, Skip gives up on the file, any other value throws CopyException.
    ''' </summary>
    Friend ErrorChoice As FailureResponse = FailureResponse.Rename
    Friend Mode As CopyMode = CopyMode.Normal
    ''' <summary>
    ''' When True, the IsChecked state of folders and files is ignored and everything is counted and
    ''' copied.
    ''' </summary>
    Friend ForceAll As Boolean = False
    ''' <summary>
    ''' Shown as typed in the summary label, then passed through AppEnvironment.gkc before it is
    ''' used as the copy root.
    ''' </summary>
    Friend TargetRoot As [String] = [String].Empty
    Friend WorkerThread As Thread
    ''' <summary>
    ''' One reusable buffer of 1,048,576 bytes (upper bound 1*1024*1024-1), so each read and write
    ''' in CopyFile moves at most 1 MiB.
    ''' </summary>
    Private CopyBuffer As Byte() = New Byte(1 * 1024 * 1024 - 1) {}
    Friend Controls As ControlSet = New ControlSet(Me)
    Friend Job As TransferJob
    ''' <summary>
    ''' A DispatcherTimer raises Tick on the UI thread, which lets its handler set controls
    ''' directly.
    ''' </summary>
    Private RefreshTimer As New DispatcherTimer()
    ''' <summary>
    ''' One row per status slot, in slot order, so the timer can index rows by the slot value.
    ''' </summary>
    Public StatusRows As New ObservableCollection(Of StatusRow)()
    ''' <summary>
    ''' Kept so the previous folder can receive hrl(False) when the selection moves.
    ''' </summary>
    Private _selectedFolder As FolderNode = Nothing
    Private _savedDisableReason As String = String.Empty

    Public Sub New(ByVal source As Object, ByVal settings As tn)
        InitializeComponent()

        ' Tag text attached to this control from the constructor.
        CType(Controls.__n8840e4edd45ab0b05d69e06e, FrameworkElement).Tag = "由文件树打开路径进入"

        Me.Options.hsy = Me

        ' The source must be a Disk; any other object makes CType throw InvalidCastException.
        Dim sourceDisk = CType(source, Disk)
        Job = New TransferJob(Me, sourceDisk, settings)

        Me.TitleLabel.Content = String.Format("{0}：{1}文件恢复", sourceDisk.DisplayName, Arithmetic.eez(sourceDisk.__n39bcecdece0d7258fd2e81c6))

        Job.etc.Start()

        ' Interval of one second, so every label below refreshes at most once per second.
        RefreshTimer.Interval = New TimeSpan(0, 0, 1)
        AddHandler RefreshTimer.Tick, Sub(sender As Object, e As EventArgs)
                                          Dim log As String = String.Format("第1阶段：目录扫描，得到文件夹进度：{0}", Job.eug)
                                          ' Assigns only on a change to avoid redundant UI
                                          ' updates; when Job.ety is non-empty the label shows ety
                                          ' instead, so the comparison differs and the label is
                                          ' rewritten on each tick.
                                          If Me.OverallLabel.Content.ToString <> log Then
                                              Me.OverallLabel.Content = IIf(Job.ety = String.Empty, log, Job.ety)
                                              ' Job.eug is scaled onto the bar range, e.g. 0.25
                                              ' with Maximum 100 sets the value to 25.
                                              Me.OverallProgress.Value = Job.eug * Me.OverallProgress.Maximum
                                          End If

                                          Dim msgChanged As Boolean = False
                                          ' Slots run from FAT up to 5 inclusive; StatusRows must
                                          ' already hold a row for each one, which the constructor
                                          ' adds before returning control to the dispatcher.
                                          For i As pv.StatusSlot = pv.StatusSlot.FAT To CType(5, pv.StatusSlot)
                                              Dim newMsg = Job.esr(i).__nacf1680df89d3ac3b80f29c6
                                              Dim row = StatusRows(i)
                                              If row.Msg <> newMsg Then
                                                  row.Msg = newMsg
                                                  msgChanged = True
                                              End If
                                          Next
                                          ' Throttle.cnr is called only when at least one slot
                                          ' message changed during this tick.
                                          If msgChanged Then
                                              Throttle.cnr(Me.StatusList)
                                          End If

                                          ' When Job.etn is set, the second-stage bar is hidden
                                          ' and its label replaced by fixed text.
                                          If Job.etn Then
                                              Controls.__nfa40b71c342c28fce3e65f63.Visibility = Visibility.Collapsed
                                              Controls.__ne399161e566d437b67c7ce27.Content = "集群读取（无需文件扫描）"
                                          Else
                                              Dim part2Prog = 0.0
                                              ' Guards against a zero denominator, e.g. etp 30
                                              ' with eto 120 gives 0.25, while eto 0 leaves 0.
                                              If Job.eto > 0 Then
                                                  part2Prog = Job.etp / CDbl(Job.eto)
                                              End If
                                              Dim phase2Log = String.Format("第1阶段：目录扫描，得到文件夹进度：{0}", part2Prog)
                                              If Controls.__ne399161e566d437b67c7ce27.Content.ToString() <> phase2Log Then
                                                  Controls.__ne399161e566d437b67c7ce27.Content = phase2Log
                                                  Controls.__nfa40b71c342c28fce3e65f63.Value = part2Prog * Controls.__nfa40b71c342c28fce3e65f63.Maximum
                                              End If
                                          End If

                                          Dim subProg As Double = 0.0
                                          Dim subPercent2 As Double = 0.0
                                          ' Both ratios default to 0 when their denominator is
                                          ' zero: subProg is etq/etp and subPercent2 is etr/etq.
                                          If Job.etp > 0 Then
                                              subProg = CDbl(Job.etq) / CDbl(Job.etp)
                                          End If
                                          If Job.etq > 0 Then
                                              subPercent2 = CDbl(Job.etr) / CDbl(Job.etq)
                                          End If
                                          Controls.__nb1accbec2522c884253e9613.Content = String.Format("第3阶段：文件：{0}（{1}）/文件夹：{2}", Job.etr, subPercent2, Job.etq)

                                          Controls.__n57dfd65120a48d63e7066c84.Content = String.Format("第2~3阶段：文件夹：{0}（{1}）/{2}", Job.etq, subProg, Job.etp)

                                          ' Skipped until CountSelection has produced non-zero
                                          ' totals, which also keeps both divisions defined.
                                          If TotalFiles > 0 AndAlso TotalBytes > 0 Then
                                              ' The slower measure wins, e.g. 50 of 100 files but
                                              ' 200 of 1000 MB gives 0.2.
                                              Dim mainProg = Math.Min(CompletedFiles / CDbl(TotalFiles), CompletedBytes / CDbl(TotalBytes))
                                              Dim mainLog = String.Format("第1阶段：目录扫描，得到文件夹进度：{0}", mainProg)
                                              If Me.ByteProgressLabel.Content.ToString <> mainLog Then
                                                  Me.ByteProgressLabel.Content = mainLog
                                                  Me.ByteProgress.Value = mainProg * Me.ByteProgress.Maximum
                                              End If

                                              Me.CountLabel.Content = String.Format("第3阶段：恢复并计算校验《{0}》，大小：{1}", CompletedFiles, Arithmetic.eez(CompletedBytes))
                                              ' The current file name is shown with its bracketed
                                              ' prefix text replaced.
                                              Me.PathLabel.Content = CurrentPath.Replace("[cache: ", "[设置: ")
                                          End If

                                      End Sub

        ' Enabling starts the ticks; the handler is attached first so the first tick already has
        ' it.
        RefreshTimer.IsEnabled = True

        Job.eua(AddressOf OnJobState)
        Job.euc(Sub()
                    Me.Controls.__nbff7c59c61e55252839ce60e.IsEnabled = False
                    Me.Controls.__n96307680ae4221457c3dbfe4.IsEnabled = True

                    Me.RunPanel.Visibility = Visibility.Collapsed
                    Me.ResultPanel.Visibility = Visibility.Visible

                    Me.SourceTree.ItemsSource = Nothing
                    ' Clearing ItemsSource before assigning it again makes the tree rebuild even
                    ' when the same collection is supplied.
                    Me.SourceTree.ItemsSource = Me.Job.ett.hrf

                    Me.Job.euj()

                    WriteLog("")
                End Sub)

        Job.eue(AddressOf OnJobIdle)

        ' Rows are added in the same slot order the timer uses for lookup, each starting with a
        ' not-yet-started message.
        Me.StatusList.ItemsSource = StatusRows

        For i As pv.StatusSlot = pv.StatusSlot.FAT To CType(5, pv.StatusSlot)
            Me.StatusRows.Add(New StatusRow(Job.esr(i).__nb5c1aed78b25e6aa5b6df2be, "还未开始计算。"))
        Next
        Throttle.cnr(Me.StatusList)

    End Sub

    ''' <summary>
    ''' Sends a two-element argument array, the window and the flag, through EventBus with an empty
    ''' name.
    ''' </summary>
    Friend Sub BroadcastPauseChanged(ByVal value As Boolean)
        Dim args(1) As Object
        args(0) = Me
        args(1) = value
        EventBus.fhh().aks(EventBus.fhi(), "", args)
    End Sub

    Friend Sub BroadcastResumeChanged(ByVal value As Boolean)
        Dim args(1) As Object
        args(0) = Me
        args(1) = value
        EventBus.fhh().aks(EventBus.fhi(), "", args)
    End Sub

    ''' <summary>
    ''' Depth-first count of the checked subtree: folders are entered unless IsChecked equals False
    ''' (or ForceAll), while files are counted only when IsChecked is True (or ForceAll).
    ''' </summary>
    Private Sub CountSelection(ByVal folder As FolderNode)

        For i As Int32 = 0 To folder.hrf.Count - 1
            If StopRequested Then
                Exit Sub
            End If
            Dim child As FolderNode = folder.hrf(i)
            If child.IsChecked.Equals(False) = False OrElse ForceAll Then
                CountSelection(child)
            End If
        Next

        For j As Int32 = 0 To folder.hrg.Count - 1

            If StopRequested Then
                Exit For
            End If

            Dim f As FileGroup = folder.hrg(j)
            For i2 As Int32 = 0 To f.__n1308ce52d3c28241532186e5() - 1
                If f.__nd51224394fbf36d39380a890(i2).IsChecked = True OrElse ForceAll Then
                    ' Each selected file adds its hso size to TotalBytes and one to TotalFiles.
                    TotalBytes += f.__nd51224394fbf36d39380a890(i2).hso()
                    TotalFiles += 1
                End If
            Next

        Next

    End Sub

    ''' <summary>
    ''' Copies one numbered file of a group into fullDirName, building a free name from the base
    ''' name, an index suffix for index 1 and up, and an attempt suffix for attempts 1 to 99.
    ''' </summary>
    Private Sub CopyFile(ByVal root As DestinationRoot, ByVal group As FileGroup, ByVal fileIndex As Int32, ByVal fullDirName As [String])

        If StopRequested Then
            Exit Sub
        End If

        Dim item = group.__nd51224394fbf36d39380a890(fileIndex)

        If item.IsChecked.Equals(True) Or ForceAll Then

            WriteLog("", fullDirName, group.__nb0ee53f95c652945a7019bce, fileIndex, item.hso, Arithmetic.eez(item.hso))

            Dim fn = group.__nb0ee53f95c652945a7019bce
            Dim baseName = Path.GetFileNameWithoutExtension(fn)
            Dim ext = Path.GetExtension(fn)
            ' Example: "a.txt" at index 2 on attempt 1 becomes "a（2）#1.txt"; index 0 on attempt 0
            ' stays "a.txt".
            Dim indexSuffix = CStr(IIf(fileIndex = 0, String.Empty, String.Format("（{0}）", fileIndex)))

            ' At most 100 names are tried; if dvp returns True for every one under Retry or
            ' Rename, the loop ends without copying or counting the file.
            For attempt As Int32 = 0 To 99

                If StopRequested Then
                    Exit For
                End If

                Dim attemptSuffix = CStr(IIf(attempt = 0, String.Empty, String.Format("#{0}", attempt)))

                CurrentPath = String.Format("{0}{1}{2}{3}", baseName, indexSuffix, attemptSuffix, ext)

                WriteLog("", fullDirName, CurrentPath)

                If FileOps.dvp(fullDirName, CurrentPath) Then
                    Select Case ErrorChoice
                        Case FailureResponse.Retry, FailureResponse.Rename
                        Case FailureResponse.Skip
                            Exit For
                        Case Else
                            Throw New AppEnvironment.CopyException()
                    End Select
                Else
                    WriteLog("")

                    Dim handle As rg.FileHandle
                    Try
                        ' The two DateTime values are built from tick counts taken from hsq and
                        ' hss of the item.
                        handle = FileOps.dvr(fullDirName, CurrentPath, New DateTime(group.__nd51224394fbf36d39380a890(fileIndex).hsq), New DateTime(group.__nd51224394fbf36d39380a890(fileIndex).hss))
                    Catch ex0 As UnauthorizedAccessException
                        ' An access-denied destination still counts the file as done, so
                        ' CompletedFiles keeps pace with TotalFiles while its bytes are never
                        ' added.
                        CompletedFiles += 1
                        Exit For
                    End Try

                    WriteLog("")

                    ' ist and then isu are called before any data is read; isw in the Finally
                    ' block pairs with them.
                    group.ist(root, fileIndex)

                    WriteLog("")

                    group.isu(root, fileIndex)

                    ' The Finally block runs on normal completion, on an exception and on the Exit
                    ' Sub taken for a stop, so isw and dvt always follow a started file.
                    Try
                        Dim remaining = item.hso
                        Dim offset As Int64 = 0

                        Do While remaining > 0

                            If StopRequested Then
                                Exit Sub
                            End If

                            ' Chunks never exceed the buffer, e.g. a 2.5 MiB file is moved as 1
                            ' MiB, 1 MiB and 0.5 MiB.
                            Dim length = Math.Min(remaining, CopyBuffer.Length)

                            WriteLog("", offset, remaining, length)

                            ' isv fills the buffer from position 0 with length bytes taken at
                            ' offset of this file.
                            group.isv(root, offset, length, CopyBuffer, 0, fileIndex)

                            WriteLog("", offset, remaining, length)

                            FileOps.dvs(handle, CopyBuffer, length)

                            WriteLog("", offset, remaining, length)

                            offset += length
                            remaining -= length
                            ' Counted per chunk so the byte bar moves during a large file, not
                            ' only after it.
                            CompletedBytes += length

                        Loop
                    Finally

                        WriteLog("")

                        group.isw(root, fileIndex)

                        WriteLog("")

                        WriteLog("")

                        FileOps.dvt(handle)

                        WriteLog("")

                    End Try

                    ' Reached only after a complete copy; Exit Sub then skips the remaining name
                    ' attempts.
                    CompletedFiles += 1

                    Exit Sub
                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Creates dirPath with FileOps.dvn, recurses into entered subfolders first, then copies each
    ''' group's files with index 0 first and indexes 1 upward after.
    ''' </summary>
    Private Sub CopyFolder(ByVal folder As FolderNode, ByVal dirPath As [String])

        If StopRequested Then
            Exit Sub
        End If

        ' The folder's eds value is passed as the root of every file copied from this folder.
        Dim root = folder.eds

        FileOps.dvn(dirPath)

        WriteLog("", dirPath, folder.hrf.Count, folder.hrg.Count)

        For i As Int32 = 0 To folder.hrf.Count - 1

            If StopRequested Then
                Exit Sub
            End If

            Dim deeper As FolderNode = folder.hrf(i)
            If deeper.IsChecked.Equals(False) = False OrElse ForceAll Then
                ' Child paths are the parent path plus the child's name, normalized through
                ' AppEnvironment.gkc.
                CopyFolder(deeper, AppEnvironment.gkc(dirPath & deeper.__nb0ee53f95c652945a7019bce))
            End If

        Next

        For j As Int32 = 0 To folder.hrg.Count - 1

            If StopRequested Then
                Exit For
            End If

            Dim fe As FileGroup = folder.hrg(j)
            CopyFile(root, fe, 0, dirPath)
            For v As Int32 = 1 To fe.__n1308ce52d3c28241532186e5() - 1

                If StopRequested Then
                    Exit Sub
                End If

                CopyFile(root, fe, v, dirPath)
            Next

        Next

    End Sub

    ''' <summary>
    ''' Worker routine; UI work is marshalled through Dispatcher.Invoke, and WorkerThread is cleared
    ''' at the end so CanClose can return True.
    ''' </summary>
    Private Sub RunCopy()

        Dim errorMessage As String = String.Empty

        Try

            ' Job.etm is set first, then the loop polls every 100 ms until Job.etl becomes Nothing
            ' before any counting begins.
            Job.etm = True

            Do While Job.etl IsNot Nothing
                Thread.Sleep(100)
            Loop

            ' Totals must exist before copying so the timer's main bar has a denominator.
            CountSelection(Job.ett)

            WriteLog("统计文件数[{0}]/文件夹数[{1}]", Arithmetic.eez(TotalBytes), TotalFiles)

            Application.Current.Dispatcher.Invoke(Sub()
                                                      Me.SummaryLabel.Content = String.Format("将检查文件文件数[{0}]/文件夹数[{1}]/合计大小[{2}]", TotalFiles, Arithmetic.eez(TotalBytes), TargetRoot)
                                                  End Sub)

            TargetRoot = AppEnvironment.gkc(TargetRoot)
            ' FileOps.dvm runs before the walk and FileOps.dvu runs in Finally, whether the copy
            ' succeeds, fails or stops.
            FileOps.dvm()
            CopyFolder(Job.ett, TargetRoot)

        Catch ex As Exception
            ' Any exception ends the whole copy; only its message is kept for the dialog shown on
            ' the UI thread.
            errorMessage = ex.Message
        Finally
            FileOps.dvu()
        End Try

        ' Job.etb is True after RequestStop, in which case Job.euj is not called here.
        If Job.etb = False Then
            Job.euj()
        End If

        Application.Current.Dispatcher.Invoke(Sub()
                                                  If errorMessage <> String.Empty Then
                                                      MessageBox.Show("清除缓存时出错。" & Environment.NewLine & errorMessage, "出错信息", MessageBoxButton.OK, MessageBoxImage.Error)
                                                  End If
                                                  Me.ResultPanel.Visibility = Visibility.Visible
                                                  Me.OptionsPanel.Visibility = Visibility.Collapsed

                                                  Me.Controls.__n50be5229a51e327d7fc5a136.IsEnabled = True
                                              End Sub)

        WorkerThread = Nothing

    End Sub

    ''' <summary>
    ''' Writes one formatted line only while Logger.erj is set, under the Logger.erm lock so lines
    ''' from the worker and UI threads do not interleave.
    ''' </summary>
    Private Shared Sub WriteLog(ByVal format As String,
                                Optional ByVal arg0 As Object = Nothing, Optional ByVal arg1 As Object = Nothing,
                                Optional ByVal arg2 As Object = Nothing, Optional ByVal arg3 As Object = Nothing,
                                Optional ByVal arg4 As Object = Nothing, Optional ByVal arg5 As Object = Nothing,
                                Optional ByVal arg6 As Object = Nothing, Optional ByVal arg7 As Object = Nothing,
                                Optional ByVal arg8 As Object = Nothing, Optional ByVal arg9 As Object = Nothing)
        If Logger.erj Then
            Try
                SyncLock Logger.erm
                    Dim line As String
                    Try
                        Dim elapsed As TimeSpan = DateTime.Now.Subtract(Logger.ero)
                        Dim prefix As String = String.Empty
                        If Logger.erk Then
                            ' The prefix is built from elapsed time since Logger.ero and the
                            ' thread id, only when Logger.erk is set.
                            prefix = String.Format("", elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds, elapsed.Milliseconds, Thread.CurrentThread.ManagedThreadId)
                        End If
                        ' All ten optional arguments are always passed; String.Format ignores
                        ' those the format does not reference.
                        line = prefix & String.Format(format, New Object() {arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9})
                    Catch ex As Exception
                        ' A formatting failure is replaced by a line built from the exception
                        ' instead of propagating.
                        line = String.Format("", ex.Message, format, ex.StackTrace)
                    End Try
                    Logger.erl.WriteLine(line)
                End SyncLock
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Bound row for the status list: only Msg raises PropertyChanged, so FsName is meant to be set
    ''' once at construction.
    ''' </summary>
    Public NotInheritable Class StatusRow
        Implements System.ComponentModel.INotifyPropertyChanged

        Public Property FsName As String
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New(ByVal fs As String, ByVal msg1 As String)
            Me.FsName = fs
            Me.Msg = msg1
        End Sub

        Private _msg As String
        Public Property Msg As String
            Get
                Return _msg
            End Get
            Set(value As String)
                _msg = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Msg"))
            End Set
        End Property

    End Class

    Public Overrides Function GetControls() As CommandPanel
        Return Controls
    End Function

    ''' <summary>
    ''' Marks the job with etb and euk, sets StopRequested for the copy loops, and stops the timer
    ''' so the labels keep their last values.
    ''' </summary>
    Public Overrides Sub RequestStop()

        Job.etb = True
        Job.euk()

        Me.StopRequested = True
        RefreshTimer.Stop()

    End Sub

    ''' <summary>
    ''' Closing is refused while the worker thread, Job.etl or Job.etc is still set.
    ''' </summary>
    Public Overrides Function CanClose() As Boolean

        If WorkerThread IsNot Nothing Then
            Return False
        End If

        If Job.etl IsNot Nothing Then
            Return False
        End If

        If Job.etc IsNot Nothing Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Calls Job.euk before clearing Job.eta; PauseJob only sets eta.
    ''' </summary>
    Friend Sub ResumeJob()
        Job.euk()
        Job.eta = False
    End Sub

    Friend Sub PauseJob()
        Job.eta = True
    End Sub

    ''' <summary>
    ''' Enables the first command and disables the second, and shows RunPanel in place of
    ''' ResultPanel.
    ''' </summary>
    Private Sub OnJobIdle()

        Me.Controls.__nbff7c59c61e55252839ce60e.IsEnabled = True
        Me.Controls.__n96307680ae4221457c3dbfe4.IsEnabled = False

        Me.RunPanel.Visibility = Visibility.Visible
        Me.ResultPanel.Visibility = Visibility.Collapsed

        WriteLog("")
    End Sub

    ''' <summary>
    ''' Disables both commands, sets a disable reason, shows ResultPanel, reloads the tree from
    ''' Job.ett and calls Job.euj.
    ''' </summary>
    Private Sub OnJobState()
        Me.Controls.__nbff7c59c61e55252839ce60e.IsEnabled = False
        Me.Controls.__n96307680ae4221457c3dbfe4.IsEnabled = False

        Me.Controls.__n17429e7107d72619cbc5658f.DisableReason = "文件系统解析进行中"

        Me.RunPanel.Visibility = Visibility.Collapsed
        Me.ResultPanel.Visibility = Visibility.Visible

        Me.SourceTree.ItemsSource = Nothing
        Me.SourceTree.ItemsSource = Me.Job.ett.hrf

        Me.Job.euj()
    End Sub

    ''' <summary>
    ''' These four commands are usable only while ResultPanel is visible.
    ''' </summary>
    Private Sub ResultPanel_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Me.Controls.__nfea0e99f395e634c3f98fc69.IsEnabled = Me.ResultPanel.IsVisible
        Me.Controls.__n2b4a061c7449db96719fd39c.IsEnabled = Me.ResultPanel.IsVisible
        Me.Controls.__n50be5229a51e327d7fc5a136.IsEnabled = Me.ResultPanel.IsVisible
        Me.Controls.__n48d69d69694176d9797ec8d5.IsEnabled = Me.ResultPanel.IsVisible
    End Sub

    Private Sub OptionsPanel_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' One command follows OptionsPanel visibility and the other is the inverse.
        Me.Controls.__nac6cdde9ec9ec95c6ee80db6.IsEnabled = Me.OptionsPanel.IsVisible
        Me.Controls.__n486e271aec8571c8e523adca.IsEnabled = Not Me.OptionsPanel.IsVisible

        Me._savedDisableReason = Me.Controls.__n17429e7107d72619cbc5658f.DisableReason

        If Me.OptionsPanel.IsVisible Then
            Me.Controls.__n17429e7107d72619cbc5658f.DisableReason = "文件系统未构建"
        Else
            Me.Controls.__n17429e7107d72619cbc5658f.DisableReason = _savedDisableReason
        End If

        ' While the options are shown these two commands carry a reason; RunPanel_IsVisibleChanged
        ' clears it when RunPanel appears.
        If Me.OptionsPanel.IsVisible Then
            Me.Controls.__n045282592e0a9d22db5ca644.DisableReason = "未读取到文件"
            Me.Controls.__nba1a0514ea5fb69326d5d556.DisableReason = "未读取到文件"
        End If

    End Sub

    Private Sub RunPanel_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If Me.RunPanel.IsVisible Then
            Me.Controls.__n045282592e0a9d22db5ca644.DisableReason = ""
            Me.Controls.__nba1a0514ea5fb69326d5d556.DisableReason = ""
        End If
    End Sub

    ''' <summary>
    ''' Passes False to hrl on the old folder and True on the new one; the selected item must be a
    ''' FolderNode or Nothing.
    ''' </summary>
    Private Sub SourceTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        If _selectedFolder IsNot Nothing Then
            _selectedFolder.hrl(False)
        End If
        _selectedFolder = CType(Me.SourceTree.SelectedItem, FolderNode)
        If _selectedFolder IsNot Nothing Then
            _selectedFolder.hrl(True)
        End If
    End Sub

    ''' <summary>
    ''' Resets all four attribute checkboxes, then for a selected FileGroup enables those whose flag
    ''' bit is set in Options.htl and checks only the one equal to Options.htk.
    ''' </summary>
    Private Sub AttributeTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Me.Options.htp()
        Me.Controls.__n4e69570f0954a41547291bb0.IsEnabled = False
        Me.Controls.__n942d67e24fbb9cea2727fb25.IsEnabled = False
        Me.Controls.__n31b005b20d14b6e3e435bb3c.IsEnabled = False
        Me.Controls.__n14fe4c4ae2b31dee1d813a74.IsEnabled = False
        Me.Controls.__n4e69570f0954a41547291bb0.IsChecked = False
        Me.Controls.__n942d67e24fbb9cea2727fb25.IsChecked = False
        Me.Controls.__n31b005b20d14b6e3e435bb3c.IsChecked = False
        Me.Controls.__n14fe4c4ae2b31dee1d813a74.IsChecked = False
        If e.NewValue IsNot Nothing Then
            Dim group = CType(e.NewValue, FileGroup)
            Me.Options.htm(group, 0)
            ' Example: htl holding the Created and Modified bits with htk equal to Modified
            ' enables two boxes and checks only the Modified one.
            Me.Controls.__n4e69570f0954a41547291bb0.IsEnabled = (Me.Options.htl And AttributeSelection.AttributeFlag.Created) <> 0
            Me.Controls.__n942d67e24fbb9cea2727fb25.IsEnabled = (Me.Options.htl And AttributeSelection.AttributeFlag.Modified) <> 0
            Me.Controls.__n31b005b20d14b6e3e435bb3c.IsEnabled = (Me.Options.htl And AttributeSelection.AttributeFlag.Accessed) <> 0
            Me.Controls.__n14fe4c4ae2b31dee1d813a74.IsEnabled = (Me.Options.htl And AttributeSelection.AttributeFlag.Changed) <> 0
            Me.Controls.__n4e69570f0954a41547291bb0.IsChecked = (Me.Options.htk = AttributeSelection.AttributeFlag.Created)
            Me.Controls.__n942d67e24fbb9cea2727fb25.IsChecked = (Me.Options.htk = AttributeSelection.AttributeFlag.Modified)
            Me.Controls.__n31b005b20d14b6e3e435bb3c.IsChecked = (Me.Options.htk = AttributeSelection.AttributeFlag.Accessed)
            Me.Controls.__n14fe4c4ae2b31dee1d813a74.IsChecked = (Me.Options.htk = AttributeSelection.AttributeFlag.Changed)
        End If
    End Sub

    ''' <summary>
    ''' Reassigning the same ItemsSource makes the list re-read its items after a checkbox click.
    ''' </summary>
    Private Sub FileCheckBox_Click(sender As Object, e As RoutedEventArgs)
        Dim v = Me.FileList.ItemsSource
        Me.FileList.ItemsSource = Nothing
        Me.FileList.ItemsSource = v
    End Sub

End Class
End Namespace
