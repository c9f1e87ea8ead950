Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Namespace App.DiskManagement.Views
Partial Public NotInheritable Class MainWindow
    Inherits Fluent.RibbonWindow


#Region "Window Status tracking"

    Private dynamicStatusUpdateTimer As New DispatcherTimer()
    Private lastWallclockPoint As Date = Date.UtcNow
    Private lastCpuTime As TimeSpan
    Private lastAppMemoryUsed As Int64 = 0
    Private lastAppDiskWriteBytes As Int64 = 0
    Private lastDiskCheckpoint As TimeSpan
    Private failedCpuLoad As Boolean
    Private lastSessionStatus As Boolean
    Private activityStatusTimer As New DispatcherTimer()
    Private activityStatusValue As String = String.Empty
    Private queueTimerStarted As Boolean = False
    Private _isBusy As Boolean = False
    Friend ReadOnly _statusTab As New DiskListWindow()
    Friend ReadOnly _extraTab As New ExtraWindow()
    Friend _configTab As SettingsWindow
    Friend _passwordTab As PasswordWindow
    Friend _isExitSuppressed As Boolean = False
    Private isFirstSelection As Boolean = True

    Public Delegate Sub BusyChangedHandler(sender As Object, e As EventArgs)
    Public Delegate Sub RefreshedHandler(sender As Object, e As EventArgs)
    Friend Delegate Sub KeyPressedHandler(e As KeyEventArgs)

    Public Event BusyChanged As BusyChangedHandler
    Public Event Refreshed As RefreshedHandler

#Region "Native Enums"

    <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attr As DwmAttribute, ByRef attrValue As CornerPreference, attrSize As UInt32) As Int64
    End Function

    Public Enum DwmAttribute
        DWMWA_NCRENDERING_ENABLED = 1
        DWMWA_NCRENDERING_POLICY
        DWMWA_TRANSITIONS_FORCEDISABLED
        DWMWA_ALLOW_NCPAINT
        DWMWA_CAPTION_BUTTON_BOUNDS
        DWMWA_NONCLIENT_RTL_LAYOUT
        DWMWA_FORCE_ICONIC_REPRESENTATION
        DWMWA_FLIP3D_POLICY
        DWMWA_EXTENDED_FRAME_BOUNDS
        DWMWA_HAS_ICONIC_BITMAP
        DWMWA_DISALLOW_PEEK
        DWMWA_EXCLUDED_FROM_PEEK
        DWMWA_CLOAK
        DWMWA_CLOAKED
        DWMWA_FREEZE_REPRESENTATION
        DWMWA_PASSIVE_UPDATE_MODE
        DWMWA_USE_HOSTBACKDROPBRUSH
        DWMWA_USE_IMMERSIVE_DARK_MODE = 20
        DWMWA_WINDOW_CORNER_PREFERENCE = 33
        DWMWA_BORDER_COLOR
        DWMWA_CAPTION_COLOR
        DWMWA_TEXT_COLOR
        DWMWA_VISIBLE_FRAME_BORDER_THICKNESS
        DWMWA_LAST
    End Enum

    Private Enum CornerPreference
        DWMWCP_DEFAULT
        DWMWCP_DONOTROUND
        DWMWCP_ROUND
        DWMWCP_ROUNDSMALL
    End Enum

#End Region

    Public Sub New()
        InitializeComponent()
        Dim corner As CornerPreference
        Dim startValue As String = String.Empty
        If AppSettings.TryGetValue(StringLookup.GetString(750673853), startValue) Then
            For Each display As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                Telemetry.LogDebug(StringLookup.GetString(750683452), display.DeviceName, display.Bounds.Width, display.Bounds.Height, display.Bounds.X, display.Bounds.Y, display.Primary, Nothing, Nothing, Nothing, Nothing)
                If Not display.Primary Then
                    Me.WindowStartupLocation = WindowStartupLocation.Manual
                    Me.WindowState = WindowState.Normal
                    Me.Left = display.Bounds.X + 100
                    Me.Top = display.Bounds.Y + 100
                    Me.Height = display.Bounds.Height - 200
                    Me.Width = display.Bounds.Width - 100
                    Exit For
                End If
            Next
        End If
        corner = CornerPreference.DWMWCP_ROUND
        If AppSettings.HasFlag(StringLookup.GetString(750683497)) Then
            corner = CornerPreference.DWMWCP_DONOTROUND
        End If
        Try
            DwmSetWindowAttribute(New WindowInteropHelper(Window.GetWindow(Me)).EnsureHandle(), DwmAttribute.DWMWA_WINDOW_CORNER_PREFERENCE, corner, CUInt(Marshal.SizeOf(Of UInteger)()))
        Catch
        End Try
        Telemetry.LogDebug(StringLookup.GetString(750683471), StartupTrace.Describe(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Private Sub CheckSystemStatus()
        Dim activeProcess As Process = Nothing
        Dim failingReason As String = String.Empty
        If BinaryStore.IsReady(failingReason) <> lastSessionStatus Then
            lastSessionStatus = Not lastSessionStatus
            RaiseRefreshed()
        End If

        Dim overrideStatus As String = DeviceNode.StatusOverride
        If Not String.IsNullOrEmpty(overrideStatus) Then
            LblStatus.Content = overrideStatus
            Return
        End If
        Try
            Dim nowCpuTime As TimeSpan
            Try
                activeProcess = Process.GetCurrentProcess()
                nowCpuTime = activeProcess.TotalProcessorTime
                Dim cpuTimeConsumed As TimeSpan = nowCpuTime.Subtract(lastCpuTime)
                Dim measuredNumberOfCpus As Double = cpuTimeConsumed.TotalSeconds
                Dim totalElapsedWallClockTime As TimeSpan = Date.UtcNow.Subtract(lastWallclockPoint)
                Dim elapsedWallClockSeconds As Double = totalElapsedWallClockTime.TotalSeconds
                If elapsedWallClockSeconds > 3 Then
                    Dim nowMemoryUsage As Int64 = activeProcess.PrivateMemorySize64
                    lastAppMemoryUsed = Math.Max(lastAppMemoryUsed, nowMemoryUsage)
                    Dim memsegment As String = String.Empty
                    If Telemetry.DiagnosticsEnabled Then
                        memsegment = String.Format("{0} / {1} Mem   GC:  G0: {2}  G1: {3}  G2: {4}   Rss: {5}",
                                                   Alignment.FormatSize(nowMemoryUsage),
                                                   Alignment.FormatSize(lastAppMemoryUsed),
                                                   GC.CollectionCount(0),
                                                   GC.CollectionCount(1),
                                                   GC.CollectionCount(2),
                                                   Common.GetIoStatus())
                    Else
                        memsegment = String.Format("{0} / {1} Mem", Alignment.FormatSize(nowMemoryUsage), Alignment.FormatSize(lastAppMemoryUsed))
                    End If
                    Dim cpuUsagePercent As Double = Math.Min(measuredNumberOfCpus / elapsedWallClockSeconds, Environment.ProcessorCount)
                    Dim cpuString As String = String.Format("CPU: {0:f1}", cpuUsagePercent)
                    If cpuUsagePercent > 1 Then
                        cpuString = String.Format("CPUs: {0:f1}", cpuUsagePercent)
                    End If
                    Dim diskstatus As String = String.Empty
                    If DiskRegistry.IoHistory.Count > 0 Then
                        Dim currentDiskUsage As Int64 = 0
                        Dim currentDiskTimes As Double = 0
                        currentDiskUsage = DeviceNode.TotalBytes(DiskRegistry.IoHistory) - lastAppDiskWriteBytes
                        totalElapsedWallClockTime = DeviceNode.TotalTime(DiskRegistry.IoHistory)
                        totalElapsedWallClockTime = totalElapsedWallClockTime.Subtract(lastDiskCheckpoint)
                        currentDiskTimes = totalElapsedWallClockTime.TotalSeconds

                        lastDiskCheckpoint = DeviceNode.TotalTime(DiskRegistry.IoHistory)
                        lastAppDiskWriteBytes = DeviceNode.TotalBytes(DiskRegistry.IoHistory)
                        diskstatus = String.Format("  Dsk: {0}/s @ {1:f1}%", Alignment.FormatSize(CType((currentDiskUsage / elapsedWallClockSeconds), Int64)), currentDiskTimes / elapsedWallClockSeconds)
                    End If
                    Dim combinedStatus As String = cpuString + memsegment + diskstatus
                    lastCpuTime = nowCpuTime
                    lastWallclockPoint = Date.UtcNow
                    LblStatus.Content = combinedStatus
                End If
            Finally
                If activeProcess IsNot Nothing Then
                    activeProcess.Dispose()
                End If
            End Try
        Catch ex As Exception
            LblStatus.Content = "<P=? C=?>"
            If Not failedCpuLoad Then
                Telemetry.LogEvent("cpuinfo", ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                failedCpuLoad = True
            End If
        End Try
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Private Sub RunNextQueuedStep()
        If ExportSettings.Steps.Count = 0 Then
            Telemetry.LogDebug(StringLookup.GetString(750683731), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            activityStatusTimer.Stop()
            Return
        End If
        Dim head As QueuedStep = ExportSettings.Steps(0)
        Dim stepText As String
        Dim remaining As Integer

        Dim cnt As Long = Interlocked.Read(BackgroundTasks.ActiveCount)
        If cnt > 0 Then
            Telemetry.LogDebug(StringLookup.GetString(750684086), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return
        End If
        stepText = String.Format(StringLookup.GetString(750684134), head)
        If activityStatusValue <> stepText Then
            Telemetry.LogDebug(StringLookup.GetString(750669599), stepText, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            activityStatusValue = stepText
        End If
        ExportSettings.TargetFile = head.FilePath
        Select Case head.Kind
            Case StepKind.Delay
                remaining = Integer.Parse(head.Argument)
                If remaining > 0 Then
                    head.Argument = (remaining - 1).ToString()
                    Return
                End If
            Case StepKind.ClickButton
                ExportSettings.ClickButton(head.Argument)
            Case StepKind.Dropdown
                ExportSettings.SelectDropdown(head.Argument, head.Argument2, head.Argument3)
            Case StepKind.SelectCombobox
                ExportSettings.SelectCombobox(head.Argument)
            Case StepKind.Disk
                ExportSettings.SelectDisk(Integer.Parse(head.Argument))
            Case StepKind.Raid
                ExportSettings.SelectRaid(Integer.Parse(head.Argument))
            Case StepKind.DiskPartition
                ExportSettings.SelectDiskPartition(Integer.Parse(head.Argument), Integer.Parse(head.Argument2))
            Case StepKind.RaidPartition
                ExportSettings.SelectRaidPartition(Integer.Parse(head.Argument), Integer.Parse(head.Argument2))
            Case StepKind.ClearDiskSelection
                ExportSettings.ClearDiskSelection()
            Case StepKind.ClearRaidSelection
                ExportSettings.ClearRaidSelection()
            Case StepKind.AwaitButton
                If Not ExportSettings.AwaitButton(head.Argument, head.Argument2.ToUpperInvariant() = StringLookup.GetString(750684097)) Then
                    Return
                End If
            Case StepKind.AwaitLabel
                If Not FeatureFlags.IsEnabled(StringLookup.GetString(750684114) & head.Argument) AndAlso Not ExportSettings.AwaitLabel(head.Argument) Then
                    Return
                End If
            Case StepKind.ConfigReset
                AppHost.MainView._configTab.ResetDefaults()
            Case StepKind.ConfigSetBoolFalse
                SyncLock SettingsCache.SyncRoot
                    Dim section As Dictionary(Of String, String) = Nothing
                    If Not SettingsCache.Sections.TryGetValue(head.Argument, section) Then
                        section = New Dictionary(Of String, String)()
                        SettingsCache.Sections.Add(head.Argument, section)
                    End If
                    section(head.Argument2) = StringLookup.GetString(750652441)
                End SyncLock
                AppHost.MainView._configTab.LoadSettings()
            Case StepKind.ConfigSetBoolTrue
                SyncLock SettingsCache.SyncRoot
                    Dim section As Dictionary(Of String, String) = Nothing
                    If Not SettingsCache.Sections.TryGetValue(head.Argument, section) Then
                        section = New Dictionary(Of String, String)()
                        SettingsCache.Sections.Add(head.Argument, section)
                    End If
                    section(head.Argument2) = StringLookup.GetString(750652433)
                End SyncLock
                AppHost.MainView._configTab.LoadSettings()
            Case StepKind.CloseApp
                AppShutdown.Prepare()
                Application.Current.Shutdown()
            Case StepKind.IgnoreBtrfsChunks
                SyncLock SettingsCache.SyncRoot
                    Dim section As Dictionary(Of String, String) = Nothing
                    If Not SettingsCache.Sections.TryGetValue(StringLookup.GetString(750676069), section) Then
                        section = New Dictionary(Of String, String)()
                        SettingsCache.Sections.Add(StringLookup.GetString(750676069), section)
                    End If
                    section(StringLookup.GetString(750676322)) = StringLookup.GetString(750652433)
                End SyncLock
                AppHost.MainView._configTab.LoadSettings()
                SyncLock SettingsCache.SyncRoot
                    Dim section As Dictionary(Of String, String) = Nothing
                    If Not SettingsCache.Sections.TryGetValue(StringLookup.GetString(750676069), section) Then
                        section = New Dictionary(Of String, String)()
                        SettingsCache.Sections.Add(StringLookup.GetString(750676069), section)
                    End If
                    section(StringLookup.GetString(750676338)) = StringLookup.GetString(750652433)
                End SyncLock
                AppHost.MainView._configTab.LoadSettings()
                ExportSettings.IgnoreBtrfsChunks = True
            Case StepKind.TestSetBool
                TestFlags.SetFlag(head.Argument)
            Case StepKind.AddTextPassword
                AppHost.MainView._passwordTab.AddTextPassword(head.Argument)
            Case StepKind.AddHexPassword
                AppHost.MainView._passwordTab.AddHexPassword(head.Argument)
            Case StepKind.AddFilePassword
                Trace.Assert(Not String.IsNullOrEmpty(head.FilePath))
                AppHost.MainView._passwordTab.AddFilePassword(head.FilePath)
            Case Else
                Throw New Common.ExportException()
        End Select
        ExportSettings.Steps.RemoveAt(0)
    End Sub

    Friend Sub StartQueueTimer()
        If ExportSettings.IsAutomated AndAlso Not queueTimerStarted Then
            queueTimerStarted = True
            activityStatusTimer.Interval = New TimeSpan(0, 0, 1)
            AddHandler activityStatusTimer.Tick, Sub(a1, b1) RunNextQueuedStep()
            activityStatusTimer.Start()
        End If
    End Sub

    Public Function CanUseTabs() As Boolean
        Return Not _isBusy
    End Function

    Friend Sub SetBusy(busy As Boolean)
        If busy <> _isBusy Then
            _isBusy = busy
            Try
                RaiseEvent BusyChanged(Me, EventArgs.Empty)
            Catch
            End Try
        End If
    End Sub

    Public Function IsSessionValid() As Boolean
        Dim reason As String = String.Empty
        Return BinaryStore.IsReady(reason)
    End Function

    Friend Sub RaiseRefreshed()
        Try
            If Dispatcher.CheckAccess() Then
                RaiseEvent Refreshed(Me, EventArgs.Empty)
            Else
                Dispatcher.Invoke(New Action(Sub() RaiseEvent Refreshed(Me, EventArgs.Empty)))
            End If
        Catch
        End Try
    End Sub

#End Region
#Region "Tabs"
    Public Sub AddTab(title As String, content As ModuleContent, closable As Boolean, focus As Boolean)
        Dim newTab As New TabListItem(title, content, closable)
        Dim insertPos As Integer = RibbonTabControl1.Items.Count - 1
        If insertPos < 0 Then insertPos = 0
        RibbonTabControl1.Items.Insert(insertPos, newTab)
        If focus Then
            RibbonTabControl1.SelectedIndex = insertPos
        End If
        Try
            RaiseEvent Refreshed(Me, EventArgs.Empty)
        Catch

        End Try
    End Sub

    Private Sub CloseTab(sender As Object, e As MouseButtonEventArgs)
        Dim selectedTab As TabListItem = CType(RibbonTabControl1.Items(RibbonTabControl1.SelectedIndex), TabListItem)
        CType(selectedTab.Content, ModuleContent).OnApply()
        Dispatcher.BeginInvoke(New Action(Of TabListItem)(AddressOf RemoveTabWhenReady), New Object() {selectedTab})
    End Sub

    Private Sub RemoveTabWhenReady(item As TabListItem)
        Dim index As Integer
        If CType(item.Content, ModuleContent).CanClose() Then
            index = RibbonTabControl1.Items.IndexOf(item)
            RibbonTabControl1.Items.Remove(item)
            If index > 0 Then
                RibbonTabControl1.SelectedIndex = index - 1
            End If
            RaiseRefreshed()
        Else
            Thread.Sleep(100)
            Dispatcher.BeginInvoke(New Action(Of TabListItem)(AddressOf RemoveTabWhenReady), New Object() {item})
        End If
    End Sub

#End Region
#Region "Application menu"

    Friend Sub BuildRibbon(content As ModuleContent)
        Dim ribbonTab As Fluent.RibbonTabItem = content.GetRibbonTab()
        Dim fileGroup As New Fluent.RibbonGroupBox() With {.Header = String.Empty}
        ribbonTab.Groups.Add(fileGroup)
        Dim setupButton As New Fluent.Button() With {
            .Header = StringLookup.GetString(750683943),
            .Icon = New BitmapImage(New Uri(StringLookup.GetString(750683964))),
            .KeyTip = StringLookup.GetString(750684021),
            .ToolTip = New Fluent.ScreenTip() With {
                .Title = StringLookup.GetString(750683943),
                .Text = StringLookup.GetString(750683980),
                .DisableReason = StringLookup.GetString(750682276)}}
        AddHandler setupButton.Click, AddressOf OnSaveClick
        setupButton.IsEnabled = IsSessionValid()
        AddHandler Refreshed, Sub(s, ev)
                                  If Dispatcher.CheckAccess() Then
                                      setupButton.IsEnabled = IsSessionValid()
                                      Return
                                  End If
                                  Dispatcher.Invoke(New Action(Sub() setupButton.IsEnabled = IsSessionValid()))
                              End Sub
        fileGroup.Items.Add(setupButton)
        Dim menuButton As New Fluent.DropDownButton() With {
            .Header = StringLookup.GetString(750682329),
            .Icon = New BitmapImage(New Uri(StringLookup.GetString(750682158))),
            .KeyTip = StringLookup.GetString(750682215),
            .ToolTip = New Fluent.ScreenTip() With {
                .Title = StringLookup.GetString(750682329),
                .Text = StringLookup.GetString(750682238),
                .DisableReason = StringLookup.GetString(750682196)},
            .IsEnabled = CanUseTabs()}
        Dim helpButton As Fluent.Button
        Dim browseItem As Fluent.MenuItem
        If CanUseTabs() Then
            AddHandler menuButton.DropDownOpened, AddressOf OnRecentMenuOpened
            browseItem = New Fluent.MenuItem() With {.Header = StringLookup.GetString(750682568)}
            AddHandler browseItem.Click, AddressOf OnOpenClick
            menuButton.Items.Add(browseItem)
            AddHandler BusyChanged, Sub(s, ev)
                                        If Dispatcher.CheckAccess() Then
                                            menuButton.IsEnabled = CanUseTabs()
                                            Return
                                        End If
                                        Dispatcher.Invoke(New Action(Sub() menuButton.IsEnabled = CanUseTabs()))
                                    End Sub
        End If
        fileGroup.Items.Add(menuButton)
        Dim helpGroup As New Fluent.RibbonGroupBox() With {.Header = String.Empty}
        ribbonTab.Groups.Add(helpGroup)
        helpButton = New Fluent.Button() With {
            .Header = StringLookup.GetString(750682584),
            .KeyTip = StringLookup.GetString(750672226),
            .Icon = New BitmapImage(New Uri(StringLookup.GetString(750682413)))}
        helpGroup.Items.Add(helpButton)
        AddHandler helpButton.Click, AddressOf OnCopyPathClick
        helpButton.Tag = content.GetHelpLink()
    End Sub

    Public Sub OnCopyPathClick(sender As Object, e As RoutedEventArgs)
        Dim helpLink As String = CStr(CType(sender, Fluent.Button).Tag)
        Telemetry.LogUserAction("App help", helpLink, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim selected As String = helpLink
        Telemetry.LogEvent("startHelp", selected, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Common.OpenUrl("http://help.example/recovery/" & selected & StringLookup.GetString(750702732), Nothing)
    End Sub

    Public Sub OnRecentMenuOpened(sender As Object, e As EventArgs)
        Dim items As ItemCollection = CType(sender, Fluent.DropDownButton).Items
        While items.Count > 1
            items.RemoveAt(items.Count - 1)
        End While
        Dim recentFiles As List(Of String) = BinaryStore.GetRecentFiles()
        For index As Integer = 0 To recentFiles.Count - 1
            Dim fileName As String = recentFiles(index)
            Dim caption As String = Path.GetFileNameWithoutExtension(fileName).Replace("_"c, ":"c)
            Dim recentItem As New Fluent.MenuItem() With {.Header = caption, .Tag = fileName}
            AddHandler recentItem.Click, AddressOf OnOpenClick
            items.Add(recentItem)
        Next
    End Sub

    Private Sub OnOpenClick(sender As Object, e As RoutedEventArgs)
        Dim tagPath As String = CStr(CType(sender, Fluent.MenuItem).Tag)
        Dim dialog As Microsoft.Win32.OpenFileDialog
        Dim fileName As String
        If String.IsNullOrEmpty(tagPath) Then
            If String.IsNullOrEmpty(ExportSettings.TargetFile) Then
                dialog = New Microsoft.Win32.OpenFileDialog() With {.Filter = StringLookup.GetString(750682486), .Title = StringLookup.GetString(750682789)}
                Dim initialDir As String = Nothing
                SyncLock SettingsCache.SyncRoot
                    Dim section As Dictionary(Of String, String) = Nothing
                    Dim stored As String = Nothing
                    If SettingsCache.Sections.TryGetValue(StringLookup.GetString(750682804), section) AndAlso section.TryGetValue(StringLookup.GetString(750682760), stored) Then
                        initialDir = stored
                    End If
                End SyncLock
                dialog.InitialDirectory = initialDir
                If Not DialogService.ShowDialog(dialog) Then
                    Return
                End If
                fileName = dialog.FileName
                Dim directory As String = Path.GetDirectoryName(fileName)
                SyncLock SettingsCache.SyncRoot
                    Dim section As Dictionary(Of String, String) = Nothing
                    If Not SettingsCache.Sections.TryGetValue(StringLookup.GetString(750682804), section) Then
                        section = New Dictionary(Of String, String)()
                        SettingsCache.Sections.Add(StringLookup.GetString(750682804), section)
                    End If
                    section(StringLookup.GetString(750682760)) = directory
                End SyncLock
            Else
                fileName = ExportSettings.TargetFile
            End If
        Else
            fileName = tagPath
        End If
        Telemetry.LogUserAction(StringLookup.GetString(750682777), fileName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        BinaryStore.LoadFromFile(fileName)
    End Sub

    Public Sub OnSaveClick(sender As Object, e As RoutedEventArgs)
        Dim fileName As String
        Telemetry.LogUserAction(StringLookup.GetString(750682851), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim reason As String = String.Empty
        If Not BinaryStore.IsReady(reason) Then
            Dialogs.ShowMessage(StringLookup.GetString(750682866) & reason, StringLookup.GetString(750672562), MessageBoxImage.Hand)
            Return
        End If
        If String.IsNullOrEmpty(ExportSettings.TargetFile) Then
            Dim dialog As New Microsoft.Win32.SaveFileDialog() With {.Filter = StringLookup.GetString(750682486), .Title = StringLookup.GetString(750682837)}
            Dim initialDir As String = String.Empty
            SyncLock SettingsCache.SyncRoot
                Dim section As Dictionary(Of String, String) = Nothing
                Dim stored As String = Nothing
                If SettingsCache.Sections.TryGetValue(StringLookup.GetString(750682804), section) AndAlso section.TryGetValue(StringLookup.GetString(750682760), stored) Then
                    initialDir = stored
                End If
            End SyncLock
            dialog.InitialDirectory = initialDir
            dialog.FileName = StringLookup.GetString(750682660) & Now.ToString(StringLookup.GetString(750682631)) & StringLookup.GetString(750682733)
            If Not DialogService.ShowDialog(dialog) Then
                Return
            End If
            fileName = dialog.FileName
            Dim directory As String = Path.GetDirectoryName(fileName)
            SyncLock SettingsCache.SyncRoot
                Dim section As Dictionary(Of String, String) = Nothing
                If Not SettingsCache.Sections.TryGetValue(StringLookup.GetString(750682804), section) Then
                    section = New Dictionary(Of String, String)()
                    SettingsCache.Sections.Add(StringLookup.GetString(750682804), section)
                End If
                section(StringLookup.GetString(750682760)) = directory
            End SyncLock
        Else
            fileName = ExportSettings.TargetFile
        End If
        BackgroundTasks.Run(New BackgroundTasks.BackgroundWorkHandler(Sub() BinaryStore.SaveToFile(fileName)), Nothing, True, Nothing)
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AppHost.MainView = Me
        Title = String.Format("CymeTra {0}", BuildInfo.GetVersionText())
        _configTab = New SettingsWindow()
        _passwordTab = New PasswordWindow()

        BuildRibbon(_statusTab)
        BuildRibbon(_passwordTab)
        BuildRibbon(_configTab)
        RibbonTabControl1.Items.Add(New TabListItem(StringLookup.GetString(750682712), _statusTab, False))
        RibbonTabControl1.Items.Add(New TabListItem(StringLookup.GetString(750683043), _passwordTab, False))
        RibbonTabControl1.Items.Add(New TabListItem(StringLookup.GetString(750683058), _configTab, False))
        RibbonTabControl1.SelectedIndex = 0
        _statusTab._scanThread.Start()

        AddHandler dynamicStatusUpdateTimer.Tick, Sub(a2, b2) CheckSystemStatus()
        dynamicStatusUpdateTimer.Start()

        Dim splashStatus As String = String.Empty
        If Not AppSettings.TryGetValue(StringLookup.GetString(750673853), splashStatus) Then
            CType(Application.Current, App2)._splashScreen.Close(New TimeSpan(0, 0, 2))
        End If
        MachineInfo.Initialize()
        Dim sizeValue As String = String.Empty
        If AppSettings.TryGetValue(StringLookup.GetString(750683011), sizeValue) Then
            Me.Height = CInt(sizeValue)
            Me.WindowState = WindowState.Normal
        End If
        If AppSettings.TryGetValue(StringLookup.GetString(750683030), sizeValue) Then
            Me.Width = CInt(sizeValue)
            Me.WindowState = WindowState.Normal
        End If
        Dim keycmd As New RoutedCommand()
        keycmd.InputGestures.Add(New KeyGesture(Key.F1, ModifierKeys.None))
        CommandBindings.Add(New CommandBinding(keycmd, AddressOf HandleHelpStart))
        StartupTrace.Complete()
    End Sub

    Private Sub HandleHelpStart(sender As Object, e As ExecutedRoutedEventArgs)
        Dim ctl As ModuleContent = CType(CType(RibbonTabControl1?.SelectedItem, TabListItem)?.Content, ModuleContent)
        If ctl IsNot Nothing AndAlso Not String.IsNullOrEmpty(ctl.GetHelpLink()) Then
            Telemetry.LogUserAction("App help", ctl.GetHelpLink(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim selected As String = ctl.GetHelpLink()
            Telemetry.LogEvent("startHelp", selected, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Common.OpenUrl("http://help.example/recovery/" & selected & StringLookup.GetString(750702732), Nothing)
        End If
    End Sub

#End Region
#Region "Window Closing"

    Private Function AllowClosing() As Boolean
        If _isExitSuppressed Then
            Return False
        End If
        If Debugger.IsAttached Then Return False
        If ExportSettings.IsAutomated Then Return False
        Return True
    End Function

    Private Sub OnClosingWindow(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Dim args(2) As Object
        args(0) = Me
        args(1) = sender
        args(2) = e
        CommandRouter.GetRouter().Invoke(CommandRouter.GetMethodKey(), "", args)
    End Sub

#End Region
#Region "Ribbon and Tab handling"

    Private Sub RibbonTabControl1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles RibbonTabControl1.SelectionChanged
        If RibbonTabControl1.SelectedItem IsNot Nothing Then
            If TypeOf e.OriginalSource Is TabControl AndAlso (isFirstSelection Or e.RemovedItems.Count > 0) Then
                isFirstSelection = False
                If Not e.RemovedItems.Contains(RibbonTabControl1.SelectedItem) Then
                    Dim dcx As ModuleContent = CType(CType(RibbonTabControl1.SelectedItem, TabListItem).Content, ModuleContent)
                    MainRibbon.Tabs.Clear()
                    If dcx.GetRibbonTab() IsNot Nothing Then
                        MainRibbon.Tabs.Add(dcx.GetRibbonTab())
                        dcx.GetRibbonTab().IsSelected = True
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub RibbonTabItem1_IsMouseDirectlyOverChanged(sender As Object, e As RoutedEventArgs)
        Dim args(2) As Object
        args(0) = Me
        args(1) = sender
        args(2) = e
        CommandRouter.GetRouter().Invoke(CommandRouter.GetMethodKey(), "", args)
    End Sub

    Private Sub RibbonTabItem1_IsVisibleChanged(sender As Object, e As RoutedEventArgs)
        Dim args(2) As Object
        args(0) = Me
        args(1) = sender
        args(2) = e
        CommandRouter.GetRouter().Invoke(CommandRouter.GetMethodKey(), "", args)
    End Sub

#End Region
#Region "Keyboard Shortcuts"

    Friend Event KeyPressed As KeyPressedHandler
    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        RaiseEvent KeyPressed(e)
    End Sub

#End Region

End Class
End Namespace
