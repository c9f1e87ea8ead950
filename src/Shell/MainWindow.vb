Imports Fluent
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

Namespace Shell
Partial Public NotInheritable Class MainWindow
    Inherits RibbonWindow
    Private statsTimer As DispatcherTimer
    Private lastSampleTime As Date
    Private lastProcessorTime As TimeSpan
    Private peakMemory As Long
    Private lastWorkBytes As Long
    Private lastWorkTime As TimeSpan
    Private statsErrorLogged As Boolean
    Private lastCanSave As Boolean
    Private taskTimer As DispatcherTimer
    Private lastTaskText As String
    Private taskTimerStarted As Boolean
    Private busy As Boolean
    Public Event CanEditChanged As CanEditChangedHandler
    Public Event ContentChanged As ContentChangedHandler
    Friend ReadOnly MonitorPage As MonitorView
    Friend ReadOnly LogPage As LogView
    Friend ConfigPage As ConfigView
    Friend PasswordPage As PasswordView
    Friend SuppressChecks As Boolean = False
    Private firstSelection As Boolean = True
    Friend Event PreviewKey As PreviewKeyHandler
    Public Sub New()
        Me.statsTimer = New DispatcherTimer()
        Me.lastSampleTime = DateTime.UtcNow
        Me.peakMemory = 0
        Me.lastWorkBytes = 0
        Me.taskTimer = New DispatcherTimer()
        Me.lastTaskText = String.Empty
        Me.taskTimerStarted = False
        Me.busy = False
        Me.MonitorPage = New MonitorView()
        Me.LogPage = New LogView()
        Me.InitializeComponent()

        Dim screenInfo As System.Windows.Forms.Screen
        Dim startupValue As String = String.Empty
        If Preferences.TryGetValue(Global.Resources.GetString(832395184), startupValue) Then
            For Each screenInfo In System.Windows.Forms.Screen.AllScreens
                Logger.Info(Global.Resources.GetString(832408868), screenInfo.DeviceName, screenInfo.Bounds.Width, screenInfo.Bounds.Height, screenInfo.Bounds.X, screenInfo.Bounds.Y, screenInfo.Primary, Nothing, Nothing, Nothing, Nothing)
                If Not (screenInfo.Primary) Then
                    Me.WindowStartupLocation = WindowStartupLocation.Manual
                    Me.WindowState = WindowState.Normal
                    Me.Left = screenInfo.Bounds.X + 100
                    Me.Top = screenInfo.Bounds.Y + 100
                    Me.Height = screenInfo.Bounds.Height - 200
                    Me.Width = screenInfo.Bounds.Width - 100
                    Exit For
                End If
            Next
        End If

        Dim corner As CornerPreference = CornerPreference.Round
        If Preferences.IsSet(Global.Resources.GetString(832408859)) = True Then
            corner = CornerPreference.DoNotRound
        End If
        Try
            DwmSetWindowAttribute(New WindowInteropHelper(Window.GetWindow(Me)).EnsureHandle(), WindowAttribute.WindowCornerPreference, corner, CUInt(Marshal.SizeOf(Of UInteger)()))
        Catch
        End Try

        Logger.Info(Global.Resources.GetString(832408945), Telemetry.GetSummary(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AppState.Main = Me
        Me.Title = String.Format(Global.Resources.GetString(832408171), BuildInfo.GetVersion())
#Region "TabItem Init"
        Me.ConfigPage = New ConfigView()
        Me.PasswordPage = New PasswordView()
#End Region
        Me.AddPage(Me.MonitorPage)
        Me.AddPage(Me.PasswordPage)
        Me.AddPage(Me.ConfigPage)
        Me.MainTabControl.Items.Add(New TabEntry(Global.Resources.GetString(832408136), Me.MonitorPage, False))
        Me.MainTabControl.Items.Add(New TabEntry(Global.Resources.GetString(832408157), Me.PasswordPage, False))

        Me.MainTabControl.Items.Add(New TabEntry(Global.Resources.GetString(832408498), Me.ConfigPage, False))
        Me.MainTabControl.SelectedIndex = 0


        Me.MonitorPage.RefreshTimer.Start()


        AddHandler Me.statsTimer.Tick, Sub(timerSender As Object, timerArgs As EventArgs)
                                           Me.UpdateStatus()
                                       End Sub
        Me.statsTimer.Start()


        Dim startupValue As String = String.Empty
        If Not (Preferences.TryGetValue(Global.Resources.GetString(832395184), startupValue)) Then
            DirectCast(Application.Current, App).SplashScreen.Close(New TimeSpan(0, 0, 2))
        End If

        Startup.Run()

        Dim sizeValue As String = String.Empty
        If Preferences.TryGetValue(Global.Resources.GetString(832408509), sizeValue) Then
            Me.Height = CInt(sizeValue)
            Me.WindowState = WindowState.Normal
        End If
        If Preferences.TryGetValue(Global.Resources.GetString(832408462), sizeValue) Then
            Me.Width = CInt(sizeValue)
            Me.WindowState = WindowState.Normal
        End If

        Dim helpCommand As RoutedCommand = New RoutedCommand()
        helpCommand.InputGestures.Add(New KeyGesture(Key.F1, ModifierKeys.None))
        Me.CommandBindings.Add(New CommandBinding(helpCommand, AddressOf OnHelpCommand))
        Telemetry.Start()
    End Sub
    Private Sub UpdateStatus()
        Dim reason As String = String.Empty
        Dim canSave As Boolean = FileStore.CanSave(reason)
        If (canSave <> Me.lastCanSave) Then
            Me.lastCanSave = Not Me.lastCanSave
            Me.NotifyContentChanged()
        End If

        Dim overrideText As String = WorkloadMonitor.StatusOverride
        If Not (String.IsNullOrEmpty(overrideText)) Then
            Me.StatusLabel.Content = overrideText
            Return
        End If



        Dim memoryText, cpuText, workText, statusText As String

        Try
            Using currentProcess As Process = Process.GetCurrentProcess()
                Dim processorTime As TimeSpan = currentProcess.TotalProcessorTime
                Dim processorDelta As TimeSpan = processorTime.Subtract(Me.lastProcessorTime)
                Dim processorSeconds As Double = processorDelta.TotalSeconds
                Dim elapsed As TimeSpan = DateTime.UtcNow.Subtract(Me.lastSampleTime)
                Dim elapsedSeconds As Double = elapsed.TotalSeconds

                If elapsedSeconds > (3.0R) Then
                    Dim privateMemory As Long = currentProcess.PrivateMemorySize64
                    Me.peakMemory = Math.Max(Me.peakMemory, privateMemory)


                    If Logger.IsVerbose Then
                        memoryText = String.Format(Global.Resources.GetString(832408910), _
                        SizeFormatter.FormatSize(privateMemory), _
                        SizeFormatter.FormatSize(Me.peakMemory), _
                        GC.CollectionCount(0), _
                        GC.CollectionCount(1), _
                        GC.CollectionCount(2), _
                        Diagnostics2.GetHandleSummary())
                    Else
                        memoryText = String.Format(Global.Resources.GetString(832409222), _
                        SizeFormatter.FormatSize(privateMemory), _
                        SizeFormatter.FormatSize(Me.peakMemory))
                    End If



                    Dim cpuLoad As Double = Math.Min(processorSeconds / elapsedSeconds, CDbl(Environment.ProcessorCount))


                    cpuText = String.Format(Global.Resources.GetString(832409245), _
                                        cpuLoad)
                    If cpuLoad > 1 Then
                        cpuText = String.Format(Global.Resources.GetString(832409280), _
                                        cpuLoad)
                    End If

                    workText = String.Empty

                    If (Workers.Active.Count > 0) Then
                        Dim bytesDelta As Long = 0
                        Dim workSeconds As Double = 0
                        bytesDelta = WorkloadMonitor.GetTotalBytes(Workers.Active) - Me.lastWorkBytes
                        workSeconds = (WorkloadMonitor.GetTotalTime(Workers.Active) - Me.lastWorkTime).TotalSeconds
                        Me.lastWorkTime = WorkloadMonitor.GetTotalTime(Workers.Active)

                        Me.lastWorkBytes = WorkloadMonitor.GetTotalBytes(Workers.Active)
                        workText = String.Format(Global.Resources.GetString(832409310), _
                        SizeFormatter.FormatSize(CLng(bytesDelta / elapsedSeconds)), _
                        (workSeconds / elapsedSeconds))
                    End If

                    statusText = cpuText _
                          & memoryText _
                          & workText

                    Me.lastProcessorTime = processorTime
                    Me.lastSampleTime = DateTime.UtcNow
                    Me.StatusLabel.Content = statusText
                End If
            End Using
        Catch ex As Exception
            Me.StatusLabel.Content = Global.Resources.GetString(832409089)
            If Not (Me.statsErrorLogged) Then
                Logger.Warning(Global.Resources.GetString(832409113), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Me.statsErrorLogged = True
            End If
        End Try
    End Sub


    <MethodImpl(MethodImplOptions.Synchronized)>
    Private Sub RunNextTask()

        If TaskQueue.Items.Count = 0 Then
            Logger.Info(Global.Resources.GetString(832409165), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Me.taskTimer.Stop()
            Return
        End If

        Dim task As TaskItem = TaskQueue.Items(0)

        If (Interlocked.Read(Workspace.PendingCount) > 0) Then
            Logger.Info(Global.Resources.GetString(832409518), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Return
        End If

        Dim taskText As String = String.Format(Global.Resources.GetString(832409502), task)

        If Me.lastTaskText <> taskText Then
            Logger.Info(Global.Resources.GetString(832390930), taskText, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Me.lastTaskText = taskText
        End If

        TaskQueue.CurrentFile = task.FilePath

        Select Case task.Kind
            Case TaskKind.Delay
                Dim remaining As Integer = Integer.Parse(task.Value)
                If remaining > 0 Then
                    remaining -= 1
                    task.Value = remaining.ToString()
                    Return
                End If
            Case TaskKind.ClickButton
                TaskQueue.ClickButton(task.Value)
            Case TaskKind.Dropdown
                TaskQueue.SelectDropdown(task.Value, task.Value2, task.Value3)
            Case TaskKind.SelectCombobox
                TaskQueue.SelectCombobox(task.Value)
            Case TaskKind.Disk
                TaskQueue.SelectDisk(Integer.Parse(task.Value))
            Case TaskKind.Raid
                TaskQueue.SelectRaid(Integer.Parse(task.Value))
            Case TaskKind.DiskPartition
                TaskQueue.SelectDiskPartition(Integer.Parse(task.Value), Integer.Parse(task.Value2))
            Case TaskKind.RaidPartition
                TaskQueue.SelectRaidPartition(Integer.Parse(task.Value), Integer.Parse(task.Value2))
            Case TaskKind.ClearDiskSelection
                TaskQueue.ClearDiskSelection()
            Case TaskKind.ClearRaidSelection
                TaskQueue.ClearRaidSelection()
            Case TaskKind.AwaitButton
                If Not (TaskQueue.AwaitButton(task.Value, (task.Value2.ToUpperInvariant() = Global.Resources.GetString(832409539)))) Then
                    Return
                End If
            Case TaskKind.AwaitLabel
                If Not (LabelMatcher.IsMatch(Global.Resources.GetString(832409554) & task.Value)) Then
                    If Not (TaskQueue.AwaitLabel(task.Value)) Then
                        Return
                    End If
                End If
            Case TaskKind.ConfigReset
                AppState.Main.ConfigPage.ResetSettings()
            Case TaskKind.ConfigSetBoolTrue
                ConfigStore.SetValue(task.Value, task.Value2, True)
                AppState.Main.ConfigPage.RefreshSettings()
            Case TaskKind.ConfigSetBoolFalse
                ConfigStore.SetValue(task.Value, task.Value2, False)
                AppState.Main.ConfigPage.RefreshSettings()
            Case TaskKind.CloseApp
                Cleanup.Run()
                Application.Current.Shutdown()
            Case TaskKind.IgnoreBtrfsChunks
                ConfigStore.SetValue(Global.Resources.GetString(832397343), Global.Resources.GetString(832397666), True)
                AppState.Main.ConfigPage.RefreshSettings()
                ConfigStore.SetValue(Global.Resources.GetString(832397343), Global.Resources.GetString(832397682), True)
                AppState.Main.ConfigPage.RefreshSettings()
                TaskQueue.IgnoreBtrfsChunks = True
            Case TaskKind.TestSetBool
                TestHarness.SetFlag(task.Value)
            Case TaskKind.AddTextPassword
                AppState.Main.PasswordPage.AddTextPassword(task.Value)
            Case TaskKind.AddHexPassword
                AppState.Main.PasswordPage.AddHexPassword(task.Value)
            Case TaskKind.AddFilePassword
                Trace.Assert((Not String.IsNullOrEmpty(task.FilePath)))
                AppState.Main.PasswordPage.AddFilePassword(task.FilePath)
            Case Else
                Throw New Diagnostics2.UnexpectedValueException()
        End Select

        TaskQueue.Items.RemoveAt(0)
    End Sub
    Friend Sub StartTaskTimer()

        If Not (TaskQueue.IsEnabled) Then Return
        If Me.taskTimerStarted Then Return
        Me.taskTimerStarted = True

        Me.taskTimer.Interval = New TimeSpan(0, 0, 1)
        AddHandler Me.taskTimer.Tick, _
        Sub(timerSender As Object, timerArgs As EventArgs)
            Me.RunNextTask()
        End Sub
        Me.taskTimer.Start()
    End Sub
    Private Sub OnCloseTabMouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim entry As TabEntry = DirectCast(
        Me.MainTabControl.Items(Me.MainTabControl.SelectedIndex), TabEntry)
        DirectCast(entry.Content, PageBase).RequestClose()

        Me.Dispatcher.BeginInvoke(New ActionHandler(Of TabEntry)(AddressOf Me.TryCloseTab), entry)

    End Sub
    Public Sub AddCanEditChanged(handler As CanEditChangedHandler)
        AddHandler Me.CanEditChanged, handler
    End Sub
    Public Sub RemoveCanEditChanged(handler As CanEditChangedHandler)
        RemoveHandler Me.CanEditChanged, handler
    End Sub
    Public Function CanEdit() As Boolean
        Return Not (Me.busy)
    End Function
    Friend Sub SetCanEdit(value As Boolean)
        If value = Me.busy Then Return
        Me.busy = value
        Try
            RaiseEvent CanEditChanged(Me, EventArgs.Empty)
        Catch
        End Try
    End Sub
    Public Sub AddContentChanged(handler As ContentChangedHandler)
        AddHandler Me.ContentChanged, handler
    End Sub
    Public Sub RemoveContentChanged(handler As ContentChangedHandler)
        RemoveHandler Me.ContentChanged, handler
    End Sub
    Public Function IsReady() As Boolean
        Dim reason As String = String.Empty
        Return FileStore.CanSave(reason)
    End Function
    Friend Sub AddPage(page As PageBase)
        Dim binding As New RibbonBinding()
        binding.Owner = Me

        Dim ribbonTab As PageRibbonTab = page.GetRibbonTab()

        Dim fileGroup As New Fluent.RibbonGroupBox
        fileGroup.Header = String.Empty
        ribbonTab.Groups.Add(fileGroup)

        binding.ActionButton = New Fluent.Button With _
        { _
            .Header = Global.Resources.GetString(832409561), _
            .Icon = New BitmapImage(New Uri(Global.Resources.GetString(832409380))), _
            .KeyTip = Global.Resources.GetString(832409455), _
            .ToolTip = New Fluent.ScreenTip With _
            { _
                .Title = Global.Resources.GetString(832409561), _
                .Text = Global.Resources.GetString(832409460), _
                .DisableReason = Global.Resources.GetString(832409436) _
            } _
        }
        AddHandler binding.ActionButton.Click, AddressOf Me.OnSaveFileClick
        binding.ActionButton.IsEnabled = Me.IsReady()
        Me.AddContentChanged(AddressOf binding.OnButtonStateRequested)
        fileGroup.Items.Add(binding.ActionButton)

        binding.DropDown = New Fluent.DropDownButton With _
        { _
            .Header = Global.Resources.GetString(832407755), _
            .Icon = New BitmapImage(New Uri(Global.Resources.GetString(832407766))), _
            .KeyTip = Global.Resources.GetString(832407577), _
            .ToolTip = New Fluent.ScreenTip With _
            { _
                .Title = Global.Resources.GetString(832407755), _
                .Text = Global.Resources.GetString(832407654), _
                .DisableReason = Global.Resources.GetString(832407628) _
            }, _
            .IsEnabled = Me.CanEdit() _
        }

        If Me.CanEdit() Then
            AddHandler binding.DropDown.DropDownOpened, AddressOf Me.OnRecentDropDownOpened

            Dim openItem As New Fluent.MenuItem() With _
            { _
                .Header = Global.Resources.GetString(832408056) _
            }
            AddHandler openItem.Click, AddressOf Me.OnOpenFileClick
            binding.DropDown.Items.Add(openItem)

            Me.AddCanEditChanged(AddressOf binding.OnDropDownStateRequested)
        End If

        fileGroup.Items.Add(binding.DropDown)


        Dim helpGroup As Fluent.RibbonGroupBox = New Fluent.RibbonGroupBox
        helpGroup.Header = String.Empty
        ribbonTab.Groups.Add(helpGroup)

        Dim helpButton As Fluent.Button = New Fluent.Button With _
        { _
            .Header = Global.Resources.GetString(832408008), _
            .KeyTip = Global.Resources.GetString(832393583), _
            .Icon = New BitmapImage(New Uri(Global.Resources.GetString(832408023))) _
        }
        helpGroup.Items.Add(helpButton)
        AddHandler helpButton.Click, AddressOf Me.OnItemClick
        helpButton.Tag = page.GetHelpTopic()

    End Sub
    Public Sub OnItemClick(sender As Object, e As RoutedEventArgs)
        Dim topic As String = CStr(DirectCast(sender, Fluent.Button).Tag)
        Logger.UserAction(Global.Resources.GetString(832407838), topic, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim helpTopic As String = topic
        Logger.Warning(Global.Resources.GetString(832429929), helpTopic, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Diagnostics2.OpenUrl(Global.Resources.GetString(832429949) & helpTopic & Global.Resources.GetString(832428212), Nothing)
    End Sub
    Public Sub OnRecentDropDownOpened(sender As Object, e As EventArgs)
        Dim menuItems As ItemCollection = DirectCast(sender, Fluent.DropDownButton).Items
        While menuItems.Count > 2
            menuItems.RemoveAt(menuItems.Count - 1)
        End While

        Dim recentFiles = FileStore.GetRecentFiles()
        For index = 0 To recentFiles.Count - 1
            Dim filePath As String = recentFiles(index)
            Dim label As String = Path.GetFileNameWithoutExtension(filePath).Replace("_"c, ":"c)
            Dim recentItem As New Fluent.MenuItem With _
            { _
                .Header = label, _
                .Tag = filePath _
            }
            AddHandler recentItem.Click, AddressOf Me.OnOpenFileClick
            menuItems.Add(recentItem)
        Next
    End Sub
    Private Sub OnOpenFileClick(sender As Object, e As RoutedEventArgs)
        Dim clickedItem As Fluent.MenuItem = DirectCast(sender, Fluent.MenuItem)
        Dim filePath As String = CStr(clickedItem.Tag)
        If String.IsNullOrEmpty(filePath) Then
            If String.IsNullOrEmpty(TaskQueue.CurrentFile) Then
                Dim openDialog As New Microsoft.Win32.OpenFileDialog With _
                { _
                    .Filter = Global.Resources.GetString(832407918), _
                    .Title = Global.Resources.GetString(832407903) _
                }


                Dim lastFolder As String = ConfigStore.GetValue(Of String)( _
                                        Global.Resources.GetString(832408236), _
                                        Global.Resources.GetString(832408248), _
                                        Nothing)
                openDialog.InitialDirectory = lastFolder

                If openDialog.ShowDialog() = True Then
                    filePath = openDialog.FileName

                    Dim folder As String = Path.GetDirectoryName(filePath)
                    ConfigStore.SetValue(Of String)( _
                    Global.Resources.GetString(832408236), _
                    Global.Resources.GetString(832408248), _
                    folder)
                Else
                    Return
                End If
            Else
                filePath = TaskQueue.CurrentFile
            End If
        End If
        Logger.UserAction(Global.Resources.GetString(832408203), filePath, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        FileStore.Open(filePath)
    End Sub
    Public Sub OnSaveFileClick(sender As Object, e As RoutedEventArgs)
        Dim context As New SaveFileContext()

        Logger.UserAction(Global.Resources.GetString(832408221), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim reason As String = String.Empty
        If Not (FileStore.CanSave(reason)) Then
            Dialogs.Show(Global.Resources.GetString(832408306) & reason, Global.Resources.GetString(832393919), MessageBoxImage.Error)
            Return
        End If

        If String.IsNullOrEmpty(TaskQueue.CurrentFile) Then
            Dim saveDialog As New Microsoft.Win32.SaveFileDialog With _
            { _
                .Filter = Global.Resources.GetString(832407918), _
                .Title = Global.Resources.GetString(832408271) _
            }

            Dim lastFolder As String = ConfigStore.GetValue(Of String)( _
                                        Global.Resources.GetString(832408236), _
                                        Global.Resources.GetString(832408248), _
                                        String.Empty)
            saveDialog.InitialDirectory = lastFolder

            saveDialog.FileName = Global.Resources.GetString(832408284) & Now.ToString(Global.Resources.GetString(832408121)) & Global.Resources.GetString(832408087)
            Dim dialogResult = saveDialog.ShowDialog()

            If dialogResult = True Then
                context.FilePath = saveDialog.FileName

                Dim folder As String = Path.GetDirectoryName(context.FilePath)
                ConfigStore.SetValue(Of String)( _
                Global.Resources.GetString(832408236), _
                Global.Resources.GetString(832408248), _
                folder)
            Else
                Return
            End If
        Else
            context.FilePath = TaskQueue.CurrentFile
        End If

        Workspace.RunInBackground(New Workspace.WorkspaceCallback(AddressOf context.RunExport), Nothing, True, Nothing)

    End Sub
    Friend NotInheritable Class SaveFileContext
        Public FilePath As String
        Friend Sub RunExport(state As Object)
            Me.ExportFile()
        End Sub
        Friend Sub ExportFile()
            FileStore.Save(Me.FilePath)
        End Sub
    End Class
    Friend NotInheritable Class RibbonBinding
        Public ActionButton As Fluent.Button
        Public DropDown As Fluent.DropDownButton
        Public Owner As MainWindow
        Public EnableButtonAction As System.Action
        Public EnableDropDownAction As System.Action
        Friend Sub OnButtonStateRequested(sender As Object, e As EventArgs)
            If Me.Owner.Dispatcher.CheckAccess() Then
                Me.ActionButton.IsEnabled = Me.Owner.IsReady()
                Return
            End If
            If Me.EnableButtonAction Is Nothing Then
                Me.EnableButtonAction = New System.Action(AddressOf Me.UpdateButtonState)
            End If
            Me.Owner.Dispatcher.Invoke(Me.EnableButtonAction)
        End Sub
        Friend Sub UpdateButtonState()
            Me.ActionButton.IsEnabled = Me.Owner.IsReady()
        End Sub
        Friend Sub OnDropDownStateRequested(sender As Object, e As EventArgs)
            If Me.Owner.Dispatcher.CheckAccess() Then
                Me.DropDown.IsEnabled = Me.Owner.CanEdit()
                Return
            End If
            If Me.EnableDropDownAction Is Nothing Then
                Me.EnableDropDownAction = New System.Action(AddressOf Me.UpdateDropDownState)
            End If
            Me.Owner.Dispatcher.Invoke(Me.EnableDropDownAction)
        End Sub
        Friend Sub UpdateDropDownState()
            Me.DropDown.IsEnabled = Me.Owner.CanEdit()
        End Sub
    End Class
    Friend Sub NotifyContentChanged()
        Try
            If Me.Dispatcher.CheckAccess() Then
                RaiseEvent ContentChanged(Me, EventArgs.Empty)
            Else
                Me.Dispatcher.Invoke(New Action(
                Sub()
                    RaiseEvent ContentChanged(Me, EventArgs.Empty)
                End Sub))
            End If
        Catch
        End Try
    End Sub
    Public Sub AddTab(title As String, page As PageBase, closable As Boolean, selectTab As Boolean)
        Dim entry As New TabEntry(title, page, closable)
        Dim position As Integer = Me.MainTabControl.Items.Count - 1
        If position < 0 Then position = 0
        Me.MainTabControl.Items.Insert(position, entry)
        If selectTab Then
            Me.MainTabControl.SelectedIndex = position
        End If
        Try
            RaiseEvent ContentChanged(Me, EventArgs.Empty)
        Catch
        End Try
    End Sub
    Private Sub OnHelpCommand(sender As Object, e As ExecutedRoutedEventArgs)
        Dim page As PageBase = Nothing
        If Me.MainTabControl Is Nothing Then
            page = Nothing
        ElseIf Me.MainTabControl.SelectedItem Is Nothing Then
            page = Nothing
        Else
            page = DirectCast(DirectCast(Me.MainTabControl.SelectedItem, TabEntry).Content, PageBase)
        End If
        If page IsNot Nothing Then
            If Not (String.IsNullOrEmpty(page.GetHelpTopic())) Then

                Logger.UserAction(Global.Resources.GetString(832407838), page.GetHelpTopic(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                Dim helpTopic As String = page.GetHelpTopic()
                Logger.Warning(Global.Resources.GetString(832429929), helpTopic, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Diagnostics2.OpenUrl(Global.Resources.GetString(832429949) & helpTopic & Global.Resources.GetString(832428212), Nothing)
            End If
        End If
    End Sub
    Private Function ShouldAskOnClose() As Boolean
        If Me.SuppressChecks Then Return False
        If System.Diagnostics.Debugger.IsAttached Then Return False
        If TaskQueue.IsEnabled Then Return False
        Return True
    End Function
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Dim args As Object() = New Object(2) {}
        args(0) = Me
        args(1) = sender
        args(2) = e
        Scripting.GetEngine().Invoke(Scripting.GetMethodName(), String.Empty, args)
    End Sub
    Private Sub OnTabSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles MainTabControl.SelectionChanged
        If (Me.MainTabControl.SelectedItem IsNot Nothing) Then
            If (TypeOf e.OriginalSource Is System.Windows.Controls.TabControl) Then
                If (Me.firstSelection Or e.RemovedItems.Count > 0) Then
                    Me.firstSelection = False
                    If Not (e.RemovedItems.Contains(Me.MainTabControl.SelectedItem)) Then

                        Dim page As PageBase = DirectCast(DirectCast(Me.MainTabControl.SelectedItem, TabEntry).Content, PageBase)
                        Me.MainRibbon.Tabs.Clear()

                        If Not (page.GetRibbonTab() Is Nothing) Then
                            Me.MainRibbon.Tabs.Add(page.GetRibbonTab())
                            page.GetRibbonTab().IsSelected = True
                        End If

                    End If
                End If
            End If
        End If
    End Sub
    Private Sub OnExtraButtonClick(sender As Object, e As RoutedEventArgs)
        Dim args As Object() = New Object(2) {}
        args(0) = Me
        args(1) = sender
        args(2) = e
        Scripting.GetEngine().Invoke(Scripting.GetMethodName(), String.Empty, args)
    End Sub
    Private Sub OnExtraMenuClick(sender As Object, e As RoutedEventArgs)
        Dim args As Object() = New Object(2) {}
        args(0) = Me
        args(1) = sender
        args(2) = e
        Scripting.GetEngine().Invoke(Scripting.GetMethodName(), String.Empty, args)
    End Sub
    Private Sub OnWindowPreviewKeyDown(sender As Object, e As KeyEventArgs)
        RaiseEvent PreviewKey(e)
    End Sub
    Friend Sub AddPreviewKey(handler As PreviewKeyHandler)
        AddHandler Me.PreviewKey, handler
    End Sub
    Friend Sub RemovePreviewKey(handler As PreviewKeyHandler)
        RemoveHandler Me.PreviewKey, handler
    End Sub
    Private Sub RetryCloseTab(entry As TabEntry)
        If DirectCast(entry.Content, PageBase).ReadyToClose() Then
            Dim index As Integer = Me.MainTabControl.Items.IndexOf(entry)
            Me.MainTabControl.Items.Remove(entry)
            If index > 0 Then
                Me.MainTabControl.SelectedIndex = index - 1
            End If
            Me.NotifyContentChanged()
        Else
            Thread.Sleep(100)
            Me.Dispatcher.BeginInvoke(New DeferredAction(Of TabEntry)(AddressOf Me.RetryCloseTab), entry)
        End If
    End Sub
    Private Sub TryCloseTab(entry As TabEntry)
        If DirectCast(entry.Content, PageBase).ReadyToClose() Then
            Dim index As Integer = Me.MainTabControl.Items.IndexOf(entry)
            Me.MainTabControl.Items.Remove(entry)
            If index > 0 Then
                Me.MainTabControl.SelectedIndex = index - 1
            End If
            Me.NotifyContentChanged()
        Else
            Thread.Sleep(100)
            Me.Dispatcher.BeginInvoke(New DeferredAction(Of TabEntry)(AddressOf Me.RetryCloseTab), entry)
        End If
    End Sub
    Private Sub CloseTabWhenReady(entry As TabEntry)
        If DirectCast(entry.Content, PageBase).ReadyToClose() Then
            Dim index As Integer = Me.MainTabControl.Items.IndexOf(entry)
            Me.MainTabControl.Items.Remove(entry)
            If index > 0 Then
                Me.MainTabControl.SelectedIndex = index - 1
            End If
            Me.NotifyContentChanged()
        Else
            Thread.Sleep(100)
            Me.Dispatcher.BeginInvoke(New DeferredAction(Of TabEntry)(AddressOf Me.RetryCloseTab), entry)
        End If
    End Sub
End Class
End Namespace
