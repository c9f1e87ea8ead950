' Lists the machine's physical drives and their partitions, detects a file system on each, and
' builds the toolbar's filter checkboxes and data buttons around that list. LoadDrives runs on a
' background thread and probes drive numbers 0 to 255 in parallel. Each iteration fills its own
' slot in the drives array, detects file systems on the drive and on its collected partitions, and
' reports progress under loadLock. After every iteration has finished, it marshals ShowDrives onto
' the UI dispatcher, which publishes the filled slots to DiskLists.Disks, resets selection and
' rebuilds both filter grids. DetectFileSystem reads one 128 KiB buffer, passes it to the Try
' probes in a fixed order and stops at the first match.
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Namespace App.Benchmarking
Partial Public NotInheritable Class DiskReportWindow
    Inherits DiskViewModel

    ''' <summary>
    ''' Guards loadedCount, driveCount and the progress report, which every parallel iteration
    ''' updates.
    ''' </summary>
    Private loadLock As New Arithmetic.SyncToken
    ''' <summary>
    ''' Counts drives opened without error so far.
    ''' </summary>
    Private loadedCount As Integer = 0
    ''' <summary>
    ''' Starts at the number of probed slots and drops by one per failed drive, so loadedCount meets
    ''' driveCount exactly when the last iteration ends: with 3 drives present, 253 failures and 3
    ''' successes finish at 3 of 3.
    ''' </summary>
    Private driveCount As Integer = 256
    ''' <summary>
    ''' Holds one slot per drive number 0 to 255. Each parallel iteration writes only its own index,
    ''' so the array needs no lock. ShowDrives reads it in drive-number order, and Nothing marks an
    ''' absent or failed drive.
    ''' </summary>
    Private drives(255) As Disk
    ''' <summary>
    ''' Runs LoadDrives off the UI thread once started.
    ''' </summary>
    Friend loadThread As New Threading.Thread(AddressOf LoadDrives)

    ''' <summary>
    ''' InitializeComponent must run before the named controls below are touched, because it creates
    ''' them.
    ''' </summary>
    Public Sub New()
        MyBase.New(True)

        InitializeComponent()

        SetupGrid(DisksGrid)
        DisksView.Source = DiskLists.Disks
        ' The filter is attached before the view becomes the grid's ItemsSource, so the grid shows
        ' filtered contents from its first render.
        AddHandler DisksView.Filter, AddressOf ItemsFilter
        DisksGrid.ItemsSource = DisksView.View
        Commands.ModeSelector.Tag = Strings.Decode(1622436984)
        InitializeView()
    End Sub

#Region " MyBase implementations "

    Public Overrides ReadOnly Property DisplayedDisks As IEnumerable(Of Disk)
        Get
            Return DiskLists.Disks
        End Get
    End Property

    Public Overrides ReadOnly Property Toolbar As CommandPanel
        Get
            Return Commands
        End Get
    End Property

    ''' <summary>
    ''' Both buttons start disabled with default reasons. The Finally block writes whatever state
    ''' was reached, so every early Return still updates the toolbar. With any partition selected,
    ''' or with zero or several disks selected, both buttons stay disabled.
    ''' </summary>
    Friend Overrides Sub RefreshActivationStatus()
        Dim enableData As Boolean = False
        Dim enableNVMe As Boolean = False
        Dim dataDisabledReason As String = "Not implemented!"
        Dim nvmeDisabledReason As String = "Not implemented!"

        Try
            If SelectedPartitions.Count > 0 Then Return
            If SelectedDisks.Count <> 1 Then Return

            Dim selected As Disk = SelectedDisk()

            ' The SMART data button needs at least one SmartData entry. When there is none, the
            ' reason is refined by disk kind and stays generic for kinds other than Data and Nvme.
            enableData = (selected.SmartData.Count > 0)

            If Not enableData Then
                dataDisabledReason = "Not enough data!"

                Select Case selected.Kind
                    Case PartitionKind.Data
                        dataDisabledReason = "Need to mark for SMART attribute values!"
                    Case PartitionKind.Nvme
                        dataDisabledReason = "Need to mark for NVMe smart log!"
                End Select
            End If

            enableNVMe = True

            ' A non-NVMe disk leaves the NVMe button disabled, and returning here skips the
            ' NvmeData check.
            If Not selected.Kind = PartitionKind.Nvme Then
                enableNVMe = False
                nvmeDisabledReason = "SMART attributes marked"
                Return
            End If

            ' An NVMe disk with no NvmeData entries turns the button back off.
            If selected.NvmeData.Count = 0 Then
                enableNVMe = False
                nvmeDisabledReason = "Need to mark for NVMe data!"
            End If
        Finally
            Commands.SmartDataButton.IsEnabled = enableData
            Commands.NvmeDataButton.IsEnabled = enableNVMe
            Commands.SmartDataMode.DisableReason = dataDisabledReason
            Commands.NvmeDataMode.DisableReason = nvmeDisabledReason
        End Try
    End Sub

#End Region

#Region "Parallel loading"

    Friend Sub LoadDrives()
        ScanSession.Reset()

        ' Parallel.For blocks until all 256 iterations have finished, so ShowDrives never sees a
        ' slot still being filled.
        Parallel.For(0, 256,
                     Sub(driveId As Integer)
                         Dim loadFailed As Boolean = False

                         Try
                             drives(driveId) = New DiskImage
                             ' Each drive number is opened through its device path as a physical
                             ' disk.
                             drives(driveId).Open(String.Format("\\.\PhysicalDrive{0}", driveId), Disk.DiskKind.Physical, Disk.DiskFlags.None, 0L, Nothing)

                             ScanSession.Recognize(drives(driveId))

                             Dim drive As Disk = drives(driveId)
                             DetectFileSystem(drive)
                             ' Recognize runs once on the freshly opened drive and again after
                             ' DetectFileSystem has set its FileSystem.
                             ScanSession.Recognize(drive)

                             Dim partitionList As New List(Of Partition)

                             ' Partitions are gathered into a local list first, so each one is
                             ' detected and recognized before it joins drive.Partitions.
                             ExtendedPartition.Collect(drive, Nothing, partitionList, False)

                             ' When the whole drive carries a file system, a SummaryPartition for
                             ' it is appended after the collected partitions and goes through the
                             ' same detection.
                             If drive.FileSystem IsNot Nothing Then partitionList.Add(New SummaryPartition(drive))

                             For Each part As Partition In partitionList
                                 DetectFileSystem(part)
                                 ScanSession.Recognize(part)
                                 drive.Partitions.Add(part)
                             Next
                         Catch ex As Exception
                             ' Every number from 0 to 255 is probed, so absent drives fail with a
                             ' file-not-found message that is expected. Only other failures are
                             ' logged, with the drive number, message and stack trace.
                             If Not ex.Message.EndsWith("The system can not find the file specified.") Then
                                 Logger.Write(Strings.Decode(1622436478), driveId, ex.Message, ex.StackTrace)
                             End If

                             ' Clearing the slot makes ShowDrives skip this drive even if Open
                             ' succeeded before a later step threw.
                             drives(driveId) = Nothing
                             loadFailed = True
                         End Try

                         SyncLock loadLock
                             If loadFailed Then
                                 driveCount -= 1
                             Else
                                 loadedCount += 1
                             End If

                             ' Progress is reported inside the lock, so the two counts it receives
                             ' always come from the same update.
                             LoadProgress.SetProgress(loadedCount, driveCount)
                         End SyncLock
                     End Sub)

        ' Nothing is shown while the application is closing. Invoke blocks the loading thread
        ' until ShowDrives has finished on the UI thread.
        If Not AppEnvironment.IsClosing Then Application.Current.Dispatcher.Invoke(New Action(AddressOf ShowDrives))
    End Sub

#End Region

#Region "File system detection"

    Private Shared Sub DetectFileSystem(target As Disk)
        ' The upper bound of 131071 gives 131072 bytes. That covers the furthest place any probe
        ' looks: the exFAT signature at 49152 and the raw header at 1024.
        Dim buffer As Byte() = New Byte(131071) {}
        target.Read(0L, buffer, buffer.Length, 0, 0)

        Try
            ' The probes run in a fixed order and the first one returning True wins, so an earlier
            ' probe takes precedence when several could match.
            If TryFat(target, buffer) Then Return
            If TryFat32(target, buffer) Then Return
            If TryNtfs(target, buffer) Then Return
            If TryExFat(target, buffer) Then Return
            If TryRawHeader(target, buffer) Then Return
            TryBootRecord(target, buffer)
        Finally
            ' The outcome is logged even if a probe throws. Detail lines are written under LogLock
            ' so that one disk's lines stay together while other threads log.
            If target.FileSystem IsNot Nothing Then
                SyncLock LogLock.SyncRoot
                    Logger.Write(Strings.Decode(1622450850), target.DisplayName, target.FileSystem.ToString())

                    For Each detail As KeyValuePair(Of String, String) In target.FileSystem.GetDetails()
                        Logger.Write(Strings.Decode(1622450871), detail.Key, detail.Value)
                    Next
                End SyncLock
            Else
                Logger.Write(Strings.Decode(1622450841), target.DisplayName)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the 8-byte ASCII name at offset 3 (trimmed), the 16-bit sector size at 11 and the
    ''' one-byte cluster factor at 13. BitConverter reads in the machine's byte order.
    ''' </summary>
    Private Shared Sub ReadBootParameters(buffer As Byte(), ByRef oemName As String, ByRef bytesPerSector As Long, ByRef sectorsPerCluster As Long)
        oemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
        bytesPerSector = BitConverter.ToUInt16(buffer, 11)
        sectorsPerCluster = buffer(13)
    End Sub

    ''' <summary>
    ''' Needs BytesPerSector already set. A zero 16-bit field falls back to its 32-bit twin: sectors
    ''' per FAT at 22 falls back to 36, and total sectors at 19 falls back to 32. The root directory
    ''' size is its entry count times 32 bytes, rounded up to whole sectors.
    ''' </summary>
    Private Shared Sub ReadFatLayout(info As PartitionInfo, buffer As Byte())
        With info
            .ReservedSectors = BitConverter.ToUInt16(buffer, 14)
            .SectorsPerFat = BitConverter.ToUInt16(buffer, 22)
            If .SectorsPerFat = 0L Then .SectorsPerFat = BitConverter.ToUInt32(buffer, 36)
            .FatCount = buffer(16)
            .TotalSectors = BitConverter.ToUInt16(buffer, 19)
            If .TotalSectors = 0L Then .TotalSectors = BitConverter.ToUInt32(buffer, 32)

            Dim rootDirectorySize As Long = Arithmetic.RoundUp(BitConverter.ToUInt16(buffer, 17) * 32L, .BytesPerSector)

            .FatOffset = .BytesPerSector * .ReservedSectors
            ' Example with 512-byte sectors, 1 reserved sector, 2 FATs of 9 sectors and 224 root
            ' entries: 512×19 = 9728, plus 7168 root bytes gives 16896. Subtracting two clusters
            ' makes cluster n start at DataOffset + n×ClusterSize, so cluster 2 lands at 16896.
            .DataOffset = .BytesPerSector * (.ReservedSectors + .FatCount * .SectorsPerFat) + rootDirectorySize - 2L * .ClusterSize
        End With
    End Sub

    Private Shared Function TryFat(target As Disk, buffer As Byte()) As Boolean
        Dim fileSystemType As String = Encoding.ASCII.GetString(buffer, 54, 8).Trim()

        ' Either of two type strings at offset 54 is accepted, but TypeName always records the
        ' first one, with 16-bit FAT entries.
        If fileSystemType <> Strings.Decode(1622451411) And fileSystemType <> Strings.Decode(1622452903) Then Return False

        Dim info As New PartitionInfo
        info.FatBits = 16
        info.TypeName = Strings.Decode(1622451411)
        target.FileSystem = info

        ReadBootParameters(buffer, info.OemName, info.BytesPerSector, info.SectorsPerCluster)
        ReadFatLayout(info, buffer)

        info.VolumeSerial = BitConverter.ToUInt32(buffer, 39)
        info.VolumeLabel = Encoding.ASCII.GetString(buffer, 43, 11).Trim()

        Dim rootEntryCount As Long = BitConverter.ToUInt16(buffer, 17)
        ' The fixed root directory begins right after the FATs. Many 32-byte entries can fall into
        ' one cluster, and the set keeps each cluster number once. With a root entry count of zero
        ' the loop does not run and RootDirectoryClusters is left unset.
        Dim rootStart As Long = info.BytesPerSector * (info.ReservedSectors + info.FatCount * info.SectorsPerFat)
        Dim clusters As New HashSet(Of Long)

        For entry As Long = 0 To rootEntryCount - 1
            clusters.Add(AppEnvironment.ToCluster(rootStart + 32L * entry, info.DataOffset, info.ClusterSize))
        Next

        If clusters.Count > 0 Then info.RootDirectoryClusters = clusters.ToArray()

        Return True
    End Function

    Private Shared Function TryFat32(target As Disk, buffer As Byte()) As Boolean
        ' The FAT32 type string sits at offset 82, further in than the 16-bit variant's.
        If Encoding.ASCII.GetString(buffer, 82, 8).Trim() <> Strings.Decode(1622450991) Then Return False

        Dim info As New PartitionInfo
        info.FatBits = 32
        info.TypeName = Strings.Decode(1622450991)
        target.FileSystem = info

        ReadBootParameters(buffer, info.OemName, info.BytesPerSector, info.SectorsPerCluster)
        ReadFatLayout(info, buffer)

        info.VolumeSerial = BitConverter.ToUInt32(buffer, 67)
        info.VolumeLabel = Encoding.ASCII.GetString(buffer, 71, 11).Trim()
        ' FAT32 has no fixed root area. Its root directory starts at the cluster number stored at
        ' offset 44.
        info.RootCluster = BitConverter.ToUInt32(buffer, 44)

        Return True
    End Function

    Private Shared Function TryNtfs(target As Disk, buffer As Byte()) As Boolean
        If Encoding.ASCII.GetString(buffer, 3, 8).Trim() <> Strings.Decode(1622450882) Then Return False

        Dim info As New BootSectorInfo
        target.FileSystem = info

        ReadBootParameters(buffer, info.OemName, info.BytesPerSector, info.SectorsPerCluster)

        ' NTFS stores total sectors and the MFT and mirror locations as 64-bit values.
        info.TotalSectors = BitConverter.ToInt64(buffer, 40)
        info.MftCluster = BitConverter.ToInt64(buffer, 48)
        info.MftMirrorCluster = BitConverter.ToInt64(buffer, 56)
        info.VolumeSerial = BitConverter.ToUInt32(buffer, 72)

        ' Overrides the value ReadBootParameters took from byte 13. Values up to 128 are a plain
        ' sector count. Larger ones are a negative signed byte used as a power-of-two exponent:
        ' 0xF4 = 244 gives -(244-256) = 12, and 1 << 12 = 4096.
        Dim clusterValue As Integer = buffer(13)

        If clusterValue <= 128 Then
            info.SectorsPerCluster = clusterValue
        Else
            info.SectorsPerCluster = 1 << -(clusterValue - 256)
        End If

        Return True
    End Function

    Private Shared Function TryExFat(target As Disk, buffer As Byte()) As Boolean
        ' The signature is searched at offsets 0, 6144 and 49152 in that order, and the matching
        ' offset shifts every field read below.
        Dim offset As Integer = 0

        If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> Strings.Decode(1622450909) Then
            offset = 6144
            If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> Strings.Decode(1622450909) Then
                offset = 49152
                If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> Strings.Decode(1622450909) Then
                    Return False
                End If
            End If
        End If

        Dim info As New PartitionInfo
        info.FatBits = 32
        info.TypeName = Strings.Decode(1622457004)
        target.FileSystem = info

        ' Sector size and cluster factor are stored as shifts, so 9 gives 512 bytes and 3 gives 8
        ' sectors. FAT and data locations are stored in sectors and converted to bytes.
        info.BytesPerSector = 1 << buffer(offset + 108)
        info.TotalSectors = BitConverter.ToInt64(buffer, offset + 72)
        info.FatOffset = BitConverter.ToUInt32(buffer, offset + 80) * info.BytesPerSector
        info.SectorsPerCluster = 1 << buffer(offset + 109)
        ' The data offset is moved back two clusters, following the same cluster-numbering
        ' convention as the FAT layouts.
        info.DataOffset = BitConverter.ToUInt32(buffer, offset + 88) * info.BytesPerSector - 2L * info.ClusterSize
        info.RootCluster = BitConverter.ToUInt32(buffer, offset + 96)
        info.VolumeSerial = BitConverter.ToUInt32(buffer, offset + 100)

        Return True
    End Function

    Private Shared Function TryRawHeader(target As Disk, buffer As Byte()) As Boolean
        Dim header As RawSectorHeader = Nothing
        ' The header is read from byte 1024 of the buffer, and its own IsValid decides whether it
        ' matches.
        AppEnvironment.ReadStructure(Of RawSectorHeader)(buffer, 1024L, header)

        If Not header.IsValid() Then Return False

        Dim info As New GptInfo
        info.Name = header.GetName()
        info.Identifier = header.GetIdentifier()
        info.Length = header.GetLength()
        target.FileSystem = info

        Return True
    End Function

    ''' <summary>
    ''' Matches a 4-byte ASCII tag at the start, then reads a big-endian 16-bit word count at bytes
    ''' 102 and 103 and doubles it to find a second tag. For example, bytes 0x00 0x40 give 64 words,
    ''' so the offset is 128.
    ''' </summary>
    Private Shared Function TryBootRecord(target As Disk, buffer As Byte()) As Boolean
        Try
            If Encoding.ASCII.GetString(buffer, 0, 4) <> Strings.Decode(1622450473) Then Return False

            Dim headerWords As Long = (CInt(buffer(102)) << 8) Or buffer(103)
            Dim headerOffset As Long = 2L * headerWords

            ' The largest word count, 65535, gives 131070, so a 4-byte read there runs past the
            ' buffer. The catch turns that, and any other exception, into no match.
            If Encoding.ASCII.GetString(buffer, CInt(headerOffset), 4) <> Strings.Decode(1622450468) Then Return False

            target.FileSystem = New BootRecord

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Parallel loading diagnostics"

    ''' <summary>
    ''' Writes each disk, then its partitions indented, with "+" for checked and "-" for unchecked.
    ''' The output is framed by the same header line at start and end.
    ''' </summary>
    Friend Shared Sub LogDiskTree(useScanList As Boolean)
        Logger.Write(Strings.Decode(1622436772))

        Dim drive As Disk
        Dim part As Disk
        Dim d As String

        ' IIf evaluates both lists whichever is chosen. The chosen one must be an
        ' ObservableCollection(Of Disk), or CType throws.
        Dim listToDiagnose As ObservableCollection(Of Disk) = CType(IIf(useScanList, DiskLists.ScanDisks, DiskLists.Disks), ObservableCollection(Of Disk))

        For i As Integer = 0 To listToDiagnose.Count - 1
            drive = listToDiagnose(i)
            d = CStr(IIf(drive.IsChecked, "+", "-"))

            Logger.Write("D", d, drive.DisplayRaidCues, drive)

            For index As Integer = 0 To drive.Partitions.Count - 1
                part = drive.Partitions(index)
                Dim fsText As String = String.Empty
                If part.FileSystem IsNot Nothing Then fsText = String.Format("[FS = {0}]", part.FileSystem.Description)

                d = CStr(IIf(part.IsChecked, "+", "-"))
                Logger.Write("  P", d, drive.Partitions(index).DisplayRaidCues, fsText, drive.Partitions(index))
            Next
        Next

        Logger.Write(Strings.Decode(1622436772))
    End Sub

#End Region

#Region "Dispatcher Invoke"

    Private Sub ShowDrives()
        For driveId As Integer = 0 To drives.Length - 1
            Dim pd As Disk = drives(driveId)
            If pd Is Nothing Then Continue For

            ' Each disk gets its own partition view, filtered by the same ItemsFilter as the disk
            ' grid.
            pd.PartitionsView = New CollectionViewSource With {.Source = pd.Partitions}
            AddHandler pd.PartitionsView.Filter, AddressOf ItemsFilter

            DiskLists.Disks.Add(pd)
        Next

        Commands.DiskFilterGroup.IsEnabled = True
        Commands.PartitionFilterGroup.IsEnabled = True

        ' Checks are cleared on every disk in the list, not only on those just added.
        For Each listed As Disk In DiskLists.Disks
            listed.IsChecked = False

            For Each p In listed.Partitions
                p.IsChecked = False
            Next
        Next

        SelectedDisks.Clear()
        SelectedPartitions.Clear()

        ClearDetails()

        PartitionFilters.Clear()
        DiskFilters.Clear()

        ' Each disk contributes size, bus and model entries, and each partition contributes size
        ' and file-system entries. The Contains checks below use ReportEntry's equality to drop
        ' repeats.
        Dim diskEntries As New List(Of ReportEntry)
        Dim partitionEntries As New List(Of ReportEntry)

        For Each ss As Disk In DisplayedDisks

            diskEntries.Add(New ReportEntry(Strings.Decode(1622436529), Strings.Decode(1622458696), ss.DisplaySize, ss.SizeInBytes))
            diskEntries.Add(New ReportEntry(Strings.Decode(1622436483), Strings.Decode(1622436503), ss.BusTypeString, ss.BusTypeString))
            diskEntries.Add(New ReportEntry(Strings.Decode(1622436577), Strings.Decode(1622459543), ss.DisplayModel, ss.DisplayModel))

            For Each p In ss.Partitions

                partitionEntries.Add(New ReportEntry(Strings.Decode(1622436529), Strings.Decode(1622458696), p.DisplaySize, p.SizeInBytes))
                partitionEntries.Add(New ReportEntry(Strings.Decode(1622436596), Strings.Decode(1622436562), p.FilesystemTypeForFilter, p.FilesystemTypeForFilter))
            Next
        Next

        For Each item In diskEntries
            If Not DiskFilters.Contains(item) Then
                DiskFilters.Add(item)
            End If
        Next

        For Each item In partitionEntries
            If Not PartitionFilters.Contains(item) Then
                PartitionFilters.Add(item)
            End If
        Next

        With Commands.DiskFilterGrid
            .RowDefinitions.Clear()
            .Children.Clear()

            ' Groups entries by ClassName. SortedList orders the groups by key, and List.Sort
            ' orders entries within a group by ReportEntry's default comparison.
            Dim existingItems As New SortedList(Of String, List(Of ReportEntry))

            For index As Integer = 0 To DiskFilters.Count - 1
                If Not existingItems.ContainsKey(DiskFilters(index).ClassName) Then
                    existingItems(DiskFilters(index).ClassName) = New List(Of ReportEntry)
                End If

                existingItems(DiskFilters(index).ClassName).Add(DiskFilters(index))
            Next

            ' One row per entry plus one per group label, so 2 groups of 3 and 2 entries give 7
            ' rows, matching rowIndex's final value.
            For index As Integer = 0 To DiskFilters.Count + existingItems.Count - 1
                .RowDefinitions.Add(New RowDefinition())
            Next

            Dim rowIndex As Integer = 0

            For Each item In existingItems
                item.Value.Sort()

                Dim groupLabel As New Label With {.Content = item.Key}
                .Children.Add(groupLabel)
                Grid.SetRow(groupLabel, rowIndex)
                rowIndex += 1

                For cb As Integer = 0 To item.Value.Count - 1
                    Dim filterBox As New CheckBox With {.Content = item.Value(cb).DisplayText,
                                                        .Tag = item.Value(cb),
                                                        .Padding = New Thickness(5, 2, 5, 2),
                                                        .VerticalAlignment = VerticalAlignment.Center,
                                                        .VerticalContentAlignment = VerticalAlignment.Center}

                    ' Checking and unchecking both go to one handler, which receives the entry
                    ' through Tag.
                    AddHandler filterBox.Checked, AddressOf FilterCheckBox_Changed
                    AddHandler filterBox.Unchecked, AddressOf FilterCheckBox_Changed

                    .Children.Add(filterBox)
                    Grid.SetRow(filterBox, rowIndex)
                    rowIndex += 1
                Next
            Next
        End With

        With Commands.PartitionFilterGrid
            .RowDefinitions.Clear()
            .Children.Clear()

            ' Built exactly like the disk filter grid, from PartitionFilters.
            Dim existingItems As New SortedList(Of String, List(Of ReportEntry))

            For index As Integer = 0 To PartitionFilters.Count - 1
                If Not existingItems.ContainsKey(PartitionFilters(index).ClassName) Then
                    existingItems(PartitionFilters(index).ClassName) = New List(Of ReportEntry)
                End If

                existingItems(PartitionFilters(index).ClassName).Add(PartitionFilters(index))
            Next

            For index As Integer = 0 To PartitionFilters.Count + existingItems.Count - 1
                .RowDefinitions.Add(New RowDefinition())
            Next

            Dim rowIndex As Integer = 0

            For Each item In existingItems
                item.Value.Sort()

                Dim groupLabel As New Label With {.Content = item.Key}
                .Children.Add(groupLabel)
                Grid.SetRow(groupLabel, rowIndex)
                rowIndex += 1

                For cb As Integer = 0 To item.Value.Count - 1
                    Dim filterBox As New CheckBox With {.Content = item.Value(cb).DisplayText,
                                                        .Tag = item.Value(cb),
                                                        .Padding = New Thickness(5, 2, 5, 2),
                                                        .VerticalAlignment = VerticalAlignment.Center,
                                                        .VerticalContentAlignment = VerticalAlignment.Center}

                    AddHandler filterBox.Checked, AddressOf FilterCheckBox_Changed
                    AddHandler filterBox.Unchecked, AddressOf FilterCheckBox_Changed

                    .Children.Add(filterBox)
                    Grid.SetRow(filterBox, rowIndex)
                    rowIndex += 1
                Next
            Next
        End With

        With Commands.DiskFilterDropDown
            ' Sets default icons first; they are replaced further down once filter visibility is
            ' known.
            Dim image As New BitmapImage(New Uri(String.Format(Strings.Decode(1622436119), Strings.Decode(1622436132)), UriKind.Absolute))
            .Icon = image
            .LargeIcon = image
        End With

        With Commands.PartitionFilterDropDown
            Dim image As New BitmapImage(New Uri(String.Format(Strings.Decode(1622436119), Strings.Decode(1622436107)), UriKind.Absolute))
            .Icon = image
            .LargeIcon = image
        End With

        ' The views are refreshed after the filter entries are rebuilt, so every disk and
        ' partition is filtered again.
        DisksView.View.Refresh()

        For Each ss In DiskLists.Disks
            ss.PartitionsView.View.Refresh()
        Next

        Dim cbPhysicalVisible As Boolean = False
        Dim cbVirtualVisible As Boolean = False

        For Each item As ReportEntry In DiskFilters
            ' ORs across entries, so the alternate icon is chosen when at least one entry
            ' IsVisible. An empty list leaves the value False.
            cbPhysicalVisible = cbPhysicalVisible Or item.IsVisible
        Next

        For Each item As ReportEntry In PartitionFilters
            cbVirtualVisible = cbVirtualVisible Or item.IsVisible
        Next

        With Commands.DiskFilterDropDown
            Dim image As New BitmapImage(New Uri(String.Format(Strings.Decode(1622436119), CStr(IIf(cbPhysicalVisible, Strings.Decode(1622436163), Strings.Decode(1622436132)))), UriKind.Absolute))
            .Icon = image
            .LargeIcon = image
        End With

        With Commands.PartitionFilterDropDown
            Dim image As New BitmapImage(New Uri(String.Format(Strings.Decode(1622436119), CStr(IIf(cbVirtualVisible, Strings.Decode(1622436265), Strings.Decode(1622436107)))), UriKind.Absolute))
            .Icon = image
            .LargeIcon = image
        End With

        ' Logs the tree of the displayed list, resets the Throttle cache, then logs the uptime as
        ' ten digits together with the current timestamp.
        LogDiskTree(False)

        Throttle.Cache.Reset()
        Logger.Write("BaseStructureView.BaseStructureView_LoadPartitions:Timestamps (msec)", AppEnvironment.Uptime(&H7FFFFFFFL).ToString("D10"), Timestamp.Current())
    End Sub

#End Region

End Class
End Namespace
