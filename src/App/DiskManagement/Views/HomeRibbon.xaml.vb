' Turns ribbon clicks into actions on the disks and partitions selected or checked in the page
' given to the constructor. A typical handler logs a telemetry action, validates the selection
' through CheckSelection and sometimes CheckFreeSpace, builds a content object, and opens it as a
' tab through AddTab, which picks the tab position through one of the two InsertTab overloads. The
' help, about, size-estimate, partition-creation and file-prompt helpers do no work themselves:
' each packs Me and its arguments into an object array and hands it to the invoker from
' CommandRouter. Settings are read and written in the shared SettingsCache under its SyncRoot
' lock. Opening image files adds them to DiskRegistry.Disks and routes their partition filtering
' back to the page.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Navigation

Namespace App.DiskManagement.Views
    Partial Public NotInheritable Class MainRibbon
        Inherits RibbonPageBase

        ''' <summary>
        ''' The page whose selected or checked items the handlers act on; it is assigned only in the
        ''' constructor.
        ''' </summary>
        Private m_folder As DiskPageBase

        ''' <summary>
        ''' InitializeComponent runs first so the named labels exist before anything touches them.
        ''' When connect_event is False the instance never subscribes, so OnCultureChanged never
        ''' runs for it and its labels keep their initial content.
        ''' </summary>
        Public Sub New(f As DiskPageBase, connect_event As Boolean)
            InitializeComponent()
            m_folder = f
            If connect_event Then
                MachineInfo.AddCultureChangedHandler(New EventHandler(AddressOf OnCultureChanged))
            End If

        End Sub

        ''' <summary>
        ''' Every value shown here comes from MachineInfo; nothing is computed locally. Any new
        ''' ribbon element that must follow a culture change has to be refreshed here as well.
        ''' </summary>
        Private Sub OnCultureChanged(sender As Object, e As EventArgs)
            StatusLabel.Content = MachineInfo.RunningOnSystemTranslation
            CountLabel.Content = MachineInfo.RanOnSystem()
            CountLabel.Visibility = MachineInfo.RanOnSystemLabelVisibility()
            SizeTextBlock.Visibility = MachineInfo.RanOnSystemInstallationDateVisibility()
            PathTextBlock.Visibility = MachineInfo.RanOnSystemRansomwareVisibility()
            VersionTextBlock.Visibility = MachineInfo.PossibleRansomwareVisibility

        End Sub


        ''' <summary>
        ''' Builds the argument array (Me, sender, e) and passes it with the code stream from
        ''' CommandRouter.GetCode and an empty string to Execute. Any result is discarded. ev_about
        ''' below builds the identical array.
        ''' </summary>
        Private Sub ev_help(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' In VB the bound 2 declares three slots, indices 0 to 2.
            Dim args(2) As Object
            args(0) = Me
            args(1) = sender
            args(2) = e
            CommandRouter.GetInvoker().Execute(CommandRouter.GetCode(), "", args)
        End Sub

        Private Sub ev_about(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim args(2) As Object
            args(0) = Me
            args(1) = sender
            args(2) = e
            CommandRouter.GetInvoker().Execute(CommandRouter.GetCode(), "", args)
        End Sub

        ''' <summary>
        ''' The result of Evaluate goes through DirectCast, so the evaluated call must return a
        ''' boxed Long exactly; a boxed Integer would raise InvalidCastException.
        ''' </summary>
        Private Function EstimateSize(ByVal en_instance As DeviceNode, ByVal n_size As Long) As Long
            Dim args(2) As Object
            args(0) = Me
            args(1) = en_instance
            args(2) = n_size
            Return DirectCast(CommandRouter.GetInvoker().Evaluate(CommandRouter.GetCode(), "", args), Long)
        End Function

        ''' <summary>
        ''' The result may be Nothing, and every caller in this class checks for Nothing before
        ''' opening a tab.
        ''' </summary>
        Friend Function CreatePartition(ByVal target_path As String, ByVal format As DiskFactory.ImageFormat, ByVal source As DeviceNode) As DeviceNode
            Dim args(3) As Object
            args(0) = Me
            args(1) = target_path
            args(2) = format
            args(3) = source
            Return DirectCast(CommandRouter.GetInvoker().Evaluate(CommandRouter.GetCode(), "", args), DeviceNode)
        End Function

        ''' <summary>
        ''' Emulates ByRef parameters over an object array. The incoming values of dr_file and
        ''' s_export_type are placed in slots 4 and 5. The Finally block copies those slots back
        ''' even when Evaluate throws, so the caller sees whatever the evaluated call left there. A
        ''' True result is the signal the add-image handlers use to go on with dr_file.
        ''' </summary>
        Private Function ExecuteGetFile(ByVal title As String, ByVal desc1 As String, ByVal desc2 As String, ByRef dr_file As DeviceNode, ByRef s_export_type As String) As Boolean
            Dim args(5) As Object
            args(0) = Me
            args(1) = title
            args(2) = desc1
            args(3) = desc2
            args(4) = dr_file
            args(5) = s_export_type
            Dim invoker As HostInvoker = CommandRouter.GetInvoker()
            Dim code As Stream = CommandRouter.GetCode()
            Try
                Return DirectCast(invoker.Evaluate(code, "", args), Boolean)
            Finally
                dr_file = DirectCast(args(4), DeviceNode)
                s_export_type = DirectCast(args(5), String)
            End Try
        End Function

        ''' <summary>
        ''' Flow: log, record whether the page is an ImageListPage, prompt through ExecuteGetFile,
        ''' create a Raw target with CreatePartition, then open a PartitionPromptInfo tab at the
        ''' default position because after is Nothing.
        ''' </summary>
        Private Sub ev_add_image(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750738268), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            DiskListWindow.LogDiskSelection(TypeOf m_folder Is ImageListPage)
            Dim dr_file As DeviceNode = Nothing
            Dim s_export_type As String = String.Empty
            If ExecuteGetFile(StringLookup.GetString(750740671), StringLookup.GetString(750740638), StringLookup.GetString(750740678), dr_file, s_export_type) Then
                ' The export type string returned by the prompt is what goes in as
                ' CreatePartition's target_path argument.
                Dim dr_target As DeviceNode = CreatePartition(s_export_type, DiskFactory.ImageFormat.Raw, dr_file)
                If dr_target IsNot Nothing Then
                    AddTab(AppHost.Shell, String.Format(StringLookup.GetString(750740699), dr_file.DisplayName), New PartitionPromptInfo(dr_file, dr_target), True, True, Nothing)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Same flow as ev_add_image, with the Vhd format and a size limit on the source checked
        ''' before anything is created.
        ''' </summary>
        Private Sub ev_add_image_vhd(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750740521), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            DiskListWindow.LogDiskSelection(TypeOf m_folder Is ImageListPage)
            Dim dr_file As DeviceNode = Nothing
            Dim s_export_type As String = String.Empty
            If ExecuteGetFile(StringLookup.GetString(750740492), StringLookup.GetString(750740587), StringLookup.GetString(750740563), dr_file, s_export_type) Then
                ' 2199023255552 is 2^41 bytes, or 2 TiB. The test is strict, so a source of
                ' exactly 2 TiB passes. Anything larger shows the error and returns before
                ' CreatePartition is called.
                If dr_file.Size > 2199023255552L Then
                    Dialogs.ShowMessage(StringLookup.GetString(750740904), StringLookup.GetString(750672562), MessageBoxImage.Hand)
                    Return
                End If
                Dim dr_target As DeviceNode = CreatePartition(s_export_type, DiskFactory.ImageFormat.Vhd, dr_file)
                If dr_target IsNot Nothing Then
                    AddTab(AppHost.Shell, String.Format(StringLookup.GetString(750740699), dr_file.DisplayName), New PartitionPromptInfo(dr_file, dr_target), True, True, Nothing)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Unlike the other two add handlers, this one skips LogDiskSelection and uses the Vhdx
        ''' format. It also passes the currently selected tab item as after, so AddTab places the
        ''' new tab right after it. A Nothing selection falls back to the default position, and an
        ''' object that is neither a TabListItem nor a ModuleContent makes AddTab throw.
        ''' </summary>
        Private Sub ev_add_custom(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750740895), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim dr_file As DeviceNode = Nothing
            Dim s_export_type As String = String.Empty
            If ExecuteGetFile(StringLookup.GetString(750740961), StringLookup.GetString(750740959), StringLookup.GetString(750740740), dr_file, s_export_type) Then
                Dim dr_target As DeviceNode = CreatePartition(s_export_type, DiskFactory.ImageFormat.Vhdx, dr_file)
                If dr_target IsNot Nothing Then
                    AddTab(AppHost.Shell, String.Format(StringLookup.GetString(750740699), dr_file.DisplayName), New PartitionPromptInfo(dr_file, dr_target), True, True, AppHost.Shell.TabControl.SelectedItem)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Only FileImageDisk instances of at most 536870912 bytes (2^29, 512 MiB) are read; every
        ''' other instance returns False without any I/O. The method then reads from offset 0 and
        ''' returns True only when the first three bytes are 255, 216 and 255, in that order.
        ''' </summary>
        Private Shared Function IsJpegFile(ByVal instance As DeviceNode) As Boolean
            If Not TypeOf instance Is FileImageDisk Then
                Return False
            End If
            If instance.Size > 536870912L Then
                Return False
            End If
            ' The bound 10 gives an 11-byte buffer, but only the first three bytes are compared.
            Dim header(10) As Byte
            instance.Read(0L, header, header.Length, 0, 0)
            If header(0) <> 255 Then
                Return False
            End If
            If header(1) <> 216 Then
                Return False
            End If
            If header(2) <> 255 Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Sums the sizes of the items; each one must be a DeviceNode or the cast throws. It
        ''' returns True at once unless both flags are on and the estimate is positive. Otherwise it
        ''' compares the estimate with the free space on the drive holding the temp folder and asks
        ''' the user only when space is short.
        ''' </summary>
        Private Function CheckFreeSpace(ByVal items As List(Of Object)) As Boolean
            Dim n_total As Long = 0
            For I As Integer = 0 To items.Count - 1
                n_total += DirectCast(items(I), DeviceNode).Size
            Next
            Dim n_required As Long = 0
            Dim s_required As String = String.Empty
            ' Both reads must yield True. The outer flag defaults to True and the inner one to
            ' False, so with no stored settings no estimate is made. The second read uses the
            ' outer key as its section.
            If ReadFlag(StringLookup.GetString(750739608), StringLookup.GetString(750676069), True) Then
                If ReadFlag(StringLookup.GetString(750676069), StringLookup.GetString(750676322), False) Then
                    ' The estimate is 2% of the total, using integer division. Example:
                    ' 500,000,000,000 bytes × 2 \ 100 = 10,000,000,000 bytes.
                    Dim n_estimate As Long = n_total * 2L \ 100L
                    If n_estimate > n_required Then
                        n_required = n_estimate
                        s_required = String.Format(StringLookup.GetString(750739688), Alignment.FormatSize(n_estimate))
                    End If
                End If
            End If
            ' Reached with zero when a flag is off or the selected items total zero bytes; in
            ' either case no free-space check is made.
            If n_required = 0L Then
                Return True
            End If
            ' The temp folder comes from settings, with Path.GetTempPath as the fallback.
            ' DriveInfo reports the volume that holds that path.
            Dim s_temp_folder As String = ReadSetting(StringLookup.GetString(750649686), StringLookup.GetString(750654060), Path.GetTempPath())
            Dim drive As New DriveInfo(s_temp_folder)
            Dim n_free As Long = drive.AvailableFreeSpace
            ' The test is strict, so free space exactly equal to the requirement still leads to
            ' the prompt.
            If n_free > n_required Then
                Return True
            End If
            ' The user can override the shortage: Yes returns True, and the default button is No.
            Return Dialogs.ShowMessage(StringLookup.GetString(750739654) & Environment.NewLine & String.Format(StringLookup.GetString(750739509), s_required, Alignment.FormatSize(n_free)) & Environment.NewLine & Environment.NewLine & StringLookup.GetString(750739472), StringLookup.GetString(750669621), MessageBoxImage.Exclamation, MessageBoxButton.YesNo, MessageBoxResult.No) = MessageBoxResult.Yes
        End Function

        ''' <summary>
        ''' Rejects an empty selection. It then rejects a selection that contains a disk together
        ''' with one of that disk's own partitions. Last, for each registered disk, it warns when
        ''' two or more of its partitions are selected. Its selection comes from its own
        ''' GetSelectedItems call, separate from the callers' calls.
        ''' </summary>
        Private Function CheckSelection() As Boolean
            Dim items As List(Of Object) = m_folder.GetSelectedItems()
            If items.Count = 0 Then
                Dialogs.ShowMessage(StringLookup.GetString(750739530), StringLookup.GetString(750672562), MessageBoxImage.Hand)
                Return False
            End If
            For Each dr As DeviceNode In items
                If items.Contains(dr) Then
                    For Each v_partition As PartitionEntry In dr.Partitions
                        If items.Contains(v_partition) Then
                            Dialogs.ShowMessage(StringLookup.GetString(750739876) & Environment.NewLine & StringLookup.GetString(750739958), StringLookup.GetString(750672562), MessageBoxImage.Hand)
                            Return False
                        End If
                    Next
                End If
            Next
            For Each dr As DeviceNode In DiskRegistry.Disks
                Dim n_count As Integer = 0
                For Each v_partition As PartitionEntry In dr.Partitions
                    If items.Contains(v_partition) Then
                        n_count += 1
                    End If
                Next
                ' Thanks to AndAlso, the question is shown only when a disk has more than one
                ' selected partition. It is asked once per such disk, and the first No aborts.
                If n_count > 1 AndAlso Dialogs.ShowMessage(StringLookup.GetString(750739922) & Environment.NewLine & StringLookup.GetString(750739820) & Environment.NewLine & StringLookup.GetString(750739790) & Environment.NewLine & StringLookup.GetString(750740136) & Environment.NewLine & Environment.NewLine & StringLookup.GetString(750739472), StringLookup.GetString(750669621), MessageBoxImage.Exclamation, MessageBoxButton.YesNo, MessageBoxResult.No) = MessageBoxResult.No Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Returns False for a Nothing selection and True at the first mounted item. Every item is
        ''' cast to DeviceNode.
        ''' </summary>
        Private Function AnyMounted() As Boolean
            Dim items As List(Of Object) = m_folder.GetSelectedItems()
            If items Is Nothing Then
                Return False
            End If
            For I As Integer = 0 To items.Count - 1
                If DirectCast(items(I), DeviceNode).IsMounted Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Always runs the base checks first. Imaging adds a mounted-disk warning, Scanning and
        ''' Analysis add nothing, and any other mode value throws ExportException.
        ''' </summary>
        Private Function CheckSelection(ByVal mode As ValidationMode) As Boolean
            If Not CheckSelection() Then
                Return False
            End If
            Select Case mode
                Case ValidationMode.Imaging
                    ' Returns True when nothing is mounted, or when the user answers Yes to the
                    ' warning.
                    If AnyMounted() AndAlso Dialogs.ShowMessage(StringLookup.GetString(750740206) & Environment.NewLine & StringLookup.GetString(750740177) & Environment.NewLine & StringLookup.GetString(750739974) & Environment.NewLine & Environment.NewLine & StringLookup.GetString(750739472), StringLookup.GetString(750669621), MessageBoxImage.Exclamation, MessageBoxButton.YesNo, MessageBoxResult.No) = MessageBoxResult.No Then
                        Return False
                    Else
                        Return True
                    End If
                Case ValidationMode.Scanning
                    Return True
                Case ValidationMode.Analysis
                    Return True
                Case Else
                    Throw New Common.ExportException()
            End Select
        End Function

        ''' <summary>
        ''' The counts logged are the page's checked disks and checked partitions. The tab receives
        ''' a fresh GetSelectedItems list.
        ''' </summary>
        Private Sub ev_list_items(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750740354), m_folder.CheckedDisks.Count, m_folder.CheckedPartitions.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            DiskListWindow.LogDiskSelection(TypeOf m_folder Is ImageListPage)
            If CheckSelection(ValidationMode.Analysis) Then
                AddTab(AppHost.Shell, StringLookup.GetString(750740449), New ItemListEntry(m_folder.GetSelectedItems()), True, True, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' The selection is captured when Run is called and passed in as the state object. The
        ''' detectors then run in a fixed order: array, span, mirror, stripe, parity and pool.
        ''' Cancellation is tested only between detectors, so a cancel stops the next detector but
        ''' not the one already running. The status text is set before each step.
        ''' </summary>
        Private Sub RunChecks()
            BackgroundTasks.Run(Sub(state As Object)
                                    Dim items As List(Of Object) = DirectCast(state, List(Of Object))
                                    BackgroundTasks.SetStatus(StringLookup.GetString(750737687))
                                    ArrayDetector.Detect(items)
                                    If BackgroundTasks.IsCancelled Then
                                        Return
                                    End If
                                    BackgroundTasks.SetStatus(StringLookup.GetString(750737784))
                                    SpanDetector.Detect(items)
                                    If BackgroundTasks.IsCancelled Then
                                        Return
                                    End If
                                    BackgroundTasks.SetStatus(StringLookup.GetString(750737753))
                                    MirrorDetector.Detect(items)
                                    If BackgroundTasks.IsCancelled Then
                                        Return
                                    End If
                                    BackgroundTasks.SetStatus(StringLookup.GetString(750738107))
                                    StripeDetector.Detect(items)
                                    If BackgroundTasks.IsCancelled Then
                                        Return
                                    End If
                                    BackgroundTasks.SetStatus(StringLookup.GetString(750738075))
                                    ParityDetector.Detect(items)
                                    If BackgroundTasks.IsCancelled Then
                                        Return
                                    End If
                                    BackgroundTasks.SetStatus(StringLookup.GetString(750738169))
                                    PoolDetector.Detect(items)
                                End Sub, m_folder.GetSelectedItems(), True, Nothing)
        End Sub

        ''' <summary>
        ''' Closing a dropdown makes the page redraw its view.
        ''' </summary>
        Private Sub ev_dropdown_closed(ByVal sender As Object, ByVal e As EventArgs)
            m_folder.RefreshView()
        End Sub

        ''' <summary>
        ''' Every selected item must be a DeviceNode or the cast throws. One SingleItemEntry tab is
        ''' opened per item, and only the first tab (I = 0) is asked to become selected.
        ''' </summary>
        Private Sub ev_open_items(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim selected As List(Of Object) = m_folder.GetSelectedItems()
            Dim sp As New List(Of DeviceNode)
            For I As Integer = 0 To selected.Count - 1
                sp.Add(DirectCast(selected(I), DeviceNode))
            Next
            Telemetry.LogAction(StringLookup.GetString(750742583), sp.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            For I As Integer = 0 To sp.Count - 1
                AddTab(AppHost.Shell, String.Format(StringLookup.GetString(750742553), sp(I).DisplayName), New SingleItemEntry(sp(I)), True, I = 0, Nothing)
            Next
        End Sub

        ''' <summary>
        ''' Iterates a copy of the checked disks taken at the start. For each disk it gathers the
        ''' offset and length keys of its own SharedPartition entries. It then walks the shared
        ''' partitions of every checked disk and adds a Stolen SharedPartition for each range it
        ''' does not hold yet. Example: A holds (0,100), B holds (0,100) and (200,50); A gains only
        ''' (200,50), while B gains nothing.
        ''' </summary>
        Private Sub ev_mark_stolen(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750742633), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim sp As New List(Of DeviceNode)
            For Each dr As DeviceNode In m_folder.CheckedDisks
                sp.Add(dr)
            Next
            For Each id_item As DeviceNode In sp
                Dim hp_locations As New HashSet(Of StreamKey)
                For i As Integer = 0 To id_item.Partitions.Count - 1
                    If TypeOf id_item.Partitions(i) Is SharedPartition Then
                        Dim v_partition As SharedPartition = DirectCast(id_item.Partitions(i), SharedPartition)
                        ' Duplicate detection relies on StreamKey's own equality for the offset
                        ' and length pair.
                        hp_locations.Add(New StreamKey(CULng(v_partition.Offset), CULng(v_partition.Length)))
                    End If
                Next
                For Each id_item_outer As DeviceNode In sp
                    For n_partition As Integer = 0 To id_item_outer.Partitions.Count - 1
                        If TypeOf id_item_outer.Partitions(n_partition) Is SharedPartition Then
                            Dim v_partition As SharedPartition = DirectCast(id_item_outer.Partitions(n_partition), SharedPartition)
                            Dim v_second_br As New StreamKey(CULng(v_partition.Offset), CULng(v_partition.Length))
                            ' HashSet.Add returns False for a range already seen, so a range
                            ' shared by several other disks produces only one new entry per disk.
                            If hp_locations.Add(v_second_br) Then
                                Dim c As New SharedPartition()
                                c.Kind = SharedPartition.PartitionKind.Stolen
                                c.Offset = v_partition.Offset
                                c.Length = v_partition.Length
                                ' The new entry lists the disk it is added to as its only member,
                                ' and it is registered with PartitionRegistry before being
                                ' appended.
                                c.Members.Add(id_item)
                                PartitionRegistry.Register(c)
                                id_item.Partitions.Add(c)
                            End If
                        End If
                    Next
                Next
            Next

        End Sub

        Private Sub ev_restart_admin(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750742974), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            MachineInfo.RestartAsAdministrator()
        End Sub

        Private Sub ev_logging_navigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750742924), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' The link comes from a looked-up format string filled in with the running version
            ' from MachineInfo.
            Common.OpenUrl(String.Format(StringLookup.GetString(750742930), MachineInfo.GetVersion()), Nothing)
        End Sub

        Private Sub ev_logging_purchase_license_navigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750742831), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Common.OpenUrl(StringLookup.GetString(750708273), Nothing)
        End Sub

        ''' <summary>
        ''' Acts only when the page is a DiskListWindow. It gathers the selected items across arrays
        ''' and tabs and stores the scan thread on the window before starting it. It disables
        ''' RefreshButton, which this method never re-enables. It pushes an initial progress state,
        ''' shows the progress panel, and finally starts the thread with the collected set.
        ''' </summary>
        Private Sub ev_studio(ByVal sender As Object, ByVal e As RoutedEventArgs)
            If TypeOf m_folder Is DiskListWindow Then
                Dim ids As HashSet(Of DeviceNode) = CollectSelectedItems()
                Dim list_window As DiskListWindow = DirectCast(m_folder, DiskListWindow)
                list_window._scanThread = New Thread(Sub(arg As Object) list_window.ScanDisks(DirectCast(arg, HashSet(Of DeviceNode))))
                RefreshButton.IsEnabled = False
                Dim progress As ProgressOperation = list_window.ProgressPanel
                Dim n_done As Long = 0L
                Dim n_total As Long = 1L
                Dim s_detail As String = Nothing
                Dim state As New ProgressOperation.ProgressState()
                state.Owner = progress
                If Not Common.IsSilent Then
                    state.Permille = 0
                    ' With the local values n_done = 0 and n_total = 1, this takes the Else branch
                    ' and yields 0 permille. A total of zero goes straight to 1000 instead of
                    ' dividing.
                    If n_done >= n_total Or n_total = 0L Then
                        state.Permille = 1000
                    Else
                        Dim ratio As Double = CDbl(n_done) / CDbl(n_total) * 1000.0R
                        Dim n_value As Integer = CInt(ratio)
                        ' Clamps the permille to the range 0 to 1000 whatever the ratio.
                        If n_value > 1000 Then
                            n_value = 1000
                        ElseIf n_value < 0 Then
                            n_value = 0
                        End If
                        state.Permille = n_value
                    End If
                    ' Integer division turns permille into a whole percent; for example 537 \ 10 =
                    ' 53.
                    state.Text = String.Format(StringLookup.GetString(750732936), state.Permille \ 10)
                    If Not String.IsNullOrWhiteSpace(s_detail) Then
                        state.Text = state.Text & StringLookup.GetString(750712673) & s_detail
                    End If
                    ' Dispatcher.Invoke waits until Apply has run on the UI thread. Called from
                    ' this click handler, it runs inline.
                    System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf state.Apply))
                End If
                list_window.ProgressPanel.Visibility = Visibility.Visible
                ' The set travels as the thread's parameter object and is cast back in the lambda.
                ' A new Thread is a foreground thread by default, so it keeps the process alive
                ' until ScanDisks returns.
                list_window._scanThread.Start(ids)
            End If

        End Sub

        ''' <summary>
        ''' Fills one set from every array in DiskRegistry.Arrays and from every open tab's content,
        ''' so an item selected in two places appears once. Every tab item must be a TabListItem
        ''' whose Content is a ModuleContent, or the casts throw.
        ''' </summary>
        Friend Shared Function CollectSelectedItems() As HashSet(Of DeviceNode)
            Dim items As New HashSet(Of DeviceNode)
            For I As Integer = 0 To DiskRegistry.Arrays.Count - 1
                DiskRegistry.Arrays(I).CollectSelected(items)
            Next
            For I As Integer = 0 To AppHost.Shell.TabControl.Items.Count - 1
                DirectCast(DirectCast(AppHost.Shell.TabControl.Items(I), TabListItem).Content, ModuleContent).CollectSelected(items)
            Next
            Return items
        End Function

        ''' <summary>
        ''' Stops with an error when DirectDisk is not loaded. Otherwise it runs the Scanning
        ''' validation, which is just the base selection checks. It then sums the sizes into Q,
        ''' builds a ReportHost without geometries, and opens a tab titled with the return-type
        ''' label, the item name or count, and the formatted total.
        ''' </summary>
        Private Sub SimulateDiskCreation(RETURN_TYPE As ScanSettings.ReturnType)
            If Not DirectDisk.IsLoaded() Then
                Dialogs.ShowMessage(StringLookup.GetString(750742838), StringLookup.GetString(750742883), MessageBoxImage.Hand)
                Telemetry.LogInfo(StringLookup.GetString(750742883), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                Return

            End If

            If CheckSelection(ValidationMode.Scanning) Then
                DiskListWindow.LogDiskSelection(TypeOf m_folder Is ImageListPage)
                Dim items() As Object = m_folder.GetSelectedItems().ToArray()
                Dim Q As Long = 0
                For I As Integer = 0 To items.Length - 1
                    Q += DirectCast(items(I), DeviceNode).Size
                Next

                Dim disk As New ReportHost(items, Nothing, RETURN_TYPE, False)
                Dim s_return_type As String
                ' Only Open and Normal have a label; any other return type throws ExportException
                ' after the ReportHost has been built.
                Select Case RETURN_TYPE
                    Case ScanSettings.ReturnType.Open
                        s_return_type = StringLookup.GetString(750742857)
                    Case ScanSettings.ReturnType.Normal
                        s_return_type = StringLookup.GetString(750742878)
                    Case Else
                        Throw New Common.ExportException()
                End Select
                Dim s_first As String
                ' A single item uses its display name. Several items use a count-based format; for
                ' example, three items pass 3 to the format string.
                If items.Length = 1 Then
                    s_first = DirectCast(items(0), DeviceNode).DisplayName
                Else
                    s_first = String.Format(StringLookup.GetString(750740396), items.Length)
                End If

                AddTab(AppHost.Shell, String.Format(StringLookup.GetString(750743212), s_return_type, s_first, Alignment.FormatSize(Q)), disk, True, True, Nothing)

            End If
        End Sub

        Private Sub ev_normal_open(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750743219), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            SimulateDiskCreation(ScanSettings.ReturnType.Open)
        End Sub

        Private Sub ev_normal_normal(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750743193), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            SimulateDiskCreation(ScanSettings.ReturnType.Normal)
        End Sub

        ''' <summary>
        ''' The free-space check runs first, and thanks to AndAlso the Imaging validation and its
        ''' dialogs appear only if it passed. The selection is fetched again for each check and for
        ''' the work below, so all three reads are expected to agree.
        ''' </summary>
        Private Sub ev_make_image(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750740062), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            If CheckFreeSpace(m_folder.GetSelectedItems()) AndAlso CheckSelection(ValidationMode.Imaging) Then
                DiskListWindow.LogDiskSelection(TypeOf m_folder Is ImageListPage)
                Dim items() As Object = m_folder.GetSelectedItems().ToArray()
                ' Parallel to items: geometries(I) belongs to items(I). CheckSelection has already
                ' ruled out an empty selection.
                Dim geometries(items.Length - 1) As DiskGeometry
                Dim Q As Long = 0
                For I As Integer = 0 To items.Length - 1
                    geometries(I) = DirectCast(items(I), DeviceNode).Geometry
                    Q += DirectCast(items(I), DeviceNode).Size
                Next
                ' ReturnType.None together with the geometry array is what sets this ReportHost
                ' apart from the one SimulateDiskCreation builds.
                Dim disk As New ReportHost(items, geometries, ScanSettings.ReturnType.None, False)
                Dim s_first As String
                If items.Length = 1 Then
                    s_first = DirectCast(items(0), DeviceNode).DisplayName
                Else
                    s_first = String.Format(StringLookup.GetString(750740396), items.Length)
                End If
                AddTab(AppHost.Shell, String.Format(StringLookup.GetString(750740412), s_first, Alignment.FormatSize(Q)), disk, True, True, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' No CheckSelection runs here; Trace.Assert is the only guard against an empty selection.
        ''' The page is reloaded only when the dialog's result is True; a False or Nothing result
        ''' leaves it as it is.
        ''' </summary>
        Private Sub ev_new_group(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim selected As List(Of Object) = m_folder.GetSelectedItems()
            Telemetry.LogAction(String.Format(StringLookup.GetString(750742741), selected.Count), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim dialog As New NewGroupDialog()
            For I As Integer = 0 To selected.Count - 1
                dialog.Disks.Add(DirectCast(selected(I), DeviceNode))
            Next
            Trace.Assert(dialog.Disks.Count > 0)
            dialog.Owner = System.Windows.Application.Current.MainWindow
            ' ShowDialog returns a nullable Boolean, and Equals(True) is True only for a result of
            ' True.
            If dialog.ShowDialog().Equals(True) Then
                m_folder.Reload()
            End If
        End Sub

        ''' <summary>
        ''' Compares the number of arrays in DiskRegistry before and after RunChecks. When the count
        ''' is unchanged it logs, informs the user and returns, leaving every check mark in place.
        ''' Otherwise it logs how many were added and the new total, queues a switch to the extra
        ''' tab, and clears the check marks. Example: 4 before and 6 after logs 2 and 6.
        ''' </summary>
        Private Sub ev_refresh_rebuild(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750740429), m_folder.CheckedDisks.Count, m_folder.CheckedPartitions.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            DiskListWindow.LogDiskSelection(TypeOf m_folder Is ImageListPage)
            If CheckSelection(ValidationMode.Analysis) Then
                Dim n_before_cache_count As Integer = DiskRegistry.Arrays.Count

                RunChecks()

                Dim n_after_cache_count As Integer = DiskRegistry.Arrays.Count
                If n_before_cache_count = n_after_cache_count Then
                    Telemetry.LogInfo(StringLookup.GetString(750740271), n_after_cache_count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Dialogs.ShowMessage(StringLookup.GetString(750740321), String.Empty, MessageBoxImage.Asterisk)
                    Return
                End If

                Telemetry.LogInfo(StringLookup.GetString(750740308), n_after_cache_count - n_before_cache_count, n_after_cache_count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                ' BeginInvoke only queues the tab switch, so it runs after this handler returns,
                ' which is also after the unchecking loops below.
                Me.Dispatcher.BeginInvoke(
                    Sub()
                        Dim shell As ShellWindow = AppHost.Shell
                        Dim n_index As Integer = FindTab(shell, AppHost.Shell._extraTab)
                        If n_index >= 0 Then
                            shell.TabControl.SelectedIndex = n_index
                        End If
                    End Sub)

                ' Unchecks every array, every disk, and all of their partitions, but only on the
                ' path where new arrays appeared.
                For Each dr As DeviceNode In DiskRegistry.Arrays
                    dr.IsChecked = False
                    For Each v_partition As PartitionEntry In dr.Partitions
                        v_partition.IsChecked = False
                    Next
                Next
                For Each dr As DeviceNode In DiskRegistry.Disks
                    dr.IsChecked = False
                    For Each v_partition As PartitionEntry In dr.Partitions
                        v_partition.IsChecked = False
                    Next
                Next
            End If

        End Sub

        Private Sub ev_filter_items(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750742607), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            DiskListWindow.LogDiskSelection(TypeOf m_folder Is ImageListPage)
            ' No validation runs here, so the tab is opened even for an empty selection.
            AddTab(AppHost.Shell, StringLookup.GetString(750742617), New FilterItemEntry(m_folder.GetSelectedItems()), True, True, Nothing)
        End Sub

        ''' <summary>
        ''' The image paths come from one of three sources. With no configured ImagePath, an
        ''' OpenFileDialog with multiple selection is shown. A configured path containing either
        ''' looked-up substring is expanded into a file listing. Any other configured path is used
        ''' as a single file. Each path that opens is checked, prepared, registered and wired to the
        ''' page's partition filter.
        ''' </summary>
        Private Sub ev_browse_images(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Telemetry.LogAction(StringLookup.GetString(750740760), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim instance As DeviceNode
            Dim dialog As Microsoft.Win32.OpenFileDialog
            Dim fv_instance_paths() As String
            Dim filter_string As String = String.Empty
            If Debugger.IsAttached Then
                ' Which filter string is used depends on whether a debugger is attached.
                filter_string &= StringLookup.GetString(750740835)
            Else
                filter_string &= StringLookup.GetString(750741214)
            End If

            If ExportSettings.ImagePath Is Nothing Then
                dialog = New Microsoft.Win32.OpenFileDialog()
                dialog.Filter = filter_string
                dialog.Title = StringLookup.GetString(750741085)
                dialog.Multiselect = True
                dialog.InitialDirectory = ReadSetting(StringLookup.GetString(750682804), StringLookup.GetString(750741415), String.Empty)
                ' On cancel it logs and returns before any reload or tab switch.
                If Not DialogService.ShowOpenDialog(dialog) Then
                    Telemetry.LogInfo(StringLookup.GetString(750741431), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If
                fv_instance_paths = dialog.FileNames
                ' Remembers the folder of the first chosen file so the next dialog opens there.
                WriteSetting(StringLookup.GetString(750682804), StringLookup.GetString(750741415), Path.GetDirectoryName(fv_instance_paths(0)))
            ElseIf ExportSettings.ImagePath.Contains(StringLookup.GetString(750669214)) Or ExportSettings.ImagePath.Contains(StringLookup.GetString(750674366)) Then
                ' The directory part is listed using the file name part as the search pattern.
                fv_instance_paths = Directory.GetFiles(Path.GetDirectoryName(ExportSettings.ImagePath), Path.GetFileName(ExportSettings.ImagePath))
            Else
                fv_instance_paths = New String() {ExportSettings.ImagePath}
            End If

            For d As Integer = 0 To fv_instance_paths.Length - 1
                instance = DiskFactory.OpenImage(fv_instance_paths(d))
                If instance IsNot Nothing Then

                    ' A file that passes the header test in IsJpegFile is only reported and is
                    ' never added to DiskRegistry.
                    If IsJpegFile(instance) Then
                        Dialogs.ShowMessage(StringLookup.GetString(750741404) & Environment.NewLine & Environment.NewLine & String.Format(StringLookup.GetString(750741370), fv_instance_paths(d)), StringLookup.GetString(750672562), MessageBoxImage.Exclamation)

                    Else

                        DiskFilterService.Prepare(instance)
                        ' The view wraps the partition collection directly; the page's
                        ' FilterPartition handler is attached to it after logging.
                        instance.PartitionsView = New CollectionViewSource With {.Source = instance.Partitions}
                        DiskRegistry.Disks.Add(instance)

                        Telemetry.LogInfo(StringLookup.GetString(750741331), instance.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                        For i As Integer = 0 To instance.Partitions.Count - 1
                            Telemetry.LogInfo(StringLookup.GetString(750739635), instance.Partitions(i).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Next

                        AddHandler instance.PartitionsView.Filter, AddressOf m_folder.FilterPartition
                    End If
                End If

            Next

            ' Reload and the status-tab switch run even if no path opened.
            m_folder.Reload()
            Telemetry.LogDebug(StringLookup.GetString(750675410), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim shell As ShellWindow = AppHost.Shell
            Dim n_index As Integer = FindTab(shell, AppHost.Shell._statusTab)
            If n_index >= 0 Then
                shell.TabControl.SelectedIndex = n_index
            End If
        End Sub

        ''' <summary>
        ''' Returns default_value when either the section or the key is missing. A stored value is
        ''' returned as it is, even when it is empty.
        ''' </summary>
        Private Shared Function ReadSetting(ByVal section As String, ByVal key As String, ByVal default_value As String) As String
            SyncLock SettingsCache.SyncRoot
                Dim values As Dictionary(Of String, String) = Nothing
                If Not SettingsCache.Sections.TryGetValue(section, values) Then
                    Return default_value
                End If
                Dim value As String = Nothing
                If Not values.TryGetValue(key, value) Then
                    Return default_value
                End If
                Return value
            End SyncLock
        End Function

        ''' <summary>
        ''' A flag is True only when the stored string equals the first looked-up string. The
        ''' default is mapped onto one of the two strings, so a missing setting yields
        ''' default_value.
        ''' </summary>
        Private Shared Function ReadFlag(ByVal section As String, ByVal key As String, ByVal default_value As Boolean) As Boolean
            Dim s_default As String = If(default_value, StringLookup.GetString(750652433), StringLookup.GetString(750652441))
            Return ReadSetting(section, key, s_default) = StringLookup.GetString(750652433)
        End Function

        ''' <summary>
        ''' Creates the section on first use. The indexer then overwrites an existing key instead of
        ''' throwing on a duplicate.
        ''' </summary>
        Private Shared Sub WriteSetting(ByVal section As String, ByVal key As String, ByVal value As String)
            SyncLock SettingsCache.SyncRoot
                Dim values As Dictionary(Of String, String) = Nothing
                If Not SettingsCache.Sections.TryGetValue(section, values) Then
                    values = New Dictionary(Of String, String)
                    SettingsCache.Sections.Add(section, values)
                End If
                values(key) = value
            End SyncLock
        End Sub

        ''' <summary>
        ''' Linear search using the content's Equals; it returns the index of the first match or -1.
        ''' </summary>
        Private Shared Function FindTab(ByVal shell As ShellWindow, ByVal content As ModuleContent) As Integer
            For I As Integer = 0 To shell.TabControl.Items.Count - 1
                If DirectCast(DirectCast(shell.TabControl.Items(I), TabListItem).Content, ModuleContent).Equals(content) Then
                    Return I
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' With three or more tabs it marks the shell busy, and nothing here clears that state. The
        ''' after argument picks the overload: Nothing or a ModuleContent goes to the ModuleContent
        ''' overload, a TabListItem goes to the TabListItem overload, and any other type throws
        ''' InvalidOperationException. RaiseRefreshed runs after every insert.
        ''' </summary>
        Private Shared Sub AddTab(ByVal shell As ShellWindow, ByVal title As String, ByVal content As ModuleContent, ByVal can_close As Boolean, ByVal select_tab As Boolean, ByVal after As Object)
            If shell.TabControl.Items.Count >= 3 Then
                shell.SetBusy(True)
            End If
            If after Is Nothing Then
                ' CType(Nothing, ModuleContent) selects the ModuleContent overload; a bare Nothing
                ' would be ambiguous between the two overloads.
                InsertTab(shell, title, content, can_close, select_tab, CType(Nothing, ModuleContent))
            ElseIf TypeOf after Is ModuleContent Then
                InsertTab(shell, title, content, can_close, select_tab, DirectCast(after, ModuleContent))
            ElseIf TypeOf after Is TabListItem Then
                InsertTab(shell, title, content, can_close, select_tab, DirectCast(after, TabListItem))
            Else
                Throw New InvalidOperationException()
            End If
            shell.RaiseRefreshed()
        End Sub

        ''' <summary>
        ''' Builds the ribbon for the content before inserting. The default position keeps the last
        ''' two tabs at the end: with 5 tabs it inserts at 3, and with 2 or fewer it appends. When
        ''' after_content is found at index i, the new tab goes at i + 1; when it is not found, it
        ''' goes at Count - 2.
        ''' </summary>
        Private Shared Sub InsertTab(ByVal shell As ShellWindow, ByVal title As String, ByVal content As ModuleContent, ByVal can_close As Boolean, ByVal select_tab As Boolean, ByVal after_content As ModuleContent)
            shell.BuildRibbon(content)
            Dim item As New TabListItem(title, content, can_close)
            Dim n_index As Integer = shell.TabControl.Items.Count
            If n_index > 2 Then
                n_index -= 2
            End If
            If after_content IsNot Nothing Then
                n_index = FindTab(shell, after_content)
                If n_index < 0 Then
                    n_index = shell.TabControl.Items.Count - 2
                Else
                    n_index += 1
                End If
            End If
            shell.TabControl.Items.Insert(n_index, item)
            If select_tab Then
                shell.TabControl.SelectedIndex = n_index
            End If
        End Sub

        ''' <summary>
        ''' Unlike the other overload, the default here appends at Count, without the -2 adjustment.
        ''' A found after_item puts the new tab right after it; one that is not found falls back to
        ''' Count - 2.
        ''' </summary>
        Private Shared Sub InsertTab(ByVal shell As ShellWindow, ByVal title As String, ByVal content As ModuleContent, ByVal can_close As Boolean, ByVal select_tab As Boolean, ByVal after_item As TabListItem)
            shell.BuildRibbon(content)
            Dim item As New TabListItem(title, content, can_close)
            Dim n_index As Integer = shell.TabControl.Items.Count
            If after_item IsNot Nothing Then
                n_index = shell.TabControl.Items.IndexOf(after_item)
                If n_index < 0 Then
                    n_index = shell.TabControl.Items.Count - 2
                Else
                    n_index += 1
                End If
            End If
            shell.TabControl.Items.Insert(n_index, item)
            If select_tab Then
                shell.TabControl.SelectedIndex = n_index
            End If
        End Sub
    End Class
End Namespace
