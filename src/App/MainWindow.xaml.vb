' Hosts the application's ribbon window: its tab pages, a status line that reports resource use,
' and a one-second timer that runs queued scripted UI actions. Loading the window inserts the
' options and scan tabs, starts the scan thread and the status timer, then calls
' Bootstrapper.Start. Each action-timer tick looks at the head of ActionQueue.Actions and removes
' it only once it has finished, so waits and delays hold the queue. Tabs close in two phases:
' BeginClose runs first, and a dispatcher callback then polls IsClosed before removing the tab.
' Closing the window asks for confirmation unless a debugger is attached or the queue is running,
' then closes tabs and runs the shutdown steps.
Imports System.Diagnostics
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Threading.Thread


Namespace App
''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public NotInheritable Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Native DWM call used only to set the window corner preference; pvAttribute is passed ByRef
    ''' so the native side receives a pointer to the value.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attribute As DwmAttribute, ByRef pvAttribute As DwmValue, cbAttribute As UInteger) As Long
    End Function

    Public Sub New()
        Me.InitializeComponent()

        ' Any exception here is swallowed so the window still opens, and the returned result is
        ' discarded.
        Try

            ' EnsureHandle creates the native window handle now, because the constructor runs
            ' before the window is shown.
            Dim Handle As IntPtr = New WindowInteropHelper(Window.GetWindow(Me)).EnsureHandle()
            'Rounded window corners.
            Dim Value As DwmValue = DwmValue.Round
            ' The size argument is the size of a UInteger, four bytes.
            DwmSetWindowAttribute(Handle, DwmAttribute.WindowCornerPreference, Value, CUInt(Marshal.SizeOf(Of UInteger)()))

        Catch

        End Try

    End Sub
    Private _statusTimer As DispatcherTimer = New DispatcherTimer()
    ''' <summary>
    ''' _lastSample and _lastProcessorTime are the baseline the next CPU sample is measured from.
    ''' </summary>
    Private _lastSample As Date = Now
    Private _lastProcessorTime As TimeSpan
    Private _maxMemory As Long = 0

    ''' <summary>
    ''' _lastBytesRead and _lastReadTime hold the reader totals from the previous sample, so only
    ''' the difference is reported.
    ''' </summary>
    Private _lastBytesRead As Long = 0

    Private _lastReadTime As TimeSpan
    ''' <summary>
    ''' Limits logging of status-timer failures to the first one.
    ''' </summary>
    Private _timerErrorLogged As Boolean
    Private _actionTimer As DispatcherTimer = New DispatcherTimer()
    ''' <summary>
    ''' Keeps the Tick handler from being added again each time the queue restarts.
    ''' </summary>
    Private _actionHandlerAttached As Boolean

    Private Sub UpdateStatus()
        Try

            ' Get the necessary information.
            Using process As Process = Process.GetCurrentProcess

                ' TotalProcessorTime is summed over all threads, so the percentage can go above
                ' 100% on several cores.
                Dim time = process.TotalProcessorTime
                Dim use_time = time.Subtract(Me._lastProcessorTime)
                Dim used_seconds = use_time.TotalSeconds

                use_time = Now.Subtract(Me._lastSample)
                Dim elapsed_seconds = use_time.TotalSeconds
                ' Baselines change only inside this branch, so ticks accumulate until more than
                ' three seconds have passed and one figure then covers the whole span.
                If elapsed_seconds > 3.0 Then
                    ' Get amount of memory used.
                    Dim bytes_used As Long = process.PrivateMemorySize64
                    Me._maxMemory = Math.Max(Me._maxMemory, bytes_used)

                    Dim memory_summary As String
                    If DiagnosticLog.Enabled Then
                        memory_summary = $"{SizeFormatter.FormatSize(bytes_used)} (Max: {SizeFormatter.FormatSize(Me._maxMemory)}, GC: {GC.CollectionCount(0)}, G1: {GC.CollectionCount(1)}, G2: {GC.CollectionCount(2)}, Mem: {AppState.AllocatedMemory()})"
                    Else
                        memory_summary = $"{SizeFormatter.FormatSize(bytes_used)} (Max: {SizeFormatter.FormatSize(Me._maxMemory)})"
                    End If

                    ' Calculate percent.
                    Dim percent As Double = used_seconds / elapsed_seconds
                    Dim cpu_summary As String = $"{percent:p}"
                    If percent > 1 Then cpu_summary = $"{percent:p}"

                    Dim write_summary As String = String.Empty
                    If ResourceSet.Readers.Count > 0 Then
                        Dim bytes_read As Long = 0
                        Dim seconds_spent_reading As Double = 0.0

                        ' Reader totals are cumulative, so subtracting the previous totals gives
                        ' this interval's bytes and time; 30 MB read over 3 s shows as 10 MB per
                        ' second.
                        bytes_read = ChunkWriter.TotalBytes(ResourceSet.Readers) - Me._lastBytesRead
                        use_time = ChunkWriter.TotalTime(ResourceSet.Readers)
                        use_time = use_time.Subtract(Me._lastReadTime)
                        seconds_spent_reading = use_time.TotalSeconds

                        ' The reader baselines are updated only while readers exist.
                        Me._lastReadTime = ChunkWriter.TotalTime(ResourceSet.Readers)
                        Me._lastBytesRead = ChunkWriter.TotalBytes(ResourceSet.Readers)

                        write_summary = $" Read: {SizeFormatter.FormatSize(CLng(bytes_read / elapsed_seconds))} for {seconds_spent_reading / elapsed_seconds:p}"
                    End If

                    Dim tooltip_content As String = cpu_summary & memory_summary & write_summary

                    Me._lastProcessorTime = time
                    Me._lastSample = Now

                    Me.label.Content = tooltip_content

                End If

            End Using
        Catch ex As Exception
            ' A failed tick shows a placeholder and logs only once, so a persistent fault cannot
            ' flood the log on every tick.
            Me.label.Content = "[TIME ERROR]"
            If Not Me._timerErrorLogged Then
                DiagnosticLog.Write("Failed timertick: ", ex.Message)
                Me._timerErrorLogged = True
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Runs once per action-timer tick; every early Return leaves the head action at index 0 so it
    ''' is tried again on the next tick.
    ''' </summary>
    Private Sub ProcessNextAction()
        If ActionQueue.Actions.Count = 0 Then 'Om vi inte har något att göra, vänta.
            DiagnosticLog.Write("No commands left, stopping.")
            Me._actionTimer.Stop()
            ActionQueue.IsRunning = False

            Return
        End If

        Dim cmd = ActionQueue.Actions(0)
        ' Any open popup window pauses the queue without consuming the action.
        If Interlocked.Read(PopupWindow._openCount) > 0 Then
            DiagnosticLog.Write("Commands in queue, preventing execution.")

            Return
        Else
            DiagnosticLog.Write("Executing ", cmd)

        End If

        ActionQueue.CurrentStep = cmd.Step

        Select Case cmd.Kind
            Case ActionKind.Delay
                ' Counts down one per tick in the argument itself; "3" becomes "2", "1", "0", then
                ' the fourth tick sees 0, falls through and removes it, so a delay of N holds the
                ' queue for N+1 ticks.
                Dim delay = Integer.Parse(cmd.Argument)
                If delay > 0 Then
                    cmd.Argument = (delay - 1).ToString()

                    Return
                End If
            Case ActionKind.ClickButton
                ActionQueue.ClickButton(cmd.Argument)
            Case ActionKind.Dropdown
                ActionQueue.SelectDropdown(cmd.Argument, cmd.Argument2)
            Case ActionKind.SelectCombobox
                ActionQueue.SelectCombobox(cmd.Argument)
            Case ActionKind.Disk
                ActionQueue.SelectDisk(Integer.Parse(cmd.Argument))
            Case ActionKind.Raid
                ActionQueue.SelectRaid(Integer.Parse(cmd.Argument))
            Case ActionKind.DiskPartition
                ActionQueue.SelectDiskPartition(Integer.Parse(cmd.Argument), Integer.Parse(cmd.Argument2))
            Case ActionKind.RaidPartition
                ActionQueue.SelectRaidPartition(Integer.Parse(cmd.Argument), Integer.Parse(cmd.Argument2))
            Case ActionKind.ClearDiskSelection
                ActionQueue.ClearDiskSelection()
            Case ActionKind.ClearRaidSelection
                ActionQueue.ClearRaidSelection()
            Case ActionKind.AwaitButton
                ' An Argument2 of "NOT", in any case, inverts the wait.
                Dim invert = cmd.Argument2.ToUpperInvariant() = "NOT"

                ' The await steps return until their condition holds, polling once a second.
                If Not (ActionQueue.AwaitButton(cmd.Argument, invert)) Then Return
            Case ActionKind.AwaitLabel
                If Not (ActionQueue.AwaitLabel(cmd.Argument)) Then Return
            Case ActionKind.CloseApp

                ' Guards the ratio below against division by zero.
                If ExecutionStats.LocalSteps <> 0 Then
                    DiagnosticLog.Write("Total LcoalSteps ", ExecutionStats.LocalSteps)
                    DiagnosticLog.Write("Total LocalRunsteps ", ExecutionStats.LocalRunSteps, ExecutionStats.LocalRunSteps / ExecutionStats.LocalSteps)
                    DiagnosticLog.Write("Progress ", CObj(ExecutionStats.Steps / ExecutionStats.RunSteps))
                End If

                ' Shutdown raises Closing while IsRunning is still True, so no exit prompt
                ' appears.
                Application.Current.Shutdown()

            Case Else
                ' An unknown action kind throws and is not removed from the queue.
                Throw New AppState.CancelException
        End Select
        ' Removal happens only after the action has completed.
        ActionQueue.Actions.RemoveAt(0)

    End Sub
    ''' <summary>
    ''' The Tick handler is attached to the timer only once. IsRunning also skips the exit
    ''' prompt in MainWindow_Closing.
    ''' </summary>
    Friend Sub StartActionQueue()
        'Om vi inte har något att göra, avbryt.
        If ActionQueue.Actions.Count = 0 Then Return

        'Starta timern.
        ActionQueue.IsRunning = True
        _actionTimer.Interval = TimeSpan.FromSeconds(1)

        ' Adding the handler more than once would run ProcessNextAction several times per tick.
        If Not _actionHandlerAttached Then
            AddHandler _actionTimer.Tick,
                Sub(sender As Object, e As EventArgs)
                    ProcessNextAction()
                End Sub
            _actionHandlerAttached = True
        End If

        _actionTimer.Start()

    End Sub

    ''' <summary>
    ''' _activity is the scan page; Loaded starts its ScanThread.
    ''' </summary>
    Friend ReadOnly _activity As New ScanPage
    Friend ReadOnly _scriptRunner As New ScriptRunner
    Private _firstSelection As Boolean = True

    ''' <summary>
    ''' Acts on the currently selected tab, not on the sender. Removal is queued on the dispatcher
    ''' so BeginClose can proceed first.
    ''' </summary>
    Private Sub CloseTab_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim tab = CType(tabs.Items(tabs.SelectedIndex), RibbonTabEntry)

        tab.BeginClose()
        Dispatcher.BeginInvoke(New RemoveItemCallback(Of RibbonTabEntry)(AddressOf RemoveTab), tab)
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        'Save for später.
        AppContext.CurrentWindow = Me

        'Sätt titeln till att låta som en titel.
        Me.Title = $"Recovery {BuildInfo.Version()}"

        Dim optionsTab As New RibbonTabEntry(My.Resources.String01, New OptionsWindow, False)
        ' Inserts before the current last item, clamped to 0 when empty; with one existing item,
        ' options goes to index 0 and scan to index 1, and the scan tab becomes the selected one.
        Dim index As Integer = tabs.Items.Count - 1
        If index < 0 Then index = 0
        tabs.Items.Insert(index, optionsTab)

        Dim scanTab As New RibbonTabEntry(My.Resources.String02, _activity, False)
        index = tabs.Items.Count - 1
        If index < 0 Then index = 0
        tabs.Items.Insert(index, scanTab)
        tabs.SelectedIndex = index

        _activity.ScanThread.Start()


        AddHandler _statusTimer.Tick, AddressOf UpdateStatus
        _statusTimer.Start()

        ' The splash screen fades out over two seconds.
        CType(Application.Current, MainApplication).SplashScreen.Close(TimeSpan.FromSeconds(2))
        Bootstrapper.Start()
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Answering No cancels the close; the prompt is skipped while debugging or while the
        ' action queue is running.
        If Not Debugger.IsAttached AndAlso Not ActionQueue.IsRunning AndAlso Not (MessageBox.Show(Me, "Are you sure you want to exit?", "Exit", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes) Then
            e.Cancel = True
        Else
            ' Only tabs whose close button is visible are closed, each through the same two-phase
            ' BeginClose and poll as a manual close.
            Dim closable As New List(Of RibbonTabEntry)
            For i = 0 To tabs.Items.Count - 1
                Dim tab = CType(tabs.Items(i), RibbonTabEntry)
                If tab.CloseButtonVisibility = Visibility.Visible Then closable.Add(tab)
            Next
            For i = 0 To closable.Count - 1
                Dim tab = closable(i)
                tab.BeginClose()
                Dispatcher.BeginInvoke(New RemoveItemCallback(Of RibbonTabEntry)(AddressOf RemoveClosingTab), tab)
            Next
            ' The log is closed last so the stop and teardown steps can still write to it.
            AppState.IsShuttingDown = True
            Cleanup.StopAll()
            Teardown.Run()
            DiagnosticLog.Close()
        End If
    End Sub

    ''' <summary>
    ''' Selects the tab whose page equals the given one; when none matches, the selection is left
    ''' unchanged.
    ''' </summary>
    Friend Sub SelectTabFor(state As ConfigWindowBase)
        For i = 0 To tabs.Items.Count - 1
            Dim currenttab = CType(tabs.Items.Item(i), RibbonTabEntry)
            Dim currentstate = CType(currenttab.Content, ConfigWindowBase)
            If currentstate.Equals(state) Then
                If i >= 0 Then tabs.SelectedIndex = i
                Return
            End If
        Next
    End Sub
    ''' <summary>
    ''' Swaps the ribbon to show only the selected page's own ribbon tab, if it has one.
    ''' </summary>
    Private Sub Tabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabs.SelectionChanged
        If tabs.SelectedItem Is Nothing Then Return 'Vi kan få en tom select event, filtrera bort den.
        If Me._firstSelection = False AndAlso e.RemovedItems.Count = 0 Then Return
        ' Skips events in which the selected item is also among the removed items.
        If e.RemovedItems.Contains(tabs.SelectedItem) Then Return
        Dim page = CType(CType(tabs.SelectedItem, RibbonTabEntry).Content, ConfigWindowBase)

        Me.Ribbon.Tabs.Clear()
        If page.RibbonTab IsNot Nothing Then
            Me.Ribbon.Tabs.Add(page.RibbonTab)
            page.RibbonTab.IsSelected = True
        End If
    End Sub

    ''' <summary>
    ''' Assumes the selected tab hosts a SmartDataPage; the cast fails for other page types.
    ''' </summary>
    Private Sub SmartReload_Click(sender As Object, e As RoutedEventArgs)
        Dim page = If(Me.tabs Is Nothing, Nothing, If(Me.tabs.SelectedItem Is Nothing, Nothing, CType(CType(Me.tabs.SelectedItem, RibbonTabEntry).Content, ConfigWindowBase)))
        Dim smartPage = CType(page, SmartDataPage)
        smartPage.Reload()
    End Sub
    Private Sub DiskRefresh_Click(sender As Object, e As RoutedEventArgs)
        ' Same pattern for a DiskDetailView page.
        Dim page = If(Me.tabs Is Nothing, Nothing, If(Me.tabs.SelectedItem Is Nothing, Nothing, CType(CType(Me.tabs.SelectedItem, RibbonTabEntry).Content, ConfigWindowBase)))
        Dim diskPage = CType(page, DiskDetailView)
        diskPage.RefreshData()
    End Sub

    ''' <summary>
    ''' Polls until the tab reports closed, sleeping 100 ms on the UI thread and then re-queuing
    ''' itself; after removal it selects the preceding tab, and if the first tab was removed the
    ''' selection is left to the control.
    ''' </summary>
    Private Sub RemoveTabRetry(tab As RibbonTabEntry)
        If tab.IsClosed() Then
            Dim index As Integer = tabs.Items.IndexOf(tab)
            tabs.Items.Remove(tab)
            If index > 0 Then tabs.SelectedIndex = index - 1
        Else
            Thread.Sleep(100)
            Dispatcher.BeginInvoke(New RemoveItemRetry(Of RibbonTabEntry)(AddressOf RemoveTabRetry), tab)
        End If
    End Sub

    ''' <summary>
    ''' The first removal attempt; later attempts go through RemoveTabRetry.
    ''' </summary>
    Private Sub RemoveTab(tab As RibbonTabEntry)
        If tab.IsClosed() Then
            Dim index As Integer = tabs.Items.IndexOf(tab)
            tabs.Items.Remove(tab)
            If index > 0 Then tabs.SelectedIndex = index - 1
        Else
            Thread.Sleep(100)
            Dispatcher.BeginInvoke(New RemoveItemRetry(Of RibbonTabEntry)(AddressOf RemoveTabRetry), tab)
        End If
    End Sub

    ''' <summary>
    ''' Used while the window closes; it behaves like RemoveTab, and its retries also go through
    ''' RemoveTabRetry.
    ''' </summary>
    Private Sub RemoveClosingTab(tab As RibbonTabEntry)
        If tab.IsClosed() Then
            Dim index As Integer = tabs.Items.IndexOf(tab)
            tabs.Items.Remove(tab)
            If index > 0 Then tabs.SelectedIndex = index - 1
        Else
            Thread.Sleep(100)
            Dispatcher.BeginInvoke(New RemoveItemRetry(Of RibbonTabEntry)(AddressOf RemoveTabRetry), tab)
        End If
    End Sub

End Class
End Namespace
