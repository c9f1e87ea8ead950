' Lets the user mark out a region of Disk by entering a start and a size. Each value is either a
' percentage of Disk.__nec427c2c4bbc82c9853bd191() or a count multiplied by the selected unit's
' Tag. Button_Click_1 checks both values against that figure and wraps the region in a DiskGroup.
' It then reads the region's first 128 KiB and tries a fixed chain of boot-sector probes, stopping
' at the first match and storing the resulting volume description in ikn. The outcome is always
' logged, but only a run that gets through every step caches the group, adds it to Disk.Partitions
' and closes with DialogResult True.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls

Namespace App
    Public NotInheritable Class NewPartitionDialog
        Inherits Window

        ''' <summary>
        ''' Must be assigned before the window is shown, because Window_Loaded and Button_Click_1
        ''' both dereference it without a null check.
        ''' </summary>
        Public Disk As Disk

        Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.SecondUnitBox.UpdateLayout()
            Me.FirstUnitBox.UpdateLayout()
            ' Index 0 gives each box a selected item, so Button_Click_1 can read a Tag even if the
            ' user never touches the unit lists.
            Me.SecondUnitBox.SelectedIndex = 0
            Me.FirstUnitBox.SelectedIndex = 0
            Me.FirstSizeBox.Text = Global.Resources.afu(-162024588)
            ' The default size is the disk figure integer-divided by 512, so any remainder is
            ' dropped: 1,000,100 becomes 1953.
            Me.SecondSizeBox.Text = (Me.Disk.__nec427c2c4bbc82c9853bd191() \ 512L).ToString()
        End Sub

        ''' <summary>
        ''' Cancel path: the dialog closes with DialogResult False and Disk is left untouched.
        ''' </summary>
        Private Sub Button_Click_2(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.DialogResult = False
            Me.Close()
        End Sub

        Private Sub Button_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Dim size As Long
            Dim start As Long
            Dim startUnit As Long
            Dim sizeUnit As Long
            Try
                ' The unit Tag is a multiplier, and 0 means the text is a percentage. For example,
                ' 25 percent of 1,000,000 floors to 250000, while text 4 with Tag 1024 gives 4096.
                ' A missing selection, non-numeric text or a fraction with a non-zero unit throws
                ' and is reported by the Catch below.
                startUnit = Long.Parse(CType(Me.FirstUnitBox.SelectedItem, ComboBoxItem).Tag.ToString())
                If startUnit = 0 Then
                    start = CLng(Math.Floor(Double.Parse(Me.FirstSizeBox.Text.Trim()) / 100 * Me.Disk.__nec427c2c4bbc82c9853bd191()))
                Else
                    start = Long.Parse(Me.FirstSizeBox.Text.Trim()) * startUnit
                End If
            Catch ex As Exception
                MessageBox.Show(Global.Resources.afu(-162024580) + Environment.NewLine + Global.Resources.afu(-162025293) + Environment.NewLine + ex.Message, Global.Resources.afu(-162025266), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End Try
            Try
                ' Parsed the same way as the start value, so the same percentage and multiplier
                ' rules apply to the size.
                sizeUnit = Long.Parse(CType(Me.SecondUnitBox.SelectedItem, ComboBoxItem).Tag.ToString())
                If sizeUnit = 0 Then
                    size = CLng(Math.Floor(Double.Parse(Me.SecondSizeBox.Text.Trim()) / 100 * Me.Disk.__nec427c2c4bbc82c9853bd191()))
                Else
                    size = Long.Parse(Me.SecondSizeBox.Text.Trim()) * sizeUnit
                End If
            Catch ex As Exception
                MessageBox.Show(Global.Resources.afu(-162025236) + Environment.NewLine + Global.Resources.afu(-162025293) + Environment.NewLine + ex.Message, Global.Resources.afu(-162025266), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End Try
            ' A size of exactly 512 is rejected too; only values strictly above 512 pass.
            If size <= 512 Then
                MessageBox.Show(Global.Resources.afu(-162025442), Global.Resources.afu(-162025266), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            ' The region may start at the disk's start and end exactly at its end, but not outside it.
            If start < 0 OrElse start + size > Me.Disk.__nec427c2c4bbc82c9853bd191() Then
                MessageBox.Show(Global.Resources.afu(-162025417), Global.Resources.afu(-162025266), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            ' The group holds the single source disk, with esd as the start and ese as the size
            ' from the checked input.
            Dim group As New DiskGroup
            group.Members.Add(Me.Disk)
            group.esd = start
            group.ese = size
            Dim target As Disk = group
            ' 131072 bytes is enough to cover every offset probed below, the furthest being the
            ' header copy at 49152 plus its fields up to byte 109.
            Dim buffer(131071) As Byte
            ' The region's opening bytes are read through the group, not through Me.Disk directly.
            target.iky(0, buffer, buffer.Length, 0, 0)
            Try
                Dim detected As Boolean

                ' The eight bytes at 54 are compared with two resource strings. Because VB's And
                ' evaluates both sides, detection fails only when neither string matches.
                Dim typeName As String = Encoding.ASCII.GetString(buffer, 54, 8).Trim()
                If typeName <> Global.Resources.afu(-162013004) And typeName <> Global.Resources.afu(-162010808) Then
                    detected = False
                Else
                    Dim volume As New FatVolume
                    volume.haa(16)
                    volume.gzs = Global.Resources.afu(-162013004)
                    target.ikn = volume
                    Dim oemName As String = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                    ' These offsets follow the FAT boot sector layout: bytes per sector at 11,
                    ' sectors per cluster at 13, reserved sectors at 14 and FAT count at 16.
                    Dim sectorSize As Long = BitConverter.ToUInt16(buffer, 11)
                    Dim clusterSectors As Long = buffer(13)
                    volume.gnp(clusterSectors)
                    volume.gwk(sectorSize)
                    volume.gnn(oemName)
                    volume.gzt = BitConverter.ToUInt16(buffer, 14)
                    volume.gzu = BitConverter.ToUInt16(buffer, 22)
                    ' A zero 16-bit per-FAT count at 22 means the 32-bit value at 36 is used
                    ' instead. The total at 19 falls back to offset 32 in the same way.
                    If volume.gzu = 0 Then
                        volume.gzu = BitConverter.ToUInt32(buffer, 36)
                    End If
                    volume.gzv = buffer(16)
                    volume.gwi(BitConverter.ToUInt16(buffer, 19))
                    If volume.gwh() = 0 Then
                        volume.gwi(BitConverter.ToUInt32(buffer, 32))
                    End If
                    Dim rootDirBytes As Long = DiskMath.cwh(BitConverter.ToUInt16(buffer, 17) * 32L, volume.gwj())
                    volume.hac(volume.gwj() * volume.gzt)
                    ' The result is sector size × (reserved + FAT count × per-FAT size) plus the
                    ' root directory bytes, minus twice gnu(). For example, with 512-byte sectors,
                    ' 1 reserved sector and 2 FATs of 9 sectors, the first part is 512 × 19 =
                    ' 9728.
                    volume.gwg = volume.gwj() * (volume.gzt + volume.gzv * volume.gzu) + rootDirBytes - 2L * volume.gnu()
                    volume.gnr(BitConverter.ToUInt32(buffer, 39))
                    volume.gnt(Encoding.ASCII.GetString(buffer, 43, 11).Trim())
                    Dim rootEntries As Long = BitConverter.ToUInt16(buffer, 17)
                    Dim rootDirStart As Long = volume.gwj() * (volume.gzt + volume.gzv * volume.gzu)
                    Dim rootClusters As New HashSet(Of Long)
                    ' With zero root entries the loop runs from 0 to -1, so it never executes and
                    ' gzw keeps its prior value. Because the results go into a HashSet, entries
                    ' that map to the same cluster count once.
                    For entry As Long = 0 To rootEntries - 1
                        rootClusters.Add(DiskReader.cjh(rootDirStart + 32L * entry, volume.gwg, volume.gnu()))
                    Next
                    If rootClusters.Count > 0 Then
                        volume.gzw = rootClusters.ToArray()
                    End If
                    detected = True
                End If

                If Not detected Then
                    ' The second probe uses the same boot sector fields as the first, but its type
                    ' label sits at 82. It also reads the serial and label at 67 and 71, plus an
                    ' extra 32-bit value at 44 for hae.
                    If Encoding.ASCII.GetString(buffer, 82, 8).Trim() <> Global.Resources.afu(-162012992) Then
                        detected = False
                    Else
                        Dim volume As New FatVolume
                        volume.haa(32)
                        volume.gzs = Global.Resources.afu(-162012992)
                        target.ikn = volume
                        Dim oemName As String = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                        Dim sectorSize As Long = BitConverter.ToUInt16(buffer, 11)
                        Dim clusterSectors As Long = buffer(13)
                        volume.gnp(clusterSectors)
                        volume.gwk(sectorSize)
                        volume.gnn(oemName)
                        volume.gzt = BitConverter.ToUInt16(buffer, 14)
                        volume.gzu = BitConverter.ToUInt16(buffer, 22)
                        If volume.gzu = 0 Then
                            volume.gzu = BitConverter.ToUInt32(buffer, 36)
                        End If
                        volume.gzv = buffer(16)
                        volume.gwi(BitConverter.ToUInt16(buffer, 19))
                        If volume.gwh() = 0 Then
                            volume.gwi(BitConverter.ToUInt32(buffer, 32))
                        End If
                        Dim rootDirBytes As Long = DiskMath.cwh(BitConverter.ToUInt16(buffer, 17) * 32L, volume.gwj())
                        volume.hac(volume.gwj() * volume.gzt)
                        volume.gwg = volume.gwj() * (volume.gzt + volume.gzv * volume.gzu) + rootDirBytes - 2L * volume.gnu()
                        volume.gnr(BitConverter.ToUInt32(buffer, 67))
                        volume.gnt(Encoding.ASCII.GetString(buffer, 71, 11).Trim())
                        volume.hae(BitConverter.ToUInt32(buffer, 44))
                        detected = True
                    End If
                End If

                If Not detected Then
                    ' This probe matches on the 8-byte name at offset 3. It then reads three
                    ' 64-bit fields at 40, 48 and 56 and a 32-bit value at 72.
                    If Encoding.ASCII.GetString(buffer, 3, 8).Trim() <> Global.Resources.afu(-162011434) Then
                        detected = False
                    Else
                        Dim volume As New ExtVolume
                        target.ikn = volume
                        Dim oemName As String = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                        Dim sectorSize As Long = BitConverter.ToUInt16(buffer, 11)
                        Dim clusterSectors As Long = buffer(13)
                        volume.gnp(clusterSectors)
                        volume.gwk(sectorSize)
                        volume.gnn(oemName)
                        volume.gwi(BitConverter.ToInt64(buffer, 40))
                        volume.gmy(BitConverter.ToInt64(buffer, 48))
                        volume.gna(BitConverter.ToInt64(buffer, 56))
                        volume.gnr(BitConverter.ToUInt32(buffer, 72))
                        Dim clusterShift As Integer = buffer(13)
                        If clusterShift <= 128 Then
                            volume.gnp(clusterShift)
                        Else
                            volume.gnp(1 << (0 - (clusterShift - 256)))
                        End If
                        detected = True
                    End If
                End If

                If Not detected Then
                    Dim headerOffset As Integer = 0
                    Dim hasHeader As Boolean = True
                    ' The header is looked for at offset 0, then at 6144, then at 49152. The first
                    ' offset whose name at +3 matches is used for every field read below.
                    If Encoding.ASCII.GetString(buffer, headerOffset + 3, 8).Trim() <> Global.Resources.afu(-162011421) Then
                        headerOffset = 6144
                        If Encoding.ASCII.GetString(buffer, headerOffset + 3, 8).Trim() <> Global.Resources.afu(-162011421) Then
                            headerOffset = 49152
                            If Encoding.ASCII.GetString(buffer, headerOffset + 3, 8).Trim() <> Global.Resources.afu(-162011421) Then
                                hasHeader = False
                            End If
                        End If
                    End If
                    If Not hasHeader Then
                        detected = False
                    Else
                        Dim volume As New FatVolume
                        volume.haa(32)
                        volume.gzs = Global.Resources.afu(-162036161)
                        target.ikn = volume
                        ' Bytes +108 and +109 are base-2 exponents: 9 gives a sector size of 512
                        ' and 3 gives a cluster count of 8.
                        volume.gwk(1 << buffer(headerOffset + 108))
                        volume.gwi(BitConverter.ToInt64(buffer, headerOffset + 72))
                        volume.hac(BitConverter.ToUInt32(buffer, headerOffset + 80) * volume.gwj())
                        volume.gnp(1 << buffer(headerOffset + 109))
                        ' The 32-bit sector count at +88 is scaled to bytes by the sector size,
                        ' then twice gnu() is subtracted, the same form as the FAT base above.
                        volume.gwg = BitConverter.ToUInt32(buffer, headerOffset + 88) * volume.gwj() - 2L * volume.gnu()
                        volume.hae(BitConverter.ToUInt32(buffer, headerOffset + 96))
                        volume.gnr(BitConverter.ToUInt32(buffer, headerOffset + 100))
                        detected = True
                    End If
                End If

                If Not detected Then
                    Dim record As New DiskLayouts.BootRecord
                    ' The structure is read from 1024 bytes into the buffer, and only its own
                    ' dbj() check decides whether it counts as a match.
                    DiskReader.cjc(Of DiskLayouts.BootRecord)(buffer, 1024L, record)
                    If Not record.dbj() Then
                        detected = False
                    Else
                        Dim header As New DataHeader
                        header.gew = record.dbg()
                        header.gex = record.dbe()
                        header.gey = record.dbp()
                        target.ikn = header
                        detected = True
                    End If
                End If

                If Not detected Then
                    Try
                        If Encoding.ASCII.GetString(buffer, 0, 4) <> Global.Resources.afu(-162011409) Then
                            detected = False
                        Else
                            ' The block size is stored big-endian in bytes 102 and 103, so
                            ' 0x02,0x00 gives 512 and the second signature is then expected at
                            ' 1024.
                            Dim blockSize As Long = (CUShort(buffer(102)) << 8) Or buffer(103)
                            Dim mapOffset As Long = 2L * blockSize
                            ' A large block size can push mapOffset + 4 past the buffer's end. The
                            ' resulting exception is caught below and treated as no match.
                            If Encoding.ASCII.GetString(buffer, CInt(mapOffset), 4) <> Global.Resources.afu(-162011404) Then
                                detected = False
                            Else
                                Dim container As New ContainerInfo
                                target.ikn = container
                                detected = True
                            End If
                        End If
                    Catch ex As Exception
                        detected = False
                    End Try
                End If
            Finally
                If target.ikn IsNot Nothing Then
                    ' Holding the lock keeps the type line and its key/value lines together,
                    ' relative to other code that locks the same object.
                    SyncLock SharedState.dfv
                        Logger.fem(Global.Resources.afu(-162012810), target.DisplayName, target.ikn.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        For Each pair As KeyValuePair(Of String, String) In target.ikn.gwm()
                            Logger.fem(Global.Resources.afu(-162011511), pair.Key, pair.Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Next
                    End SyncLock
                Else
                    Logger.fem(Global.Resources.afu(-162011489), target.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            End Try
            ' This is reached even when no probe matched. In that case ikn is Nothing and the
            ' region is still registered.
            Cache.cfa(group)
            ' The same group object is both cached and added as the partition, so both places
            ' share the start, size and detected volume set above.
            Me.Disk.Partitions.Add(CType(group, Partition))
            Me.DialogResult = True
            Me.Close()
        End Sub
    End Class
End Namespace
