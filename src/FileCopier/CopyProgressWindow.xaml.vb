' Copies the checked part of Job's folder tree into DestinationPath and shows the progress in this
' window. RunCopy first totals TotalFiles and TotalBytes with CountFiles. It then walks the same
' tree with CopyFolder, which calls CopyFile once per fork. CopyFile tries numbered target names
' through TargetExists and streams each fork in 1 MiB chunks. The copy side writes the counters
' and CurrentTargetPath, ProgressTimer_Tick reads them on the UI thread every second, and
' IsCancelled, set by OnClosing, stops every loop at its next check.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Namespace FileCopier
Partial Public NotInheritable Class CopyProgressWindow
    Inherits oi

    ''' <summary>
    ''' Filled only by CountFiles, which adds to these without resetting them; RunCopy calls it once
    ''' before copying so the progress ratios have a denominator.
    ''' </summary>
    Friend TotalFiles As Long
    Friend TotalBytes As Long
    ''' <summary>
    ''' Raised by CopyFile on the copy side and read by ProgressTimer_Tick once a second; a file
    ''' counts once all its chunks are written, or when creating its target throws
    ''' UnauthorizedAccessException.
    ''' </summary>
    Friend CopiedFiles As Long
    Friend CopiedBytes As Long
    ''' <summary>
    ''' Set by OnClosing; CountFiles, CopyFolder and CopyFile check it before each step and inside
    ''' the chunk loop, so a close stops the run at the next check, not at once.
    ''' </summary>
    Friend IsCancelled As Boolean = False
    ''' <summary>
    ''' Holds the last candidate name CopyFile tried, which may not be a file that was written;
    ''' ProgressTimer_Tick shows it.
    ''' </summary>
    Friend CurrentTargetPath As String = String.Empty

    ''' <summary>
    ''' Under DisableAny and UseTarget an occupied name makes CopyFile try the next numbered name,
    ''' under AskUserWhenExsist it gives up that fork, and any other value throws.
    ''' </summary>
    Friend OverwriteSetting As OverwriteMode = OverwriteMode.UseTarget
    Friend DirectorySetting As DirectoryMode = DirectoryMode.UseTarget
    ''' <summary>
    ''' When True, IsChecked is ignored for every folder and fork, both when counting and when
    ''' copying.
    ''' </summary>
    Friend IncludeUnchecked As Boolean = False
    Friend DestinationPath As String = String.Empty
    Friend _workerThread As Thread

    ''' <summary>
    ''' An upper bound of 1024*1024-1 gives exactly 1,048,576 bytes, and this one buffer is reused
    ''' for every chunk of every fork.
    ''' </summary>
    Private _buffer((1024 * 1024) - 1) As Byte
    ''' <summary>
    ''' VB runs this initializer before the constructor body, so the object exists before
    ''' InitializeComponent, but its element accessors are only called afterwards.
    ''' </summary>
    Friend Controls As WindowControls = New WindowControls(Me)
    Friend Job As vj
    Private _progressTimer As DispatcherTimer = New DispatcherTimer
    Private _selectedFolder As FolderNode = Nothing

    ''' <summary>
    ''' InitializeComponent must come first because the lines below touch XAML elements;
    ''' innerContext must be a vj, or DirectCast throws InvalidCastException before any handler is
    ''' wired.
    ''' </summary>
    Public Sub New(ByVal innerContext As Object)
        InitializeComponent()

        Controls.__n37062b6ad9d99a5afd9b5f64().Tag = "No Name"
        Job = DirectCast(innerContext, vj)

        If Not Job.__n4c6f057e1543633e6247488f() Then
            Controls.__na3bd99b995ca93977308df92().Visibility = Visibility.Collapsed
        End If

        TotalLabel.Content = String.Format("Disk № {0}", Job.__n35a08ec99c5a8f068249974d())
        SourceLabel.Content = Job.gha().DisplayName

        SourceTree.ItemsSource = Job.ghc().ihc

        ' Job.ggo is started here, and CanClose keeps the window open while it is not Nothing.
        Job.ggo.Start()

        _progressTimer.Interval = New TimeSpan(0, 0, 1)
        AddHandler _progressTimer.Tick, AddressOf ProgressTimer_Tick
        _progressTimer.IsEnabled = True

        ' Connects Job's stop, pause and resume notifications to the handlers below, which swap
        ' MainGrid and ControlsGrid.
        Job.ghj(AddressOf OnStopped)
        Job.ghl(AddressOf OnPaused)
        Job.ghn(AddressOf OnResumed)
    End Sub

    ''' <summary>
    ''' args(1) declares two slots, 0 and 1, so the call receives this window followed by the
    ''' Boolean.
    ''' </summary>
    Friend Sub RaiseStateChanged(ByVal value As Boolean)
        Dim args(1) As Object
        args(0) = Me
        args(1) = value
        kl.dkg().axe(kl.dkh(), "6:*q'JO`,n", args)
    End Sub

    Private Shared Sub WriteLog(ByVal message As String,
                                Optional ByVal arg0 As Object = Nothing,
                                Optional ByVal arg1 As Object = Nothing,
                                Optional ByVal arg2 As Object = Nothing,
                                Optional ByVal arg3 As Object = Nothing,
                                Optional ByVal arg4 As Object = Nothing,
                                Optional ByVal arg5 As Object = Nothing,
                                Optional ByVal arg6 As Object = Nothing,
                                Optional ByVal arg7 As Object = Nothing,
                                Optional ByVal arg8 As Object = Nothing,
                                Optional ByVal arg9 As Object = Nothing)
        ' Nothing is written unless du.bnm is True; the lock on du.bnp keeps lines from concurrent
        ' threads from interleaving in du.bno.
        If du.bnm Then
            Try
                SyncLock du.bnp
                    Dim writer As StreamWriter = du.bno
                    Dim line As String
                    Try
                        Dim elapsed As TimeSpan = DateTime.Now.Subtract(du.bnr)
                        Dim prefix As String = String.Empty
                        If du.bnn Then
                            prefix = String.Format(ResourceStrings.aaf(-368184253), elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds, elapsed.Milliseconds, Thread.CurrentThread.ManagedThreadId)
                        End If
                        ' Placeholders {0} to {9} map to arg0 through arg9, and unused arguments
                        ' format as empty, so "[{2}] Try $ {0}" with only arg0 = "x" yields "[]
                        ' Try $ x".
                        line = prefix & String.Format(message, arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)
                    Catch ex As Exception
                        ' A malformed message, such as one using {10}, ends up here, and the raw
                        ' message is logged with the exception instead of being lost.
                        line = String.Format(ResourceStrings.aaf(-368184306), ex.Message, message, ex.StackTrace)
                    End Try
                    ' Any failure while writing, including a Nothing writer, is swallowed by the
                    ' outer Catch, so logging never raises into the copy code.
                    writer.WriteLine(line)
                End SyncLock
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Recurses into subfolders before the folder's own file groups, the same order CopyFolder
    ''' uses. It counts every fork from 0 to igm()-1 that is checked, or every fork when
    ''' IncludeUnchecked is set.
    ''' </summary>
    Private Sub CountFiles(ByVal folder As FolderNode)
        Dim forkIndex As Integer

        For folderIndex As Integer = 0 To folder.ihc.Count - 1
            If IsCancelled Then Exit Sub

            Dim subFolder As FolderNode = folder.ihc(folderIndex)

            ' Equals(False) excludes only an explicit False, so any other IsChecked value lets the
            ' subfolder through.
            If Not subFolder.IsChecked.Equals(False) OrElse IncludeUnchecked Then CountFiles(subFolder)
        Next

        For groupIndex As Integer = 0 To folder.ihd.Count - 1
            If IsCancelled Then Exit Sub

            Dim group As FileGroup = folder.ihd(groupIndex)
            For forkIndex = 0 To group.igm() - 1
                If group.igk().dgp(forkIndex).IsChecked = True OrElse IncludeUnchecked = True Then
                    TotalBytes += group.igk().dgp(forkIndex).GetSizeBytes()
                    TotalFiles += 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns True when the name is to be treated as taken. A directory at the path is always
    ''' taken, and an existing file is taken at once under DisableAny; otherwise the handle from
    ''' hr.cti decides.
    ''' </summary>
    Private Function TargetExists(ByVal group As FileGroup, ByVal forkIndex As Integer, ByVal targetPath As String) As Boolean
        WriteLog("[{2}] Try $ {0}", targetPath)
        If Directory.Exists(targetPath) Then
            Return True
        ElseIf OverwriteSetting = OverwriteMode.DisableAny AndAlso File.Exists(targetPath) Then
            Return True
        Else
            Dim fileHandle As IntPtr = hr.cti(targetPath, 268435456UI, 1UI, IntPtr.Zero, 3UI, 0UI, IntPtr.Zero)

            ' A handle equal to hr.ctg means the name is treated as free, so CopyFile goes on to
            ' create it.
            If fileHandle = hr.ctg Then
                Return False
            Else
                ' Only UseTarget returns here, and the other two modes throw
                ' NotImplementedException; the Finally passes the handle to hr.ctl on every path,
                ' including the throwing ones.
                Try
                    Select Case DirectorySetting
                        Case DirectoryMode.UseTarget
                            Return True
                        Case DirectoryMode.UseOther
                            Throw New NotImplementedException
                        Case DirectoryMode.AskUserWhenExsist
                            Throw New NotImplementedException
                        Case Else
                            Throw New uf.uj()
                    End Select
                Finally
                    hr.ctl(fileHandle)
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes one fork to the first free name among up to 100 numbered candidates in folderPath,
    ''' then counts it. A fork that finds no free name, or is stopped by AskUserWhenExsist, is not
    ''' counted.
    ''' </summary>
    Private Sub CopyFile(ByVal group As FileGroup, ByVal forkIndex As Integer, ByVal folderPath As String)
        If IsCancelled Then Exit Sub

        Dim copyIndex As Integer
        Dim chunkSize As Long

        Dim item As FileItem = group.igk().dgp(forkIndex)

        If item.IsChecked.Equals(True) Or IncludeUnchecked Then
            WriteLog("hbb.fs_entity.ProcessFile $ {0}", folderPath, group.__nc71a4ddddd33a17097244832(), forkIndex, item.GetSizeBytes(), SizeFormatter.FormatSize(item.GetSizeBytes()))
            If TypeOf group Is lr.lz Then
                Dim lzGroup As lr.lz = DirectCast(group, lr.lz)
                WriteLog("[{1,-35}] Process File // {2}", lzGroup)
            End If

            Dim fileName As String = group.__nc71a4ddddd33a17097244832()
            Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
            Dim extension As String = Path.GetExtension(fileName)
            ' Fork 0 gets no fork tag, so only the extra forks are marked in the file name.
            Dim forkSuffix As String = CStr(IIf(forkIndex = 0, String.Empty, String.Format("[Fork #{0}]", forkIndex)))

            For copyIndex = 0 To 99
                If IsCancelled Then Exit For

                Dim copySuffix As String = CStr(IIf(copyIndex = 0, String.Empty, String.Format("( {0} )", copyIndex)))

                ' With folderPath "P", file "a.txt", fork 1 and try 2, this gives "P\a  [Fork #1](
                ' 2 ).txt"; fork 0 on try 0 gives "P\a  .txt", keeping both spaces.
                CurrentTargetPath = String.Format("{0}\{1}  {2}{3}{4}", folderPath, baseName, forkSuffix, copySuffix, extension)
                If TargetExists(group, forkIndex, CurrentTargetPath) Then
                    ' DisableAny and UseTarget fall through the empty case, so the loop moves on
                    ' to the next numbered name; any unknown mode throws out to RunCopy.
                    Select Case OverwriteSetting
                        Case OverwriteMode.DisableAny, OverwriteMode.UseTarget
                        Case OverwriteMode.AskUserWhenExsist
                            Exit For
                        Case Else
                            Throw New uf.uj()
                    End Select
                Else
                    Dim stream As vd.ve
                    Try
                        ' Only UnauthorizedAccessException is handled here; any other failure to
                        ' open the target reaches RunCopy and ends the whole run.
                        stream = New vd.ve(CurrentTargetPath, FileMode.Create, FileAccess.Write, New DateTime(group.igk().dgp(forkIndex).GetCreationTicks()), New DateTime(group.igk().dgp(forkIndex).GetModifiedTicks()))
                    Catch ex As UnauthorizedAccessException
                        CopiedFiles += 1
                        Exit For
                    End Try

                    Dim remaining As Long
                    Dim offset As Long

                    Try
                        ' If igp throws, the freshly created stream is closed and the exception
                        ' rethrown, because the Finally below is not reached yet.
                        group.igp(Job, forkIndex)
                    Catch
                        stream.Close()
                        Throw
                    End Try
                    Try
                        group.igq(Job, forkIndex)
                        remaining = item.GetSizeBytes()
                        offset = 0L
                        ' A 2.5 MiB fork is read as 1,048,576, 1,048,576 and 524,288 bytes;
                        ' chunkSize never exceeds the buffer length, so CInt cannot overflow.
                        Do While remaining > 0
                            ' Exit Sub here still runs the Finally, but the fork is left
                            ' uncounted.
                            If IsCancelled Then Exit Sub
                            chunkSize = Math.Min(remaining, CLng(_buffer.Length))
                            group.igr(Job, offset, chunkSize, _buffer, 0L, forkIndex)
                            stream.Write(_buffer, 0, CInt(chunkSize))
                            offset += chunkSize
                            remaining -= chunkSize
                            CopiedBytes += chunkSize
                        Loop
                    Finally
                        ' This is paired with the igp call before the Try, and it runs whatever
                        ' the read loop does.
                        group.igs(Job, forkIndex)
                        stream.Close()
                    End Try

                    ' Exit Sub ends the numbered-name loop after the first successful write.
                    CopiedFiles += 1
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ensures folderPath exists, copies qualifying subfolders first, then copies fork 0 of each
    ''' group followed by forks 1 to igm()-1.
    ''' </summary>
    Private Sub CopyFolder(ByVal folder As FolderNode, ByVal folderPath As String)
        If IsCancelled Then Exit Sub

        ' te.fsh runs only when te.fsi returns False for the path.
        If Not te.fsi(folderPath) Then te.fsh(folderPath)

        WriteLog("omFSDD $ {0} is disks.count:{1}  folders.count:{2}", folderPath, folder.ihc.Count, folder.ihd.Count)

        For folderIndex As Integer = 0 To folder.ihc.Count - 1
            If IsCancelled Then Exit Sub

            Dim subFolder As FolderNode = folder.ihc(folderIndex)
            If Not subFolder.IsChecked.Equals(False) OrElse IncludeUnchecked Then
                ' The child path is the parent path joined directly to the folder's name and then
                ' passed through uf.fyg; no separator is inserted here.
                CopyFolder(subFolder, uf.fyg(folderPath & subFolder.__nc71a4ddddd33a17097244832()))
            End If
        Next

        For groupIndex As Integer = 0 To folder.ihd.Count - 1
            If IsCancelled Then Exit Sub

            Dim group As FileGroup = folder.ihd(groupIndex)

            ' Fork 0 is passed to CopyFile for every group, whatever igm() returns; the checked
            ' test is made inside CopyFile.
            CopyFile(group, 0, folderPath)

            For forkIndex As Integer = 1 To group.igm() - 1
                If IsCancelled Then Exit Sub

                CopyFile(group, forkIndex, folderPath)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs the whole job: waits on Job, counts, shows totals, copies, then resets the UI. Any
    ''' exception from counting or copying ends the run and is reported once.
    ''' </summary>
    Private Sub RunCopy()
        Dim errorText As String = String.Empty

        Try
            ' After Job.ggq is set, the loop polls every 100 ms until Job.ggp becomes Nothing,
            ' with no time limit.
            Job.ggq = True
            Do While Job.ggp IsNot Nothing
                Thread.Sleep(100)
            Loop

            CountFiles(Job.ghc())

            WriteLog("Restore FileCount $ {2} || {0} || {1} ", SizeFormatter.FormatSize(TotalBytes), TotalFiles)

            ' UI elements belong to the dispatcher thread, so the label is set through
            ' Dispatcher.Invoke, which blocks until the update has run.
            Application.Current.Dispatcher.Invoke(New Action(
                Sub()
                    ' Only {0} and {1} appear in the format, so DestinationPath is passed but not
                    ' shown.
                    FilesSummaryLabel.Content = String.Format("FILEs $ {1} ({0})", TotalFiles, SizeFormatter.FormatSize(TotalBytes), DestinationPath)
                End Sub))

            DestinationPath = uf.fyg(DestinationPath)
            CopyFolder(Job.ghc(), uf.fyg(DestinationPath))
        Catch ex As Exception
            errorText = ex.Message
        End Try

        ' OnClosing sets Job.ggn to True, so Job.ghq is called here only when the window is not
        ' closing.
        If Job.ggn = False Then Job.ghq()
        Application.Current.Dispatcher.Invoke(New Action(
            Sub()
                If errorText <> String.Empty Then
                    MessageBox.Show("Произошла ошибка при копировании:" & Environment.NewLine & errorText, "Во время восстановления данных произошла непредвиденная ошибка", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
                ControlsGrid.Visibility = Visibility.Visible
                OptionsGrid.Visibility = Visibility.Collapsed
                Controls.__n196e68ce041079eed7286203().IsEnabled = True
            End Sub))

        ' Cleared last, after the UI reset, so CanClose keeps refusing until the run has fully
        ' finished.
        _workerThread = Nothing
    End Sub

    ''' <summary>
    ''' Returns the same WindowControls instance built at field initialization, through the base
    ''' type's lo-typed property.
    ''' </summary>
    Public Overrides ReadOnly Property __nea06ecabcc588f9152fd5b69 As lo
        Get
            Return Controls
        End Get
    End Property

    ''' <summary>
    ''' Setting IsCancelled makes the copy loops exit at their next check; stopping and unhooking
    ''' the timer keeps further ticks from touching the window.
    ''' </summary>
    Public Overrides Sub OnClosing()
        Job.ggn = True
        Job.ghr()
        IsCancelled = True
        _progressTimer.Stop()
        RemoveHandler _progressTimer.Tick, AddressOf ProgressTimer_Tick
    End Sub

    ''' <summary>
    ''' Closing is allowed only after RunCopy has cleared _workerThread and both Job.ggp and Job.ggo
    ''' are Nothing.
    ''' </summary>
    Public Overrides Function CanClose() As Boolean
        If _workerThread IsNot Nothing Then Return False
        If Job.ggp IsNot Nothing Then Return False
        If Job.ggo IsNot Nothing Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Calls Job.ghr before clearing Job.ggm; ResumeJob only sets Job.ggm back to True.
    ''' </summary>
    Friend Sub PauseJob()
        Job.ghr()
        Job.ggm = False
    End Sub

    Friend Sub ResumeJob()
        Job.ggm = True
    End Sub

    ''' <summary>
    ''' Showing ControlsGrid also fires ControlsGrid_IsVisibleChanged, which enables its four
    ''' controls.
    ''' </summary>
    Private Sub OnPaused()
        Controls.__ndb72a330c9b533f7be372907().IsEnabled = False
        Controls.__n2f2e6db0d70db4e611a61d64().IsEnabled = True
        MainGrid.Visibility = Visibility.Collapsed
        ControlsGrid.Visibility = Visibility.Visible
        Job.__necc409315d3bdca43d3f3845(True)
        Job.ghq()
        WriteLog("WorkViewControl $ PauseStart")
    End Sub

    ''' <summary>
    ''' Reverses the control and grid state that OnPaused sets, but makes no Job call.
    ''' </summary>
    Private Sub OnResumed()
        Controls.__ndb72a330c9b533f7be372907().IsEnabled = True
        Controls.__n2f2e6db0d70db4e611a61d64().IsEnabled = False
        MainGrid.Visibility = Visibility.Visible
        ControlsGrid.Visibility = Visibility.Collapsed
        WriteLog("WorkViewControl $ PauseContinue")
    End Sub

    ''' <summary>
    ''' Like OnPaused, but disables both toggles, so neither can be used after a stop.
    ''' </summary>
    Private Sub OnStopped()
        Controls.__ndb72a330c9b533f7be372907().IsEnabled = False
        Controls.__n2f2e6db0d70db4e611a61d64().IsEnabled = False
        MainGrid.Visibility = Visibility.Collapsed
        ControlsGrid.Visibility = Visibility.Visible
        Job.ghq()
    End Sub

    ''' <summary>
    ''' Writes a label only when its formatted text has changed.
    ''' </summary>
    Private Sub ProgressTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim progress As Double = CDbl(Job.gge) / CDbl(Job.gha().__n0b68ddf83b8637264b1601bc())
        ' "0.00" shows a fraction, not a percentage: 0.4567 displays as 0.46, while the bar gets
        ' the unrounded value times its Maximum.
        Dim progressText As String = String.Format("{0:0.00}", progress)
        If OverallPercentLabel.Content.ToString <> progressText Then
            OverallPercentLabel.Content = progressText
            OverallProgress.Value = progress * OverallProgress.Maximum
        End If

        Dim actionText As String = Job.__n7a9fcea8b87604f862b1b9eb()
        If CurrentItemLabel.Content.ToString <> actionText Then
            CurrentItemLabel.Content = actionText
        End If

        Dim searchProgress As Double
        Dim searchText As String
        ' While Job.ggr is True, the search bar is hidden and a fixed caption is shown instead of
        ' a ratio.
        If Job.ggr Then
            Controls.__nbed947cc2350f1bdc2692800().Visibility = Visibility.Collapsed
            Controls.__n72b15c57f2280354fa2eec4d().Content = "SearchingFile"
        Else
            searchProgress = 0.0
            ' The guard keeps searchProgress at 0 when Job.ggs is 0, which avoids a division by
            ' zero.
            If Job.ggs > 0 Then searchProgress = CDbl(Job.ggt) / CDbl(Job.ggs)
            searchText = String.Format("{0:0.00}", searchProgress)
            If Controls.__n72b15c57f2280354fa2eec4d().Content.ToString <> searchText Then
                Controls.__n72b15c57f2280354fa2eec4d().Content = searchText
                Controls.__nbed947cc2350f1bdc2692800().Value = searchProgress * Controls.__nbed947cc2350f1bdc2692800().Maximum
            End If
        End If

        Dim readRatio As Double = 0.0
        Dim writeRatio As Double = 0.0
        ' Each ratio stays 0 while its denominator is 0; p0 renders a whole percent, so ggu = 30
        ' and ggt = 40 show as 75 % in the RS label.
        If Job.ggt > 0 Then readRatio = CDbl(Job.ggu) / CDbl(Job.ggt)
        If Job.ggu > 0 Then writeRatio = CDbl(Job.ggv) / CDbl(Job.ggu)
        Controls.__ne87659eedf49bec000a34f3b().Content = String.Format("WS:{0} {1:p0} {2}", Job.ggv, writeRatio, Job.ggu)
        Controls.__n05e5ce2d461034fc43ce507e().Content = String.Format("RS:{0} {1:p0} {2}", Job.ggu, readRatio, Job.ggt)

        ' Both totals must be positive, so an empty selection leaves these labels untouched.
        If TotalFiles > 0 AndAlso TotalBytes > 0 Then
            ' Taking the smaller ratio keeps the bar from running ahead: 3 of 4 files (0.75) but
            ' 200 of 1000 bytes (0.2) shows 0.20.
            Dim fileProgressValue As Double = Math.Min(CDbl(CopiedFiles) / CDbl(TotalFiles), CDbl(CopiedBytes) / CDbl(TotalBytes))
            Dim fileProgressText As String = String.Format("{0:0.00}", fileProgressValue)
            If FileProgressLabel.Content.ToString <> fileProgressText Then
                FileProgressLabel.Content = fileProgressText
                FileProgress.Value = fileProgressValue * FileProgress.Maximum
            End If
            BytesCopiedLabel.Content = String.Format("({0}/{1})", CopiedFiles, SizeFormatter.FormatSize(CopiedBytes))
            ' A fixed relative folder prefix is removed from the path, for display only.
            TargetPathLabel.Content = CurrentTargetPath.Replace("CymeTra\CopyFiles\", "")
        End If
    End Sub

    ''' <summary>
    ''' Calls ihh(False) on the previously selected folder and ihh(True) on the new one; a selection
    ''' that is not a FolderNode makes DirectCast throw.
    ''' </summary>
    Private Sub SourceTree_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
        If _selectedFolder IsNot Nothing Then _selectedFolder.ihh(False)
        _selectedFolder = DirectCast(SourceTree.SelectedItem, FolderNode)
        If _selectedFolder IsNot Nothing Then _selectedFolder.ihh(True)
    End Sub

    ''' <summary>
    ''' Keeps the two controls enabled opposite to each other, following OptionsGrid visibility.
    ''' </summary>
    Private Sub OptionsGrid_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        Controls.__n2aa559d893fad5efc8b7034f().IsEnabled = OptionsGrid.IsVisible
        Controls.__na3bd99b995ca93977308df92().IsEnabled = Not OptionsGrid.IsVisible
    End Sub

    ''' <summary>
    ''' Fires whenever OnPaused, OnResumed, OnStopped or RunCopy change ControlsGrid, so these four
    ''' controls follow it without explicit calls.
    ''' </summary>
    Private Sub ControlsGrid_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        Controls.__nf0dfb3488ed7253805e79b4a().IsEnabled = ControlsGrid.IsVisible
        Controls.__n44befcd6148889eff94c535f().IsEnabled = ControlsGrid.IsVisible
        Controls.__n196e68ce041079eed7286203().IsEnabled = ControlsGrid.IsVisible
        Controls.__n595317f9b699a2acb3cc7e96().IsEnabled = ControlsGrid.IsVisible
    End Sub

    ''' <summary>
    ''' Resets all four view toggles to disabled and unchecked. For a FileGroup selection it then
    ''' loads fork 0 into OptionsPanelControl and re-enables the toggles from its flags.
    ''' </summary>
    Private Sub OptionsTree_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
        OptionsPanelControl.gwe()
        Controls.__nb14f5780f89bac4599bc5948().IsEnabled = False
        Controls.__n3ad4f2d5c36bbb1ac59d03c9().IsEnabled = False
        Controls.__n2391dbcdfd36ef51ca2abbe1().IsEnabled = False
        Controls.__n3ad0736f70abe3fe94f008da().IsEnabled = False
        Controls.__nb14f5780f89bac4599bc5948().IsChecked = False
        Controls.__n3ad4f2d5c36bbb1ac59d03c9().IsChecked = False
        Controls.__n2391dbcdfd36ef51ca2abbe1().IsChecked = False
        Controls.__n3ad0736f70abe3fe94f008da().IsChecked = False

        If e.NewValue IsNot Nothing Then
            OptionsPanelControl.gwb(Job, DirectCast(e.NewValue, FileGroup), 0)
            ' Each toggle is enabled by one bit of gwa(): 1, 2, 4 and 8 in order, so gwa() = 5
            ' enables the first and third.
            Controls.__nb14f5780f89bac4599bc5948().IsEnabled = ((CInt(OptionsPanelControl.gwa()) And 1) <> 0)
            Controls.__n3ad4f2d5c36bbb1ac59d03c9().IsEnabled = ((CInt(OptionsPanelControl.gwa()) And 2) <> 0)
            Controls.__n2391dbcdfd36ef51ca2abbe1().IsEnabled = ((CInt(OptionsPanelControl.gwa()) And 4) <> 0)
            Controls.__n3ad0736f70abe3fe94f008da().IsEnabled = ((CInt(OptionsPanelControl.gwa()) And 8) <> 0)
            ' A toggle is checked only when gvz() equals its flag, so a value matching none of the
            ' four leaves them all unchecked.
            Controls.__nb14f5780f89bac4599bc5948().IsChecked = (OptionsPanelControl.gvz() = OptionsPanel.OptionFlags.Image)
            Controls.__n3ad4f2d5c36bbb1ac59d03c9().IsChecked = (OptionsPanelControl.gvz() = OptionsPanel.OptionFlags.Text)
            Controls.__n2391dbcdfd36ef51ca2abbe1().IsChecked = (OptionsPanelControl.gvz() = OptionsPanel.OptionFlags.Hex)
            Controls.__n3ad0736f70abe3fe94f008da().IsChecked = (OptionsPanelControl.gvz() = OptionsPanel.OptionFlags.Info)
        End If
    End Sub
End Class
End Namespace
