Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports Microsoft.Win32

Namespace Analysis
    Partial Public NotInheritable Class MainWindow2
        Private updateDiagnosticsTimer As DispatcherTimer = New DispatcherTimer
        Private cpuStartTime As DateTime = Now
        Private cpuStartTimeCpu As TimeSpan
        Private cpuMaxPrivateMem As Int64 = 0
        Private lastProcessedCount As Int64 = 0
        Private cpuLastProcesssedTime As TimeSpan
        Private warnedLookingGlass As Boolean
        Private jobTimer As DispatcherTimer = New DispatcherTimer
        Private jobHandlerAttached As Boolean
        Private jobLastCurrReport As String = String.Empty

        Friend ReadOnly _overviewPage As OverviewPage = New OverviewPage()
        Friend ReadOnly _statusPage As StatusPage = New StatusPage()
        Friend _configPage As ConfigPage
        Friend _passwordPage As PasswordPage

        Private refreshContextMenuAlways As Boolean = True

        ''' <summary>
        ''' Forwards key presses of the window to the tabs
        ''' </summary>
        Friend Event KeyPress As KeyPressedHandler

        <DllImport("dwmapi.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attribute As WindowAttribute, ByRef pvAttribute As AttributeValue, cbAttribute As UInteger) As Long
        End Function

        Public Sub New()
            InitializeComponent()

            'window corners
            Dim cornerPreference As AttributeValue = AttributeValue.Round
            If SettingsStore.GetBool(Analysis.Resources.GetString(-1552404992)) Then
                cornerPreference = AttributeValue.DoNotRound
            End If

            Try
                DwmSetWindowAttribute(New WindowInteropHelper(Window.GetWindow(Me)).EnsureHandle, WindowAttribute.WindowCornerPreference, cornerPreference, CUInt(Marshal.SizeOf(Of UInteger)()))
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Shows the resource consumption of the process
        ''' </summary>
        Private Sub ShowResourceConsumption()
            Dim instantCpuMem As String = CopySource.StatusText
            If Not String.IsNullOrEmpty(instantCpuMem) Then
                StatusLabel.Content = instantCpuMem
            Else
                Try

                    Dim currentProc As Process = Process.GetCurrentProcess
                    Using (currentProc)
                        'cpu
                        Dim totalProcessorTime As TimeSpan = currentProc.TotalProcessorTime
                        Dim cpuMsUsed As TimeSpan = totalProcessorTime.Subtract(cpuStartTimeCpu)
                        Dim timePassed As TimeSpan = Now.Subtract(cpuStartTime)
                        If timePassed.TotalSeconds > 3 Then
                            Dim currentPrivatebytes As Int64 = currentProc.PrivateMemorySize64
                            cpuMaxPrivateMem = Math.Max(cpuMaxPrivateMem, currentPrivatebytes)

                            Dim memString, cpuString, logString As String

                            'do the mem string
                            If Log.IsDebugMode Then
                                memString = String.Format(Analysis.Resources.GetString(-1552404950), ByteFormatter.Format(currentPrivatebytes), ByteFormatter.Format(cpuMaxPrivateMem), GC.CollectionCount(0), GC.CollectionCount(1), GC.CollectionCount(2), Engine.GetCollectedMemory())
                            Else
                                memString = String.Format(Analysis.Resources.GetString(-1552404495) _
                                                          , ByteFormatter.Format(currentPrivatebytes) _
                                                          , ByteFormatter.Format(cpuMaxPrivateMem))
                            End If

                            'do the cpu string
                            Dim coresUsed As Double = cpuMsUsed.TotalSeconds / timePassed.TotalSeconds
                            cpuString = String.Format(Analysis.Resources.GetString(-1552404581), coresUsed)
                            If coresUsed > 1 Then
                                cpuString = String.Format(Analysis.Resources.GetString(-1552404554), coresUsed)
                            End If

                            'do the log string
                            logString = String.Empty
                            If ProcessHistory.Records.Count > 0 Then
                                Dim resDiff As Long = 0
                                Dim timeDiffSec As Double = 0
                                resDiff = CopySource.GetCount(ProcessHistory.Records) - lastProcessedCount
                                timeDiffSec = CopySource.GetLastTime(ProcessHistory.Records).Subtract(cpuLastProcesssedTime).TotalSeconds
                                cpuLastProcesssedTime = CopySource.GetLastTime(ProcessHistory.Records)
                                lastProcessedCount = CopySource.GetCount(ProcessHistory.Records)
                                logString = String.Format(Analysis.Resources.GetString(-1552404648), ByteFormatter.Format(CLng(resDiff / timePassed.TotalSeconds)), timeDiffSec / timePassed.TotalSeconds)
                            End If

                            instantCpuMem = cpuString + memString + logString

                            'update reference values
                            cpuStartTimeCpu = totalProcessorTime
                            cpuStartTime = Now
                            StatusLabel.Content = instantCpuMem
                        End If 'timePassed
                    End Using
                Catch ex As Exception
                    StatusLabel.Content = Analysis.Resources.GetString(-1552404617)
                    If Not warnedLookingGlass Then
                        Log.WriteError(Analysis.Resources.GetString(-1552404705), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        warnedLookingGlass = True
                    End If
                End Try
            End If 'instantText is nothing
        End Sub

        <MethodImpl(MethodImplOptions.Synchronized)>
        Private Sub ProcessScriptQueue()
            'terminate early if there are no more tasks
            If ActionQueue.Items.Count = 0 Then
                Log.WriteLine(Analysis.Resources.GetString(-1552404693), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                jobTimer.Stop()
                ActionQueue.IsRunning = False
                Exit Sub
            End If

            'stop on preceding errors
            Dim startTaskCurrDisplay As QueueItem = ActionQueue.Items(0)
            If Interlocked.Read(QueueCounter.ErrorCount) > 0 Then
                Log.WriteLine(Analysis.Resources.GetString(-1552405304), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Exit Sub
            End If

            'log current item
            Dim instructStr As String = String.Format(Analysis.Resources.GetString(-1552405352), startTaskCurrDisplay)
            If jobLastCurrReport <> instructStr Then 'disable spam
                Log.WriteLine(Analysis.Resources.GetString(-1552381518), instructStr, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                jobLastCurrReport = instructStr
            End If 'end section report

            'do the step
            ActionQueue.WarningTime = startTaskCurrDisplay.WarningTime
            Select Case startTaskCurrDisplay.Instruction
                Case ActionKind.Delay 'makes the queue wait
                    Dim waitSecs As Integer = Integer.Parse(startTaskCurrDisplay.Param1)
                    If waitSecs > 0 Then
                        startTaskCurrDisplay.Param1 = (waitSecs - 1).ToString
                        Exit Sub 'we're still waiting
                    End If
                Case ActionKind.ClickButton 'press a button
                    ActionQueue.ClickButton(startTaskCurrDisplay.Param1)
                Case ActionKind.Dropdown 'select an item from a dropdown
                    ActionQueue.SelectComboBoxByName(startTaskCurrDisplay.Param1, startTaskCurrDisplay.Param2, startTaskCurrDisplay.Param3)
                Case ActionKind.SelectCombobox
                    ActionQueue.SelectComboBox(startTaskCurrDisplay.Param1)
                Case ActionKind.Disk 'selects a disk
                    ActionQueue.ClickDisk(Integer.Parse(startTaskCurrDisplay.Param1))
                Case ActionKind.Raid 'selects a raid
                    ActionQueue.ClickRaid(Integer.Parse(startTaskCurrDisplay.Param1))
                Case ActionKind.DiskPartition 'selects a partition on a disk
                    ActionQueue.ClickDiskPartition(Integer.Parse(startTaskCurrDisplay.Param1), Integer.Parse(startTaskCurrDisplay.Param2))
                Case ActionKind.RaidPartition 'selects a partition on a raid
                    ActionQueue.ClickRaidPartition(Integer.Parse(startTaskCurrDisplay.Param1), Integer.Parse(startTaskCurrDisplay.Param2))
                Case ActionKind.ClearDiskSelection 'unselects all drives
                    ActionQueue.ClearDiskSelection()
                Case ActionKind.ClearRaidSelection 'unselects all raids
                    ActionQueue.ClearRaidSelection()
                Case ActionKind.AwaitButton 'waits for a button's status to be changed
                    If Not ActionQueue.IsButtonAvailable(startTaskCurrDisplay.Param1, startTaskCurrDisplay.Param2.ToUpperInvariant = Analysis.Resources.GetString(-1552405323)) Then Exit Sub
                Case ActionKind.AwaitLabel 'waits for a label's status to be changed
                    If Not ActionQueue.IsLabelAvailable(startTaskCurrDisplay.Param1) Then Exit Sub
                Case ActionKind.ConfigReset 'resets config
                    AppState.MainWindow._configPage.RestoreSettings()
                Case ActionKind.ConfigSetBoolFalse
                    SetRegistryBool(startTaskCurrDisplay.Param1, startTaskCurrDisplay.Param2, False)
                    AppState.MainWindow._configPage.SaveSettings()
                Case ActionKind.ConfigSetBoolTrue
                    SetRegistryBool(startTaskCurrDisplay.Param1, startTaskCurrDisplay.Param2, True)
                    AppState.MainWindow._configPage.SaveSettings()
                Case ActionKind.CloseApp
                    ShutdownHelper.DisposeAll()
                    Application.Current.Shutdown()
                Case ActionKind.IgnoreBtrfsChunks
                    SetRegistryBool(Analysis.Resources.GetString(-1552371568), Analysis.Resources.GetString(-1552371303), True)
                    AppState.MainWindow._configPage.SaveSettings()
                    SetRegistryBool(Analysis.Resources.GetString(-1552371568), Analysis.Resources.GetString(-1552371319), True)
                    AppState.MainWindow._configPage.SaveSettings()
                    ActionQueue.AutoTaskExecuted = True
                Case ActionKind.TestSetBool
                    DiskTester.CheckOption(startTaskCurrDisplay.Param1)
                Case ActionKind.AddTextPassword
                    AppState.MainWindow._passwordPage.AddTextPassword(startTaskCurrDisplay.Param1)
                Case Else
                    Throw New Engine.EngineException()
            End Select


            'remove current step
            ActionQueue.Items.RemoveAt(0)
        End Sub

        ''' <summary>
        ''' Writes a boolean value into a cached registry key
        ''' </summary>
        Private Shared Sub SetRegistryBool(keyPath As String, valueName As String, value As Boolean)
            Dim targetKey As RegistryKey = Nothing
            SyncLock RegistryCache.Keys
                If String.IsNullOrEmpty(keyPath) Then
                    targetKey = RegistryCache.Root
                ElseIf Not RegistryCache.Keys.TryGetValue(keyPath.ToUpperInvariant, targetKey) Then
                    targetKey = RegistryCache.Root.CreateSubKey(keyPath)
                    RegistryCache.Keys.Add(keyPath.ToUpperInvariant, targetKey)
                End If
            End SyncLock
            targetKey.SetValue(valueName, value)
        End Sub


        Friend Sub StartQueue()
            'pre flight checks
            If ActionQueue.Items.Count = 0 Then Exit Sub

            'start execution
            ActionQueue.IsRunning = True

            jobTimer.Interval = New TimeSpan(0, 0, 1)
            If Not jobHandlerAttached Then
                AddHandler jobTimer.Tick,
                    Sub()
                        ProcessScriptQueue()
                    End Sub
                jobHandlerAttached = True
            End If
            jobTimer.Start()

        End Sub

        ''' <summary>
        ''' Closes the selected tab
        ''' </summary>
        Private Sub CloseTab(sender As Object, e As MouseButtonEventArgs)
            Dim selectedTab As TabEntry = DirectCast(TabControl.Items(TabControl.SelectedIndex), TabEntry)
            Dim selectedTabReference As TabEntry = selectedTab
            Dim doClose As ITabContent = DirectCast(selectedTabReference.Content, ITabContent)
            doClose.RequestClose()


            Me.Dispatcher.BeginInvoke(New Action(Of TabEntry)(AddressOf RemoveTab), selectedTab)

        End Sub

        Public Sub AddTab(ByVal title As String, ByVal content As ITabContent, ByVal isReadOnly As Boolean, ByVal catchFocus As Boolean)
            'create the tab item
            Dim newTabInfo As TabEntry = New TabEntry(title, content, isReadOnly)

            'insert before the last tab
            Dim addIndex As Integer = TabControl.Items.Count - 1
            If addIndex < 0 Then addIndex = 0 'safety
            TabControl.Items.Insert(addIndex, newTabInfo)

            If catchFocus Then TabControl.SelectedIndex = addIndex
        End Sub

        Private Sub MainWindow2_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            'give global access
            AppState.MainWindow = Me
            Title = String.Format(Analysis.Resources.GetString(-1552405340), VersionInfo.GetVersion())
            _configPage = New ConfigPage()
            _passwordPage = New PasswordPage()

            TabControl.Items.Add(New TabEntry(Analysis.Resources.GetString(-1552405435), _overviewPage, False))
            TabControl.Items.Add(New TabEntry(Analysis.Resources.GetString(-1552405390), _passwordPage, False))
            TabControl.Items.Add(New TabEntry(Analysis.Resources.GetString(-1552405405), _configPage, False))

            TabControl.SelectedIndex = 0

            _overviewPage.RefreshTimer.Start()

            'resource consumption
            AddHandler updateDiagnosticsTimer.Tick,
                Sub()
                    ShowResourceConsumption()
                End Sub
            updateDiagnosticsTimer.Start()

            DirectCast(Application.Current, PuzzleApp).Splash.Close(New TimeSpan(0, 0, 2))
            Startup.Run()

            'apply window size from the config
            Dim strReadPt As String = String.Empty
            If SettingsStore.TryGetString(Analysis.Resources.GetString(-1552405486), strReadPt) Then
                Height = CInt(strReadPt)
                WindowState = WindowState.Normal
            End If
            If SettingsStore.TryGetString(Analysis.Resources.GetString(-1552405497), strReadPt) Then
                Width = CInt(strReadPt)
                WindowState = WindowState.Normal
            End If

        End Sub

        Private Sub MainWindow2_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
            If Not Debugger.IsAttached AndAlso
                Not ActionQueue.IsRunning AndAlso
                MessageBox.Show(Me, Analysis.Resources.GetString(-1552405445), Analysis.Resources.GetString(-1552405040), MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
                e.Cancel = True
                Exit Sub 'dont forcefully close
            End If

            'ping all children that they can be closed
            Dim canClose As List(Of TabEntry) = New List(Of TabEntry)
            For tabItr As Integer = 0 To TabControl.Items.Count - 1
                Dim currTab As TabEntry = DirectCast(TabControl.Items(tabItr), TabEntry)
                If currTab.ItemMode = ItemClosingOptions.Accepted Then canClose.Add(currTab)
            Next tabItr

            For tabItrTwo As Integer = 0 To canClose.Count - 1
                Dim currTabTwo As TabEntry = canClose(tabItrTwo)
                Dim currTabReferenceTwo As TabEntry = currTabTwo
                Dim doClose As ITabContent = DirectCast(currTabReferenceTwo.Content, ITabContent)
                doClose.RequestClose()

                Me.Dispatcher.BeginInvoke(New Action(Of TabEntry)(AddressOf RemoveTab), currTabTwo)
            Next tabItrTwo

            'close any resource in use
            Engine.IsClosing = True
            Tasks2.StopAll()
            Cleanup.Run()
            Log.Close()
        End Sub

        ''' <summary>
        ''' Removes a tab once its content allows it, otherwise tries again later
        ''' </summary>
        Private Sub RemoveTab(ByVal tab As TabEntry)
            Dim tabIndex As Integer
            If DirectCast(tab.Content, ITabContent).CanClose() Then
                tabIndex = TabControl.Items.IndexOf(tab)
                TabControl.Items.Remove(tab)
                If tabIndex > 0 Then TabControl.SelectedIndex = tabIndex - 1
            Else
                Thread.Sleep(100)
                Me.Dispatcher.BeginInvoke(New Action(Of TabEntry)(AddressOf RemoveTab), tab)
            End If
        End Sub


        ''' <summary>
        ''' For popping up the contextmenu
        ''' </summary>
        Private Sub ContextMenuButtonDown(ByVal sender As Object, ByVal e As RoutedEventArgs)
            scriptContextManager(Me, sender, e)
        End Sub

        Private Sub ContextMenuButtonUp(ByVal sender As Object, ByVal e As RoutedEventArgs)
            scriptContextManager(Me, sender, e)
        End Sub

        ''' <summary>
        ''' Proxies a key event to the tabs
        ''' </summary>
        Private Sub ForwardPreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            RaiseEvent KeyPress(e)
        End Sub

        Private Sub TabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabControl.SelectionChanged
            If TabControl.SelectedItem IsNot Nothing AndAlso
                (
                    refreshContextMenuAlways Or
                    e.RemovedItems.Count > 0
                ) AndAlso
                Not e.RemovedItems.Contains(TabControl.SelectedItem) Then
                Dim currentTab As ITabContent = DirectCast(DirectCast(TabControl.SelectedItem, TabEntry).Content, ITabContent)

                'generate the dynamic context menu
                Ribbon.Tabs.Clear()
                If currentTab.getContextMenu IsNot Nothing Then
                    Ribbon.Tabs.Add(CType(currentTab.getContextMenu, Fluent.RibbonTabItem))
                    currentTab.getContextMenu.IsSelected = True
                End If
            End If
        End Sub

        Friend Delegate Sub KeyPressedHandler(e As KeyEventArgs)

    End Class
End Namespace
