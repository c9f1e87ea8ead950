' Scans 256 disk slots in parallel and probes each disk, and then each partition found on it, for
' a recognised filesystem by matching fields in its first 128 KiB. On the UI thread it then
' publishes the surviving devices to the shared collection ResourceSet.dbu and rebuilds the disk
' and partition filter checkboxes. ScanDisks, which the ScanThread field is built to run, does the
' probing. It reports permille progress through the ProgressTracker returned by GetOwner, and its
' last step dispatches OnScanCompleted. The workers share only the _devices slots, one per index,
' and _doneCount, which is guarded by _progressLock. GetOwner and GetDiskGrid return Nothing until
' InitializeComponent has loaded the XAML and Connect has stored the named elements.
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging

Namespace App
''' <summary>
''' Window code-behind deriving from fh. It implements both XAML connector interfaces so the loader
''' can hand back the named ProgressTracker and DataGrid and wire the checkbox events declared
''' inside styles.
''' </summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public NotInheritable Class RecoveryWindow
    Inherits fh
    Implements IComponentConnector, IStyleConnector

    ''' <summary>
    ''' Serialises the progress step of every Parallel.For worker: incrementing _doneCount,
    ''' computing the permille value and posting it to the UI thread.
    ''' </summary>
    Private _progressLock As New SizeFormatter.LockHandle()
    ''' <summary>
    ''' Counts finished slots whether probing succeeded or failed, so it reaches 256 once every
    ''' index has run.
    ''' </summary>
    Private _doneCount As Integer = 0
    ''' <summary>
    ''' Denominator for progress, matching the 256 loop iterations; for example, 64 finished slots
    ''' give 64 / 256 * 1000 = 250 permille.
    ''' </summary>
    Private _totalCount As Integer = 256
    ''' <summary>
    ''' Upper bound 255 gives 256 slots, one per Parallel.For index. Each worker writes only its own
    ''' slot, and a slot whose device failed is set to Nothing so OnScanCompleted skips it.
    ''' </summary>
    Private _devices(255) As Device
    ''' <summary>
    ''' The thread is built with ScanDisks as its entry point when the window is constructed.
    ''' </summary>
    Friend ScanThread As New Thread(AddressOf ScanDisks)
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private _progressTracker As ProgressTracker
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Private _diskGrid As System.Windows.Controls.DataGrid
    ''' <summary>
    ''' Makes InitializeComponent load the XAML at most once; Connect also sets it for connection
    ''' ids it does not recognise.
    ''' </summary>
    Private _contentLoaded As Boolean

    ''' <summary>
    ''' InitializeComponent has to come first, because GetDiskGrid returns Nothing until
    ''' LoadComponent has called Connect with the grid.
    ''' </summary>
    Public Sub New()
        MyBase.New(True)
        Me.InitializeComponent()
        Me.bzb(Me.GetDiskGrid())
        ' The grid is bound to the filtered view of dbu rather than to dbu itself, so bzp decides
        ' which disks are shown and the disks OnScanCompleted adds later appear automatically.
        Me.byy.Source = ResourceSet.dbu
        AddHandler Me.byy.Filter, AddressOf Me.bzp
        Me.GetDiskGrid().ItemsSource = Me.byy.View
        Me.bys.__n7dea46935d430a55cb46153e().Tag = Strings2.bia(-1211171607)
        Me.bzq()
    End Sub

    ''' <summary>
    ''' Gives the base class the same shared collection that OnScanCompleted fills and the grid view
    ''' wraps.
    ''' </summary>
    Public Overrides Function __n9ae289efd83cb33d3adbe153() As IEnumerable(Of Device)
        Return ResourceSet.dbu
    End Function

    Public Overrides Function __n72636de1272128ccad42db61() As RibbonPageBase
        Return Me.bys
    End Function

    ''' <summary>
    ''' Enables the two ribbon buttons only when byv is empty and byu holds exactly one item, and
    ''' the disk returned by bzh has SMART or NVMe data respectively.
    ''' </summary>
    Friend Overrides Sub UpdateButtonStates()
        Dim hasSmart As Boolean = False, hasNvme As Boolean = False
        Try
            ' Exit Try still runs the Finally, which then writes False to both buttons; an
            ' exception from bzh also leaves both disabled before it propagates.
            If Me.byv.Count > 0 OrElse Me.byu.Count <> 1 Then
                Exit Try
            End If

            Dim disk As Device = Me.bzh()

            hasSmart = disk.SmartData.Count > 0
            hasNvme = disk.NvmeData.Count > 0
        Finally
            Me.bys.__n233bd41e27b92b20b681aa0c().IsEnabled = hasSmart
            Me.bys.__n64a7b3b0b8a572f804bfdd14().IsEnabled = hasNvme
        End Try
    End Sub

    ''' <summary>
    ''' Probes every slot in a blocking Parallel.For, so OnScanCompleted is dispatched only after
    ''' all 256 slots hold either a probed device or Nothing.
    ''' </summary>
    Friend Sub ScanDisks()
        PartitionWriter.bpk()

        Parallel.[For](0, 256,
            Sub(index As Integer)
                Try
                    Me._devices(index) = New IDiskDevice()
                    ' Each slot gets an IDiskDevice named from a format string and the slot index,
                    ' so slot 3 and slot 4 get different names.
                    Me._devices(index).__n6df0a5235419ad7dac6be9bd(String.Format(Strings2.bia(-1211171553), index), Device.io.bip, Device.ip.UNKNOWN, 0, Nothing)

                    PartitionWriter.bpi(Me._devices(index))
                    Dim disk As Device = Me._devices(index)
                    Dim target As Device = disk
                    ' The upper bound &H1FFFF gives 131072 bytes (128 KiB). Every probe below
                    ' reads only from this buffer, and the furthest fixed read, 48 KiB + 109,
                    ' stays inside it.
                    Dim data(&H1FFFF) As Byte '128k
                    target.__n0d9ac771034cf77f16c3cecc(0, data, data.Length, 0, 0)

                    ' Probes run in a fixed order and the first match wins. A match sets
                    ' target.csf and Exit Try jumps to the Finally, so later probes never
                    ' overwrite it. An exception in the first five probes also passes through the
                    ' Finally and then reaches the outer Catch, which drops the whole device.
                    Try
                        Dim found As Boolean = False
                        ' First probe: the 8-byte ASCII field at offset 54, trimmed, is compared
                        ' with two strings, and either match takes the 16-bit-FAT path.
                        Dim fsType As String = Encoding.ASCII.GetString(data, 54, 8).Trim()
                        If fsType <> Strings2.bia(-1211231348) And fsType <> Strings2.bia(-1211230965) Then
                            found = False
                        Else
                            Dim fat As New FatVolume()
                            fat.ess(16)
                            ' Both accepted field values record the same esj string.
                            fat.esj = Strings2.bia(-1211231348)
                            target.csf = fat
                            fat.chg(Encoding.ASCII.GetString(data, 3, 8).Trim())
                            fat.gus(BitConverter.ToUInt16(data, 11))
                            fat.chi(data(13))
                            fat.esk = BitConverter.ToUInt16(data, 14)
                            fat.esl = BitConverter.ToUInt16(data, 22)
                            ' When the 16-bit value at 22 is zero, the 32-bit value at 36 is used
                            ' instead.
                            If fat.esl = 0 Then fat.esl = BitConverter.ToUInt32(data, 36)
                            fat.esm = data(16)
                            fat.guq(BitConverter.ToUInt16(data, 19))
                            ' Same two-width fallback for guq: the 16-bit value at 19, or the
                            ' 32-bit value at 32 when that is zero.
                            If fat.gup() = 0 Then fat.guq(BitConverter.ToUInt32(data, 32))
                            Dim rootEntries As Long = BitConverter.ToUInt16(data, 17)
                            ' Root directory size is the entry count times 32 bytes, passed
                            ' through AlignUp with gur(). For example, 512 entries give 16384
                            ' bytes, already a multiple of 512.
                            Dim rootDirSize As Long = SizeFormatter.AlignUp(rootEntries * 32, fat.gur())
                            fat.esu(fat.gur() * fat.esk)
                            ' Worked example with gur() 512, esk 4, esm 2, esl 200 and rootDirSize
                            ' 16384: 512 * (4 + 400) + 16384 = 223232, minus 2 * chn().
                            ' Subtracting two chn() lets cluster 2, the first data cluster, map to
                            ' the position just past the root directory.
                            fat.esw(fat.gur() * (fat.esk + fat.esm * fat.esl) + rootDirSize - 2 * fat.chn())
                            fat.chk(BitConverter.ToUInt32(data, 39))
                            fat.chm(Encoding.ASCII.GetString(data, 43, 11).Trim())

                            ' One value per root-directory entry, each 32 bytes apart from
                            ' rootStart, goes through AppState.dez. The HashSet collapses
                            ' duplicate results, and a count of zero skips the loop entirely.
                            Dim entryCount As Long = BitConverter.ToUInt16(data, 17)
                            Dim rootStart As Long = fat.gur() * (fat.esk + fat.esm * fat.esl)
                            Dim clusters As New HashSet(Of Long)()
                            For entry As Long = 0 To entryCount - 1
                                clusters.Add(AppState.dez(rootStart + 32 * entry, fat.esv(), fat.chn()))
                            Next
                            ' esn is assigned only when at least one value was collected;
                            ' otherwise it keeps whatever FatVolume gave it.
                            If clusters.Count > 0 Then fat.esn = clusters.ToArray()
                            found = True
                        End If
                        If found Then Exit Try

                        ' Second probe: the 8-byte field at offset 82 must equal a single string.
                        fsType = Encoding.ASCII.GetString(data, 82, 8).Trim()
                        If fsType <> Strings2.bia(-1211229072) Then
                            found = False
                        Else
                            Dim fat32 As New FatVolume()
                            fat32.ess(32)
                            fat32.esj = Strings2.bia(-1211229072)
                            target.csf = fat32
                            fat32.chg(Encoding.ASCII.GetString(data, 3, 8).Trim())
                            fat32.gus(BitConverter.ToUInt16(data, 11))
                            fat32.chi(data(13))
                            fat32.esk = BitConverter.ToUInt16(data, 14)
                            fat32.esl = BitConverter.ToUInt16(data, 22)
                            If fat32.esl = 0 Then fat32.esl = BitConverter.ToUInt32(data, 36)
                            fat32.esm = data(16)
                            fat32.guq(BitConverter.ToUInt16(data, 19))
                            If fat32.gup() = 0 Then fat32.guq(BitConverter.ToUInt32(data, 32))
                            Dim rootEntries As Long = BitConverter.ToUInt16(data, 17)
                            Dim rootDirSize As Long = SizeFormatter.AlignUp(rootEntries * 32, fat32.gur())
                            fat32.esu(fat32.gur() * fat32.esk)
                            ' Same layout arithmetic as the first probe; the rootDirSize term
                            ' drops to zero when the 16-bit entry count at 17 is zero.
                            fat32.esw(fat32.gur() * (fat32.esk + fat32.esm * fat32.esl) + rootDirSize - 2 * fat32.chn())
                            fat32.chk(BitConverter.ToUInt32(data, 67))
                            fat32.chm(Encoding.ASCII.GetString(data, 71, 11).Trim())
                            ' esy comes from the 32-bit value at 44. This path fills no esn set.
                            fat32.esy(BitConverter.ToUInt32(data, 44))
                            found = True
                        End If
                        If found Then Exit Try

                        ' Third probe: the 8-byte name at offset 3 is compared with a string.
                        Dim oemName As String = Encoding.ASCII.GetString(data, 3, 8).Trim()
                        If oemName <> Strings2.bia(-1211228753) Then
                            found = False
                        Else
                            Dim volume As New Ext2Volume()
                            target.csf = volume
                            volume.chg(Encoding.ASCII.GetString(data, 3, 8).Trim())
                            volume.gus(BitConverter.ToUInt16(data, 11))
                            volume.chi(data(13))
                            ' Three 64-bit values are read from offsets 40, 48 and 56.
                            volume.guq(BitConverter.ToInt64(data, 40))
                            volume.gsn(BitConverter.ToInt64(data, 48))
                            volume.gsp(BitConverter.ToInt64(data, 56))
                            volume.chk(BitConverter.ToUInt32(data, 72))
                            ' Byte 13 is decoded after the raw value was already passed to chi
                            ' above. Values up to 128 are used as they are; larger values are
                            ' treated as a negative power of two. For example, 246 gives 256 - 246
                            ' = 10, and 1 << 10 = 1024.
                            Dim clusterCode As Integer = data(13)
                            If clusterCode <= 128 Then
                                volume.chi(clusterCode)
                            Else
                                volume.chi(1 << (-clusterCode + 256))
                            End If
                            found = True
                        End If
                        If found Then Exit Try

                        ' Fourth probe: the same name is looked for at three positions, 0, 6 KiB
                        ' and 48 KiB. pos keeps the position that matched so every later field is
                        ' read relative to it.
                        Dim pos As Integer = 0
                        oemName = Encoding.ASCII.GetString(data, pos + 3, 8).Trim()
                        If oemName <> Strings2.bia(-1211228782) Then
                            pos = 6 * 1024
                            oemName = Encoding.ASCII.GetString(data, pos + 3, 8).Trim()
                            If oemName <> Strings2.bia(-1211228782) Then
                                pos = 48 * 1024
                                oemName = Encoding.ASCII.GetString(data, pos + 3, 8).Trim()
                            End If
                        End If
                        If oemName <> Strings2.bia(-1211228782) Then
                            found = False
                        Else
                            Dim volume As New FatVolume()
                            volume.ess(32)
                            volume.esj = Strings2.bia(-1211234517)
                            target.csf = volume
                            ' Sizes are stored as shift counts. For example, 9 at pos + 108 gives
                            ' 1 << 9 = 512, and 3 at pos + 109 gives 8.
                            volume.gus(1 << data(pos + 108))
                            volume.guq(BitConverter.ToInt64(data, pos + 72))
                            ' CLng widens the 32-bit count before multiplying; for example, 2048 *
                            ' 512 = 1048576.
                            volume.esu(CLng(BitConverter.ToUInt32(data, pos + 80)) * volume.gur())
                            volume.chi(1 << data(pos + 109))
                            volume.esw(CLng(BitConverter.ToUInt32(data, pos + 88)) * volume.gur() - 2 * volume.chn())
                            volume.esy(BitConverter.ToUInt32(data, pos + 96))
                            volume.chk(BitConverter.ToUInt32(data, pos + 100))
                            found = True
                        End If
                        If found Then Exit Try

                        ' Fifth probe: an lw.SuperBlock is read from byte 1024 by AppState.deu and
                        ' accepted only when dsb() returns True; three of its values are copied
                        ' into a VolumeInfo.
                        Dim superBlock As lw.SuperBlock = Nothing
                        AppState.deu(Of lw.SuperBlock)(data, 1024, superBlock)
                        If Not superBlock.dsb() Then
                            found = False
                        Else
                            Dim info As New VolumeInfo()
                            info.cbe = superBlock.dry()
                            info.cbf = superBlock.drw()
                            info.cbg = superBlock.dsg()
                            target.csf = info
                            found = True
                        End If
                        If found Then Exit Try

                        ' Sixth probe, wrapped in its own Try. The offset is a big-endian 16-bit
                        ' word at bytes 102 and 103, doubled: bytes 01 00 give 256, so the offset
                        ' is 512. Word 65535 gives 131070, where a 4-byte read passes the buffer
                        ' end and throws, and the Catch turns that into no match instead of
                        ' dropping the device.
                        Try
                            Dim magic As String = Encoding.ASCII.GetString(data, 0, 4)
                            If magic <> Strings2.bia(-1211228794) Then
                                found = False
                            Else
                                Dim word As UShort = (CUShort(data(102)) << 8) Or data(103)
                                Dim offset As Long = 2 * CLng(word)
                                Dim tag As String = Encoding.ASCII.GetString(data, CInt(offset), 4)
                                If tag <> Strings2.bia(-1211228787) Then
                                    found = False
                                Else
                                    target.csf = New XfsVolume()
                                    found = True
                                End If
                            End If
                        Catch
                            found = False
                        End Try
                    Finally
                        ' Runs after any probe outcome. For a match, the header line and every
                        ' guu() key/value line are logged under LogSync.epz so parallel workers
                        ' cannot interleave them; a miss logs one line without the lock.
                        If target.csf IsNot Nothing Then
                            SyncLock LogSync.epz
                                DiagnosticLog.eyy(Strings2.bia(-1211228913), target.DisplayName, target.csf.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                For Each entry As KeyValuePair(Of String, String) In target.csf.guu()
                                    DiagnosticLog.eyy(Strings2.bia(-1211228680), entry.Key, entry.Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                Next
                            End SyncLock
                        Else
                            DiagnosticLog.eyy(Strings2.bia(-1211228714), target.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                    End Try

                    PartitionWriter.bpi(disk)
                    Dim nodes As New List(Of StorageNode)()
                    ' Partition.geb collects the disk's nodes into the list.
                    Partition.geb(disk, Nothing, nodes, False)

                    ' When the whole disk carries a filesystem, an rj built from the disk is
                    ' appended, so the disk is probed again and listed among its own partitions.
                    If disk.csf IsNot Nothing Then
                        nodes.Add(New rj(disk))
                    End If

                    ' Each node runs the same probe sequence. target now refers to the node, so
                    ' csf is set on the node and not on the disk.
                    For Each node As StorageNode In nodes
                        target = node
                        ' A new array is zero-filled, so bytes left over from the previous target
                        ' cannot satisfy a probe.
                        data = New Byte(&H1FFFF) {} '128k
                        target.__n0d9ac771034cf77f16c3cecc(0, data, data.Length, 0, 0)

                        Try
                            Dim found As Boolean = False
                            Dim fsType As String = Encoding.ASCII.GetString(data, 54, 8).Trim()
                            ' The first probe again, this time on the node's buffer.
                            If fsType <> Strings2.bia(-1211231348) And fsType <> Strings2.bia(-1211230965) Then
                                found = False
                            Else
                                Dim fat As New FatVolume()
                                fat.ess(16)
                                fat.esj = Strings2.bia(-1211231348)
                                target.csf = fat
                                fat.chg(Encoding.ASCII.GetString(data, 3, 8).Trim())
                                fat.gus(BitConverter.ToUInt16(data, 11))
                                fat.chi(data(13))
                                fat.esk = BitConverter.ToUInt16(data, 14)
                                fat.esl = BitConverter.ToUInt16(data, 22)
                                If fat.esl = 0 Then fat.esl = BitConverter.ToUInt32(data, 36)
                                fat.esm = data(16)
                                fat.guq(BitConverter.ToUInt16(data, 19))
                                If fat.gup() = 0 Then fat.guq(BitConverter.ToUInt32(data, 32))
                                Dim rootEntries As Long = BitConverter.ToUInt16(data, 17)
                                Dim rootDirSize As Long = SizeFormatter.AlignUp(rootEntries * 32, fat.gur())
                                fat.esu(fat.gur() * fat.esk)
                                fat.esw(fat.gur() * (fat.esk + fat.esm * fat.esl) + rootDirSize - 2 * fat.chn())
                                fat.chk(BitConverter.ToUInt32(data, 39))
                                fat.chm(Encoding.ASCII.GetString(data, 43, 11).Trim())

                                Dim entryCount As Long = BitConverter.ToUInt16(data, 17)
                                Dim rootStart As Long = fat.gur() * (fat.esk + fat.esm * fat.esl)
                                Dim clusters As New HashSet(Of Long)()
                                For entry As Long = 0 To entryCount - 1
                                    clusters.Add(AppState.dez(rootStart + 32 * entry, fat.esv(), fat.chn()))
                                Next
                                If clusters.Count > 0 Then fat.esn = clusters.ToArray()
                                found = True
                            End If
                            If found Then Exit Try

                            fsType = Encoding.ASCII.GetString(data, 82, 8).Trim()
                            If fsType <> Strings2.bia(-1211229072) Then
                                found = False
                            Else
                                Dim fat32 As New FatVolume()
                                fat32.ess(32)
                                fat32.esj = Strings2.bia(-1211229072)
                                target.csf = fat32
                                fat32.chg(Encoding.ASCII.GetString(data, 3, 8).Trim())
                                fat32.gus(BitConverter.ToUInt16(data, 11))
                                fat32.chi(data(13))
                                fat32.esk = BitConverter.ToUInt16(data, 14)
                                fat32.esl = BitConverter.ToUInt16(data, 22)
                                If fat32.esl = 0 Then fat32.esl = BitConverter.ToUInt32(data, 36)
                                fat32.esm = data(16)
                                fat32.guq(BitConverter.ToUInt16(data, 19))
                                If fat32.gup() = 0 Then fat32.guq(BitConverter.ToUInt32(data, 32))
                                Dim rootEntries As Long = BitConverter.ToUInt16(data, 17)
                                Dim rootDirSize As Long = SizeFormatter.AlignUp(rootEntries * 32, fat32.gur())
                                fat32.esu(fat32.gur() * fat32.esk)
                                fat32.esw(fat32.gur() * (fat32.esk + fat32.esm * fat32.esl) + rootDirSize - 2 * fat32.chn())
                                fat32.chk(BitConverter.ToUInt32(data, 67))
                                fat32.chm(Encoding.ASCII.GetString(data, 71, 11).Trim())
                                fat32.esy(BitConverter.ToUInt32(data, 44))
                                found = True
                            End If
                            If found Then Exit Try

                            Dim oemName As String = Encoding.ASCII.GetString(data, 3, 8).Trim()
                            If oemName <> Strings2.bia(-1211228753) Then
                                found = False
                            Else
                                Dim volume As New Ext2Volume()
                                target.csf = volume
                                volume.chg(Encoding.ASCII.GetString(data, 3, 8).Trim())
                                volume.gus(BitConverter.ToUInt16(data, 11))
                                volume.chi(data(13))
                                volume.guq(BitConverter.ToInt64(data, 40))
                                volume.gsn(BitConverter.ToInt64(data, 48))
                                volume.gsp(BitConverter.ToInt64(data, 56))
                                volume.chk(BitConverter.ToUInt32(data, 72))
                                Dim clusterCode As Integer = data(13)
                                If clusterCode <= 128 Then
                                    volume.chi(clusterCode)
                                Else
                                    volume.chi(1 << (-clusterCode + 256))
                                End If
                                found = True
                            End If
                            If found Then Exit Try

                            ' Same three-position search as the disk probe, with pos reset to 0
                            ' for each node.
                            Dim pos As Integer = 0
                            oemName = Encoding.ASCII.GetString(data, pos + 3, 8).Trim()
                            If oemName <> Strings2.bia(-1211228782) Then
                                pos = 6 * 1024
                                oemName = Encoding.ASCII.GetString(data, pos + 3, 8).Trim()
                                If oemName <> Strings2.bia(-1211228782) Then
                                    pos = 48 * 1024
                                    oemName = Encoding.ASCII.GetString(data, pos + 3, 8).Trim()
                                End If
                            End If
                            If oemName <> Strings2.bia(-1211228782) Then
                                found = False
                            Else
                                Dim volume As New FatVolume()
                                volume.ess(32)
                                volume.esj = Strings2.bia(-1211234517)
                                target.csf = volume
                                volume.gus(1 << data(pos + 108))
                                volume.guq(BitConverter.ToInt64(data, pos + 72))
                                volume.esu(CLng(BitConverter.ToUInt32(data, pos + 80)) * volume.gur())
                                volume.chi(1 << data(pos + 109))
                                volume.esw(CLng(BitConverter.ToUInt32(data, pos + 88)) * volume.gur() - 2 * volume.chn())
                                volume.esy(BitConverter.ToUInt32(data, pos + 96))
                                volume.chk(BitConverter.ToUInt32(data, pos + 100))
                                found = True
                            End If
                            If found Then Exit Try

                            Dim superBlock As lw.SuperBlock = Nothing
                            AppState.deu(Of lw.SuperBlock)(data, 1024, superBlock)
                            If Not superBlock.dsb() Then
                                found = False
                            Else
                                Dim info As New VolumeInfo()
                                info.cbe = superBlock.dry()
                                info.cbf = superBlock.drw()
                                info.cbg = superBlock.dsg()
                                target.csf = info
                                found = True
                            End If
                            If found Then Exit Try

                            ' This probe again has its own Catch, so an offset past the buffer end
                            ' counts as no match for the node.
                            Try
                                Dim magic As String = Encoding.ASCII.GetString(data, 0, 4)
                                If magic <> Strings2.bia(-1211228794) Then
                                    found = False
                                Else
                                    Dim word As UShort = (CUShort(data(102)) << 8) Or data(103)
                                    Dim offset As Long = 2 * CLng(word)
                                    Dim tag As String = Encoding.ASCII.GetString(data, CInt(offset), 4)
                                    If tag <> Strings2.bia(-1211228787) Then
                                        found = False
                                    Else
                                        target.csf = New XfsVolume()
                                        found = True
                                    End If
                                End If
                            Catch
                                found = False
                            End Try
                        Finally
                            ' Same logging as for the disk; DisplayName now comes from the node.
                            If target.csf IsNot Nothing Then
                                SyncLock LogSync.epz
                                    DiagnosticLog.eyy(Strings2.bia(-1211228913), target.DisplayName, target.csf.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    For Each entry As KeyValuePair(Of String, String) In target.csf.guu()
                                        DiagnosticLog.eyy(Strings2.bia(-1211228680), entry.Key, entry.Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    Next
                                End SyncLock
                            Else
                                DiagnosticLog.eyy(Strings2.bia(-1211228714), target.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            End If
                        End Try

                        PartitionWriter.bpi(node)
                        ' A node is added to disk.Partitions only after it has been probed. If a
                        ' later node throws, nodes already added are discarded with the device
                        ' because the Catch below clears the slot.
                        disk.Partitions.Add(node)
                    Next
                Catch ex As Exception
                    ' Exceptions whose message ends with a given suffix are not logged; the slot
                    ' is cleared to Nothing either way.
                    If Not ex.Message.EndsWith(Strings2.bia(-1211171344)) Then
                        DiagnosticLog.eyy(Strings2.bia(-1211171360), index, ex.Message, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                    Me._devices(index) = Nothing
                End Try

                ' Runs after both success and failure, so _doneCount reaches _totalCount.
                SyncLock Me._progressLock
                    Me._doneCount += 1
                    Dim tracker As ProgressTracker = Me.GetOwner()
                    Dim done As Long = Me._doneCount
                    Dim total As Long = Me._totalCount
                    Dim report As New ProgressTracker.ProgressReport()
                    report.ilg = tracker
                    ' When AppState.deg is set, no progress report is posted.
                    If Not AppState.deg Then
                        report.ilf = 0
                        ' done >= total or total = 0 reports 1000 directly, which also avoids
                        ' dividing by zero.
                        If done >= total Or total = 0 Then
                            report.ilf = 1000
                        Else
                            ' For example, 64 done of 256 gives 250. CInt rounds half to even, and
                            ' the result is clamped to 0..1000.
                            Dim permille As Integer = CInt(done / total * 1000)
                            If permille > 1000 Then
                                report.ilf = 1000
                            ElseIf permille < 0 Then
                                report.ilf = 0
                            Else
                                report.ilf = permille
                            End If
                        End If
                        ' Invoke blocks until report.ilh has run on the UI thread, still inside
                        ' _progressLock, so reports are applied in count order and the other
                        ' workers wait.
                        Application.Current.Dispatcher.Invoke(New Action(AddressOf report.ilh))
                    End If
                End SyncLock
            End Sub)

        ' Under AppState.deg the devices are never published.
        If AppState.deg Then Exit Sub
        Application.Current.Dispatcher.Invoke(New Action(AddressOf Me.OnScanCompleted))
    End Sub

    '--------------------
    Friend Shared Sub DumpDiskTree(debugMinimal As Boolean)
        DiagnosticLog.eyy(Strings2.bia(-1211171623), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' IIf evaluates both arguments before choosing; both are plain field reads here.
        Dim disks As ObservableCollection(Of Device) = CType(IIf(debugMinimal, ResourceSet.dbv, ResourceSet.dbu), ObservableCollection(Of Device))
        For i As Integer = 0 To disks.Count - 1
            Dim disk As Device = disks(i)
            Dim checkMark As String = CStr(IIf(disk.IsChecked, Strings2.bia(-1211171653), Strings2.bia(-1211171679)))
            DiagnosticLog.eyy(Strings2.bia(-1211171689), checkMark, disk.DisplayRaidCues, disk, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            For j As Integer = 0 To disk.Partitions.Count - 1
                Dim part As Device = disk.Partitions(j)
                Dim fsText As String = String.Empty
                If part.csf IsNot Nothing Then
                    ' Partitions without csf log an empty filesystem text.
                    fsText = String.Format(Strings2.bia(-1211171707), part.csf.__n8c1b2118d4f95638f4b2634e())
                End If

                checkMark = CStr(IIf(part.IsChecked, Strings2.bia(-1211171653), Strings2.bia(-1211171679)))
                DiagnosticLog.eyy(Strings2.bia(-1211171703), checkMark, disk.Partitions(j).DisplayRaidCues, fsText, disk.Partitions(j), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next
        Next
        ' The closing line uses the same format as the opening one, framing the listing.
        DiagnosticLog.eyy(Strings2.bia(-1211171623), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    '-----------------
    Friend Function GetOwner() As ProgressTracker
        Return Me._progressTracker
    End Function

    ''' <summary>
    ''' Synchronized locks on this instance for the write; GetOwner reads without the lock.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Sub SetOwner(value As ProgressTracker)
        Me._progressTracker = value
    End Sub

    Friend Function GetDiskGrid() As System.Windows.Controls.DataGrid
        Return Me._diskGrid
    End Function

    ''' <summary>
    ''' Same instance lock as SetOwner, so the two setters also exclude each other.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Sub SetDiskGrid(value As System.Windows.Controls.DataGrid)
        Me._diskGrid = value
    End Sub

    <System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")>
    <DebuggerNonUserCode()>
    Public Sub InitializeComponent() Implements IComponentConnector.InitializeComponent
        If Me._contentLoaded Then Return
        Me._contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri(Strings2.bia(-1211171488), System.UriKind.Relative)

        Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")>
    <DebuggerNonUserCode()>
    Friend Function CreateEventDelegate(ByVal type As Type, ByVal handlerName As String) As [Delegate]
        ' Binds a handler named in XAML to this window instance.
        Return [Delegate].CreateDelegate(type, Me, handlerName)
    End Function

    <System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")>
    <DebuggerNonUserCode()>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements IComponentConnector.Connect
        ' Id 1 is the progress tracker and id 2 the disk grid; any other id only marks the content
        ' as loaded.
        If (connectionId = 1) Then
            Me.SetOwner(CType(target, ProgressTracker))
        Else
            If (connectionId = 2) Then
                Me.SetDiskGrid(CType(target, System.Windows.Controls.DataGrid))
            Else
                Me._contentLoaded = True
            End If
        End If
    End Sub

    <DebuggerNonUserCode()>
    <System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub System_Windows_Markup_IStyleConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements IStyleConnector.Connect
        ' Ids 3 and 4 are checkboxes declared inside styles, each wired to its own
        ' Checked/Unchecked handler pair.
        If (connectionId = 3) Then
            AddHandler DirectCast(target, System.Windows.Controls.CheckBox).Checked, New RoutedEventHandler(AddressOf Me.bzd)
            AddHandler DirectCast(target, System.Windows.Controls.CheckBox).Unchecked, New RoutedEventHandler(AddressOf Me.bze)
        End If
        If (connectionId = 4) Then
            AddHandler DirectCast(target, System.Windows.Controls.CheckBox).Checked, New RoutedEventHandler(AddressOf Me.bzf)
            AddHandler DirectCast(target, System.Windows.Controls.CheckBox).Unchecked, New RoutedEventHandler(AddressOf Me.bzg)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread once every slot is final. It moves the devices into dbu, resets
    ''' selection, rebuilds both filter panels and logs the resulting tree.
    ''' </summary>
    Private Sub OnScanCompleted()
        ' Devices are added in slot order, and slots cleared by a failure are skipped.
        For i As Integer = 0 To Me._devices.Length - 1
            Dim disk As Device = Me._devices(i)
            If disk Is Nothing Then
                Continue For
            End If
            ' Each disk gets its own partition view, filtered by the same bzp handler as the disk
            ' view.
            disk.PartitionsView = New CollectionViewSource() With {.Source = disk.Partitions}
            AddHandler disk.PartitionsView.Filter, AddressOf Me.bzp
            ResourceSet.dbu.Add(disk)
        Next
        Me.bys.__n743d437f4dfc042897081ef6().IsEnabled = True
        Me.bys.__nf6531a91a3a32e0a2b218b87().IsEnabled = True

        ' Every device in dbu is unchecked, including disks added on an earlier pass.
        For Each disk As Device In ResourceSet.dbu
            disk.IsChecked = False
            For Each node As StorageNode In disk.Partitions
                node.IsChecked = False
            Next
        Next
        Me.byu.Clear()
        Me.byv.Clear()
        Me.bzc()
        Me.bzj().Clear()
        Me.bzl().Clear()

        ' Three candidate filters per disk (size, bus type, model) and two per partition (size,
        ' filesystem type).
        Dim diskFilters As New List(Of ez)()
        Dim partitionFilters As New List(Of ez)()
        For Each disk As Device In Me.__n9ae289efd83cb33d3adbe153()
            diskFilters.Add(New ez(Strings2.bia(-1211171409), Strings2.bia(-1211204295), disk.DisplaySize, disk.__n4a2af502859e1395ae2fbd1f()))
            diskFilters.Add(New ez(Strings2.bia(-1211171427), Strings2.bia(-1211171447), disk.BusTypeString, disk.BusTypeString))
            diskFilters.Add(New ez(Strings2.bia(-1211171201), Strings2.bia(-1211207008), disk.DisplayModel, disk.DisplayModel))
            For Each node As StorageNode In disk.Partitions
                partitionFilters.Add(New ez(Strings2.bia(-1211171409), Strings2.bia(-1211204295), node.DisplaySize, node.__n4a2af502859e1395ae2fbd1f()))
                partitionFilters.Add(New ez(Strings2.bia(-1211171222), Strings2.bia(-1211171252), node.FilesystemTypeForFilter, node.FilesystemTypeForFilter))
            Next
        Next
        ' Contains uses ez's Equals, so repeated values collapse only as far as that equality
        ' treats them as equal.
        For Each filter As ez In diskFilters
            If Not Me.bzl().Contains(filter) Then
                Me.bzl().Add(filter)
            End If
        Next
        For Each filter As ez In partitionFilters
            If Not Me.bzj().Contains(filter) Then
                Me.bzj().Add(filter)
            End If
        Next

        Dim filterGrid As Grid = Me.bys.__ndc73386def57932ae6594c75()
        Dim filters As ObservableCollection(Of ez) = Me.bzl()
        filterGrid.RowDefinitions.Clear()
        filterGrid.Children.Clear()
        ' SortedList puts the group headers in key order.
        Dim groups As New SortedList(Of String, List(Of ez))()
        For j As Integer = 0 To filters.Count - 1
            If Not groups.ContainsKey(filters(j).bxa()) Then
                groups(filters(j).bxa()) = New List(Of ez)()
            End If
            groups(filters(j).bxa()).Add(filters(j))
        Next
        ' One row per header plus one per filter; for example, 5 filters in 2 groups need 7 rows.
        For j As Integer = 0 To filters.Count + groups.Count - 1
            filterGrid.RowDefinitions.Add(New RowDefinition())
        Next
        Dim row As Integer = 0
        For Each group As KeyValuePair(Of String, List(Of ez)) In groups
            ' Sorts the checkboxes within a group with ez's default comparer.
            group.Value.Sort()
            Dim header As New System.Windows.Controls.Label() With {.Content = group.Key}
            filterGrid.Children.Add(header)
            Grid.SetRow(header, row)
            row += 1
            For k As Integer = 0 To group.Value.Count - 1
                Dim box As New System.Windows.Controls.CheckBox() With {
                    .Content = group.Value(k).bxc(),
                    .Tag = group.Value(k),
                    .Padding = New Thickness(5, 2, 5, 2),
                    .VerticalAlignment = VerticalAlignment.Center,
                    .VerticalContentAlignment = VerticalAlignment.Center}
                ' Both Checked and Unchecked go to bzn, so every toggle re-runs it; Tag carries
                ' the ez for that handler.
                AddHandler box.Checked, AddressOf Me.bzn
                AddHandler box.Unchecked, AddressOf Me.bzn
                filterGrid.Children.Add(box)
                Grid.SetRow(box, row)
                row += 1
            Next
        Next

        ' The partition panel is built the same way from the bzj list.
        filterGrid = Me.bys.__n682249ba68cb7d1632a76333()
        filters = Me.bzj()
        filterGrid.RowDefinitions.Clear()
        filterGrid.Children.Clear()
        groups = New SortedList(Of String, List(Of ez))()
        For j As Integer = 0 To filters.Count - 1
            If Not groups.ContainsKey(filters(j).bxa()) Then
                groups(filters(j).bxa()) = New List(Of ez)()
            End If
            groups(filters(j).bxa()).Add(filters(j))
        Next
        For j As Integer = 0 To filters.Count + groups.Count - 1
            filterGrid.RowDefinitions.Add(New RowDefinition())
        Next
        row = 0
        For Each group As KeyValuePair(Of String, List(Of ez)) In groups
            group.Value.Sort()
            Dim header As New System.Windows.Controls.Label() With {.Content = group.Key}
            filterGrid.Children.Add(header)
            Grid.SetRow(header, row)
            row += 1
            For k As Integer = 0 To group.Value.Count - 1
                Dim box As New System.Windows.Controls.CheckBox() With {
                    .Content = group.Value(k).bxc(),
                    .Tag = group.Value(k),
                    .Padding = New Thickness(5, 2, 5, 2),
                    .VerticalAlignment = VerticalAlignment.Center,
                    .VerticalContentAlignment = VerticalAlignment.Center}
                AddHandler box.Checked, AddressOf Me.bzn
                AddHandler box.Unchecked, AddressOf Me.bzn
                filterGrid.Children.Add(box)
                Grid.SetRow(box, row)
                row += 1
            Next
        Next

        ' Both drop-down buttons first get their default icons.
        Dim button As Fluent.DropDownButton = Me.bys.__naf849a15217442864b85c65a()
        Dim iconName As String = Strings2.bia(-1211171270)
        Dim icon As New BitmapImage(New Uri(String.Format(Strings2.bia(-1211171319), iconName), UriKind.Absolute))
        button.Icon = icon
        button.LargeIcon = icon
        button = Me.bys.__n18f99d4515dbc858390a1d59()
        iconName = Strings2.bia(-1211171307)
        icon = New BitmapImage(New Uri(String.Format(Strings2.bia(-1211171319), iconName), UriKind.Absolute))
        button.Icon = icon
        button.LargeIcon = icon

        ' Refreshing makes bzp run again over the newly added disks and partitions.
        Me.byy.View.Refresh()
        For Each disk As Device In ResourceSet.dbu
            disk.PartitionsView.View.Refresh()
        Next
        Dim diskFiltered As Boolean = False
        Dim partitionFiltered As Boolean = False
        For Each filter As ez In Me.bzl()
            ' Or, unlike OrElse, calls bxe on every filter; any single True marks the panel as
            ' filtered.
            diskFiltered = diskFiltered Or filter.bxe()
        Next
        For Each filter As ez In Me.bzj()
            partitionFiltered = partitionFiltered Or filter.bxe()
        Next

        button = Me.bys.__naf849a15217442864b85c65a()
        ' A filtered disk panel swaps the button to its alternate icon; the partition button
        ' follows the same rule.
        iconName = CStr(IIf(diskFiltered, Strings2.bia(-1211171107), Strings2.bia(-1211171270)))
        icon = New BitmapImage(New Uri(String.Format(Strings2.bia(-1211171319), iconName), UriKind.Absolute))
        button.Icon = icon
        button.LargeIcon = icon
        button = Me.bys.__n18f99d4515dbc858390a1d59()
        iconName = CStr(IIf(partitionFiltered, Strings2.bia(-1211171145), Strings2.bia(-1211171307)))
        icon = New BitmapImage(New Uri(String.Format(Strings2.bia(-1211171319), iconName), UriKind.Absolute))
        button.Icon = icon
        button.LargeIcon = icon

        DumpDiskTree(False)
        AppContext.ezk.ijj()
        Dim logFormat As String = Strings2.bia(-1211189723)
        ' AppState.dfa receives Int32.MaxValue widened to Long, and its result is logged alongside
        ' Bootstrapper.gwh().
        Dim value As Long = AppState.dfa(2147483647L)
        DiagnosticLog.eyy(logFormat, value.ToString(Strings2.bia(-1211223442)), Bootstrapper.gwh(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

End Class
End Namespace
