' Handles the ribbon commands of a disk-report view. It loads disk image files and probes each
' disk and partition for a known boot-sector layout. It registers the results in the shared
' Catalog, rebuilds the filter grids and drop-down icons, and opens follow-up pages through
' AppShell.ihz.kfj. Every handler works on the ReportWindowBase given to the constructor, mostly
' through its selection collections cta, ctb and cto, its filter-row collections ctr and ctp, and
' the grids and drop-downs on csy. Several handlers contain no logic and only forward their
' arguments to CallRouter.dfy(). Loading runs in a fixed order: probe, cache, gather partitions,
' add to Catalog.ceo, then reset checks and rebuild rows, grids and icons so the views match the
' catalog.
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation

Namespace App
''' <summary>
''' Ribbon view whose only state of its own is the report window it acts on; every handler below
''' reads or changes that window or the shared catalog.
''' </summary>
Public NotInheritable Class MainRibbonView
    Inherits ReportView

    ''' <summary>
    ''' Set once in the constructor and used by every handler without a null check. Some handlers
    ''' test its runtime type (ReadOnlyWorkspace, DiskReportWindow) to choose what to do.
    ''' </summary>
    Private ReadOnly reportWindow As ReportWindowBase

    ''' <summary>
    ''' When subscribe is False, OnStatusChanged is never registered, so the status labels keep
    ''' their designer values for the life of the view.
    ''' </summary>
    Public Sub New(ByVal window As ReportWindowBase, ByVal subscribe As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        reportWindow = window
        If subscribe Then
            ' Registers OnStatusChanged with StatusService.fnp; the handler has the (Object,
            ' EventArgs) shape that fnp receives.
            StatusService.fnp(AddressOf OnStatusChanged)
        End If
    End Sub

    ''' <summary>
    ''' Ignores sender and e and pulls every shown value fresh from StatusService on each
    ''' notification, so the labels always reflect the service's current values rather than anything
    ''' carried by the event.
    ''' </summary>
    Private Sub OnStatusChanged(ByVal sender As Object, ByVal e As EventArgs)
        TitleLabel.Content = StatusService.fnz()
        StatusLabel.Content = StatusService.foc()
        ' The four Visibility values come straight from the service, so each element is shown or
        ' hidden independently of the others.
        StatusLabel.Visibility = StatusService.fod()
        FooterText.Visibility = StatusService.foe()
        DetailText.Visibility = StatusService.fof()
        InfoText.Visibility = StatusService.foi()
    End Sub

    ''' <summary>
    ''' Has no logic of its own. The view, sender and event arguments are packed into an array and
    ''' passed to CallRouter.dfy().bba, together with the stream from CallRouter.dfz() and an empty
    ''' string; whatever bba does is this click's behaviour.
    ''' </summary>
    Private Sub AddImageButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' An upper bound of 2 gives three slots: the view, the sender and the event arguments.
        Dim arguments(2) As Object
        arguments(0) = Me
        arguments(1) = sender
        arguments(2) = e
        CallRouter.dfy().bba(CallRouter.dfz(), "", arguments)
    End Sub

    ''' <summary>
    ''' Forwards exactly as AddImageButton_Click does, with the same empty string, so sender is the
    ''' only argument that differs between the two buttons.
    ''' </summary>
    Private Sub RemoveButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim arguments(2) As Object
        arguments(0) = Me
        arguments(1) = sender
        arguments(2) = e
        CallRouter.dfy().bba(CallRouter.dfz(), "", arguments)
    End Sub

    ''' <summary>
    ''' Forwards through bbo instead of bba because a value is expected back. CLng turns a Nothing
    ''' result into 0 and throws on a result that cannot be converted to a number.
    ''' </summary>
    Private Function MapDiskOffset(ByVal source As Disk, ByVal offset As Long) As Long
        Dim arguments(2) As Object
        arguments(0) = Me
        arguments(1) = source
        arguments(2) = offset
        Return CLng(CallRouter.dfy().bbo(CallRouter.dfz(), "", arguments))
    End Function

    ''' <summary>
    ''' Friend, so other code in the assembly can build entries too. The result of bbo goes through
    ''' DirectCast, so it must be a Disk or Nothing; the callers treat Nothing as a failure.
    ''' </summary>
    Friend Function CreateDiskEntry(ByVal path As String, ByVal kind As Disks.DiskKind, ByVal source As Disk) As Disk
        Dim arguments(3) As Object
        arguments(0) = Me
        arguments(1) = path
        arguments(2) = kind
        arguments(3) = source
        Return DirectCast(CallRouter.dfy().bbo(CallRouter.dfz(), "", arguments), Disk)
    End Function

    ''' <summary>
    ''' Emulates ByRef through the argument array. source and path go in at slots 4 and 5, and
    ''' whatever the invoked code leaves in those slots is copied back to the caller. Unlike the
    ''' other forwarders, it passes a non-empty string to bbo.
    ''' </summary>
    Private Function PromptForTarget(ByVal caption As String, ByVal description As String, ByVal filter As String, ByRef source As Disk, ByRef path As String) As Boolean
        Dim arguments(5) As Object
        arguments(0) = Me
        arguments(1) = caption
        arguments(2) = description
        arguments(3) = filter
        arguments(4) = source
        arguments(5) = path
        ' invoker and code are fetched before the Try, so an exception from dfy or dfz skips the
        ' copy-back in the Finally.
        Dim invoker As PluginInvoker = CallRouter.dfy()
        Dim code As IO.Stream = CallRouter.dfz()
        Try
            Return CBool(invoker.bbo(code, "/2&V/2CU*e", arguments))
        Finally
            ' Runs even when bbo throws, so the caller's variables receive whatever was stored in
            ' the slots before the failure. A slot holding another type makes DirectCast throw
            ' here.
            source = DirectCast(arguments(4), Disk)
            path = DirectCast(arguments(5), String)
        End Try
    End Function

    ''' <summary>
    ''' Creates a RECOVERY entry for a disk the user picks and opens a page for it.
    ''' source.DisplayName below relies on PromptForTarget having set source whenever it returns
    ''' True.
    ''' </summary>
    Private Sub RecoveryMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162044462))

        ' Logs the disk tree first, telling LogDiskTree whether the window is a ReadOnlyWorkspace.
        DiskReportWindow.LogDiskTree(TypeOf reportWindow Is ReadOnlyWorkspace)

        Dim source As Disk = Nothing
        Dim path As String = String.Empty
        If PromptForTarget(StringTable.afu(-162044435), StringTable.afu(-162044660), StringTable.afu(-162044604), source, path) Then
            ' A Nothing result means no entry was made, and the click ends without a message.
            Dim created As Disk = CreateDiskEntry(path, Disks.DiskKind.RECOVERY, source)
            If created IsNot Nothing Then
                ' The page title is a format string filled with the source disk's name, and the
                ' page object is built from both the source and the new disk. kfj receives True,
                ' True and Nothing as its last three arguments here and in most other page-opening
                ' handlers.
                AppShell.ihz.kfj(String.Format(StringTable.afu(-162044591), source.DisplayName), New dje_zY9J32JRHGVW289RPHACH93R9X28N3KSRVX_ejd(source, created), True, True, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as RecoveryMenu_Click with DiskKind.MBR, plus a size guard on the chosen source
    ''' before anything is created.
    ''' </summary>
    Private Sub MbrMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162044569))

        DiskReportWindow.LogDiskTree(TypeOf reportWindow Is ReadOnlyWorkspace)

        Dim source As Disk = Nothing
        Dim path As String = String.Empty
        If PromptForTarget(StringTable.afu(-162039166), StringTable.afu(-162039135), StringTable.afu(-162039079), source, path) Then
            ' 2199023255552 is 2^41 bytes (2 TiB). A larger size value gets an error box with a
            ' Hand icon and nothing is created; a source of exactly 2^41 bytes passes.
            If source.__nec427c2c4bbc82c9853bd191() > 2199023255552L Then
                MessageBox.Show(StringTable.afu(-162039066), StringTable.afu(-162028678), MessageBoxButton.OK, MessageBoxImage.Hand)
                Return
            End If
            Dim created As Disk = CreateDiskEntry(path, Disks.DiskKind.MBR, source)
            If created IsNot Nothing Then
                AppShell.ihz.kfj(String.Format(StringTable.afu(-162044591), source.DisplayName), New dje_zY9J32JRHGVW289RPHACH93R9X28N3KSRVX_ejd(source, created), True, True, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as RecoveryMenu_Click with DiskKind.EMERGENCY. It skips the LogDiskTree call and
    ''' passes the currently selected item of AppShell.ihz's list as kfj's last argument instead of
    ''' Nothing.
    ''' </summary>
    Private Sub EmergencyMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162039283))

        Dim source As Disk = Nothing
        Dim path As String = String.Empty
        If PromptForTarget(StringTable.afu(-162039249), StringTable.afu(-162039219), StringTable.afu(-162038902), source, path) Then
            Dim created As Disk = CreateDiskEntry(path, Disks.DiskKind.EMERGENCY, source)
            If created IsNot Nothing Then
                AppShell.ihz.kfj(String.Format(StringTable.afu(-162044591), source.DisplayName), New dje_zY9J32JRHGVW289RPHACH93R9X28N3KSRVX_ejd(source, created), True, True, AppShell.ihz.__nf1853a7935b8aaf03228f144.SelectedItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets LoadButton_Click reject a file that starts like a JPEG image. Only sources of runtime
    ''' type aca whose size value is at most 536870912 bytes (2^29, 512 MiB) are read at all; any
    ''' other source returns False without a read.
    ''' </summary>
    Private Shared Function IsJpegImage(ByVal source As Disk) As Boolean
        If Not TypeOf source Is aca Then
            Return False
        End If
        If source.__nec427c2c4bbc82c9853bd191() > 536870912L Then
            Return False
        End If
        ' header(10) allocates 11 bytes, but only the first three are examined.
        Dim header(10) As Byte
        source.iky(0L, header, header.Length, 0, 0)
        ' FF D8 FF is the JPEG start-of-image marker followed by the next marker's prefix. Any
        ' mismatch returns False, so a file starting FF D8 00 is not treated as an image.
        If header(0) <> &HFF Then
            Return False
        End If
        If header(1) <> &HD8 Then
            Return False
        End If
        If header(2) <> &HFF Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Loads one or more disk image files, probes each disk and each of its partitions for a
    ''' filesystem, and adds the disks to Catalog.ceo. It then rebuilds every filter row, grid and
    ''' icon of reportWindow from the whole catalog. Files that fail to open or look like images are
    ''' skipped, and added becomes True once any file gets past those checks.
    ''' </summary>
    Private Sub LoadButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162038890))
        Dim loadedDisk As Disk
        Dim filter As String = String.Empty
        ' The dialog filter differs when a debugger is attached. filter starts empty, so the +=
        ' only assigns one of the two strings.
        If Debugger.IsAttached Then
            filter += StringTable.afu(-162038871)
        Else
            filter += StringTable.afu(-162038975)
        End If
        Dim fileNames As String()
        ' When abh.iet holds a path, that single file is loaded and no dialog is shown.
        If abh.iet Is Nothing Then
            Dim dialog As New Microsoft.Win32.OpenFileDialog
            dialog.Filter = filter
            dialog.Title = StringTable.afu(-162039627)
            dialog.Multiselect = True
            ' ShowDialog returns Nullable(Of Boolean), and Equals(True) is False for both False
            ' and Nothing, so closing the dialog counts as a cancel. A cancel returns before any
            ' catalog or grid change.
            If Not dialog.ShowDialog().Equals(True) Then
                Logger.fem(StringTable.afu(-162039601))
                Exit Sub
            End If
            fileNames = dialog.FileNames
        Else
            fileNames = New String() {abh.iet}
        End If
        Dim added As Boolean = False
        Dim target As Disk
        Dim buffer As Byte()
        ' Each file is handled on its own; a file for which Disks.gqk returns Nothing is skipped
        ' without a message.
        For fileIndex As Integer = 0 To fileNames.Length - 1
            loadedDisk = Disks.gqk(fileNames(fileIndex))

            If loadedDisk IsNot Nothing Then
                ' Image-like files get a warning naming the file and are not added to the catalog.
                If IsJpegImage(loadedDisk) Then
                    MessageBox.Show(StringTable.afu(-162039580) & Environment.NewLine & Environment.NewLine & String.Format(StringTable.afu(-162039414), fileNames(fileIndex)), StringTable.afu(-162028678), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Else
                    ' added is set before probing, so a file counts as added even when no
                    ' filesystem is recognised on it.
                    added = True
                    target = loadedDisk
                    ' New Byte(131071) has 131072 elements (128 KiB). Every probe below reads only
                    ' inside this first block, so any probe offset plus its field width must stay
                    ' below 131072.
                    buffer = New Byte(131071) {}
                    target.iky(0L, buffer, buffer.Length, 0, 0)
                    ' The probes run in a fixed order, and each one runs only while found is still
                    ' False. First comes a signature at 54, then a signature at 82, then a
                    ' signature at 3 with 64-bit fields, then a header searched at three offsets,
                    ' then a BootRecord at 1024, and last a two-part check through a header
                    ' offset. A match stores its description object in target.ikn, and the Finally
                    ' logs the outcome in every case.
                    Try
                        Dim found As Boolean = False
                        ' Eight ASCII bytes at offset 54, trimmed of surrounding spaces, are
                        ' compared with two accepted strings.
                        Dim signature As String = Encoding.ASCII.GetString(buffer, 54, 8).Trim()
                        ' And evaluates both comparisons, and the probe matches when the signature
                        ' equals either string. gzs is then set to the first accepted string,
                        ' whichever one matched.
                        If signature <> StringTable.afu(-162013004) And signature <> StringTable.afu(-162010808) Then
                            found = False
                        Else
                            Dim fat As New FatVolume()
                            fat.haa(16)
                            fat.gzs = StringTable.afu(-162013004)
                            ' ikn is assigned before its fields are filled, so if a later read
                            ' throws, the Finally still finds and logs a partly filled object.
                            target.ikn = fat
                            ' buffer(13) is a single Byte, so this value lies between 0 and 255.
                            fat.gnp(buffer(13))
                            fat.gwk(BitConverter.ToUInt16(buffer, 11))
                            fat.gnn(Encoding.ASCII.GetString(buffer, 3, 8).Trim())
                            With fat
                                .gzt = BitConverter.ToUInt16(buffer, 14)
                                ' A 16-bit value of 0 at offset 22 falls back to the 32-bit value
                                ' at offset 36; the FAT layout uses the wider field when the
                                ' narrow one is zero.
                                .gzu = BitConverter.ToUInt16(buffer, 22)
                                If .gzu = 0 Then
                                    .gzu = BitConverter.ToUInt32(buffer, 36)
                                End If
                                .gzv = buffer(16)
                                ' Same fallback for the value at offset 19: when gwh() reads back
                                ' 0, the 32-bit value at offset 32 is used instead.
                                .gwi(BitConverter.ToUInt16(buffer, 19))
                                If .gwh() = 0 Then
                                    .gwi(BitConverter.ToUInt32(buffer, 32))
                                End If
                                ' The root directory size in bytes is the entry count at offset 17
                                ' times 32 bytes per entry. For 512 entries that is 16384, which
                                ' DiskMath.cwh combines with gwj() to give rootSectors.
                                Dim rootSectors As Long = DiskMath.cwh(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, .gwj())
                                ' hac receives gwj() times the value read from offset 14.
                                .hac(.gwj() * .gzt)
                                ' gwg = gwj() × (gzt + gzv × gzu) + rootSectors − 2 × gnu(). With
                                ' gwj() = 512, gzt = 1, gzv = 2 and gzu = 200, the first term is
                                ' 512 × 401 = 205312. Subtracting two gnu() units matches FAT
                                ' numbering its first data cluster as 2.
                                .gwg = .gwj() * (.gzt + .gzv * .gzu) + rootSectors - 2L * .gnu()
                            End With
                            ' The 32-bit value at 39 and the 11-character string at 43 are read
                            ' only in this branch; the second probe reads the same kinds of fields
                            ' at 67 and 71.
                            fat.gnr(BitConverter.ToUInt32(buffer, 39))
                            fat.gnt(Encoding.ASCII.GetString(buffer, 43, 11).Trim())
                            ' The entry count is read again as a Long. When it is 0, the loop
                            ' below runs no times and gzw keeps whatever value it had.
                            Dim rootEntries As Long = BitConverter.ToUInt16(buffer, 17)
                            ' rootStart equals the first term of gwg, and root entry k is read at
                            ' rootStart + 32 × k.
                            Dim rootStart As Long = fat.gwj() * (fat.gzt + fat.gzv * fat.gzu)
                            ' A HashSet keeps each value returned by cjh once, so entries that map
                            ' to the same value add a single element, and gzw does not preserve
                            ' entry order.
                            Dim clusters As New HashSet(Of Long)
                            For entryIndex As Long = 0L To rootEntries - 1L
                                ' Every 32-byte slot is passed to DiskReader.cjh together with gwg
                                ' and gnu(); 512 entries make 512 calls.
                                clusters.Add(DiskReader.cjh(rootStart + 32L * entryIndex, fat.gwg, fat.gnu()))
                            Next
                            ' gzw is set only when at least one value was collected.
                            If clusters.Count > 0 Then
                                fat.gzw = clusters.ToArray()
                            End If
                            found = True
                        End If

                        If Not found Then
                            ' Second probe: eight trimmed ASCII bytes at offset 82 against a
                            ' single accepted string.
                            If Encoding.ASCII.GetString(buffer, 82, 8).Trim() <> StringTable.afu(-162012992) Then
                                found = False
                            Else
                                Dim fat As New FatVolume()
                                ' The geometry reads repeat those of the first probe. This branch
                                ' differs in reading the header fields at 67, 71 and 44 and in
                                ' skipping the root-entry scan.
                                fat.haa(32)
                                fat.gzs = StringTable.afu(-162012992)
                                target.ikn = fat
                                fat.gnp(buffer(13))
                                fat.gwk(BitConverter.ToUInt16(buffer, 11))
                                fat.gnn(Encoding.ASCII.GetString(buffer, 3, 8).Trim())
                                With fat
                                    .gzt = BitConverter.ToUInt16(buffer, 14)
                                    .gzu = BitConverter.ToUInt16(buffer, 22)
                                    If .gzu = 0 Then
                                        .gzu = BitConverter.ToUInt32(buffer, 36)
                                    End If
                                    .gzv = buffer(16)
                                    .gwi(BitConverter.ToUInt16(buffer, 19))
                                    If .gwh() = 0 Then
                                        .gwi(BitConverter.ToUInt32(buffer, 32))
                                    End If
                                    Dim rootSectors As Long = DiskMath.cwh(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, .gwj())
                                    .hac(.gwj() * .gzt)
                                    .gwg = .gwj() * (.gzt + .gzv * .gzu) + rootSectors - 2L * .gnu()
                                End With
                                ' The 32-bit value at 67 and the 11-character string at 71 replace
                                ' the ones at 39 and 43, and hae gets the 32-bit value at 44.
                                fat.gnr(BitConverter.ToUInt32(buffer, 67))
                                fat.gnt(Encoding.ASCII.GetString(buffer, 71, 11).Trim())
                                fat.hae(BitConverter.ToUInt32(buffer, 44))
                                found = True
                            End If
                        End If

                        If Not found Then
                            ' Third probe: the trimmed eight characters at offset 3 against one
                            ' accepted string. On a match, an ExtVolume is filled from the 64-bit
                            ' values at 40, 48 and 56 and the 32-bit value at 72.
                            If Encoding.ASCII.GetString(buffer, 3, 8).Trim() <> StringTable.afu(-162011434) Then
                                found = False
                            Else
                                Dim volume As New ExtVolume()
                                target.ikn = volume
                                ' gnp first receives the raw byte at 13, then is overwritten below
                                ' once that byte has been decoded.
                                volume.gnp(buffer(13))
                                volume.gwk(BitConverter.ToUInt16(buffer, 11))
                                volume.gnn(Encoding.ASCII.GetString(buffer, 3, 8).Trim())
                                volume.gwi(BitConverter.ToInt64(buffer, 40))
                                volume.gmy(BitConverter.ToInt64(buffer, 48))
                                volume.gna(BitConverter.ToInt64(buffer, 56))
                                volume.gnr(BitConverter.ToUInt32(buffer, 72))
                                Dim sectorsPerCluster As Integer = buffer(13)
                                ' A byte b up to 128 is used as it is. A larger byte is read as a
                                ' negative exponent, 1 << (256 − b): for b = 244 (0xF4) that is 1
                                ' << 12 = 4096.
                                If sectorsPerCluster <= 128 Then
                                    volume.gnp(sectorsPerCluster)
                                Else
                                    volume.gnp(1 << -(sectorsPerCluster - 256))
                                End If
                                found = True
                            End If
                        End If

                        If Not found Then
                            ' Fourth probe: the header is looked for at offset 0, then 6144, then
                            ' 49152, each time comparing the trimmed eight characters at offset +
                            ' 3. The first hit fixes offset for every read below, and the highest
                            ' byte read is at 49152 + 109, inside the buffer.
                            Dim offset As Integer = 0
                            Dim hasHeader As Boolean = True
                            If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> StringTable.afu(-162011421) Then
                                offset = 6144
                                If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> StringTable.afu(-162011421) Then
                                    offset = 49152
                                    If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> StringTable.afu(-162011421) Then
                                        hasHeader = False
                                    End If
                                End If
                            End If
                            If Not hasHeader Then
                                found = False
                            Else
                                Dim volume As New FatVolume()
                                volume.haa(32)
                                ' gzs gets a string that differs from both FAT probes, although
                                ' the object is again a FatVolume with haa(32).
                                volume.gzs = StringTable.afu(-162036161)
                                target.ikn = volume
                                ' The bytes at offset + 108 and offset + 109 are exponents of two.
                                ' A byte of 9 gives gwk 1 << 9 = 512, and a byte of 3 gives gnp 8.
                                volume.gwk(1 << buffer(offset + 108))
                                volume.gwi(BitConverter.ToInt64(buffer, offset + 72))
                                ' hac and gwg come from 32-bit counts at offset + 80 and offset +
                                ' 88 scaled by gwj(), and gwg again steps back two gnu() units.
                                ' CLng before the multiply keeps the product in 64 bits.
                                volume.hac(CLng(BitConverter.ToUInt32(buffer, offset + 80)) * volume.gwj())
                                volume.gnp(1 << buffer(offset + 109))
                                volume.gwg = CLng(BitConverter.ToUInt32(buffer, offset + 88)) * volume.gwj() - 2L * volume.gnu()
                                volume.hae(BitConverter.ToUInt32(buffer, offset + 96))
                                volume.gnr(BitConverter.ToUInt32(buffer, offset + 100))
                                found = True
                            End If
                        End If

                        If Not found Then
                            ' Fifth probe: DiskReader.cjc maps a BootRecord from the buffer at
                            ' 1024, and dbj() decides whether it counts as a match. Three of its
                            ' values are then copied into a DataHeader.
                            Dim record As DiskLayouts.BootRecord = Nothing
                            DiskReader.cjc(Of DiskLayouts.BootRecord)(buffer, 1024L, record)
                            If Not record.dbj() Then
                                found = False
                            Else
                                Dim dataHeader As New DataHeader()
                                dataHeader.gew = record.dbg()
                                dataHeader.gex = record.dbe()
                                dataHeader.gey = record.dbp()
                                target.ikn = dataHeader
                                found = True
                            End If
                        End If

                        If Not found Then
                            Try
                                ' Last probe: the first four ASCII bytes must equal one string,
                                ' and a second four-byte string must appear at a position read
                                ' from bytes 102 and 103.
                                If Encoding.ASCII.GetString(buffer, 0, 4) <> StringTable.afu(-162011409) Then
                                    found = False
                                Else
                                    ' Bytes 102 and 103 form a big-endian 16-bit number that is
                                    ' doubled, so 0x01 0x00 gives 256 and the second check reads
                                    ' at 512. The largest value, 0xFFFF, gives 131070, and reading
                                    ' four bytes there runs past the buffer; the Catch turns that
                                    ' exception into no match.
                                    Dim headerOffset As Long = 2L * ((CInt(buffer(102)) << 8) Or buffer(103))
                                    If Encoding.ASCII.GetString(buffer, CInt(headerOffset), 4) <> StringTable.afu(-162011404) Then
                                        found = False
                                    Else
                                        ' ContainerInfo gets no fields here; only its presence and
                                        ' its ToString and gwm output reach the log.
                                        target.ikn = New ContainerInfo()
                                        found = True
                                    End If
                                End If
                            Catch ex As Exception
                                found = False
                            End Try
                        End If
                    Finally
                        ' Runs after every probe attempt, including one that threw. The lines are
                        ' written under a lock on SharedState.dfv, so a header line and its
                        ' key/value lines stay together for writers that take the same lock.
                        If target.ikn IsNot Nothing Then
                            SyncLock SharedState.dfv
                                Logger.fem(StringTable.afu(-162012810), target.DisplayName, target.ikn.ToString())
                                For Each pair As KeyValuePair(Of String, String) In target.ikn.gwm()
                                    Logger.fem(StringTable.afu(-162011511), pair.Key, pair.Value)
                                Next
                            End SyncLock
                        Else
                            ' ikn is Nothing, so only the disk's name is logged.
                            Logger.fem(StringTable.afu(-162011489), target.DisplayName)
                        End If
                    End Try
                    ' The disk is cached before its partitions are listed; each partition is
                    ' cached separately below.
                    Cache.cfa(loadedDisk)

                    ' DiskGroup.esn fills partitions for this disk; the Nothing and False
                    ' arguments are passed as they are.
                    Dim partitions As New List(Of Partition)
                    DiskGroup.esn(loadedDisk, Nothing, partitions, False)
                    ' If the whole disk held a recognised filesystem, a PartitionWrapper around it
                    ' is appended, so that volume appears in the partition list alongside the real
                    ' partitions.
                    If loadedDisk.ikn IsNot Nothing Then
                        partitions.Add(New PartitionWrapper(loadedDisk))
                    End If
                    ' Each partition, the wrapper included, gets a fresh 128 KiB buffer read from
                    ' its own offset 0 and goes through the same six probes. Partition is
                    ' assignable to Disk, so target serves both cases.
                    For Each part As Partition In partitions
                        target = part
                        buffer = New Byte(131071) {}
                        target.iky(0L, buffer, buffer.Length, 0, 0)
                        Try
                            Dim found As Boolean = False
                            ' First partition probe; a match stores its object on the partition,
                            ' not on loadedDisk.
                            Dim signature As String = Encoding.ASCII.GetString(buffer, 54, 8).Trim()
                            If signature <> StringTable.afu(-162013004) And signature <> StringTable.afu(-162010808) Then
                                found = False
                            Else
                                Dim fat As New FatVolume()
                                fat.haa(16)
                                fat.gzs = StringTable.afu(-162013004)
                                ' As on the disk, ikn is set before its fields, so a partly filled
                                ' object can reach the log.
                                target.ikn = fat
                                fat.gnp(buffer(13))
                                fat.gwk(BitConverter.ToUInt16(buffer, 11))
                                fat.gnn(Encoding.ASCII.GetString(buffer, 3, 8).Trim())
                                With fat
                                    .gzt = BitConverter.ToUInt16(buffer, 14)
                                    .gzu = BitConverter.ToUInt16(buffer, 22)
                                    If .gzu = 0 Then
                                        .gzu = BitConverter.ToUInt32(buffer, 36)
                                    End If
                                    .gzv = buffer(16)
                                    .gwi(BitConverter.ToUInt16(buffer, 19))
                                    If .gwh() = 0 Then
                                        .gwi(BitConverter.ToUInt32(buffer, 32))
                                    End If
                                    Dim rootSectors As Long = DiskMath.cwh(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, .gwj())
                                    .hac(.gwj() * .gzt)
                                    ' Same formula as on the disk, with every count taken from the
                                    ' partition's own buffer, so the result is relative to the
                                    ' partition's offset 0.
                                    .gwg = .gwj() * (.gzt + .gzv * .gzu) + rootSectors - 2L * .gnu()
                                End With
                                fat.gnr(BitConverter.ToUInt32(buffer, 39))
                                fat.gnt(Encoding.ASCII.GetString(buffer, 43, 11).Trim())
                                Dim rootEntries As Long = BitConverter.ToUInt16(buffer, 17)
                                Dim rootStart As Long = fat.gwj() * (fat.gzt + fat.gzv * fat.gzu)
                                Dim clusters As New HashSet(Of Long)
                                For entryIndex As Long = 0L To rootEntries - 1L
                                    ' The root-entry scan uses this partition's rootStart and gwg.
                                    clusters.Add(DiskReader.cjh(rootStart + 32L * entryIndex, fat.gwg, fat.gnu()))
                                Next
                                If clusters.Count > 0 Then
                                    fat.gzw = clusters.ToArray()
                                End If
                                found = True
                            End If

                            If Not found Then
                                ' Second partition probe, run only when the first found nothing.
                                If Encoding.ASCII.GetString(buffer, 82, 8).Trim() <> StringTable.afu(-162012992) Then
                                    found = False
                                Else
                                    Dim fat As New FatVolume()
                                    fat.haa(32)
                                    fat.gzs = StringTable.afu(-162012992)
                                    target.ikn = fat
                                    fat.gnp(buffer(13))
                                    fat.gwk(BitConverter.ToUInt16(buffer, 11))
                                    fat.gnn(Encoding.ASCII.GetString(buffer, 3, 8).Trim())
                                    With fat
                                        .gzt = BitConverter.ToUInt16(buffer, 14)
                                        .gzu = BitConverter.ToUInt16(buffer, 22)
                                        If .gzu = 0 Then
                                            .gzu = BitConverter.ToUInt32(buffer, 36)
                                        End If
                                        .gzv = buffer(16)
                                        .gwi(BitConverter.ToUInt16(buffer, 19))
                                        If .gwh() = 0 Then
                                            .gwi(BitConverter.ToUInt32(buffer, 32))
                                        End If
                                        Dim rootSectors As Long = DiskMath.cwh(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, .gwj())
                                        .hac(.gwj() * .gzt)
                                        .gwg = .gwj() * (.gzt + .gzv * .gzu) + rootSectors - 2L * .gnu()
                                    End With
                                    fat.gnr(BitConverter.ToUInt32(buffer, 67))
                                    fat.gnt(Encoding.ASCII.GetString(buffer, 71, 11).Trim())
                                    fat.hae(BitConverter.ToUInt32(buffer, 44))
                                    found = True
                                End If
                            End If

                            If Not found Then
                                If Encoding.ASCII.GetString(buffer, 3, 8).Trim() <> StringTable.afu(-162011434) Then
                                    found = False
                                Else
                                    Dim volume As New ExtVolume()
                                    target.ikn = volume
                                    volume.gnp(buffer(13))
                                    volume.gwk(BitConverter.ToUInt16(buffer, 11))
                                    volume.gnn(Encoding.ASCII.GetString(buffer, 3, 8).Trim())
                                    volume.gwi(BitConverter.ToInt64(buffer, 40))
                                    volume.gmy(BitConverter.ToInt64(buffer, 48))
                                    volume.gna(BitConverter.ToInt64(buffer, 56))
                                    volume.gnr(BitConverter.ToUInt32(buffer, 72))
                                    Dim sectorsPerCluster As Integer = buffer(13)
                                    ' Same decoding of byte 13 as on the disk: 246 gives 1 << 10 =
                                    ' 1024.
                                    If sectorsPerCluster <= 128 Then
                                        volume.gnp(sectorsPerCluster)
                                    Else
                                        volume.gnp(1 << -(sectorsPerCluster - 256))
                                    End If
                                    found = True
                                End If
                            End If

                            If Not found Then
                                Dim offset As Integer = 0
                                Dim hasHeader As Boolean = True
                                ' The header search at 0, 6144 and 49152 now runs inside the
                                ' partition's buffer.
                                If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> StringTable.afu(-162011421) Then
                                    offset = 6144
                                    If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> StringTable.afu(-162011421) Then
                                        offset = 49152
                                        If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> StringTable.afu(-162011421) Then
                                            hasHeader = False
                                        End If
                                    End If
                                End If
                                If Not hasHeader Then
                                    found = False
                                Else
                                    Dim volume As New FatVolume()
                                    volume.haa(32)
                                    volume.gzs = StringTable.afu(-162036161)
                                    target.ikn = volume
                                    volume.gwk(1 << buffer(offset + 108))
                                    volume.gwi(BitConverter.ToInt64(buffer, offset + 72))
                                    volume.hac(CLng(BitConverter.ToUInt32(buffer, offset + 80)) * volume.gwj())
                                    volume.gnp(1 << buffer(offset + 109))
                                    volume.gwg = CLng(BitConverter.ToUInt32(buffer, offset + 88)) * volume.gwj() - 2L * volume.gnu()
                                    volume.hae(BitConverter.ToUInt32(buffer, offset + 96))
                                    volume.gnr(BitConverter.ToUInt32(buffer, offset + 100))
                                    found = True
                                End If
                            End If

                            If Not found Then
                                Dim record As DiskLayouts.BootRecord = Nothing
                                DiskReader.cjc(Of DiskLayouts.BootRecord)(buffer, 1024L, record)
                                ' BootRecord probe at 1024 on the partition.
                                If Not record.dbj() Then
                                    found = False
                                Else
                                    Dim dataHeader As New DataHeader()
                                    dataHeader.gew = record.dbg()
                                    dataHeader.gex = record.dbe()
                                    dataHeader.gey = record.dbp()
                                    target.ikn = dataHeader
                                    found = True
                                End If
                            End If

                            If Not found Then
                                Try
                                    If Encoding.ASCII.GetString(buffer, 0, 4) <> StringTable.afu(-162011409) Then
                                        found = False
                                    Else
                                        ' The doubled offset from bytes 102 and 103 again; an
                                        ' out-of-range position is caught and counts as no match.
                                        Dim headerOffset As Long = 2L * ((CInt(buffer(102)) << 8) Or buffer(103))
                                        If Encoding.ASCII.GetString(buffer, CInt(headerOffset), 4) <> StringTable.afu(-162011404) Then
                                            found = False
                                        Else
                                            target.ikn = New ContainerInfo()
                                            found = True
                                        End If
                                    End If
                                Catch ex As Exception
                                    found = False
                                End Try
                            End If
                        Finally
                            ' The partition's result is logged under the same lock as the disk's.
                            If target.ikn IsNot Nothing Then
                                SyncLock SharedState.dfv
                                    Logger.fem(StringTable.afu(-162012810), target.DisplayName, target.ikn.ToString())
                                    For Each pair As KeyValuePair(Of String, String) In target.ikn.gwm()
                                        Logger.fem(StringTable.afu(-162011511), pair.Key, pair.Value)
                                    Next
                                End SyncLock
                            Else
                                Logger.fem(StringTable.afu(-162011489), target.DisplayName)
                            End If
                        End Try
                        ' Partitions are added in the order they were listed, so the wrapper, if
                        ' any, comes last.
                        Cache.cfa(part)
                        loadedDisk.Partitions.Add(part)
                    Next
                    ' The view is created only after every partition is in place and wraps the
                    ' same collection, so later changes to Partitions show through it.
                    loadedDisk.PartitionsView = New CollectionViewSource With {.Source = loadedDisk.Partitions}
                    ' From here the disk is visible to every loop below that walks Catalog.ceo.
                    Catalog.ceo.Add(loadedDisk)
                    Logger.fem(StringTable.afu(-162039373), loadedDisk.DisplayName)
                    For partitionIndex As Integer = 0 To loadedDisk.Partitions.Count - 1
                        Logger.fem(StringTable.afu(-162039341), loadedDisk.Partitions(partitionIndex).DisplayName)
                    Next
                    ' reportWindow.ctv becomes the filter of this disk's partition view; the
                    ' Refresh calls further down apply it.
                    AddHandler loadedDisk.PartitionsView.Filter, AddressOf reportWindow.ctv
                End If
            End If
        Next
        ' Everything from here runs once per click, after all files, and rebuilds state for the
        ' whole catalog. Every disk and partition is unchecked and the selection collections are
        ' cleared, so no earlier selection survives a load.
        For Each catalogDisk As Disk In Catalog.ceo
            catalogDisk.IsChecked = False
            For Each catalogPart As Partition In catalogDisk.Partitions
                catalogPart.IsChecked = False
            Next
        Next
        reportWindow.cta.Clear()
        reportWindow.ctb.Clear()
        ' cti() runs between clearing the selections and clearing the filter rows.
        reportWindow.cti()
        reportWindow.ctp.Clear()
        reportWindow.ctr.Clear()
        ' Filter rows are rebuilt from GetDisks(): three per disk and two per partition. Two disks
        ' with one partition each give 6 disk rows and 4 partition rows before duplicates are
        ' dropped.
        Dim diskRows As New List(Of InfoRow)
        Dim partitionRows As New List(Of InfoRow)
        For Each listedDisk As Disk In reportWindow.GetDisks()
            ' Each InfoRow gets two fixed strings, a shown text and a value; for size rows the
            ' value is the raw size from __nec427c2c4bbc82c9853bd191, and the text is DisplaySize.
            diskRows.Add(New InfoRow(StringTable.afu(-162093118), StringTable.afu(-162019548), listedDisk.DisplaySize, listedDisk.__nec427c2c4bbc82c9853bd191()))
            diskRows.Add(New InfoRow(StringTable.afu(-162093104), StringTable.afu(-162093084), listedDisk.BusTypeString, listedDisk.BusTypeString))
            diskRows.Add(New InfoRow(StringTable.afu(-162093070), StringTable.afu(-162021132), listedDisk.DisplayModel, listedDisk.DisplayModel))
            For Each listedPart As Partition In listedDisk.Partitions
                partitionRows.Add(New InfoRow(StringTable.afu(-162093118), StringTable.afu(-162019548), listedPart.DisplaySize, listedPart.__nec427c2c4bbc82c9853bd191()))
                partitionRows.Add(New InfoRow(StringTable.afu(-162093305), StringTable.afu(-162093279), listedPart.FilesystemTypeForFilter, listedPart.FilesystemTypeForFilter))
            Next
        Next
        ' Contains uses InfoRow's equality, so rows that InfoRow considers equal are kept only
        ' once.
        For Each row As InfoRow In diskRows
            If Not reportWindow.ctr.Contains(row) Then
                reportWindow.ctr.Add(row)
            End If
        Next
        For Each row As InfoRow In partitionRows
            If Not reportWindow.ctp.Contains(row) Then
                reportWindow.ctp.Add(row)
            End If
        Next
        ' TreeGrid gets one header Label per group key, with a CheckBox for each row under it.
        ' Groups are keyed by gro() in a SortedList, so headers appear in the sorted order of
        ' their keys, not in insertion order.
        Dim targetGrid As Grid = reportWindow.csy.TreeGrid
        Dim rows As ObservableCollection(Of InfoRow) = reportWindow.ctr
        targetGrid.RowDefinitions.Clear()
        targetGrid.Children.Clear()
        Dim groups As New SortedList(Of String, List(Of InfoRow))
        For rowIndex As Integer = 0 To rows.Count - 1
            If Not groups.ContainsKey(rows(rowIndex).gro()) Then
                groups(rows(rowIndex).gro()) = New List(Of InfoRow)
            End If
            groups(rows(rowIndex).gro()).Add(rows(rowIndex))
        Next
        ' One RowDefinition is added per header and one per row. For example, 5 rows in 2 groups
        ' give 7 definitions; if the first group holds 3 rows, its header sits at row 0 and the
        ' second header at row 4.
        For rowIndex As Integer = 0 To rows.Count + groups.Count - 1
            targetGrid.RowDefinitions.Add(New RowDefinition())
        Next
        Dim gridRow As Integer = 0
        For Each groupEntry As KeyValuePair(Of String, List(Of InfoRow)) In groups
            ' List.Sort uses InfoRow's default comparison and throws InvalidOperationException if
            ' InfoRow provides none.
            groupEntry.Value.Sort()
            Dim groupLabel As New Label With {.Content = groupEntry.Key}
            targetGrid.Children.Add(groupLabel)
            Grid.SetRow(groupLabel, gridRow)
            gridRow += 1
            For itemIndex As Integer = 0 To groupEntry.Value.Count - 1
                ' Tag carries the InfoRow, so the shared handler can tell which row changed; both
                ' Checked and Unchecked go to reportWindow.ctt.
                Dim rowCheck As New CheckBox With {.Content = groupEntry.Value(itemIndex).grq(), .Tag = groupEntry.Value(itemIndex), .Padding = New Thickness(5, 2, 5, 2), .VerticalAlignment = VerticalAlignment.Center, .VerticalContentAlignment = VerticalAlignment.Center}
                AddHandler rowCheck.Checked, AddressOf reportWindow.ctt
                AddHandler rowCheck.Unchecked, AddressOf reportWindow.ctt
                targetGrid.Children.Add(rowCheck)
                Grid.SetRow(rowCheck, gridRow)
                gridRow += 1
            Next
        Next
        ' PartitionGrid is rebuilt the same way from ctp, with a new SortedList so no group from
        ' the tree grid carries over.
        targetGrid = reportWindow.csy.PartitionGrid
        rows = reportWindow.ctp
        targetGrid.RowDefinitions.Clear()
        targetGrid.Children.Clear()
        groups = New SortedList(Of String, List(Of InfoRow))
        For rowIndex As Integer = 0 To rows.Count - 1
            If Not groups.ContainsKey(rows(rowIndex).gro()) Then
                groups(rows(rowIndex).gro()) = New List(Of InfoRow)
            End If
            groups(rows(rowIndex).gro()).Add(rows(rowIndex))
        Next
        For rowIndex As Integer = 0 To rows.Count + groups.Count - 1
            targetGrid.RowDefinitions.Add(New RowDefinition())
        Next
        gridRow = 0
        For Each groupEntry As KeyValuePair(Of String, List(Of InfoRow)) In groups
            groupEntry.Value.Sort()
            Dim groupLabel As New Label With {.Content = groupEntry.Key}
            targetGrid.Children.Add(groupLabel)
            Grid.SetRow(groupLabel, gridRow)
            gridRow += 1
            For itemIndex As Integer = 0 To groupEntry.Value.Count - 1
                Dim rowCheck As New CheckBox With {.Content = groupEntry.Value(itemIndex).grq(), .Tag = groupEntry.Value(itemIndex), .Padding = New Thickness(5, 2, 5, 2), .VerticalAlignment = VerticalAlignment.Center, .VerticalContentAlignment = VerticalAlignment.Center}
                AddHandler rowCheck.Checked, AddressOf reportWindow.ctt
                AddHandler rowCheck.Unchecked, AddressOf reportWindow.ctt
                targetGrid.Children.Add(rowCheck)
                Grid.SetRow(rowCheck, gridRow)
                gridRow += 1
            Next
        Next
        Dim dropDown As Fluent.DropDownButton
        Dim iconName As String
        Dim icon As BitmapImage
        ' Both drop-downs first get their default icons. Each Uri comes from a format string
        ' filled with the icon name and must be absolute.
        dropDown = reportWindow.csy.AddDropDown
        iconName = StringTable.afu(-162093257)
        icon = New BitmapImage(New Uri(String.Format(StringTable.afu(-162093212), iconName), UriKind.Absolute))
        dropDown.Icon = icon
        dropDown.LargeIcon = icon
        dropDown = reportWindow.csy.PartitionDropDown
        iconName = StringTable.afu(-162093240)
        icon = New BitmapImage(New Uri(String.Format(StringTable.afu(-162093212), iconName), UriKind.Absolute))
        dropDown.Icon = icon
        dropDown.LargeIcon = icon

        ' After the main view and each disk's partition view are refreshed, the icons are chosen
        ' again: a drop-down shows its alternate icon when any row of its collection reports grs()
        ' as True.
        reportWindow.cte.View.Refresh()
        For Each catalogDisk As Disk In Catalog.ceo
            catalogDisk.PartitionsView.View.Refresh()
        Next
        Dim treeFiltered As Boolean = False
        Dim partitionFiltered As Boolean = False
        For Each row As InfoRow In reportWindow.ctr
            ' Or does not short-circuit, so every row is visited either way.
            treeFiltered = treeFiltered Or row.grs()
        Next
        For Each row As InfoRow In reportWindow.ctp
            partitionFiltered = partitionFiltered Or row.grs()
        Next
        dropDown = reportWindow.csy.AddDropDown
        ' IIf evaluates both string lookups before choosing, and CStr converts its Object result.
        iconName = CStr(IIf(treeFiltered, StringTable.afu(-162093936), StringTable.afu(-162093257)))
        icon = New BitmapImage(New Uri(String.Format(StringTable.afu(-162093212), iconName), UriKind.Absolute))
        dropDown.Icon = icon
        dropDown.LargeIcon = icon
        dropDown = reportWindow.csy.PartitionDropDown
        iconName = CStr(IIf(partitionFiltered, StringTable.afu(-162093910), StringTable.afu(-162093240)))
        icon = New BitmapImage(New Uri(String.Format(StringTable.afu(-162093212), iconName), UriKind.Absolute))
        dropDown.Icon = icon
        dropDown.LargeIcon = icon
        Logger.fem(StringTable.afu(-162027919))
        ' Navigates AppShell to its kex target once everything has been rebuilt.
        AppShell.ihz.kfl(AppShell.ihz.kex)
        ' Only when a file was added is ctf set to the last index of ctg.Items; otherwise ctf
        ' keeps its value.
        If added Then
            reportWindow.ctf = reportWindow.ctg.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Opens an ExtractionWindow over every item in reportWindow.cto, together with each item's
    ''' ikn, and titles it with the summed sizes.
    ''' </summary>
    Private Sub AddSelectionButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162039320))

        DiskReportWindow.LogDiskTree(TypeOf reportWindow Is ReadOnlyWorkspace)

        ' Every element of cto must be a Disk, or the DirectCast below throws
        ' InvalidCastException.
        Dim selection() As Object = reportWindow.cto.ToArray()

        ' An empty selection declares volumes(-1), which is a zero-length array, and totalSize
        ' stays 0.
        Dim volumes(selection.Length - 1) As DiskPartition
        Dim totalSize As Long = 0
        For index As Integer = 0 To selection.Length - 1
            volumes(index) = DirectCast(selection(index), Disk).ikn
            totalSize += DirectCast(selection(index), Disk).__nec427c2c4bbc82c9853bd191()
        Next

        Dim page As New ExtractionWindow(selection, volumes)
        Dim title As String
        ' A single item uses its DisplayName as the title. Any other count, zero included, fills a
        ' format string with the count.
        If selection.Length = 1 Then
            title = DirectCast(selection(0), Disk).DisplayName
        Else
            title = String.Format(StringTable.afu(-162039298), selection.Length)
        End If
        ' The title joins that text with DiskMath.cwf of the total; two disks of 1000 and 3000
        ' bytes give cwf 4000.
        AppShell.ihz.kfj(String.Format(StringTable.afu(-162039538), title, DiskMath.cwf(totalSize)), page, True, True, Nothing)
    End Sub

    ''' <summary>
    ''' Logs the counts of cta and ctb, then opens a SpectrumWindow built on reportWindow.cto.
    ''' </summary>
    Private Sub UncheckAllButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162039516), reportWindow.cta.Count, reportWindow.ctb.Count)
        DiskReportWindow.LogDiskTree(TypeOf reportWindow Is ReadOnlyWorkspace)
        AppShell.ihz.kfj(StringTable.afu(-162039477), New SpectrumWindow(reportWindow.cto), True, True, Nothing)
    End Sub

    ''' <summary>
    ''' Runs the analysis stages on the selection and reports whether Catalog.cep grew. The counts
    ''' are taken just before and just after RunAnalysis, so only items present in cep when
    ''' RunAnalysis returns are counted.
    ''' </summary>
    Private Sub CheckAllButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162039457), reportWindow.cta.Count, reportWindow.ctb.Count)

        DiskReportWindow.LogDiskTree(TypeOf reportWindow Is ReadOnlyWorkspace)

        Dim countBefore As Integer = Catalog.cep.Count
        RunAnalysis()
        Dim countAfter As Integer = Catalog.cep.Count
        ' Equal counts queue an information box on the dispatcher. BeginInvoke returns at once, so
        ' the box appears after this handler has finished.
        If countBefore = countAfter Then
            Logger.fem(StringTable.afu(-162039431), countAfter)
            MyBase.Dispatcher.BeginInvoke(New UiAction(Sub() MessageBox.Show(StringTable.afu(-162043994), String.Empty, MessageBoxButton.OK, MessageBoxImage.Asterisk)))
            Return
        End If
        Logger.fem(StringTable.afu(-162038069), countAfter - countBefore, countAfter)
        ' Otherwise the count of new items and the new total are logged, and navigation to
        ' AppShell.ihz.key is queued the same way.
        MyBase.Dispatcher.BeginInvoke(New UiAction(Sub() AppShell.ihz.kfl(AppShell.ihz.key)))
    End Sub

    ''' <summary>
    ''' Hands a four-stage pipeline to Scheduler.ecg with reportWindow.cto as its state; the True
    ''' and Nothing arguments are passed as they are.
    ''' </summary>
    Private Sub RunAnalysis()
        Scheduler.ecg(Sub(state As Object)
                          ' The state must be a List(Of Object) at run time, or DirectCast throws
                          ' inside the scheduled work.
                          Dim items As List(Of Object) = DirectCast(state, List(Of Object))
                          Scheduler.ech(StringTable.afu(-162043951))
                          Analyzer.hev(items)
                          ' Scheduler.ebx is checked between stages, and once it is True no later
                          ' stage starts; these checks do not stop a stage that is already
                          ' running. Each stage posts a status string through ech first and works
                          ' on the same list as the stage before it.
                          If Not Scheduler.ebx Then
                              Scheduler.ech(StringTable.afu(-162043918))
                              Scanner.cef(items)
                              If Not Scheduler.ebx Then
                                  Scheduler.ech(StringTable.afu(-162044141))
                                  Prober.haw(items)
                                  If Not Scheduler.ebx Then
                                      Scheduler.ech(StringTable.afu(-162044115))
                                      Reporter.frr(items)
                                  End If
                              End If
                          End If
                      End Sub, reportWindow.cto, True, Nothing)
    End Sub

    ''' <summary>
    ''' Runs when a filter drop-down closes. It refreshes the main view and every catalog disk's
    ''' partition view, then picks each drop-down's icon by whether any of its rows reports grs() as
    ''' True.
    ''' </summary>
    Private Sub FilterDropDown_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs)
        reportWindow.cte.View.Refresh()
        For Each catalogDisk As Disk In Catalog.ceo
            catalogDisk.PartitionsView.View.Refresh()
        Next
        Dim treeFiltered As Boolean = False
        Dim partitionFiltered As Boolean = False
        For Each row As InfoRow In reportWindow.ctr
            treeFiltered = treeFiltered Or row.grs()
        Next
        For Each row As InfoRow In reportWindow.ctp
            partitionFiltered = partitionFiltered Or row.grs()
        Next
        Dim dropDown As Fluent.DropDownButton = reportWindow.csy.AddDropDown
        Dim iconName As String = CStr(IIf(treeFiltered, StringTable.afu(-162093936), StringTable.afu(-162093257)))
        Dim icon As New BitmapImage(New Uri(String.Format(StringTable.afu(-162093212), iconName), UriKind.Absolute))
        dropDown.Icon = icon
        dropDown.LargeIcon = icon
        dropDown = reportWindow.csy.PartitionDropDown
        iconName = CStr(IIf(partitionFiltered, StringTable.afu(-162093910), StringTable.afu(-162093240)))
        icon = New BitmapImage(New Uri(String.Format(StringTable.afu(-162093212), iconName), UriKind.Absolute))
        dropDown.Icon = icon
        dropDown.LargeIcon = icon
    End Sub

    ''' <summary>
    ''' The click is logged and nothing else happens.
    ''' </summary>
    Private Sub SecondSelectionMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162038266))
    End Sub

    ''' <summary>
    ''' Only writes a log entry.
    ''' </summary>
    Private Sub FirstSelectionMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162038235))
    End Sub

    ''' <summary>
    ''' The sender must be a Fluent.Button. Its Tag, converted with CStr, is placed between two
    ''' fixed strings and passed to DiskReader.cjw together with Nothing.
    ''' </summary>
    Private Sub CopyTagButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162038204))
        Dim tag As String = CStr(DirectCast(sender, Fluent.Button).Tag)
        Logger.fem(StringTable.afu(-162005337), tag)
        DiskReader.cjw(StringTable.afu(-162005317) & tag & StringTable.afu(-162005268), Nothing)
    End Sub

    ''' <summary>
    ''' Shows a NewPartitionDialog for reportWindow.ctn, owned by the main window. Only a True
    ''' result resets checks and selections and rebuilds rows, grids and icons, the same sequence
    ''' LoadButton_Click runs after loading, without that handler's closing navigation and index
    ''' update.
    ''' </summary>
    Private Sub OptionsButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Logger.fet(StringTable.afu(-162038187))
        Dim dialog As New NewPartitionDialog With {.Disk = reportWindow.ctn}
        ' Trace.Assert signals a failure when ctn is Nothing; the handler has no other guard
        ' against it.
        Trace.Assert(dialog.Disk IsNot Nothing)
        dialog.Owner = Application.Current.MainWindow
        ' A False result and a Nothing result are treated alike, so closing the dialog changes
        ' nothing.
        If dialog.ShowDialog().Equals(True) Then

            For Each catalogDisk As Disk In Catalog.ceo
                catalogDisk.IsChecked = False
                For Each catalogPart As Partition In catalogDisk.Partitions
                    catalogPart.IsChecked = False
                Next
            Next
            reportWindow.cta.Clear()
            reportWindow.ctb.Clear()
            reportWindow.cti()
            reportWindow.ctp.Clear()
            reportWindow.ctr.Clear()
            Dim diskRows As New List(Of InfoRow)
            Dim partitionRows As New List(Of InfoRow)

            ' Rows are rebuilt from GetDisks() with the same three-per-disk and two-per-partition
            ' layout as after a load.
            For Each listedDisk As Disk In reportWindow.GetDisks()
                diskRows.Add(New InfoRow(StringTable.afu(-162093118), StringTable.afu(-162019548), listedDisk.DisplaySize, listedDisk.__nec427c2c4bbc82c9853bd191()))
                diskRows.Add(New InfoRow(StringTable.afu(-162093104), StringTable.afu(-162093084), listedDisk.BusTypeString, listedDisk.BusTypeString))
                diskRows.Add(New InfoRow(StringTable.afu(-162093070), StringTable.afu(-162021132), listedDisk.DisplayModel, listedDisk.DisplayModel))

                For Each listedPart As Partition In listedDisk.Partitions
                    partitionRows.Add(New InfoRow(StringTable.afu(-162093118), StringTable.afu(-162019548), listedPart.DisplaySize, listedPart.__nec427c2c4bbc82c9853bd191()))
                    partitionRows.Add(New InfoRow(StringTable.afu(-162093305), StringTable.afu(-162093279), listedPart.FilesystemTypeForFilter, listedPart.FilesystemTypeForFilter))
                Next

            Next
            For Each row As InfoRow In diskRows
                If Not reportWindow.ctr.Contains(row) Then
                    reportWindow.ctr.Add(row)
                End If
            Next
            For Each row As InfoRow In partitionRows
                If Not reportWindow.ctp.Contains(row) Then
                    reportWindow.ctp.Add(row)
                End If
            Next
            ' Both grids are rebuilt from the fresh row collections, with headers in the sorted
            ' order of their keys.
            Dim targetGrid As Grid = reportWindow.csy.TreeGrid
            Dim rows As ObservableCollection(Of InfoRow) = reportWindow.ctr
            targetGrid.RowDefinitions.Clear()
            targetGrid.Children.Clear()
            Dim groups As New SortedList(Of String, List(Of InfoRow))
            For rowIndex As Integer = 0 To rows.Count - 1
                If Not groups.ContainsKey(rows(rowIndex).gro()) Then
                    groups(rows(rowIndex).gro()) = New List(Of InfoRow)
                End If
                groups(rows(rowIndex).gro()).Add(rows(rowIndex))
            Next
            For rowIndex As Integer = 0 To rows.Count + groups.Count - 1
                targetGrid.RowDefinitions.Add(New RowDefinition())
            Next
            Dim gridRow As Integer = 0
            For Each groupEntry As KeyValuePair(Of String, List(Of InfoRow)) In groups
                groupEntry.Value.Sort()
                Dim groupLabel As New Label With {.Content = groupEntry.Key}
                targetGrid.Children.Add(groupLabel)
                Grid.SetRow(groupLabel, gridRow)
                gridRow += 1
                For itemIndex As Integer = 0 To groupEntry.Value.Count - 1
                    Dim rowCheck As New CheckBox With {.Content = groupEntry.Value(itemIndex).grq(), .Tag = groupEntry.Value(itemIndex), .Padding = New Thickness(5, 2, 5, 2), .VerticalAlignment = VerticalAlignment.Center, .VerticalContentAlignment = VerticalAlignment.Center}
                    AddHandler rowCheck.Checked, AddressOf reportWindow.ctt
                    AddHandler rowCheck.Unchecked, AddressOf reportWindow.ctt
                    targetGrid.Children.Add(rowCheck)
                    Grid.SetRow(rowCheck, gridRow)
                    gridRow += 1
                Next
            Next
            targetGrid = reportWindow.csy.PartitionGrid
            rows = reportWindow.ctp
            targetGrid.RowDefinitions.Clear()
            targetGrid.Children.Clear()
            groups = New SortedList(Of String, List(Of InfoRow))
            For rowIndex As Integer = 0 To rows.Count - 1
                If Not groups.ContainsKey(rows(rowIndex).gro()) Then
                    groups(rows(rowIndex).gro()) = New List(Of InfoRow)
                End If
                groups(rows(rowIndex).gro()).Add(rows(rowIndex))
            Next
            For rowIndex As Integer = 0 To rows.Count + groups.Count - 1
                targetGrid.RowDefinitions.Add(New RowDefinition())
            Next
            gridRow = 0
            For Each groupEntry As KeyValuePair(Of String, List(Of InfoRow)) In groups
                groupEntry.Value.Sort()
                Dim groupLabel As New Label With {.Content = groupEntry.Key}
                targetGrid.Children.Add(groupLabel)
                Grid.SetRow(groupLabel, gridRow)
                gridRow += 1
                For itemIndex As Integer = 0 To groupEntry.Value.Count - 1
                    Dim rowCheck As New CheckBox With {.Content = groupEntry.Value(itemIndex).grq(), .Tag = groupEntry.Value(itemIndex), .Padding = New Thickness(5, 2, 5, 2), .VerticalAlignment = VerticalAlignment.Center, .VerticalContentAlignment = VerticalAlignment.Center}
                    AddHandler rowCheck.Checked, AddressOf reportWindow.ctt
                    AddHandler rowCheck.Unchecked, AddressOf reportWindow.ctt
                    targetGrid.Children.Add(rowCheck)
                    Grid.SetRow(rowCheck, gridRow)
                    gridRow += 1
                Next
            Next
            Dim dropDown As Fluent.DropDownButton
            Dim iconName As String
            Dim icon As BitmapImage

            ' The icons are reset to their defaults before the views are refreshed.
            dropDown = reportWindow.csy.AddDropDown
            iconName = StringTable.afu(-162093257)
            icon = New BitmapImage(New Uri(String.Format(StringTable.afu(-162093212), iconName), UriKind.Absolute))
            dropDown.Icon = icon
            dropDown.LargeIcon = icon
            dropDown = reportWindow.csy.PartitionDropDown
            iconName = StringTable.afu(-162093240)
            icon = New BitmapImage(New Uri(String.Format(StringTable.afu(-162093212), iconName), UriKind.Absolute))
            dropDown.Icon = icon
            dropDown.LargeIcon = icon

            ' After the refresh, any row reporting grs() switches its drop-down to the alternate
            ' icon.
            reportWindow.cte.View.Refresh()
            For Each catalogDisk As Disk In Catalog.ceo
                catalogDisk.PartitionsView.View.Refresh()
            Next
            Dim treeFiltered As Boolean = False
            Dim partitionFiltered As Boolean = False
            For Each row As InfoRow In reportWindow.ctr
                treeFiltered = treeFiltered Or row.grs()
            Next
            For Each row As InfoRow In reportWindow.ctp
                partitionFiltered = partitionFiltered Or row.grs()
            Next
            dropDown = reportWindow.csy.AddDropDown
            iconName = CStr(IIf(treeFiltered, StringTable.afu(-162093936), StringTable.afu(-162093257)))
            icon = New BitmapImage(New Uri(String.Format(StringTable.afu(-162093212), iconName), UriKind.Absolute))
            dropDown.Icon = icon
            dropDown.LargeIcon = icon
            dropDown = reportWindow.csy.PartitionDropDown
            iconName = CStr(IIf(partitionFiltered, StringTable.afu(-162093910), StringTable.afu(-162093240)))
            icon = New BitmapImage(New Uri(String.Format(StringTable.afu(-162093212), iconName), UriKind.Absolute))
            dropDown.Icon = icon
            dropDown.LargeIcon = icon
        End If
    End Sub

    ''' <summary>
    ''' For each disk in reportWindow.cta, adds a Stolen DiskGroup for every DiskGroup key that
    ''' another selected disk has and this one lacks, probes it like a loaded disk and appends it to
    ''' the owner's Partitions. A key is the pair (esd, ese) converted to ULong.
    ''' </summary>
    Private Sub RescanButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162038163))

        Dim selectedDisks As New List(Of Disk)
        ' Every item of cta must be a Disk, or the cast throws.
        For Each item As Object In reportWindow.cta
            selectedDisks.Add(DirectCast(item, Disk))
        Next

        For Each ownerDisk As Disk In selectedDisks
            ' knownGroups starts with the owner's own DiskGroup keys, so a group the owner already
            ' has is never added again.
            Dim knownGroups As New HashSet(Of PartitionKey)
            For index As Integer = 0 To ownerDisk.Partitions.Count - 1
                If TypeOf ownerDisk.Partitions(index) Is DiskGroup Then
                    Dim ownGroup As DiskGroup = DirectCast(ownerDisk.Partitions(index), DiskGroup)
                    knownGroups.Add(New PartitionKey(CULng(ownGroup.esd), CULng(ownGroup.ese)))
                End If
            Next

            ' The owner takes part in the inner loop too, but all its keys are already known, so
            ' it adds nothing and its Partitions list is not changed while being walked.
            For Each otherDisk As Disk In selectedDisks
                For index As Integer = 0 To otherDisk.Partitions.Count - 1
                    If TypeOf otherDisk.Partitions(index) Is DiskGroup Then
                        Dim otherGroup As DiskGroup = DirectCast(otherDisk.Partitions(index), DiskGroup)
                        Dim key As New PartitionKey(CULng(otherGroup.esd), CULng(otherGroup.ese))
                        ' HashSet.Add returns False for a key already present, so each missing key
                        ' is added once per owner even if several disks share it. Example: A has
                        ' (1,2), and B has (1,2) and (3,4); A gains a Stolen group for (3,4), and
                        ' B gains none.
                        If knownGroups.Add(key) Then
                            ' The new group copies only esd and ese and lists the owner as its
                            ' single member; the probe reads go through this group.
                            Dim stolen As New DiskGroup()
                            stolen.esf = DiskGroup.DiskGroupKind.Stolen
                            stolen.esd = otherGroup.esd
                            stolen.ese = otherGroup.ese
                            stolen.Members.Add(ownerDisk)

                            Dim target As Disk = stolen
                            Dim buffer As Byte() = New Byte(131071) {}
                            ' The 128 KiB probe buffer is read through the stolen group, starting
                            ' at its offset 0.
                            target.iky(0L, buffer, buffer.Length, 0, 0)
                            Try
                                Dim found As Boolean = False
                                Dim signature As String = Encoding.ASCII.GetString(buffer, 54, 8).Trim()
                                ' A stolen group goes through the same six checks, and the result
                                ' is kept on stolen.ikn.
                                If signature <> StringTable.afu(-162013004) And signature <> StringTable.afu(-162010808) Then
                                    found = False
                                Else
                                    Dim fat As New FatVolume()
                                    fat.haa(16)
                                    fat.gzs = StringTable.afu(-162013004)
                                    target.ikn = fat
                                    fat.gnp(buffer(13))
                                    fat.gwk(BitConverter.ToUInt16(buffer, 11))
                                    fat.gnn(Encoding.ASCII.GetString(buffer, 3, 8).Trim())
                                    With fat
                                        .gzt = BitConverter.ToUInt16(buffer, 14)
                                        .gzu = BitConverter.ToUInt16(buffer, 22)
                                        If .gzu = 0 Then
                                            .gzu = BitConverter.ToUInt32(buffer, 36)
                                        End If
                                        .gzv = buffer(16)
                                        .gwi(BitConverter.ToUInt16(buffer, 19))
                                        If .gwh() = 0 Then
                                            .gwi(BitConverter.ToUInt32(buffer, 32))
                                        End If
                                        Dim rootSectors As Long = DiskMath.cwh(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, .gwj())
                                        .hac(.gwj() * .gzt)
                                        ' With gwj() = 512, gzt = 4, gzv = 2 and gzu = 256, the
                                        ' first term is 512 × 516 = 264192, before rootSectors is
                                        ' added and two gnu() units are taken off.
                                        .gwg = .gwj() * (.gzt + .gzv * .gzu) + rootSectors - 2L * .gnu()
                                    End With
                                    fat.gnr(BitConverter.ToUInt32(buffer, 39))
                                    fat.gnt(Encoding.ASCII.GetString(buffer, 43, 11).Trim())
                                    Dim rootEntries As Long = BitConverter.ToUInt16(buffer, 17)
                                    Dim rootStart As Long = fat.gwj() * (fat.gzt + fat.gzv * fat.gzu)
                                    Dim clusters As New HashSet(Of Long)
                                    For entryIndex As Long = 0L To rootEntries - 1L
                                        clusters.Add(DiskReader.cjh(rootStart + 32L * entryIndex, fat.gwg, fat.gnu()))
                                    Next
                                    If clusters.Count > 0 Then
                                        fat.gzw = clusters.ToArray()
                                    End If
                                    found = True
                                End If

                                If Not found Then
                                    If Encoding.ASCII.GetString(buffer, 82, 8).Trim() <> StringTable.afu(-162012992) Then
                                        found = False
                                    Else
                                        Dim fat As New FatVolume()
                                        fat.haa(32)
                                        fat.gzs = StringTable.afu(-162012992)
                                        target.ikn = fat
                                        fat.gnp(buffer(13))
                                        fat.gwk(BitConverter.ToUInt16(buffer, 11))
                                        fat.gnn(Encoding.ASCII.GetString(buffer, 3, 8).Trim())
                                        With fat
                                            .gzt = BitConverter.ToUInt16(buffer, 14)
                                            .gzu = BitConverter.ToUInt16(buffer, 22)
                                            If .gzu = 0 Then
                                                .gzu = BitConverter.ToUInt32(buffer, 36)
                                            End If
                                            .gzv = buffer(16)
                                            .gwi(BitConverter.ToUInt16(buffer, 19))
                                            If .gwh() = 0 Then
                                                .gwi(BitConverter.ToUInt32(buffer, 32))
                                            End If
                                            Dim rootSectors As Long = DiskMath.cwh(CLng(BitConverter.ToUInt16(buffer, 17)) * 32L, .gwj())
                                            .hac(.gwj() * .gzt)
                                            .gwg = .gwj() * (.gzt + .gzv * .gzu) + rootSectors - 2L * .gnu()
                                        End With
                                        fat.gnr(BitConverter.ToUInt32(buffer, 67))
                                        fat.gnt(Encoding.ASCII.GetString(buffer, 71, 11).Trim())
                                        fat.hae(BitConverter.ToUInt32(buffer, 44))
                                        found = True
                                    End If
                                End If

                                If Not found Then
                                    ' Third check on the stolen group: the string at offset 3 and
                                    ' the 64-bit fields that follow it.
                                    If Encoding.ASCII.GetString(buffer, 3, 8).Trim() <> StringTable.afu(-162011434) Then
                                        found = False
                                    Else
                                        Dim volume As New ExtVolume()
                                        target.ikn = volume
                                        volume.gnp(buffer(13))
                                        volume.gwk(BitConverter.ToUInt16(buffer, 11))
                                        volume.gnn(Encoding.ASCII.GetString(buffer, 3, 8).Trim())
                                        volume.gwi(BitConverter.ToInt64(buffer, 40))
                                        volume.gmy(BitConverter.ToInt64(buffer, 48))
                                        volume.gna(BitConverter.ToInt64(buffer, 56))
                                        volume.gnr(BitConverter.ToUInt32(buffer, 72))
                                        Dim sectorsPerCluster As Integer = buffer(13)
                                        If sectorsPerCluster <= 128 Then
                                            volume.gnp(sectorsPerCluster)
                                        Else
                                            volume.gnp(1 << -(sectorsPerCluster - 256))
                                        End If
                                        found = True
                                    End If
                                End If

                                If Not found Then
                                    Dim offset As Integer = 0
                                    Dim hasHeader As Boolean = True
                                    ' The three-position header search again, now inside the
                                    ' stolen group's buffer.
                                    If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> StringTable.afu(-162011421) Then
                                        offset = 6144
                                        If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> StringTable.afu(-162011421) Then
                                            offset = 49152
                                            If Encoding.ASCII.GetString(buffer, offset + 3, 8).Trim() <> StringTable.afu(-162011421) Then
                                                hasHeader = False
                                            End If
                                        End If
                                    End If
                                    If Not hasHeader Then
                                        found = False
                                    Else
                                        Dim volume As New FatVolume()
                                        volume.haa(32)
                                        volume.gzs = StringTable.afu(-162036161)
                                        target.ikn = volume
                                        volume.gwk(1 << buffer(offset + 108))
                                        volume.gwi(BitConverter.ToInt64(buffer, offset + 72))
                                        volume.hac(CLng(BitConverter.ToUInt32(buffer, offset + 80)) * volume.gwj())
                                        volume.gnp(1 << buffer(offset + 109))
                                        volume.gwg = CLng(BitConverter.ToUInt32(buffer, offset + 88)) * volume.gwj() - 2L * volume.gnu()
                                        volume.hae(BitConverter.ToUInt32(buffer, offset + 96))
                                        volume.gnr(BitConverter.ToUInt32(buffer, offset + 100))
                                        found = True
                                    End If
                                End If

                                If Not found Then
                                    Dim record As DiskLayouts.BootRecord = Nothing
                                    ' BootRecord check at 1024 for the stolen group.
                                    DiskReader.cjc(Of DiskLayouts.BootRecord)(buffer, 1024L, record)
                                    If Not record.dbj() Then
                                        found = False
                                    Else
                                        Dim dataHeader As New DataHeader()
                                        dataHeader.gew = record.dbg()
                                        dataHeader.gex = record.dbe()
                                        dataHeader.gey = record.dbp()
                                        target.ikn = dataHeader
                                        found = True
                                    End If
                                End If

                                If Not found Then
                                    Try
                                        If Encoding.ASCII.GetString(buffer, 0, 4) <> StringTable.afu(-162011409) Then
                                            found = False
                                        Else
                                            ' The doubled big-endian offset again; a position past
                                            ' the buffer throws and is caught as no match.
                                            Dim headerOffset As Long = 2L * ((CInt(buffer(102)) << 8) Or buffer(103))
                                            If Encoding.ASCII.GetString(buffer, CInt(headerOffset), 4) <> StringTable.afu(-162011404) Then
                                                found = False
                                            Else
                                                target.ikn = New ContainerInfo()
                                                found = True
                                            End If
                                        End If
                                    Catch ex As Exception
                                        found = False
                                    End Try
                                End If
                            Finally
                                ' Logged under the shared lock like the other probe results.
                                If target.ikn IsNot Nothing Then
                                    SyncLock SharedState.dfv
                                        Logger.fem(StringTable.afu(-162012810), target.DisplayName, target.ikn.ToString())
                                        For Each pair As KeyValuePair(Of String, String) In target.ikn.gwm()
                                            Logger.fem(StringTable.afu(-162011511), pair.Key, pair.Value)
                                        Next
                                    End SyncLock
                                Else
                                    Logger.fem(StringTable.afu(-162011489), target.DisplayName)
                                End If
                            End Try

                            ' Appended after the probe whether or not a filesystem was recognised.
                            ownerDisk.Partitions.Add(stolen)
                        End If
                    End If
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Logs the disk tree, then opens a PuzzlePage built on reportWindow.cto.
    ''' </summary>
    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162037877))

        DiskReportWindow.LogDiskTree(TypeOf reportWindow Is ReadOnlyWorkspace)

        AppShell.ihz.kfj(StringTable.afu(-162037859), New PuzzlePage(reportWindow.cto), True, True, Nothing)
    End Sub

    ''' <summary>
    ''' Logs the click and calls StatusService.fos.
    ''' </summary>
    Private Sub HelpButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Logger.fet(StringTable.afu(-162037830))
        StatusService.fos()
    End Sub

    ''' <summary>
    ''' The link target carried in e is not used; cjw receives a format string filled with
    ''' StatusService.fnv().
    ''' </summary>
    Private Sub SupportLink_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
        Logger.fet(StringTable.afu(-162037816))

        DiskReader.cjw(String.Format(StringTable.afu(-162037786), StatusService.fnv()), Nothing)

    End Sub

    ''' <summary>
    ''' Ignores the link target in e and always passes one fixed string to cjw.
    ''' </summary>
    Private Sub DetailLink_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
        Logger.fet(StringTable.afu(-162037973))
        DiskReader.cjw(StringTable.afu(-162008151), Nothing)
    End Sub

    ''' <summary>
    ''' Starts a scan only for a DiskReportWindow; any other window type makes the click do nothing.
    ''' It gathers volumes from Catalog.cep and from every tab's content into one set, disables the
    ''' button, posts an initial progress state and starts ScanDisks on a new thread with that set.
    ''' </summary>
    Private Sub StartButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If TypeOf reportWindow Is DiskReportWindow Then
            ' A HashSet, so a volume reported by several sources is scanned once, as judged by
            ' Disk's equality.
            Dim allVolumes As New HashSet(Of Disk)
            For index As Integer = 0 To Catalog.cep.Count - 1
                Catalog.cep(index).__n17f5a14b5eefc15beb7f6780(allVolumes)
            Next
            For index As Integer = 0 To AppShell.ihz.__nf1853a7935b8aaf03228f144.Items.Count - 1
                ' Every item in that list must be a ListEntry whose Content is a ComponentBase, or
                ' the casts throw.
                DirectCast(DirectCast(AppShell.ihz.__nf1853a7935b8aaf03228f144.Items(index), ListEntry).Content, ComponentBase).CollectVolumes(allVolumes)
            Next
            Dim diskWindow As DiskReportWindow = DirectCast(reportWindow, DiskReportWindow)
            ' Start below passes an argument, so ScanDisks must take an Object parameter, which
            ' receives allVolumes.
            diskWindow._scanThread = New Thread(AddressOf diskWindow.ScanDisks)

            ' The button is disabled before the thread starts, and nothing in this handler enables
            ' it again.
            StartButton.IsEnabled = False

            Dim progress As ProgressDialog = diskWindow.__nf07aa443d1ba3b86debae722

            ' done and total are fixed at 0 and 1, so the computed progress is always 0 per mille.
            ' The branches below also handle other values: done = 250 and total = 1000 give 250
            ' per mille.
            Dim done As Long = 0
            Dim total As Long = 1
            Dim detail As String = Nothing

            Dim state As New ProgressDialog.ProgressState()
            state.khy = progress
            ' The initial state is posted only when DiskReader.cin is False.
            If Not DiskReader.cin Then

                state.khw = 0

                ' done at or above total, or a total of 0, counts as finished, so 1000 is used;
                ' the total = 0 case also avoids dividing by zero.
                If done >= total Or total = 0 Then
                    state.khw = 1000
                Else
                    Dim ratio As Double = CDbl(done) / CDbl(total) * 1000
                    Dim permille As Integer = CInt(ratio)
                    ' Clamps the value to the range 0 to 1000.
                    If permille > 1000 Then
                        state.khw = 1000
                    ElseIf permille < 0 Then
                        state.khw = 0
                    Else
                        state.khw = permille
                    End If
                End If
                ' state.khw \ 10 is integer division from per mille to whole percent, so 999 per
                ' mille shows 99.
                state.khx = String.Format(StringTable.afu(-162063954), state.khw \ 10)
                ' detail is Nothing here, so the separator and detail text are not appended.
                If Not String.IsNullOrWhiteSpace(detail) Then
                    state.khx = state.khx & StringTable.afu(-162021334) & detail
                End If

                ' Dispatcher.Invoke runs khz synchronously; called from the UI thread, it runs in
                ' place before the dialog is shown.
                Application.Current.Dispatcher.Invoke(New Action(AddressOf state.khz))
            End If

            ' The dialog is made visible before the thread starts, so it is already shown when
            ' ScanDisks begins.
            diskWindow.__nf07aa443d1ba3b86debae722.Visibility = Visibility.Visible
            ' Start hands allVolumes to the thread as its state object.
            diskWindow._scanThread.Start(allVolumes)
        End If
    End Sub

End Class

End Namespace
