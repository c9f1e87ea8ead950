' Hosts a disk grid bound through a filtered view over hs.cxk and rebuilds that collection with a
' two-stage scan. ScanDisks runs on ScanThread with a HashSet(Of Disk). It first drops unselected
' disks, then probes 256 numbered slots in parallel, skipping numbers already held by a listed
' disk and keeping each new DiskSnapshot in _slotDisks. Each worker reports through ShowSlotState,
' which keeps per-slot state in _slots under _slotLock and pushes a progress count to
' ProgressPanel on the UI thread. When all slots finish, the found disks are added to hs.cxk on
' the UI thread, the action buttons are enabled, and the list is logged by LogDiskSnapshot.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Namespace App.Layout
Partial Public NotInheritable Class DiskInspectorWindow
  Inherits aau
  '
  '--- Thread enclose variables
  Private _slotLock As New SizeFormatter.LockHandle
  Private _slotStart As Integer = 0
  Private _slotCount As Integer = 256
  ''' <summary>
  ''' Holds one entry per slot number, 0 to 255. It is cleared before each scan and left as Nothing
  ''' where no disk was found or the probe failed.
  ''' </summary>
  Private _slotDisks(255) As Disk
  ''' <summary>
  ''' Thread entry for ScanDisks. The Start argument must be a HashSet(Of Disk), because it is cast
  ''' straight to that type and any other object makes the cast throw.
  ''' </summary>
  Friend ScanThread As New Thread(Sub(ibuff As Object)
                                    ScanDisks(CType(ibuff, HashSet(Of Disk)))
                                  End Sub)
  Friend ActiveWorkers As Integer
  ''' <summary>
  ''' Progress state per slot, read and written only inside ShowSlotState under _slotLock. ScanDisks
  ''' replaces all 256 entries before starting the workers.
  ''' </summary>
  Private _slots(255) As SlotStatus
  '
  ' Constructor
  Public Sub New()
    MyBase.New(True)
    ' InitializeComponent must run before iog, since it creates the DiskGrid element.
    Me.InitializeComponent()
    ' Init the class BASE
    iog(DiskGrid)
    '
    ' Fill the DATA map
    iod.Source = hs.cxk
    ' Enable the Filter
    AddHandler iod.Filter, AddressOf ioy
    '
    ' Assign the datagrid
    DiskGrid.ItemsSource = iod.View
    '
    '##GROUPS page initialization
    inx.__n259fc1e33e131244bde3c526().Tag = Strings.ahm(1821405969)
    '
    ' Call the base class init
    ioz()
  End Sub


  Public Overrides Function GetDiskItems() As IEnumerable(Of Disk)
    Return hs.cxk
  End Function


  Public Overrides Function GetActionPanel() As IControlHost
    Return inx
  End Function
  '
  '
  ' Update the buttons state for the groups page
  Friend Overrides Sub __n20babc96d1162277732907bf()
    ' Both actions start disabled with the same default reason. Every Exit Try below still runs
    ' the Finally block, so whatever state has been reached at that point is what gets applied.
    Dim fenableenu As Boolean = False
    Dim fenablefdisk As Boolean = False
    Dim stooltipfdisk As String = Strings.ahm(1821406049)
    Dim stooltipenu As String = Strings.ahm(1821406049)
    Dim idata As Disk
    Try
      ' Nothing is enabled unless ioa is empty and inz holds exactly one item.
      If ioa.Count > 0 Then Exit Try
      If inz.Count <> 1 Then Exit Try
      '
      ' Retrieve the disk
      idata = iom()
      '
      ' Enable the first action only when SMART data is present
      fenablefdisk = (idata.SmartData.Count > 0)
      ' For example, a RAID disk with no SMART data leaves the first action disabled with the RAID
      ' reason, while a bus type not listed keeps the generic reason.
      If Not fenablefdisk Then
        stooltipfdisk = Strings.ahm(1821406026)
        Select Case idata.__n52eeaa257494f9aae268abc1()
          Case ts.uh.BusTypeRAID
            stooltipfdisk = Strings.ahm(1821405425)
          Case ts.uh.BusTypeFileBackedVirtual
            stooltipfdisk = Strings.ahm(1821405327)
        End Select
      End If
      '
      fenableenu = True
      '
      ' The second action is enabled only on NVME disks with NVME data
      If Not idata.__n52eeaa257494f9aae268abc1() = ts.uh.BusTypeNvme Then
        fenableenu = False
        stooltipenu = Strings.ahm(1821405237)
        Exit Try
      End If
      '
      If idata.NvmeData.Count = 0 Then
        fenableenu = False
        stooltipenu = Strings.ahm(1821405203)
        Exit Try
      End If
      '
    Finally
      '
      inx.__n1e8e37c5af489350357c2531().IsEnabled = fenablefdisk
      inx.__ne9cb8b5a936b5a89e76f0857().IsEnabled = fenableenu
      '
      ' Show the TOOLTIP when needed
      inx.__n8a3638fbbcde8b19797c4d43().DisableReason = stooltipfdisk
      inx.__n919be35059f7b0dbaad1a784().DisableReason = stooltipenu
    End Try
  End Sub
  '
  ' State of a single scanned slot
  Private NotInheritable Class SlotStatus
    ''' <summary>
    ''' Okay is the default for a new entry and marks a slot still being worked on. Ok marks a
    ''' finished probe, including one that failed. OkWithError marks a slot skipped because a listed
    ''' disk already uses its name.
    ''' </summary>
    Friend Enum SlotState
      Okay
      Ok
      OkWithError
    End Enum
    '
    Friend State As SlotState = SlotState.Okay
    Friend Text As String = String.Empty
  End Class
  '
  Private Sub ShowSlotState(indice As Integer, imes As String, state As SlotStatus.SlotState)
    ' Holding _slotLock across the count and the Dispatcher.Invoke makes each progress update run
    ' on the UI thread before another worker can change _slots.
    SyncLock _slotLock
      Dim completedCount As Integer
      Dim skippedCount As Integer
      Dim statusText As String
      _slots(indice).State = state
      _slots(indice).Text = imes
      completedCount = 0
      skippedCount = 0
      statusText = String.Empty
      'Update the numbers
      For ais As Integer = 0 To 255
        ' Finished slots are counted, and statusText ends up as the text of the highest-numbered
        ' slot still in the Okay state.
        Select Case _slots(ais).State
          Case SlotStatus.SlotState.Ok
            completedCount += 1
          Case SlotStatus.SlotState.OkWithError
            skippedCount += 1
          Case SlotStatus.SlotState.Okay
            statusText = _slots(ais).Text
        End Select
      Next
      '
      'The message is shown only while the last slot is running
      If skippedCount + completedCount <> 255 Then
        ' For example, with 255 of 256 slots finished, the remaining Okay slot's text is shown; at
        ' 200 finished the text is cleared and only the count changes.
        statusText = String.Empty
      End If
      '
      Application.Current.Dispatcher.Invoke(Sub()
                                              ProgressPanel.UpdateProgress(skippedCount + completedCount, 256, statusText)
                                            End Sub)
    End SyncLock
  End Sub

  Friend Sub ScanDisks(selectedDisks As HashSet(Of Disk))
    Dim flaggedIndexes As New List(Of Integer)
    Dim hasDisks As Boolean
    ' First pass, in parallel: a disk is marked for removal by index if it is not selected, has no
    ' selected partition, and fjd() returns False. Exit Sub keeps the disk.
    Parallel.For(0, hs.cxk.Count,
                 Sub(kks As Integer)
                   Dim disk As Disk = hs.cxk.Item(kks)
                   If Not selectedDisks.Contains(disk) Then
                     For ins As Integer = 0 To disk.Partitions.Count - 1
                       If selectedDisks.Contains(disk.Partitions.Item(ins)) Then Exit Sub
                     Next
                     If disk.fjd() Then Exit Sub
                     ' List(Of T) is not thread-safe, so adds from parallel workers are
                     ' serialized.
                     SyncLock flaggedIndexes
                       flaggedIndexes.Add(kks)
                     End SyncLock
                   End If
                 End Sub)
    'Remove only when we are out of the loop
    flaggedIndexes.Sort(ace.ixi)
    ' Removal runs on the UI thread because hs.cxk backs the grid view. Each RemoveAt shifts every
    ' later item down by one, so the stored indices stay valid only when higher indices are
    ' removed before lower ones; that order comes from the ace.ixi sort.
    Application.Current.Dispatcher.Invoke(Sub()
                                            For ins As Integer = 0 To flaggedIndexes.Count - 1
                                              hs.cxk.RemoveAt(flaggedIndexes.Item(ins))
                                            Next
                                          End Sub)
    '
    hasDisks = hs.cxk.Count > 0
    '
    ProgressPanel.UpdateProgress(0, 256, Strings.ahm(1821405269))
    '
    For iks As Integer = 0 To 255
      ' All 256 slots are reset to Okay with empty text and no disk before any worker runs, so
      ' state left from an earlier scan does not count toward progress.
      _slots(iks) = New SlotStatus
      _slotDisks(iks) = Nothing
    Next
    '
    DiskCatalog.crn()
    '
    Parallel.For(0, 256,
                 Sub(kindice As Integer)
                   Dim idd As Disk
                   Dim kpos As Integer
                   Dim etrov As Boolean = False
                   Try
                     ' The slot's device name is built from its index. If any listed disk has that
                     ' name in fht, the slot is skipped.
                     Dim itmnm As String = String.Format(Strings.ahm(1821496051), kindice)
                     'If there is already a device in this position I will not scan it
                     For kpos = 0 To hs.cxk.Count - 1
                       If hs.cxk.Item(kpos).fht = itmnm Then
                         etrov = True
                       End If
                     Next
                     'This is a free disk not yet mapped I can scan it
                     If Not etrov Then
                       'Assign immediately to map the disk to the number
                       _slotDisks(kindice) = New DiskSnapshot
                       '
                       'Display the status of the load
                       'setting at the same the message in the status
                       ShowSlotState(kindice, String.Format(Strings.ahm(1821405547), kindice), SlotStatus.SlotState.Okay)
                       ' The snapshot is placed in _slotDisks before it is initialized with the
                       ' device name. If this or any later step throws, the catch block resets the
                       ' slot to Nothing, so a half-read disk is never added.
                       _slotDisks(kindice).__nf01b7a873c73165ea2027761(itmnm, 0, 0, 0, Nothing)
                       '
                       If aci.ixn = 0 Then
                         '
                         ' Retrieve the BUSTYPE
                         idd = _slotDisks(kindice)
                         '
                         ' NVME
                         If idd.__n52eeaa257494f9aae268abc1() = ts.uh.BusTypeNvme Then
                           ' NVMe disks fill NvmeData and SmartLog, and the others fill SmartData
                           ' and SmartLog. These collections decide which actions
                           ' __n20babc96d1162277732907bf enables.
                           ShowSlotState(kindice, String.Format(Strings.ahm(1821405506), idd.DisplayName), SlotStatus.SlotState.Okay)
                           DetailsFormatter.cxs(idd, _slotDisks(kindice).NvmeData, _slotDisks(kindice).SmartLog)
                           'Regular SMART
                         Else
                           ShowSlotState(kindice, String.Format(Strings.ahm(1821406895), idd.DisplayName), SlotStatus.SlotState.Okay)
                           acl.iya(idd, _slotDisks(kindice).SmartData, _slotDisks(kindice).SmartLog)
                         End If
                         '
                       End If
                       'Show that we have finished the data retrieval
                       ShowSlotState(kindice, String.Format(Strings.ahm(1821406862), _slotDisks(kindice).DisplayName), SlotStatus.SlotState.Okay)
                       'Default partition query in a safe way
                       DiskCatalog.crl(_slotDisks(kindice))
                       ShowSlotState(kindice, String.Format(Strings.ahm(1821406952), _slotDisks(kindice).DisplayName), SlotStatus.SlotState.Okay)
                       abr.ivy(_slotDisks(kindice))
                     End If
                   Catch ex As Exception
                     ' Exceptions whose message ends with a particular text are not logged, but
                     ' every failure still clears the slot.
                     If Not ex.Message.EndsWith(Strings.ahm(1821406920)) Then
                       Logger.gfw(Strings.ahm(1821406936), kindice, ex.Message, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                     End If
                     _slotDisks(kindice) = Nothing
                     '
                   End Try
                   '
                   'Set the final state
                   If etrov Then
                     ' Every slot ends in Ok or OkWithError, even after an exception, so the count
                     ' in ShowSlotState reaches 256 once all workers return.
                     ShowSlotState(kindice, String.Empty, SlotStatus.SlotState.OkWithError)
                   Else
                     ShowSlotState(kindice, String.Empty, SlotStatus.SlotState.Ok)
                   End If
                 End Sub)
    ' Add the found disks to the list
    If Not AppState.irw Then
      Application.Current.Dispatcher.Invoke(Sub()
                                              For ins As Integer = 0 To _slotDisks.Length - 1
                                                Dim idds As Disk = _slotDisks(ins)
                                                If idds Is Nothing Then Continue For
                                                ' Each added disk gets its own partition view,
                                                ' filtered by the same ioy handler as the main grid.
                                                idds.PartitionsView = New CollectionViewSource() With {.Source = idds.Partitions}
                                                AddHandler idds.PartitionsView.Filter, AddressOf ioy
                                                hs.cxk.Add(idds)
                                              Next
                                              inx.__n72302b56fb2d3d51e09325f1().IsEnabled = True
                                              inx.__n4ff2d58af3fd6bebbefb7222().IsEnabled = True
                                              inx.__nc5b5ae91f4a7243c2906ceef().IsEnabled = True
                                              ios()
                                              LogDiskSnapshot(False)
                                              '
                                              If Not hasDisks Then
                                                ' hasDisks was taken after the first pass, so this
                                                ' branch runs only when no disk survived removal,
                                                ' whatever this scan added.
                                                AppRoot.fvv.jva()
                                                Logger.gfw(Strings.ahm(1821498091), AppState.isy(2147483647L).ToString(Strings.ahm(1821458585)), sy.gja(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                              End If
                                              '
                                            End Sub)
    End If
  End Sub
  '
  ' Dumps the disks
  Friend Shared Sub LogDiskSnapshot(alternate As Boolean)
    Logger.gfw(Strings.ahm(1821405621), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    Dim it As Disk
    Dim itrav, ipar As Integer
    Dim itoop As String
    Dim ideg As Disk
    ' IIf returns Object, so the chosen collection is converted to ObservableCollection(Of Disk)
    ' on assignment. Passing True for alternate selects hs.cxl instead of hs.cxk.
    Dim ilist As ObservableCollection(Of Disk) = IIf(alternate, hs.cxl, hs.cxk)
    For itrav = 0 To ilist.Count - 1
      it = ilist(itrav)
      itoop = IIf(it.IsChecked, Strings.ahm(1821405591), Strings.ahm(1821405597))
      Logger.gfw(Strings.ahm(1821405667), itoop, it.DisplayRaidCues, it, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
      For ipar = 0 To it.Partitions.Count - 1
        ideg = it.Partitions(ipar)
        Dim isdiskn As String = String.Empty
        ' The extra text is added only when a partition has fiq set; otherwise an empty string is
        ' passed.
        If Not ideg.fiq Is Nothing Then
          isdiskn = String.Format(Strings.ahm(1821405681), ideg.fiq.__ne3284e9154da0daf68c627a6())
        End If
        itoop = IIf(ideg.IsChecked, Strings.ahm(1821405591), Strings.ahm(1821405597))
        Logger.gfw(Strings.ahm(1821405637), itoop, it.Partitions(ipar).DisplayRaidCues, isdiskn, it.Partitions(ipar), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
      Next
    Next
    Logger.gfw(Strings.ahm(1821405621), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
  End Sub
End Class
End Namespace
