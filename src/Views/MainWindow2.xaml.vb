Imports System.Windows
Imports System.Windows.Controls

Namespace Views
''' <summary>
''' Main shell window. Each tab holds a RemoteControlBase page whose ribbon tab is shown while it is
''' selected. A one-second timer can replay the action script that ActionFileLoader read.
''' </summary>
Public NotInheritable Class MainWindow2 : Inherits Fluent.RibbonWindow
    Dim _performanceTimer As New System.Windows.Threading.DispatcherTimer
    Dim _lastSampleTime As Date = Now
    Dim _lastProcessorTime As TimeSpan
    Dim _peakMemory As Long = 0
    Dim _errorLogged As Boolean

    Dim _actionTimer As New System.Windows.Threading.DispatcherTimer
    Dim _actionHandlerAttached As Boolean
    Friend _diskPage As RemoteControlBase
    Friend _partitionPage As RemoteControlBase
    Friend HomeEntry As App.DiskManagement.Views.SettingsWindow
    ''' <summary>Set to close without asking: by a running script or a forced close.</summary>
    Friend CloseWithoutAsking As Boolean
    Friend Shadows ReadOnly Owner As New PanelOwner
    Friend Delegate Sub KeyPreviewHandler(e As System.Windows.Input.KeyEventArgs)
    Private Event KeyPreview As KeyPreviewHandler
    Private Enum DwmWindowAttribute
        WindowCornerPreference = 33
    End Enum
    Private Enum DwmCornerPreference
        Round = 2
    End Enum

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
        Try
            Using currentProcess = System.Diagnostics.Process.GetCurrentProcess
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
                    If TraceLog.IsLogging Then
                        memoryText = $"{SizeFormatter.FormatSize(memory)} (Peak: {SizeFormatter.FormatSize(_peakMemory)}, GC L0:{GC.CollectionCount(0)} L1:{GC.CollectionCount(1)} L2:{GC.CollectionCount(2)})"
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

                    Dim performanceText = coresText & memoryText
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
                TraceLog.LogPrefixed("{0}", ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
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
        If ActionFileLoader._actions.Count = 0 Then
            TraceLog.WriteToFile("")
            _actionTimer.Stop()
            CloseWithoutAsking = False
            Exit Sub
        End If
        Dim action As ReportEntry = ActionFileLoader._actions(0)

        ' While any operation is active nothing runs and _configPath is not updated.
        If ProgressRunner._activeCount > 0 Then
            TraceLog.WriteToFile("")
            Return
        End If

        TraceLog.WriteToFile("", action)

        ActionFileLoader._configPath = action.Detail


        Select Case action.Context
            Case ExecutionContext.Delay
                ' Title counts ticks to wait: "3" is decremented on three ticks and removed on the
                ' fourth. Non-numeric text makes Integer.Parse throw.
                Dim remaining As Integer = Integer.Parse(action.Title)
                If remaining > 0 Then
                    action.Title = (remaining - 1).ToString()
                    Exit Sub
                End If
            Case ExecutionContext.ClickButton : ActionFileLoader.ClickButton(action.Title)
            Case ExecutionContext.Dropdown : ActionFileLoader.SelectDropdown(action.Title, action.Source, action.Summary)
            Case ExecutionContext.SelectCombobox : ActionFileLoader.SelectCombobox(action.Title)
            Case ExecutionContext.Disk : ActionFileLoader.SelectDisk(Integer.Parse(action.Title))
            Case ExecutionContext.Raid : ActionFileLoader.SelectRaid(Integer.Parse(action.Title))
            Case ExecutionContext.DiskPartition : ActionFileLoader.SelectDiskPartition(Integer.Parse(action.Title), Integer.Parse(action.Source))
            Case ExecutionContext.RaidPartition : ActionFileLoader.SelectRaidPartition(Integer.Parse(action.Title), Integer.Parse(action.Source))
            Case ExecutionContext.ClearDiskSelection : ActionFileLoader.ClearDiskSelection()
            Case ExecutionContext.ClearRaidSelection : ActionFileLoader.ClearRaidSelection()
            Case ExecutionContext.AwaitButton
                ' Source is compared with "TRUE" ignoring case.
                If Not ActionFileLoader.AwaitButton(action.Title, action.Source.ToUpperInvariant = "TRUE") Then Exit Sub
            Case ExecutionContext.AwaitLabel
                If Not ActionFileLoader.AwaitLabel(action.Title) Then Exit Sub
            ' The settings tab shows, and hands on, what the script stored.
            Case ExecutionContext.ConfigReset : ActionFileLoader.ResetConfig() : HomeEntry.ResetDefaults()
            Case ExecutionContext.ConfigSetBoolFalse : ActionFileLoader.SetConfigBool(action.Title, action.Source, False) : HomeEntry.LoadSettings()
            Case ExecutionContext.ConfigSetBoolTrue : ActionFileLoader.SetConfigBool(action.Title, action.Source, True) : HomeEntry.LoadSettings()
            ' MainWindow_Closing then skips its confirmation because CloseWithoutAsking is set.
            Case ExecutionContext.CloseApp : Application.Current.Shutdown()
            ' Ticks the settings tab's LimitCheck and then LimitDetailCheck, which it enables only
            ' while LimitCheck is on.
            Case ExecutionContext.IgnoreBtrfsChunks
                ActionFileLoader.SetConfigBool(StringLookup.GetString(750676069), StringLookup.GetString(750676322), True) : HomeEntry.LoadSettings()
                ActionFileLoader.SetConfigBool(StringLookup.GetString(750676069), StringLookup.GetString(750676338), True) : HomeEntry.LoadSettings()
            ' An unknown kind throws and stays at the head of the queue; so do TestSetBool and the
            ' password kinds, whose targets are not in the sources.
            Case Else : Throw New Helpers.EngineException
        End Select
        ActionFileLoader._actions.RemoveAt(0)
    End Sub
    Friend Sub StartActionQueue()

        If ActionFileLoader._actions.Count = 0 Then Return

        CloseWithoutAsking = True
        _actionTimer.Interval = New TimeSpan(0, 0, 1)
        If Not _actionHandlerAttached Then
            AddHandler _actionTimer.Tick, New EventHandler(
                Sub()
                    ProcessNextAction()
                End Sub)
            _actionHandlerAttached = True
        End If
        _actionTimer.Start()

    End Sub

    Private Function GetSelectedPage() As RemoteControlBase
        If PageTabs Is Nothing Then Return Nothing
        If PageTabs.SelectedItem Is Nothing Then Return Nothing
        Return CType(CType(PageTabs.SelectedItem, TabEntry).Content, RemoteControlBase)
    End Function

    ''' <summary>
    ''' Polls until the tab reports closed; each retry blocks the UI thread for 100 ms and then
    ''' re-queues itself. After removal the tab to the left is selected; removing the first tab
    ''' leaves the selection to the TabControl.
    ''' </summary>
    Private Sub RemoveClosedTab(entry As TabEntry)

        If entry.IsClosed() Then
            Dim index = PageTabs.Items.IndexOf(entry)
            PageTabs.Items.Remove(entry)
            If index > 0 Then PageTabs.SelectedIndex = index - 1
        Else
            System.Threading.Thread.Sleep(100)
            Dispatcher.BeginInvoke(New Action(Of TabEntry)(
                Sub(tab As TabEntry)
                    RemoveClosedTab(tab)
                End Sub), CType(entry, Object))
        End If
    End Sub
    Private Sub CloseTab(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim tab = CType(PageTabs.Items(PageTabs.SelectedIndex), TabEntry)
        ' Close tab in parent
        tab.BeginClose()

        ' Removal is queued so it runs after this handler and can wait for BeginClose to finish.
        Dispatcher.BeginInvoke(New Action(Of TabEntry)(
        Sub(closedTab As TabEntry)
            RemoveClosedTab(closedTab)
        End Sub), CType(tab, Object))
    End Sub
    ''' <summary>
    ''' after may be Nothing, a RemoteControlBase or a TabEntry; any other type throws
    ''' InvalidOperationException.
    ''' </summary>
    Public Sub AddEntry(title As String, page As RemoteControlBase, closable As Boolean, selectEntry As Boolean, after As Object)
        If after Is Nothing Then
            InsertEntryAfterPage(title, page, closable, selectEntry, Nothing)

        ElseIf TypeOf after Is RemoteControlBase Then
            InsertEntryAfterPage(title, page, closable, selectEntry, CType(after, RemoteControlBase))

        ElseIf TypeOf after Is TabEntry Then
            InsertEntryAfter(title, page, closable, selectEntry, CType(after, TabEntry))

        Else
            Throw New InvalidOperationException
        End If
    End Sub
    Private Sub InsertEntryAfterPage(title As String, page As RemoteControlBase, closable As Boolean, selectEntry As Boolean, afterPage As RemoteControlBase)

        Dim tab As New TabEntry(title, page, closable)

        Dim index = PageTabs.Items.Count
        If index > 1 Then index -= 1 ' set insert position to last item before settings

        If afterPage IsNot Nothing Then index = IndexOfContent(afterPage)
        If index < 0 Then
            index = PageTabs.Items.Count - 1
        Else
            index = PageTabs.Items.Count
            If index > 1 Then index -= 1 ' set insert position to last item before settings
        End If
        PageTabs.Items.Insert(index, tab)
        If selectEntry Then PageTabs.SelectedIndex = index
    End Sub
    ''' <summary>
    ''' With no afterEntry the tab goes after all others. An afterEntry not in the list puts it
    ''' before the last tab.
    ''' </summary>
    Public Sub InsertEntryAfter(title As String, page As RemoteControlBase, closable As Boolean, selectEntry As Boolean, afterEntry As TabEntry)

        Dim tab As New TabEntry(title, page, closable)

        Dim index = PageTabs.Items.Count
        If afterEntry IsNot Nothing Then
            index = PageTabs.Items.IndexOf(afterEntry)
            If index < 0 Then
                index = PageTabs.Items.Count - 1
            Else
                index += 1
            End If
        End If
        PageTabs.Items.Insert(index, tab)
        If selectEntry Then PageTabs.SelectedIndex = index
    End Sub
    ''' <summary>
    ''' Inserts before the last tab, or at 0 when there are none. Loaded relies on this: Settings is
    ''' added first, then Home lands at index 0, so Settings stays last.
    ''' </summary>
    Public Sub AddEntry(title As String, page As RemoteControlBase, closable As Boolean, selectEntry As Boolean)

        Dim tab As New TabEntry(title, page, closable)
        Dim position = PageTabs.Items.Count - 1
        If position < 0 Then position = 0

        PageTabs.Items.Insert(position, tab)

        If selectEntry Then PageTabs.SelectedIndex = position

    End Sub
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        DisplayHelpers._currentDevice = Me

        Title = AppInfo.GetTitle()

        ' Each tab lands before the last one: the settings go first and stay last, the disk list
        ' goes before them and the opened devices between the two, so the last two tabs are the
        ' opened devices and the settings.
        HomeEntry = New App.DiskManagement.Views.SettingsWindow
        AddEntry("Settings", HomeEntry, False, False)
        _partitionPage = New OpenedDevicesPage
        Dim diskPage As New DiskScanWindow
        _diskPage = diskPage
        AddEntry(_diskPage.GetLabel(), _diskPage, False, True)
        AddEntry(CStr(_partitionPage.GetRibbonTab().Header), _partitionPage, False, False)
        ' The page's first scan of the drive slots starts with the window.
        diskPage._workerThread.Start(New HashSet(Of StorageDevice2))



        AddHandler _performanceTimer.Tick,
                New EventHandler(
                Sub(tickSender As Object, tickArgs As EventArgs)
                    UpdatePerformanceInfo()
                End Sub)
        _performanceTimer.Start()

        ' No splash is shown when ShellApp skipped it.
        CType(System.Windows.Application.Current, ShellApp)._splashScreen?.Close(New TimeSpan(0, 0, 2))
        ActionFileLoader.Load()
        StartActionQueue()

    End Sub
    Friend Function IndexOfContent(page As RemoteControlBase) As Integer
        Dim i As Integer
        For i = 0 To PageTabs.Items.Count - 1
            ' Returns the first tab whose page Equals the given one, or -1.
            If CType(CType(PageTabs.Items(i), TabEntry).Content, RemoteControlBase).Equals(page) Then
                Return i
            End If
        Next
        Return -1
    End Function
    Friend Sub SelectContent(page As RemoteControlBase)
        Dim index = IndexOfContent(page)
        If index >= 0 Then PageTabs.SelectedIndex = index
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Ask user for confirmation if not in debug mode and not unattended
        If Not System.Diagnostics.Debugger.IsAttached AndAlso Not CloseWithoutAsking Then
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

        For i = 0 To PageTabs.Items.Count - 1
            entry = CType(PageTabs.Items(i), TabEntry)
            If entry.ContentVisibility <> Visibility.Visible Then CloseTabs.Add(entry)
        Next
        For i = 0 To CloseTabs.Count - 1
            closingEntry = CloseTabs(i)
            closingEntry.BeginClose()
            Dispatcher.BeginInvoke(New Action(Of TabEntry)(
                Sub(closedTab As TabEntry)
                    RemoveClosedTab(closedTab)
                End Sub), CType(closingEntry, Object))
        Next

        ' Shutdown order: save the settings, then stop the log reports, so the earlier step runs
        ' with logging still open. The tab removals queued above run only after this handler
        ' returns.
        SettingsCache.Flush()

        TraceLog.ReportStop()


    End Sub

    Private Sub PageTabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PageTabs.SelectionChanged

        If PageTabs.SelectedItem Is Nothing Then Return
        ' because of the race condition between SelectionChanged and (Un)SelectedItems, force update
        If Not (_forceTabUpdate Or e.RemovedItems.Count > 0) Then Return
        ' Nothing to do if the selected item is among the removed ones.
        If e.RemovedItems.Contains(PageTabs.SelectedItem) Then Return

        AddPageToRibbon(CType(CType(PageTabs.SelectedItem, TabEntry).Content, RemoteControlBase))

    End Sub

    ''' <summary>
    ''' Shows the page's ribbon tab, if it has one, in place of the ribbon tabs of other pages.
    ''' </summary>
    Friend Sub AddPageToRibbon(page As RemoteControlBase)

        ' Remove ribbon tabs from other pages
        Ribbon.Tabs.Clear()

        ' Show ribbon tab from page if it has one
        Dim tabItem = page.GetRibbonTab()
        If tabItem IsNot Nothing Then
            ' The Tabs were cleared first, so only this page's ribbon tab is shown.
            Ribbon.Tabs.Add(tabItem)
            tabItem.IsSelected = True
        End If

    End Sub

    Friend Function GetPageTabs() As TabControl
        Return PageTabs
    End Function

    ''' <summary>
    ''' Shows the wait cursor while tabs are added; Refresh ends it.
    ''' </summary>
    Friend Sub SetBusy(busy As Boolean)
        Cursor = If(busy, System.Windows.Input.Cursors.Wait, Nothing)
    End Sub

    ''' <summary>
    ''' Runs Refresh once the dispatcher has finished the caller's changes to the tabs.
    ''' </summary>
    Friend Sub RaiseRefresh()
        Dispatcher.BeginInvoke(New Action(AddressOf Refresh), System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Tells every page that registered with Owner to refresh, then ends the busy state.
    ''' </summary>
    Friend Sub Refresh()
        Owner.Refresh()
        SetBusy(False)
    End Sub

    Friend Sub AddKeyPreviewHandler(handler As KeyPreviewHandler)
        AddHandler KeyPreview, handler
    End Sub

    Friend Sub RemoveKeyPreviewHandler(handler As KeyPreviewHandler)
        RemoveHandler KeyPreview, handler
    End Sub

    Private Sub MainWindow_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        RaiseEvent KeyPreview(e)
    End Sub

End Class

''' <summary>
''' Pages register here to be told when the main window refreshes.
''' </summary>
Friend NotInheritable Class PanelOwner
    Friend Delegate Sub RefreshHandler()
    Private Event Refreshed As RefreshHandler

    Friend Sub AddRefreshHandler(handler As RefreshHandler)
        AddHandler Refreshed, handler
    End Sub

    Friend Sub RemoveRefreshHandler(handler As RefreshHandler)
        RemoveHandler Refreshed, handler
    End Sub

    Friend Sub Refresh()
        RaiseEvent Refreshed()
    End Sub
End Class
End Namespace
