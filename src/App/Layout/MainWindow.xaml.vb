Imports System.Windows
Imports System.Windows.Controls

Namespace App.Layout
''' <summary>
''' Main shell window. Each tab holds a PageBase whose ribbon tab is shown while it is selected. A
''' one-second timer can replay a queued action script.
''' </summary>
Public NotInheritable Class MainWindow2 : Inherits Fluent.RibbonWindow
    Dim _performanceTimer As New System.Windows.Threading.DispatcherTimer
    Dim _lastSampleTime As Date = Now
    Dim _lastProcessorTime As TimeSpan
    Dim _peakMemory As Long = 0
    Dim _lastRaidBytes As Long = 0
    Dim _lastRaidTime As TimeSpan
    Dim _errorLogged As Boolean

    Dim _actionTimer As New System.Windows.Threading.DispatcherTimer
    Friend ReadOnly StatusEntry As New DiskInspectorWindow
    Friend ReadOnly ActivityEntry As New ActivityItem
    Friend HomeEntry As SettingsWindow

    Dim _forceTabUpdate As Boolean = True
    <System.Runtime.InteropServices.DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Private Shared Function DwmSetWindowAttribute(ByVal windowHandle As IntPtr, ByVal attribute As DwmWindowAttribute, ByRef value As DwmCornerPreference, ByVal valueSize As UInt32) As Long : End Function
    Public Sub New()
        InitializeComponent()
        Try
            ' EnsureHandle creates the native window before it is shown, so the corner preference
            ' can be set in the constructor. Any exception is swallowed so the window still opens
            ' where the call is unavailable.
            Dim handle = New System.Windows.Interop.WindowInteropHelper(Window.GetWindow(Me)).EnsureHandle
            Dim preference As DwmCornerPreference = DwmCornerPreference.Round
            DwmSetWindowAttribute(handle, DwmWindowAttribute.WindowCornerPreference, preference, CUInt(System.Runtime.InteropServices.Marshal.SizeOf(Of UInteger)()))
        Catch
        End Try
    End Sub
    Private Sub UpdatePerformanceInfo()

        ' A non-empty DiskSource.StatusText replaces the performance line and no sample is taken.
        ' The baselines stay put, so the next sample covers the whole gap.
        Dim statusText$ = DiskSource.StatusText
        If Not String.IsNullOrEmpty(statusText) Then
            StatusLabel.Content = statusText
            Return
        End If
        Try
            Using currentProcess = Diagnostics.Process.GetCurrentProcess
                Dim processorTime = currentProcess.TotalProcessorTime
                ' On the first sample the processor baseline is zero, so CPU time since process
                ' start is measured against time since the window was constructed.
                Dim elapsed = processorTime.Subtract(_lastProcessorTime)
                Dim cpuSeconds = elapsed.TotalSeconds
                elapsed = Now.Subtract(_lastSampleTime)
                Dim seconds = elapsed.TotalSeconds

                ' Ticks less than 3 seconds after the last sample do nothing. Baselines move only
                ' when a line is shown.
                If seconds > 3 Then


                    Dim memory As Long = currentProcess.PrivateMemorySize64
                    _peakMemory = Math.Max(_peakMemory, memory)

                    Dim memoryText As String
                    If Logger.Verbose Then
                        memoryText = $"{SizeFormatter.FormatSize(memory)} (Peak: {SizeFormatter.FormatSize(_peakMemory)}, GC L0:{GC.CollectionCount(0)} L1:{GC.CollectionCount(1)} L2:{GC.CollectionCount(2)}, {AppState.GetThreadInfo()})"
                    Else
                        memoryText = $"{SizeFormatter.FormatSize(memory)} (Peak: {SizeFormatter.FormatSize(_peakMemory)})"
                    End If
                    ' Average cores busy over the interval. For example, 6 s of CPU over 4 s of
                    ' wall time gives "1.5 cores"; below 1 it shows two decimals, such as "0.40
                    ' cores".
                    Dim cores = cpuSeconds / seconds
                    Dim coresText = $"{cores:0.00} cores"
                    If cores > 1 Then
                        coresText = $"{cores:0.0} cores"
                    End If

                    Dim raidText = String.Empty
                    If RaidPool.Workers.Count > 0 Then

                        Dim raidBytes As Long = 0
                        Dim raidSeconds As Double = 0
                        ' Worker totals are cumulative, so deltas against the last sample give
                        ' this interval's work. The baselines are not touched while no workers
                        ' exist.
                        raidBytes = DiskSource.TotalBytes(RaidPool.Workers) - _lastRaidBytes
                        elapsed = DiskSource.TotalTime(RaidPool.Workers).Subtract(_lastRaidTime)
                        raidSeconds = elapsed.TotalSeconds

                        _lastRaidTime = DiskSource.TotalTime(RaidPool.Workers)
                        _lastRaidBytes = DiskSource.TotalBytes(RaidPool.Workers)
                        ' Both figures divide by wall seconds: 800 MB and 12 s of worker time over
                        ' 4 s give 200 MB/s in 3.0 Raid threads.
                        raidText = $", {SizeFormatter.FormatSize(raidBytes / seconds)}/s in {raidSeconds / seconds:0.0} Raid threads"


                    End If

                    Dim performanceText = coresText & memoryText & raidText
                    _lastProcessorTime = processorTime
                    _lastSampleTime = Now
                    StatusLabel.Content = performanceText


                End If
            End Using
        Catch ex As Exception
            StatusLabel.Content = "Error getting info"
            ' The label shows the error on every failing tick, but only the first failure is
            ' logged.
            If Not _errorLogged Then
                Logger.Error("", ex.Message)
                _errorLogged = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs at most one queued action per tick. An action leaves the queue only when it completes.
    ''' An early exit (a delay still counting, an await not met, or an operation still running)
    ''' retries the same action on the next tick.
    ''' </summary>
    Private Sub ProcessNextAction()


        ' An empty queue stops the timer; StartActionQueue must be called again to resume.
        If ActionQueue.Actions.Count = 0 Then
            Logger.Debug("")
            _actionTimer.Stop()
            Exit Sub
        End If
        Dim action As QueuedAction = ActionQueue.Actions(0)

        ' While any operation is active nothing runs and CurrentDescription is not updated.
        If System.Threading.Interlocked.Read(AppState2.ActiveOperations) > 0 Then
            Logger.Debug("")
            Return
        End If

        Logger.Debug("", action)

        ActionQueue.CurrentDescription = action.Description


        Select Case action.Kind
            Case ActionKind.Delay
                ' Arg1 counts ticks to wait: "3" is decremented on three ticks and removed on the
                ' fourth. Non-numeric text makes Integer.Parse throw.
                Dim remaining As Integer = Integer.Parse(action.Arg1)
                If remaining > 0 Then
                    action.Arg1 = (remaining - 1).ToString()
                    Exit Sub
                End If
            Case ActionKind.ClickButton : ActionQueue.ClickButton(action.Arg1)
            Case ActionKind.Dropdown : ActionQueue.SelectDropdown(action.Arg1, action.Arg2, action.Arg3)
            Case ActionKind.SelectCombobox : ActionQueue.SelectCombobox(action.Arg1)
            Case ActionKind.Disk : ActionQueue.SelectDisk(Integer.Parse(action.Arg1))
            Case ActionKind.Raid : ActionQueue.SelectRaid(Integer.Parse(action.Arg1))
            Case ActionKind.DiskPartition : ActionQueue.SelectDiskPartition(Integer.Parse(action.Arg1), Integer.Parse(action.Arg2))
            Case ActionKind.RaidPartition : ActionQueue.SelectRaidPartition(Integer.Parse(action.Arg1), Integer.Parse(action.Arg2))
            Case ActionKind.ClearDiskSelection : ActionQueue.ClearDiskSelection()
            Case ActionKind.ClearRaidSelection : ActionQueue.ClearRaidSelection()
            Case ActionKind.AwaitButton
                ' Arg2 is compared with "TRUE" ignoring case.
                If Not ActionQueue.AwaitButton(action.Arg1, action.Arg2.ToUpperInvariant = "TRUE") Then Exit Sub
            Case ActionKind.AwaitLabel
                If Not ActionQueue.AwaitLabel(action.Arg1) Then Exit Sub
            Case ActionKind.ConfigReset : ActionQueue.ResetConfig()
            Case ActionKind.ConfigSetBoolFalse : ActionQueue.SetConfigBool(action.Arg1, action.Arg2, False)
            Case ActionKind.ConfigSetBoolTrue : ActionQueue.SetConfigBool(action.Arg1, action.Arg2, True)
            ' The automation log is flushed before Shutdown. MainWindow_Closing then skips its
            ' confirmation because Unattended is set.
            Case ActionKind.CloseApp : AutomationLog.Flush() : Application.Current.Shutdown()
            ' An unknown kind throws and stays at the head of the queue.
            Case Else : Throw New AppState.CancelException
        End Select
        ActionQueue.Actions.RemoveAt(0)
    End Sub
    Friend Sub StartActionQueue()

        If ActionQueue.Actions.Count = 0 Then Return

        ActionQueue.Unattended = True
        _actionTimer.Interval = New TimeSpan(0, 0, 1)
        AddHandler _actionTimer.Tick, New EventHandler(
            Sub()
                ProcessNextAction()
            End Sub)
        _actionTimer.Start()

    End Sub

    Private Function GetSelectedPage() As PageBase
        If TabSelector Is Nothing Then Return Nothing
        If TabSelector.SelectedItem Is Nothing Then Return Nothing
        Return CType(CType(TabSelector.SelectedItem, TabEntry).Content, PageBase)
    End Function

    ''' <summary>
    ''' Polls until the tab reports closed; each retry blocks the UI thread for 100 ms and then
    ''' re-queues itself. After removal the tab to the left is selected; removing the first tab
    ''' leaves the selection to the TabControl.
    ''' </summary>
    Private Sub RemoveClosedTab(entry As TabEntry)

        If entry.IsClosed() Then
            Dim index = TabSelector.Items.IndexOf(entry)
            TabSelector.Items.Remove(entry)
            If index > 0 Then TabSelector.SelectedIndex = index - 1
        Else
            System.Threading.Thread.Sleep(100)
            Dispatcher.BeginInvoke(New EntryCallback(Of TabEntry)(
                Sub(tab As TabEntry)
                    RemoveClosedTab(tab)
                End Sub), CType(entry, Object))
        End If
    End Sub
    Private Sub CloseTab(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim tab = CType(TabSelector.Items(TabSelector.SelectedIndex), TabEntry)
        ' Close tab in parent
        tab.BeginClose()

        ' Removal is queued so it runs after this handler and can wait for BeginClose to finish.
        Dispatcher.BeginInvoke(New EntryAction(Of TabEntry)(
        Sub(ctb As TabEntry)
            RemoveClosedTab(ctb)
        End Sub), CType(tab, Object))
    End Sub
    ''' <summary>
    ''' after may be Nothing, a PageBase or a TabEntry; any other type throws
    ''' InvalidOperationException.
    ''' </summary>
    Public Sub AddEntry(title As String, page As PageBase, closable As Boolean, selectEntry As Boolean, after As Object)
        If after Is Nothing Then
            InsertEntryAfterPage(title, page, closable, selectEntry, Nothing)

        ElseIf TypeOf after Is PageBase Then
            InsertEntryAfterPage(title, page, closable, selectEntry, CType(after, PageBase))

        ElseIf TypeOf after Is TabEntry Then
            InsertEntryAfter(title, page, closable, selectEntry, CType(after, TabEntry))

        Else
            Throw New InvalidOperationException
        End If
    End Sub
    Private Sub InsertEntryAfterPage(title As String, page As PageBase, closable As Boolean, selectEntry As Boolean, afterPage As PageBase)

        Dim ctb As New TabEntry(title, page, closable)

        Dim e = TabSelector.Items.Count
        If e > 1 Then e -= 1 ' set insert position to last item before settings

        If afterPage IsNot Nothing Then e = IndexOfContent(afterPage)
        If e < 0 Then
            e = TabSelector.Items.Count - 1
        Else
            e = TabSelector.Items.Count
            If e > 1 Then e -= 1 ' set insert position to last item before settings
        End If
        TabSelector.Items.Insert(e, ctb)
        If selectEntry Then TabSelector.SelectedIndex = e
    End Sub
    ''' <summary>
    ''' With no afterEntry the tab goes after all others. An afterEntry not in the list puts it
    ''' before the last tab.
    ''' </summary>
    Public Sub InsertEntryAfter(title As String, page As PageBase, closable As Boolean, selectEntry As Boolean, afterEntry As TabEntry)

        Dim ctb As New TabEntry(title, page, closable)

        Dim e = TabSelector.Items.Count
        If afterEntry IsNot Nothing Then
            e = TabSelector.Items.IndexOf(afterEntry)
            If e < 0 Then
                e = TabSelector.Items.Count - 1
            Else
                e += 1
            End If
        End If
        TabSelector.Items.Insert(e, ctb)
        If selectEntry Then TabSelector.SelectedIndex = e
    End Sub
    ''' <summary>
    ''' Inserts before the last tab, or at 0 when there are none. Loaded relies on this: Settings is
    ''' added first, then Home lands at index 0, so Settings stays last.
    ''' </summary>
    Public Sub AddEntry(title As String, page As PageBase, closable As Boolean, selectEntry As Boolean)

        Dim ctb As New TabEntry(title, page, closable)
        Dim position = TabSelector.Items.Count - 1
        If position < 0 Then position = 0

        TabSelector.Items.Insert(position, ctb)

        If selectEntry Then TabSelector.SelectedIndex = position

    End Sub
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        AppRoot.MainWindow = Me

        Title = $"Recovery {AppInfo.GetVersion()}"

        HomeEntry = New SettingsWindow
        AddEntry("Settings", HomeEntry, False, False)
        AddEntry("Home", StatusEntry, False, True)
        StatusEntry.ScanThread.Start()

        AddHandler _performanceTimer.Tick,
                New EventHandler(
                Sub(xs As Object, xw As EventArgs)
                    UpdatePerformanceInfo()
                End Sub)
        _performanceTimer.Start()

        CType(System.Windows.Application.Current, SplashApplication).Splash.Close(New TimeSpan(0, 0, 2))
        StartupTasks.Run()

    End Sub
    Friend Function IndexOfContent(page As PageBase) As Integer
        Dim i As Integer
        For i = 0 To TabSelector.Items.Count - 1
            ' Returns the first tab whose page Equals the given one, or -1.
            If CType(CType(TabSelector.Items(i), TabEntry).Content, PageBase).Equals(page) Then
                Return i
            End If
        Next
        Return -1
    End Function
    Friend Sub SelectContent(page As PageBase)
        Dim index = IndexOfContent(page)
        If index >= 0 Then TabSelector.SelectedIndex = index
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Ask user for confirmation if not in debug mode and not unattended
        If Not System.Diagnostics.Debugger.IsAttached AndAlso Not ActionQueue.Unattended Then
            Dim Response = MessageBox.Show(Me, "Are you sure you want to quit?", "Wait", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If Response <> MessageBoxResult.Yes Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        ' Close all tabs
        Dim entry As TabEntry
        Dim closingEntry As TabEntry
        Dim CloseTabs As New List(Of TabEntry)

        For i = 0 To TabSelector.Items.Count - 1
            entry = CType(TabSelector.Items(i), TabEntry)
            If Not entry.CloseButtonVisible Then CloseTabs.Add(entry)
        Next
        For i = 0 To CloseTabs.Count - 1
            closingEntry = CloseTabs(i)
            closingEntry.BeginClose()
            Dispatcher.BeginInvoke(New EntryAction(Of TabEntry)(
                Sub(ctb As TabEntry)
                    RemoveClosedTab(ctb)
                End Sub), CType(closingEntry, Object))
        Next

        ' Shutdown order: flag closing, stop parallel work, flush the file store, then close the
        ' logger, so the earlier steps run with logging still open. The tab removals queued above
        ' run only after this handler returns.
        AppState.IsClosing = True

        ParallelRunner.StopAll()

        FileStore.Flush()

        Logger.Close()


    End Sub

    Private Sub TabSelector_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabSelector.SelectionChanged

        If TabSelector.SelectedItem Is Nothing Then Return
        ' because of the race condition between SelectionChanged and (Un)SelectedItems, force update
        If Not (_forceTabUpdate Or e.RemovedItems.Count > 0) Then Return
        ' Nothing to do if the selected item is among the removed ones.
        If e.RemovedItems.Contains(TabSelector.SelectedItem) Then Return

        Dim page = CType(CType(TabSelector.SelectedItem, TabEntry).Content, PageBase)

        ' Remove ribbon tabs from other pages
        Ribbon.Tabs.Clear()

        ' Show ribbon tab from page if it has one
        If page.TabItem IsNot Nothing Then
            ' TabItem must be a Fluent.RibbonTabItem or this cast throws. The Tabs were cleared
            ' first, so only the selected page's ribbon tab is shown.
            Ribbon.Tabs.Add(CType(page.TabItem, Fluent.RibbonTabItem))
            page.TabItem.IsSelected = True
        End If

    End Sub

    Private Sub RefreshDiskDetails(sender As Object, e As RoutedEventArgs)
        ' The selected page must be a DiskDetailsPage; any other page, or none, makes this throw.
        CType(GetSelectedPage(), DiskDetailsPage).RefreshSmartData()
    End Sub

    Private Sub RefreshDetailsView(sender As Object, e As RoutedEventArgs)
        CType(GetSelectedPage(), DetailsView).RefreshDetails()
    End Sub

End Class
End Namespace
