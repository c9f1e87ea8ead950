' Code-behind for the ribbon of the main page: each handler logs its action, reads or changes the
' shared stores (AppStore sources and results, AppState tabs) and opens a view as a new tab
' through AddTab. Adding sources goes from a file dialog, or from the single path in
' StartupOptions.NonGuiMode, through SourceFactory.Open, then registration and a filtered
' partitions view bound to the view model. Creation buttons go through
' CreateDivisionForSelectedDisk and CreateDocument and open a PartitionCompareView, while imaging
' first checks free space against registry settings read by ReadSetting. Solving and scanning hand
' their work to TaskRunner or to a dedicated thread, and the tab helpers find, select and insert
' tabs by their ViewBase content.
Imports System.Windows
Imports System.Windows.Data
Imports Microsoft.Win32


Namespace App.Ribbon
Partial Public NotInheritable Class RibbonWindow : Inherits PageBase

    ''' <summary>
    ''' The view model is set once in the constructor, and every handler reads it. Several handlers
    ''' also cast it to ItemsPage or ScanHost.
    ''' </summary>
    Dim _viewModel As MainViewModel

    ''' <summary>
    ''' InitializeComponent must run before the update handler is attached, because that handler
    ''' writes to the named labels and texts that it creates.
    ''' </summary>
    Sub New(ByVal viewModel As MainViewModel,
            ByVal watchVersion As Boolean)

        InitializeComponent()
        _viewModel = viewModel

        ' When watchVersion is set, the version and notification texts are refreshed each time the
        ' update check completes. When it is False, those elements keep their initial content.
        If watchVersion Then
            UpdateChecker.AddCheckCompletedHandler(New EventHandler(
                       Sub(sender As Object, e As EventArgs)
                           Me.TitleLabel.Content = UpdateChecker.LatestVersionText
                           Me.VersionLabel.Content = UpdateChecker.GetLatestVersionString()
                           Me.VersionLabel.Visibility = UpdateChecker.GetNotificationVisibility()
                           Me.StatusText.Visibility = UpdateChecker.GetStatusVisibility()
                           Me.DetailText.Visibility = UpdateChecker.GetDetailVisibility()
                           Me.FooterText.Visibility = UpdateChecker.FooterVisibility
                       End Sub))
        End If

    End Sub

    ''' <summary>
    ''' Creates a new disk entry from the selected disk, builds its document and opens a comparison
    ''' tab. The handler stops quietly if the user cancels or CreateDocument returns Nothing.
    ''' </summary>
    Private Sub NewDiskMenuItem_Click(a As Object,
                                      e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36927820), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ScanHost.Assert(TypeOf Me._viewModel Is ItemsPage)

        Dim newDisk As DriveRecord = Nothing
        Dim message As String = String.Empty

        ' The three strings are passed as arguments. On success the ByRef outputs carry the new
        ' record and a message that is handed on to CreateDocument.
        If Me.CreateDivisionForSelectedDisk(ResourceStrings.GetString(36927849),
                                            ResourceStrings.GetString(36927882),
                                            ResourceStrings.GetString(36927954),
                                            newDisk,
                                            message) Then

            Dim pane As DriveRecord = Me.CreateDocument(message, SourceKind.Disk, newDisk)

            ' A Nothing pane means no document was created, so no tab is added.
            If pane Is Nothing Then
                Return
            End If

            ' Passing Nothing as the anchor lets AddTab place the tab by its default rule, which
            ' is just before the last tab when more than one exists.
            AddTab(AppState.Tabs, String.Format(ResourceStrings.GetString(36927949), newDisk.DisplayName),
                   New PartitionCompareView(newDisk, pane), True, True, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Follows the same flow as the new-disk handler, with one extra step: a partition record
    ''' larger than the limit below is rejected with an error box before any document is built.
    ''' </summary>
    Private Sub NewPartitionButton_Click(a As Object,
                                         e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36927999), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ScanHost.Assert(TypeOf Me._viewModel Is ItemsPage)

        Dim newPartition As DriveRecord = Nothing
        Dim message As String = String.Empty

        If Me.CreateDivisionForSelectedDisk(ResourceStrings.GetString(36928028),
                                            ResourceStrings.GetString(36928061),
                                            ResourceStrings.GetString(36928069),
                                            newPartition,
                                            message) Then

            ' &H20000000000 is 2^41 = 2,199,023,255,552 bytes. A length equal to it still passes,
            ' because the test is strictly greater.
            If newPartition.Length > &H20000000000L Then
                MessageBox.Show(ResourceStrings.GetString(36928112), ResourceStrings.GetString(36934311), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If

            Dim pane As DriveRecord = Me.CreateDocument(message, SourceKind.Partition, newPartition)

            If pane Is Nothing Then
                Return
            End If

            AddTab(AppState.Tabs, String.Format(ResourceStrings.GetString(36927949), newPartition.DisplayName),
                   New PartitionCompareView(newPartition, pane), True, True, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Follows the same flow as the disk and partition handlers, with no length limit and no
    ''' ItemsPage check. The new tab is anchored to the currently selected tab item.
    ''' </summary>
    Private Sub NewFileSystemButton_Click(a As Object,
                                          e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36928137), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim newFileSystem As DriveRecord = Nothing
        Dim message As String = String.Empty

        If Me.CreateDivisionForSelectedDisk(ResourceStrings.GetString(36928183),
                                            ResourceStrings.GetString(36928201),
                                            ResourceStrings.GetString(36928276),
                                            newFileSystem,
                                            message) Then

            Dim pane As DriveRecord = Me.CreateDocument(message, SourceKind.FileSystem, newFileSystem)

            If pane Is Nothing Then
                Return
            End If

            ' The selected item goes to AddTab as the anchor. A ViewTab there inserts the new tab
            ' right after it, and a value that is neither Nothing, a ViewBase nor a ViewTab makes
            ' AddTab throw.
            AddTab(AppState.Tabs, String.Format(ResourceStrings.GetString(36927949), newFileSystem.DisplayName),
                   New PartitionCompareView(newFileSystem, pane), True, True, AppState.Tabs.TabList.SelectedItem)

        End If

    End Sub

    ''' <summary>
    ''' Returns True only for a FileSource of at most 1L &lt;&lt; 29 = 536,870,912 bytes whose first
    ''' three bytes are 0xFF, 0xD8, 0xFF. Any other source type, or a larger file, returns False
    ''' before anything is read.
    ''' </summary>
    Private Shared Function IsRawDiskType(ByVal dtp As DriveRecord) As Boolean

        If Not TypeOf dtp Is FileSource Then
            Return False
        End If

        ' The size test comes before the read, so large sources are never touched by this check.
        If dtp.Length > (1L << 29) Then
            Return False
        End If

        ' ab(10) declares an 11-byte buffer (indices 0 to 10). The whole buffer is requested from
        ' offset 0, but only the first three bytes are compared.
        Dim ab(10) As Byte

        Call dtp.RandomRead(0L,
                            ab,
                            ab.Length,
                            0,
                            0)

        ' The comparisons stop at the first mismatch. For example, a file starting 0xFF 0xD8 0x00
        ' fails at ab(2) and returns False.
        If ab(0) <> &HFF Then
            Return False
        End If

        If ab(1) <> &HD8 Then
            Return False
        End If

        If ab(2) <> &HFF Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Opens one or more storage sources and adds each accepted one to AppStore.Sources, with a
    ''' filtered partitions view. Afterwards it switches to the sources tab and selects the last
    ''' source if any was added.
    ''' </summary>
    Private Sub AddStorageSourceButton_Click(ByVal a As Object, ByVal e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36928256), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim ff As String = String.Empty

        ' A different dialog filter string is used when a debugger is attached.
        If Debugger.IsAttached Then

            ff &= ResourceStrings.GetString(36928309)

        Else

            ff &= ResourceStrings.GetString(36928477)

        End If

        Dim fdg As OpenFileDialog
        Dim ofns() As String

        ' In non-GUI mode no dialog is shown, and the configured path is treated as the only
        ' selected file.
        If StartupOptions.NonGuiMode Is Nothing Then

            fdg = New OpenFileDialog

            fdg.Filter = ff
            fdg.Title = ResourceStrings.GetString(36926497)
            fdg.Multiselect = True

            Dim a1 As Nullable(Of Boolean) = fdg.ShowDialog

            ' ShowDialog returns a nullable Boolean. Both False and Nothing count as a cancel, so
            ' the handler logs it and returns without refreshing anything.
            If Not a1.Equals(True) Then
                Call Logger.LogInfo(ResourceStrings.GetString(36926551), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If

            ofns = fdg.FileNames

        Else
            ' A one-element array lets the same loop handle both modes.
            ofns = {StartupOptions.NonGuiMode}
        End If

        Dim addedNewSource As Boolean = False

        ' Each file is handled on its own: an open that returns Nothing is skipped, and a file
        ' matched by IsRawDiskType only raises a warning. Neither case stops the remaining files.
        For i As Integer = 0 To ofns.Length - 1

            Dim nsrc As DriveRecord = SourceFactory.Open(ofns(i))

            If nsrc Is Nothing Then
                Continue For
            End If

            ' Matched files get a warning naming the path and are not registered, so they do not
            ' set addedNewSource.
            If IsRawDiskType(nsrc) Then

                Call MessageBox.Show(ResourceStrings.GetString(36926578) & vbNewLine & vbNewLine & String.Format(ResourceStrings.GetString(36926740), ofns(i)),
                                     ResourceStrings.GetString(36934311),
                                     MessageBoxButton.OK,
                                     MessageBoxImage.Warning)

            Else

                addedNewSource = True

                Call SourceRegistry.Register(nsrc)

                ' The view must exist before the Filter handler is attached below. Wrapping
                ' nsrc.Partitions gives each source its own filterable view.
                nsrc.PartitionsView = New CollectionViewSource With {.Source = nsrc.Partitions}

                Call AppStore.Sources.Add(nsrc)

                Call Logger.LogInfo(ResourceStrings.GetString(36926763),
                                    nsrc.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                For j As Integer = 0 To nsrc.Partitions.Count - 1

                    Call Logger.LogInfo(ResourceStrings.GetString(36926795),
                                        nsrc.Partitions(j).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                Next

                ' The view model's PartitionsFilter decides which partitions this source's view
                ' shows. Its ApplyFilters is called elsewhere, when the pointer leaves the command
                ' stack.
                AddHandler nsrc.PartitionsView.Filter,
                           AddressOf Me._viewModel.PartitionsFilter

            End If

        Next

        ' Refresh runs even when every file was skipped or failed to open.
        Call Me._viewModel.Refresh()

        Call Logger.LogDebug(ResourceStrings.GetString(36933024), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        SelectTab(AppState.Tabs, AppState.Tabs.SourcesView)

        ' New sources are appended at the end of AppStore.Sources, so selecting the last item of
        ' the source list selects the most recently added one.
        If addedNewSource Then
            Me._viewModel.SelectedSourceIndex = Me._viewModel.SourceList.Items.Count - 1
        End If

    End Sub

    ''' <summary>
    ''' Decides whether an imaging job may start. When both registry flags read by ReadSetting are
    ''' True, it reserves 2% of the selected sources' total length in the temp folder. It returns
    ''' True if nothing is reserved, if free space exceeds the estimate, or if the user answers Yes
    ''' to the warning.
    ''' </summary>
    Private Function HasFreeSpace(ByVal srcs As List(Of Object)) As Boolean

        Dim totalBytesNeeded As Int64 = 0

        For i As Integer = 0 To srcs.Count - 1
            totalBytesNeeded += CType(srcs(i), DriveRecord).Length
        Next

        Dim totalScrubBytesNeeded As Int64 = 0

        Dim srcName As String = String.Empty

        ' Two registry values gate the estimate, the first defaulting to True and the second to
        ' False. With default settings, nothing is reserved and the function returns True.
        If CBool(ReadSetting(ResourceStrings.GetString(36926838), ResourceStrings.GetString(36931413), True)) Then

            If CBool(ReadSetting(ResourceStrings.GetString(36931413), ResourceStrings.GetString(36931393), False)) Then

                ' Integer division rounds down. For example, 500,000,000,000 bytes * 2 \ 100 gives
                ' 10,000,000,000 bytes, and 49 bytes gives 0, which then counts as no need.
                Dim estimate As Int64 = (totalBytesNeeded * 2L) \ 100L

                If estimate > totalScrubBytesNeeded Then
                    totalScrubBytesNeeded = estimate
                    srcName = String.Format(ResourceStrings.GetString(36926822), NumberNameCheck.FormatBytes(estimate))
                End If

            End If

        End If

        ' If the estimate is zero, no free-space query and no prompt happen at all.
        If totalScrubBytesNeeded = 0 Then
            Return True
        End If

        ' The temp folder comes from the registry, falling back to Path.GetTempPath(). Its drive's
        ' AvailableFreeSpace is compared against the estimate.
        Dim tempPath As String = CStr(ReadSetting(ResourceStrings.GetString(36943715),
                                                  ResourceStrings.GetString(36938859),
                                                  System.IO.Path.GetTempPath()))

        Dim tempP As System.IO.DriveInfo =
            New System.IO.DriveInfo(tempPath)

        Dim fspace As Int64 = tempP.AvailableFreeSpace

        ' The test is strictly greater, so free space exactly equal to the estimate falls through
        ' to the prompt.
        If fspace > totalScrubBytesNeeded Then
            Return True
        End If

        ' The prompt defaults to No. Either answer is logged with the path, the needed bytes and
        ' the free bytes, and only Yes lets the caller continue.
        If MessageBox.Show(ResourceStrings.GetString(36926904) & Environment.NewLine &
                           String.Format(ResourceStrings.GetString(36926921), srcName, NumberNameCheck.FormatBytes(fspace)) & Environment.NewLine &
                           Environment.NewLine &
                           ResourceStrings.GetString(36926958), ResourceStrings.GetString(36933689), MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.Yes Then
            Call Logger.LogInfo(ResourceStrings.GetString(36926980), tempPath, NumberNameCheck.FormatBytes(totalScrubBytesNeeded), NumberNameCheck.FormatBytes(fspace), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return True
        Else
            Call Logger.LogInfo(ResourceStrings.GetString(36927098), tempPath, NumberNameCheck.FormatBytes(totalScrubBytesNeeded), NumberNameCheck.FormatBytes(fspace), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the named value from a subkey of RegistryStore.RootKey, or defaultValue when the
    ''' value is absent. An empty or Nothing keyPath reads from the root key itself.
    ''' </summary>
    Private Shared Function ReadSetting(ByVal keyPath As String,
                                        ByVal valueName As String,
                                        ByVal defaultValue As Object) As Object

        Dim key As RegistryKey = Nothing

        ' The cache is locked so concurrent callers cannot both miss and then both call Add for
        ' the same path, which would throw on the duplicate key.
        SyncLock RegistryStore.KeyCache

            If String.IsNullOrEmpty(keyPath) Then
                key = RegistryStore.RootKey
            ElseIf Not RegistryStore.KeyCache.TryGetValue(keyPath.ToUpperInvariant(), key) Then
                key = RegistryStore.RootKey.CreateSubKey(keyPath)
                RegistryStore.KeyCache.Add(keyPath.ToUpperInvariant(), key)
            End If

        End SyncLock

        ' The value is read outside the lock. The cached RegistryKey stays open for reuse and is
        ' not disposed here.
        Return key.GetValue(valueName, defaultValue)

    End Function

    ''' <summary>
    ''' Opens an image-save tab for every selected source. Each source is paired with its
    ''' DefaultTarget, and the tab title shows a name and the combined size.
    ''' </summary>
    Private Sub CreateImageMenuButton_Click(a As Object,
                                            e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36927104), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' The free-space check runs first, so declining the warning leaves no tab and no side
        ' effects.
        If Not Me.HasFreeSpace(Me._viewModel.GetSelectedSources()) Then
            Return
        End If

        ScanHost.Assert(TypeOf Me._viewModel Is ItemsPage)

        Dim Srcs() As Object =
            Me._viewModel.GetSelectedSources().ToArray()

        ' dsts is sized to match Srcs, so dsts(i) is the target for Srcs(i).
        Dim dsts(Srcs.Length - 1) As ImageTarget

        Dim totalLen As Long = 0

        For i As Integer = 0 To Srcs.Length - 1

            dsts(i) = CType(Srcs(i), DriveRecord).DefaultTarget

            totalLen += CType(Srcs(i), DriveRecord).Length

        Next

        Dim pp = New ImageSaveView(Srcs, dsts)

        Dim srcName As String

        ' With one source its display name is used. With several, the count is formatted instead,
        ' for example 3 sources give a title built from 3.
        If Srcs.Length = 1 Then
            srcName = CType(Srcs(0), DriveRecord).DisplayName
        Else
            srcName = String.Format(ResourceStrings.GetString(36927154), Srcs.Length)
        End If

        AddTab(AppState.Tabs,
               String.Format(ResourceStrings.GetString(36927138), srcName, NumberNameCheck.FormatBytes(totalLen)),
               pp, True, True, Nothing)

    End Sub

    ''' <summary>
    ''' Shows the settings dialog modally, owned by the application's main window. The view model is
    ''' refreshed only when the dialog returns True.
    ''' </summary>
    Private Sub ConfigButton_Click(a As Object,
                                   e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36925467), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim dlg As New MainWindow3 With {.ViewModel = Me._viewModel.GetSettings()}

        Trace.Assert(dlg.ViewModel IsNot Nothing)

        ' Setting Owner keeps the modal dialog above the main window and centred relative to it.
        dlg.Owner = Application.Current.MainWindow

        If dlg.ShowDialog().Equals(True) Then
            Call Me._viewModel.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Logs the checked source and partition counts, then opens a ParallelSolver tab on the
    ''' selected sources.
    ''' </summary>
    Private Sub ParallelSolveButton_Click(a As Object,
                                          e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36927180),
                              Me._viewModel.CheckedSources.Count,
                              Me._viewModel.CheckedPartitions.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ScanHost.Assert(TypeOf Me._viewModel Is ItemsPage)

        AddTab(AppState.Tabs, ResourceStrings.GetString(36927213),
               New ParallelSolver(Me._viewModel.GetSelectedSources()), True, True, Nothing)

    End Sub

    Private Sub RenameButton_Click(a As Object,
                                   e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36925485), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ScanHost.Assert(TypeOf Me._viewModel Is ItemsPage)

        AddTab(AppState.Tabs, ResourceStrings.GetString(36925523),
               New RenameView(Me._viewModel.GetSelectedSources()), True, True, Nothing)

    End Sub

    ''' <summary>
    ''' Runs the solver chain and then reports on the outcome. It compares AppStore.Results.Count
    ''' before and after SpawnNewDestinationPane to tell whether any results were added during that
    ''' call.
    ''' </summary>
    Private Sub WipeAllMenuButton_Click(a As Object,
                                        e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36927249),
                              Me._viewModel.CheckedSources.Count,
                              Me._viewModel.CheckedPartitions.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ScanHost.Assert(TypeOf Me._viewModel Is ItemsPage)

        ' The counts are sampled around the call. Any results added after SpawnNewDestinationPane
        ' returns are not counted.
        Dim ind0 As Integer = AppStore.Results.Count

        Call Me.SpawnNewDestinationPane()

        Dim ind1 As Integer = AppStore.Results.Count

        ' With no new results, an information box is queued. Otherwise the number added and the
        ' new total are logged and the results tab is selected.
        If ind0 = ind1 Then

            Call Logger.LogInfo(ResourceStrings.GetString(36927295), ind1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Call Dispatcher.BeginInvoke(New UiAction(Sub()

                                                         Call MessageBox.Show(ResourceStrings.GetString(36929326), String.Empty, MessageBoxButton.OK, MessageBoxImage.Information)

                                                     End Sub))

        Else

            Call Logger.LogInfo(ResourceStrings.GetString(36927341), ind1 - ind0, ind1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Call Dispatcher.BeginInvoke(New UiAction(Sub()

                                                         SelectTab(AppState.Tabs, AppState.Tabs.ResultsView)

                                                     End Sub))

        End If

    End Sub

    ''' <summary>
    ''' Hands the selected sources to TaskRunner as the task state. Four solvers then run in fixed
    ''' order: geometry, table, fragment and chain, each after setting its status text.
    ''' </summary>
    Private Sub SpawnNewDestinationPane()

        Call TaskRunner.Run(New TaskRunner.TaskDelegate(Sub(state As Object)

                                                            Dim srcs As List(Of Object) = CType(state, List(Of Object))

                                                            TaskRunner.SetStatus(ResourceStrings.GetString(36929403))
                                                            GeometrySolver.Solve(srcs)
                                                            ' Cancellation is checked only between solvers, so a
                                                            ' running solver is not interrupted and the later
                                                            ' solvers are skipped.
                                                            If TaskRunner.IsCancelled Then Return

                                                            TaskRunner.SetStatus(ResourceStrings.GetString(36929434))
                                                            TableSolver.Solve(srcs)
                                                            If TaskRunner.IsCancelled Then Return

                                                            TaskRunner.SetStatus(ResourceStrings.GetString(36929465))
                                                            FragmentSolver.Solve(srcs)
                                                            If TaskRunner.IsCancelled Then Return

                                                            TaskRunner.SetStatus(ResourceStrings.GetString(36929447))
                                                            ChainSolver.Solve(srcs)
                                                            If TaskRunner.IsCancelled Then Return

                                                        End Sub),
                            Me._viewModel.GetSelectedSources(),
                            True,
                            Nothing)

    End Sub

    ''' <summary>
    ''' Re-applies the view model's filters whenever the pointer leaves the command stack.
    ''' </summary>
    Private Sub CommandStack_MouseLeave(a As Object,
                                        e As EventArgs)

        Call Me._viewModel.ApplyFilters()

    End Sub

    ''' <summary>
    ''' This handler and the ISO handler below only log their action.
    ''' </summary>
    Private Sub SalvageMenuButton_Click(a As Object, e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36927402), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub

    Private Sub SaveAsISOButton_Click(a As Object, e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36927435), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub

    Private Sub SaveMenuButton_Click(a As Object, e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36927468), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' The help topic is the Tag of the sender, so the sender must be a Fluent.Button or the
        ' cast throws.
        Call HelpViewer.ShowTopic(CStr(CType(a, Fluent.Button).Tag))

    End Sub

    ''' <summary>
    ''' Gives each checked source a Stolen copy of every segment candidate that another checked
    ''' source has and it lacks. Candidates are matched by their (StartOffset, EndOffset) pair.
    ''' </summary>
    Private Sub ShareCandidatesButton_Click(a As Object, e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36925443), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim sources As New List(Of DriveRecord)

        For Each item As DriveRecord In Me._viewModel.CheckedSources
            sources.Add(item)
        Next

        ' The checked sources are copied into a list first, so the loops work over a fixed set of
        ' sources.
        For Each target As DriveRecord In sources

            ' The set is seeded with this target's own ranges, so none of its ranges is copied
            ' back to it, and each range is added at most once.
            Dim known As New HashSet(Of SlotKey)

            For i As Integer = 0 To target.Partitions.Count - 1
                If TypeOf target.Partitions(i) Is SegmentCandidateCollector Then
                    Dim own As SegmentCandidateCollector = CType(target.Partitions(i), SegmentCandidateCollector)
                    known.Add(New SlotKey(CULng(own.StartOffset), CULng(own.EndOffset)))
                End If
            Next

            ' The target appears again among the others, but its own keys are already in the set,
            ' so it adds nothing. For example, A with (0,100) and B with (200,300) end with A
            ' gaining (200,300) and B gaining (0,100).
            For Each other As DriveRecord In sources

                For j As Integer = 0 To other.Partitions.Count - 1

                    If TypeOf other.Partitions(j) Is SegmentCandidateCollector Then

                        Dim theirs As SegmentCandidateCollector = CType(other.Partitions(j), SegmentCandidateCollector)
                        Dim key As New SlotKey(CULng(theirs.StartOffset), CULng(theirs.EndOffset))

                        ' HashSet.Add returns False for a range already present, which keeps out
                        ' duplicates, including ones from two other sources with the same range.
                        If known.Add(key) Then

                            Dim copy As New SegmentCandidateCollector
                            copy.Kind = SegmentCandidateCollector.CandidateKind.Stolen
                            copy.StartOffset = theirs.StartOffset
                            copy.EndOffset = theirs.EndOffset
                            ' The copy lists only the target as a member. It is registered with
                            ' CandidateRegistry before being appended to the target's partitions.
                            copy.Members.Add(target)

                            Call CandidateRegistry.Register(copy)

                            target.Partitions.Add(copy)

                        End If

                    End If

                Next

            Next

        Next

    End Sub

    Private Sub SupportButton_Click(a As Object, e As RoutedEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36925566), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Call UpdateChecker.OpenSupport()

    End Sub

    ''' <summary>
    ''' Opens a link built by formatting a resource string with the latest version's URI string.
    ''' </summary>
    Private Sub ShowAboutMenuButton_Click(a As Object,
                                          e As Navigation.RequestNavigateEventArgs)

        Call Logger.LogAction(ResourceStrings.GetString(36925536), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Call FileStore.OpenLink(String.Format(ResourceStrings.GetString(36925578), UpdateChecker.GetLatestVersionUriString()), Nothing)

    End Sub

    Private Sub ShowTortanixMenuButton_Click(a As Object,
                                            e As Navigation.RequestNavigateEventArgs)
        Call Logger.LogAction(ResourceStrings.GetString(36925645), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Call FileStore.OpenLink(ResourceStrings.GetString(36958968), Nothing)

    End Sub

    ''' <summary>
    ''' Collects every source used by a result or an open tab, then scans them on a new thread
    ''' through the view model as a ScanHost. It does nothing if the view model is not a ScanHost.
    ''' </summary>
    Private Sub ConvertDiskin(a As Object,
                              e As RoutedEventArgs)

        Dim src0 As ScanHost = TryCast(Me._viewModel, ScanHost)

        If src0 Is Nothing Then
            Return
        End If

        ' A HashSet lets each result and tab add its sources without duplicates.
        Dim usedSrcs As New HashSet(Of DriveRecord)

        For i As Integer = 0 To AppStore.Results.Count - 1
            AppStore.Results(i).CollectSources(usedSrcs)
        Next

        ' Every tab's content is cast to ViewBase, so a tab with other content throws
        ' InvalidCastException.
        For i As Integer = 0 To AppState.Tabs.TabList.Items.Count - 1
            CType(CType(AppState.Tabs.TabList.Items(i), ViewTab).Content, ViewBase).CollectSources(usedSrcs)
        Next

        With src0

            ' The thread receives the set through Start and casts it back. The scan therefore
            ' works on this set, built before the thread starts.
            .ScanThread = New System.Threading.Thread(New System.Threading.ParameterizedThreadStart(Sub(state As Object)
                                                                                                      src0.Scan(CType(state, HashSet(Of DriveRecord)))
                                                                                                  End Sub))

            Me.ScanButton.IsEnabled = False

            ' Progress is reset to 0 of 1 and shown, and the scan button is disabled, before the
            ' thread starts.
            Call .Progress.ReportProgress(0L, 1L, Nothing)

            .Progress.Visibility = Visibility.Visible

            Call .ScanThread.Start(usedSrcs)
        End With

    End Sub

    ''' <summary>
    ''' Returns the index of the first tab whose ViewBase content equals view, or -1 when there is
    ''' none.
    ''' </summary>
    Private Shared Function FindTabIndex(ByVal host As TabHost, ByVal view As ViewBase) As Integer

        For index As Integer = 0 To host.TabList.Items.Count - 1
            If CType(CType(host.TabList.Items(index), ViewTab).Content, ViewBase).Equals(view) Then
                Return index
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Selects the tab that shows view. If no tab shows it, the selection is left unchanged.
    ''' </summary>
    Private Shared Sub SelectTab(ByVal host As TabHost, ByVal view As ViewBase)

        Dim match As Integer = FindTabIndex(host, view)

        If match >= 0 Then
            host.TabList.SelectedIndex = match
        End If

    End Sub

    ''' <summary>
    ''' Inserts a new ViewTab and optionally selects it. Its position depends on the type of after:
    ''' Nothing or a ViewBase uses the default slot, a ViewTab places it right after that tab, and
    ''' anything else throws.
    ''' </summary>
    Private Shared Sub AddTab(ByVal host As TabHost,
                              ByVal title As String,
                              ByVal view As ViewBase,
                              ByVal closable As Boolean,
                              ByVal activate As Boolean,
                              ByVal after As Object)

        Dim tab As ViewTab
        Dim index As Integer

        ' CType of Nothing to ViewBase gives Nothing, so the Nothing case shares this branch.
        If after Is Nothing OrElse TypeOf after Is ViewBase Then

            Dim afterView As ViewBase = CType(after, ViewBase)

            tab = New ViewTab(title, view, closable)

            ' The default slot is before the last tab. With 0 tabs the index is 0, with 1 tab it
            ' is 1, and with 5 tabs it is 4.
            index = host.TabList.Items.Count
            If index > 1 Then
                index -= 1
            End If

            If afterView IsNot Nothing Then
                index = FindTabIndex(host, afterView)
                If index < 0 Then
                    index = host.TabList.Items.Count - 1
                Else
                    index = host.TabList.Items.Count
                    If index > 1 Then
                        index -= 1
                    End If
                End If
            End If

        ElseIf TypeOf after Is ViewTab Then

            ' The new tab goes one place after the anchor. If the anchor is not in the list, it
            ' goes before the last tab. For example, an anchor at index 2 gives index 3.
            Dim afterTab As ViewTab = CType(after, ViewTab)

            tab = New ViewTab(title, view, closable)

            index = host.TabList.Items.Count

            If afterTab IsNot Nothing Then
                index = host.TabList.Items.IndexOf(afterTab)
                If index < 0 Then
                    index = host.TabList.Items.Count - 1
                Else
                    index += 1
                End If
            End If

        Else
            ' Only Nothing, a ViewBase or a ViewTab are accepted as the anchor.
            Throw New InvalidOperationException()
        End If

        ' Insert accepts an index equal to Count, which appends. Activation uses the same index,
        ' because the new tab now sits there.
        host.TabList.Items.Insert(index, tab)

        If activate Then
            host.TabList.SelectedIndex = index
        End If

    End Sub

End Class

End Namespace
