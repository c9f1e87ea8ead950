Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Fluent

Namespace App.Analysis
''' <summary>
''' Hosts the content tabs, each a RibbonTabEntry wrapping an OptionsPageBase, and swaps the Fluent
''' ribbon to match the selected page. It also refreshes a CPU, memory and network status line and
''' runs the scripted CommandQueue one step per timer tick.
''' </summary>
Public NotInheritable Class MainWindow

    ''' <summary>
    ''' Its Tick calls UpdateStatus, which only redraws once more than 3 seconds have passed since
    ''' the last refresh.
    ''' </summary>
    Dim _statsTimer As New DispatcherTimer
    ''' <summary>
    ''' Start of the current sampling window; it moves forward only when a status line is actually
    ''' produced.
    ''' </summary>
    Dim _lastSampleTime As DateTime = Now
    ''' <summary>
    ''' Starts at zero, so the first CPU figure counts all processor time since the process started.
    ''' </summary>
    Dim _lastProcessorTime As TimeSpan
    ''' <summary>
    ''' Highest private memory seen so far; it only ever rises.
    ''' </summary>
    Dim _peakMemory As Long = 0
    ''' <summary>
    ''' Network baselines from the Channel totals for the pending items, taken at the previous
    ''' refresh.
    ''' </summary>
    Dim _lastReceived As Long = 0
    Dim _lastNetworkTime As TimeSpan
    ''' <summary>
    ''' Once set, it is never cleared, so a failing status update is logged at most once for the
    ''' window's lifetime.
    ''' </summary>
    Dim _errorLogged As Boolean
    Dim _commandTimer As DispatcherTimer = New DispatcherTimer()
    ''' <summary>
    ''' Guards against attaching RunNextCommand twice when StartCommandTimer is called again, which
    ''' would run two steps per tick.
    ''' </summary>
    Dim _commandTickAttached As Boolean

    ''' <summary>
    ''' Added as a tab in MainWindow_Loaded, where its RefreshTimer is also started.
    ''' </summary>
    Friend ReadOnly _sidePanel As New StatusPanel
    Friend ReadOnly _secondaryPanel As New ProcessPanel

    ''' <summary>
    ''' Assigned in MainWindow_Loaded, not in the constructor.
    ''' </summary>
    Friend _mainPage As StartPage

    ''' <summary>
    ''' Starts True and is not changed in this class, so the Or in ContentTabs_SelectionChanged is
    ''' satisfied on every change.
    ''' </summary>
    Dim _syncRibbon As Boolean = True

    <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function DwmSetWindowAttribute(ByVal hwnd As IntPtr, ByVal attribute As DwmWindowAttribute, ByRef value As DwmAttributeValue, ByVal size As UInteger) As Long
    End Function

    Public Sub New()
        InitializeComponent()
        Try
            ' EnsureHandle creates the native window before it is shown, so the corner attribute
            ' can be set here in the constructor.
            Dim hwnd = New System.Windows.Interop.WindowInteropHelper(Window.GetWindow(Me)).EnsureHandle()
            Dim preference As DwmAttributeValue = DwmAttributeValue.DWMWCP_ROUND
            ' Any exception is swallowed, so the window still opens without the corner preference
            ' if the call fails.
            DwmSetWindowAttribute(hwnd, DwmWindowAttribute.DWMWA_WINDOW_CORNER_PREFERENCE, preference, CUInt(Marshal.SizeOf(Of UInteger)()))
        Catch
        End Try
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The confirmation is skipped while a debugger is attached or a command script is running,
        ' so scripted CloseApp runs and debugging sessions are not blocked.
        If Not Debugger.IsAttached AndAlso Not CommandQueue.IsRunning AndAlso
            MessageBox.Show(Me, StringTable.GetString(-423657323), StringTable.GetString(-423657224), MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
            e.Cancel = True
            Return
        End If

        ' Only entries whose Kind is 0 are closed; the others are left to the control.
        Dim entriesToClose As New List(Of RibbonTabEntry)
        For i As Integer = 0 To ContentTabs.Items.Count - 1
            Dim entry As RibbonTabEntry = CType(ContentTabs.Items(i), RibbonTabEntry)
            If entry.Kind = 0 Then
                entriesToClose.Add(entry)
            End If
        Next
        For j As Integer = 0 To entriesToClose.Count - 1
            Dim entry As RibbonTabEntry = entriesToClose(j)
            entry.BeginClose()
            ' Actual removal is queued on the dispatcher and waits in RemoveTabWhenReady until
            ' BeginClose has finished.
            Me.Dispatcher.BeginInvoke(New TabCallback(Of RibbonTabEntry)(AddressOf RemoveTabWhenReady), entry)
        Next

        ' Sets IsClosing before saving and cleanup, and closes the Logger only after those steps.
        AppState.IsClosing = True
        Persistence.Save()
        FileOps.Cleanup()
        Logger.Close()
    End Sub

    Private Sub UpdateStatus()
        Dim overrideText As String = Channel.StatusOverride
        ' A non-empty StatusOverride replaces the whole measured line and skips sampling, leaving
        ' every baseline untouched.
        If Not String.IsNullOrEmpty(overrideText) Then
            StatusLabel.Content = overrideText
            Return
        End If

        Try
            Using currentProcess As Process = Process.GetCurrentProcess()
                'CPU USAGE
                Dim processorTime As TimeSpan = currentProcess.TotalProcessorTime
                Dim processorDelta As TimeSpan = processorTime.Subtract(_lastProcessorTime)
                Dim cpuUsageTotal As Double = processorDelta.TotalSeconds

                ' Both deltas are measured from the last successful refresh, not from the previous
                ' tick.
                Dim nowDate As TimeSpan = Now.Subtract(_lastSampleTime)
                Dim seconds As Double = nowDate.TotalSeconds

                ' While 3 seconds or less have passed, nothing is updated, so a later tick
                ' measures over the longer span.
                If seconds > 3 Then

                    'MEMORY USAGE
                    Dim currentMemory As Long = currentProcess.PrivateMemorySize64
                    _peakMemory = Math.Max(_peakMemory, currentMemory)
                    Dim memoryText As String
                    If Logger.Enabled Then
                        memoryText = String.Format(StringTable.GetString(-423656756),
                                                 ByteFormatter.Format(currentMemory), ByteFormatter.Format(_peakMemory),
                                                 GC.CollectionCount(0), GC.CollectionCount(1), GC.CollectionCount(2),
                                                 AppState.MemoryInUse())

                    Else
                        memoryText = String.Format(StringTable.GetString(-423656699), ByteFormatter.Format(currentMemory), ByteFormatter.Format(_peakMemory))
                    End If

                    ' CPU seconds per wall-clock second, so it can exceed 1 when several cores are
                    ' busy. For example, 2 s of CPU time over 4 s gives 0.5; 6 s over 4 s gives
                    ' 1.5 and selects the second format.
                    Dim cpuUsage As Double = (cpuUsageTotal / seconds)

                    Dim cpuText = String.Format(StringTable.GetString(-423656673), cpuUsage)
                    If cpuUsage > 1 Then
                        cpuText = String.Format(StringTable.GetString(-423656640), cpuUsage)
                    End If

                    'NETWORK USAGE
                    Dim netsb As String = String.Empty
                    Dim totalReceived As Long = 0
                    Dim avgDownloadSpeed As Double = 0
                    ' The network part appears only while items are pending. With 6,000,000 bytes
                    ' received over 4 s, the rate shown is the formatted value of 1,500,000 per
                    ' second.
                    If PendingQueue.Items.Count > 0 Then
                        totalReceived = 0
                        avgDownloadSpeed = 0
                        totalReceived = Channel.TotalReceived(PendingQueue.Items) - _lastReceived
                        avgDownloadSpeed = Channel.Elapsed(PendingQueue.Items).Subtract(_lastNetworkTime).TotalSeconds

                        ' Baselines are refreshed only after the deltas have been computed from
                        ' the old values.
                        _lastNetworkTime = Channel.Elapsed(PendingQueue.Items)
                        _lastReceived = Channel.TotalReceived(PendingQueue.Items)
                        netsb = String.Format(StringTable.GetString(-423656614),
                                              ByteFormatter.Format(CLng(totalReceived / seconds)),
                                              avgDownloadSpeed / seconds
                                              )
                    End If
                    ' Order is CPU, then memory, then network. The CPU and time baselines advance
                    ' only here, after a line has been built.
                    Dim statusText = cpuText & memoryText & netsb
                    _lastProcessorTime = processorTime
                    _lastSampleTime = Now

                    StatusLabel.Content = statusText
                End If
            End Using
        Catch ex As Exception
            ' Any failure while sampling shows a fallback text instead of stale figures.
            StatusLabel.Content = StringTable.GetString(-423656573)
            If Not _errorLogged Then
                Logger.WriteError(StringTable.GetString(-423656549), ex.Message)
                _errorLogged = True
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Each tick handles at most one step, always the head of CommandQueue.Steps. Any early Return
    ''' leaves that step in place to retry on the next tick; only completion reaches RemoveAt. An
    ''' empty queue stops the timer and clears IsRunning, which re-enables the close confirmation.
    ''' </summary>
    Private Sub RunNextCommand()

        If Not CommandQueue.Steps.Any Then
            Logger.Write(StringTable.GetString(-423656497))
            _commandTimer.Stop()
            CommandQueue.IsRunning = False
            Return
        End If

        Dim command As CommandStep = CommandQueue.Steps.First
        ' While any work is counted as busy, the step waits; the counter is read with Interlocked
        ' for an atomic 64-bit read.
        If System.Threading.Interlocked.Read(CommandCounter.Busy) > 0 Then
            Logger.Write(StringTable.GetString(-423657430))
            Return
        End If

        Logger.Write(StringTable.GetString(-423657446), command)

        CommandQueue.CurrentLine = command.Line

        Select Case command.Kind
            Case CommandKind.Delay
                ' Target holds the remaining tick count and is decremented in place. "2" becomes
                ' "1", then "0", and on the third tick 0 falls through to removal.
                Dim remaining As Integer = Integer.Parse(command.Target)
                If remaining > 0 Then
                    command.Target = (remaining - 1).ToString
                    Return
                End If
            Case CommandKind.ClickButton
                CommandQueue.ClickButton(command.Target)
            Case CommandKind.Dropdown
                CommandQueue.SelectDropdown(command.Target, command.Value)
            Case CommandKind.SelectCombobox
                CommandQueue.SelectCombobox(command.Target)
            Case CommandKind.Disk
                ' Integer.Parse throws on non-numeric text, and the exception leaves the Tick
                ' handler with the step still queued.
                CommandQueue.SelectDisk(Integer.Parse(command.Target))
            Case CommandKind.Raid
                CommandQueue.SelectRaid(Integer.Parse(command.Target))
            Case CommandKind.DiskPartition
                CommandQueue.SelectDiskPartition(Integer.Parse(command.Target), Integer.Parse(command.Value))
            Case CommandKind.RaidPartition
                CommandQueue.SelectRaidPartition(Integer.Parse(command.Target), Integer.Parse(command.Value))
            Case CommandKind.ClearDiskSelection
                CommandQueue.ClearDiskSelection()
            Case CommandKind.ClearRaidSelection
                CommandQueue.ClearRaidSelection()
            Case CommandKind.AwaitButton
                ' The second argument is True when Value, upper-cased, equals the string-table
                ' entry. A False result keeps the step for the next tick.
                If Not CommandQueue.AwaitButton(command.Target, command.Value.ToUpperInvariant = StringTable.GetString(-423657407)) Then Return
            Case CommandKind.AwaitLabel
                If Not CommandQueue.AwaitLabel(command.Target) Then Return
            Case CommandKind.CloseApp

                ' Statistics are written only when TotalData is non-zero, which guards the
                ' DownloadedData / TotalData division.
                If CloseAppCounter.TotalData <> 0 Then
                    Logger.Write(StringTable.GetString(-423647916), CloseAppCounter.TotalData)
                    Logger.Write(StringTable.GetString(-423647811), CloseAppCounter.DownloadedData, CloseAppCounter.DownloadedData / CloseAppCounter.TotalData)
                    Logger.Write(StringTable.GetString(-423647763), CloseAppCounter.DownloadedPackages / CloseAppCounter.TotalPackages)
                End If
                Application.Current.Shutdown()
            Case Else
                ' Any kind without a case is rejected with AccessFailure rather than silently
                ' skipped.
                Throw New AppState.AccessFailure
        End Select

        CommandQueue.Steps.RemoveAt(0)

    End Sub


    ''' <summary>
    ''' Nothing starts if the script is empty. IsRunning suppresses the close confirmation. The
    ''' Tick handler is attached only once.
    ''' </summary>
    Friend Sub StartCommandTimer()
        If Not CommandQueue.Steps.Any() Then Return
        CommandQueue.IsRunning = True
        ' One-second ticks mean each step, including each Delay count, takes at least a second.
        _commandTimer.Interval = (New TimeSpan(0, 0, 1))
        If Not _commandTickAttached Then
            AddHandler _commandTimer.Tick, AddressOf RunNextCommand
            _commandTickAttached = True
        End If
        _commandTimer.Start()
    End Sub


    Private Sub CloseTab_MouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Acts on the currently selected tab, whatever the sender is.
        Dim entry As RibbonTabEntry = DirectCast(ContentTabs.Items(ContentTabs.SelectedIndex), RibbonTabEntry)
        entry.BeginClose()
        Me.Dispatcher.BeginInvoke(New TabCallback(Of RibbonTabEntry)(AddressOf RemoveTabWhenReady), entry)
    End Sub


    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ListRefresher.Owner = Me

        Me.Title = String.Format(StringTable.GetString(-423657394), AppInfo.Version)

        _mainPage = New StartPage

        ' The start page is added without being selected; the side panel added next takes the
        ' selection.
        AddTab(_mainPage, StringTable.GetString(-423657295), False)

        AddTab(_sidePanel, StringTable.GetString(-423657282))

        _sidePanel.RefreshTimer.Start()
        AddHandler _statsTimer.Tick,
            Sub(timerSender, timerArgs)
                UpdateStatus()
            End Sub
        _statsTimer.Start()

        ' Startup.Complete is called only after the tabs and timers are set up and the splash is
        ' told to close over a 2-second span.
        Dim app = DirectCast(Application.Current, App2)
        app.Splash.Close(New TimeSpan(0, 0, 2))
        Startup.Complete()
    End Sub

    Private Sub AddTab(page As OptionsPageBase, title As String, Optional selectTab As Boolean = True, Optional closable As Boolean = False)
        Dim entry As New RibbonTabEntry(title, page, closable)
        ' Inserts before the current last item, so the last tab keeps its position. With no items,
        ' -1 becomes 0. With only the start page present, the side panel goes to index 0, ahead of
        ' it.
        Dim index As Integer = ContentTabs.Items.Count - 1
        If index < 0 Then index = 0
        ContentTabs.Items.Insert(index, entry)
        If selectTab Then ContentTabs.SelectedIndex = index
    End Sub

    Friend Sub SelectTabForPage(sender As OptionsPageBase)
        Dim selectedIndex As Integer = -1
        For i As Integer = 0 To Me.ContentTabs.Items.Count - 1
            Dim entry As RibbonTabEntry = CType(Me.ContentTabs.Items(i), RibbonTabEntry)
            ' Compares the page stored in each entry's Content; if no entry matches, the selection
            ' is left unchanged.
            If CType(entry.Content, OptionsPageBase).Equals(sender) Then
                selectedIndex = i
                Exit For
            End If
        Next
        If selectedIndex >= 0 Then Me.ContentTabs.SelectedIndex = selectedIndex
    End Sub

    Private Sub ReloadDiskView(sender As Object, e As RoutedEventArgs)
        ' The selected tab's page must be a DiskDetailView; any other page type makes the cast
        ' throw.
        Dim selectedItem = If(Me.ContentTabs Is Nothing, Nothing, If(Me.ContentTabs.SelectedItem Is Nothing, Nothing, CType(CType(Me.ContentTabs.SelectedItem, RibbonTabEntry).Content, OptionsPageBase)))
        CType(selectedItem, DiskDetailView).Reload()
    End Sub
    Private Sub ReloadTools(sender As Object, e As RoutedEventArgs)
        Dim selectedItem = If(Me.ContentTabs Is Nothing, Nothing, If(Me.ContentTabs.SelectedItem Is Nothing, Nothing, CType(CType(Me.ContentTabs.SelectedItem, RibbonTabEntry).Content, OptionsPageBase)))
        CType(selectedItem, RibbonPageTools).Reload()
    End Sub

    Private Sub ContentTabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ContentTabs.SelectionChanged
        ' Skips changes in which the newly selected item is itself among the removed items.
        ' Otherwise the ribbon is cleared and replaced by the page's own ribbon tab, if it has
        ' one.
        If ContentTabs.SelectedItem IsNot Nothing AndAlso (_syncRibbon Or e.RemovedItems.Count > 0) AndAlso Not e.RemovedItems.Contains(ContentTabs.SelectedItem) Then
            Dim page As OptionsPageBase = CType(CType(ContentTabs.SelectedItem, RibbonTabEntry).Content, OptionsPageBase)
            Ribbon.Tabs.Clear()
            If page.Ribbon IsNot Nothing Then
                Ribbon.Tabs.Add(CType(page.Ribbon, RibbonTabItem))
                page.Ribbon.IsSelected = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls until the entry reports closed, retrying every 100 ms through the dispatcher. After
    ''' removal it selects the preceding tab; when index 0 is removed, the control chooses the
    ''' selection.
    ''' </summary>
    Private Sub RemoveTabWhenReady(entry As RibbonTabEntry)
        If entry.IsClosed() Then
            Dim index As Integer = ContentTabs.Items.IndexOf(entry)
            ContentTabs.Items.Remove(entry)
            If index > 0 Then
                ContentTabs.SelectedIndex = index - 1
            End If
        Else
            System.Threading.Thread.Sleep(100)
            Me.Dispatcher.BeginInvoke(New DeferredTabCallback(Of RibbonTabEntry)(AddressOf RemoveTabWhenReady), entry)
        End If
    End Sub

End Class
End Namespace
