' Collects a new partition's start and length from the dialog, checks that they fit inside the
' chosen Disk, and then probes the partition's first bytes for a known file-system boot record.
' The probes run in a fixed order, and each one runs only while no earlier probe has matched. The
' first match sets the partition's FileSystem. The result is logged, and the partition is written
' through PartitionWriter and added to the disk's list before the dialog closes with a true
' result. Disk must be assigned before the window loads, because both the load handler and the
' confirm handler read Disk.Size.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls

Namespace App
    Partial Public NotInheritable Class AddPartitionWindow
        Public Disk As Device

        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Both combos start at their first item, and TotalBox is filled with Disk.Size divided by
        ''' 512 using integer division, so a 1,048,576-byte disk shows 2048.
        ''' </summary>
        Private Sub PageLoaded(sender As Object, e As RoutedEventArgs)
            StartUnitCombo.UpdateLayout()
            SizeUnitCombo.UpdateLayout()
            StartUnitCombo.SelectedIndex = 0
            SizeUnitCombo.SelectedIndex = 0
            SizeBox.Text = StringTable.Get(-1211222429)
            TotalBox.Text = (Disk.Size \ 512).ToString()
        End Sub

        Private Sub PageSelfcheck(sender As Object, e As RoutedEventArgs)
            Dim newPartition As Partition
            Dim length, start, startUnit, lengthUnit As Long
            Try
                ' The start value is read from SizeBox using the tag of SizeUnitCombo. A tag of 0
                ' means a percentage of Disk.Size, and any other tag is a byte multiplier. A parse
                ' failure or a missing selection is reported here and aborts the handler.
                startUnit = Long.Parse(CType(SizeUnitCombo.SelectedItem, ComboBoxItem).Tag.ToString())
                If startUnit = 0 Then
                    Dim percent = Double.Parse(SizeBox.Text.Trim()) / 100
                    ' Percent input is floored to whole bytes: 25 on a 1,000,003-byte disk gives
                    ' floor(250000.75) = 250000.
                    start = CLng(Math.Floor(percent * Disk.Size))
                Else
                    start = Long.Parse(SizeBox.Text.Trim()) * startUnit
                End If
            Catch ex As Exception
                MessageBox.Show(StringTable.Get(-1211222421) & Environment.NewLine & StringTable.Get(-1211222472) & Environment.NewLine & ex.Message, StringTable.Get(-1211222499), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End Try
            Try
                ' The length value is read from TotalBox using the tag of StartUnitCombo, under
                ' the same rule: a tag of 0 is a percentage, otherwise the value is multiplied by
                ' the tag.
                lengthUnit = Long.Parse(CType(StartUnitCombo.SelectedItem, ComboBoxItem).Tag.ToString())
                If lengthUnit = 0 Then
                    Dim percent = Double.Parse(TotalBox.Text.Trim()) / 100
                    length = CLng(Math.Floor(percent * Disk.Size))
                Else
                    length = Long.Parse(TotalBox.Text.Trim()) * lengthUnit
                End If
            Catch ex As Exception
                MessageBox.Show(StringTable.Get(-1211222277) & Environment.NewLine & StringTable.Get(-1211222472) & Environment.NewLine & ex.Message, StringTable.Get(-1211222499), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End Try
            ' Lengths of 512 bytes or less are rejected, so the partition is always larger than
            ' one 512-byte sector.
            If length <= 512 Then
                MessageBox.Show(StringTable.Get(-1211222323), StringTable.Get(-1211222499), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            ' All values are in bytes, and the partition must start and end within the disk.
            If start < 0 OrElse start + length > Disk.Size Then
                ' For example, start 600 with length 500 on a 1000-byte disk gives 1100, which is
                ' past the end and rejected.
                MessageBox.Show(StringTable.Get(-1211222364), StringTable.Get(-1211222499), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            newPartition = New Partition()
            newPartition.Members.Add(Disk)
            newPartition.Offset = start
            newPartition.Length = length
            Dim target As Device = newPartition
            ' The buffer holds 131072 bytes, which covers every offset probed below, including the
            ' exFAT copy searched at 49152 and the tag offset of the last probe.
            Dim buffer = New Byte(131071) {}
            target.Read(0, buffer, buffer.Length, 0, 0)
            ' This Try has no Catch, so a parse exception still runs the logging in Finally and
            ' then leaves the handler before the partition is written.
            Try
                Dim detected As Boolean

                ' FAT12 / FAT16
                Dim fatName = Encoding.ASCII.GetString(buffer, 54, 8).Trim()
                ' Both accepted names lead to FatType 16 and the same FileSystemName.
                If fatName <> StringTable.Get(-1211231348) And fatName <> StringTable.Get(-1211230965) Then
                    detected = False
                Else
                    Dim fat = New FatVolume()
                    fat.FatType = 16
                    fat.FileSystemName = StringTable.Get(-1211231348)
                    target.FileSystem = fat
                    fat.SectorsPerCluster = buffer(13)
                    fat.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                    fat.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                    fat.ReservedSectors = BitConverter.ToUInt16(buffer, 14)
                    fat.SectorsPerFat = BitConverter.ToUInt16(buffer, 22)
                    If fat.SectorsPerFat = 0 Then
                        fat.SectorsPerFat = BitConverter.ToUInt32(buffer, 36)
                    End If
                    fat.FatCount = buffer(16)
                    fat.TotalSectors = BitConverter.ToUInt16(buffer, 19)
                    If fat.TotalSectors = 0 Then
                        fat.TotalSectors = BitConverter.ToUInt32(buffer, 32)
                    End If
                    Dim rootEntryCount As Long = BitConverter.ToUInt16(buffer, 17)
                    Dim rootSize = SafeMath.RoundUp(rootEntryCount * 32L, fat.BytesPerSector)
                    fat.FatOffset = fat.BytesPerSector * fat.ReservedSectors
                    ' The data region starts after the reserved sectors, all FAT copies and the
                    ' root directory. Two clusters are then subtracted because cluster numbering
                    ' begins at 2. For example, 512-byte sectors, 1 reserved sector, 2 FATs of 9
                    ' sectors and 224 root entries (7168 bytes) put the data at 16896, stored as
                    ' 15872 when ClusterSize is 512.
                    fat.DataOffset = fat.BytesPerSector * (fat.ReservedSectors + fat.FatCount * fat.SectorsPerFat) + rootSize - 2L * fat.ClusterSize
                    fat.SerialNumber = BitConverter.ToUInt32(buffer, 39)
                    fat.VolumeLabel = Encoding.ASCII.GetString(buffer, 43, 11).Trim()
                    Dim rootCount As Long = BitConverter.ToUInt16(buffer, 17)
                    Dim rootOffset = fat.BytesPerSector * (fat.ReservedSectors + fat.FatCount * fat.SectorsPerFat)
                    Dim rootEntries = New HashSet(Of Long)()
                    ' Each 32-byte root entry offset is mapped through BenchMath.Locate. The
                    ' HashSet drops duplicate results, and a root count of 0 leaves RootEntries
                    ' unassigned.
                    For i As Long = 0 To rootCount - 1
                        rootEntries.Add(BenchMath.Locate(rootOffset + 32L * i, fat.FatOffset, fat.ClusterSize))
                    Next
                    If rootEntries.Count > 0 Then
                        fat.RootEntries = rootEntries.ToArray()
                    End If
                    detected = True
                End If

                ' FAT32
                If Not detected Then
                    ' The FAT32 extended boot record keeps its type name at 82 and its serial and
                    ' label at 67 and 71. FAT32 volumes normally store 0 root entries, so rootSize
                    ' adds nothing to DataOffset.
                    Dim fat32Name = Encoding.ASCII.GetString(buffer, 82, 8).Trim()
                    If fat32Name <> StringTable.Get(-1211229072) Then
                        detected = False
                    Else
                        Dim fat = New FatVolume()
                        fat.FatType = 32
                        fat.FileSystemName = StringTable.Get(-1211229072)
                        target.FileSystem = fat
                        fat.SectorsPerCluster = buffer(13)
                        fat.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                        fat.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                        fat.ReservedSectors = BitConverter.ToUInt16(buffer, 14)
                        fat.SectorsPerFat = BitConverter.ToUInt16(buffer, 22)
                        If fat.SectorsPerFat = 0 Then
                            fat.SectorsPerFat = BitConverter.ToUInt32(buffer, 36)
                        End If
                        fat.FatCount = buffer(16)
                        fat.TotalSectors = BitConverter.ToUInt16(buffer, 19)
                        If fat.TotalSectors = 0 Then
                            fat.TotalSectors = BitConverter.ToUInt32(buffer, 32)
                        End If
                        Dim rootEntryCount As Long = BitConverter.ToUInt16(buffer, 17)
                        Dim rootSize = SafeMath.RoundUp(rootEntryCount * 32L, fat.BytesPerSector)
                        fat.FatOffset = fat.BytesPerSector * fat.ReservedSectors
                        fat.DataOffset = fat.BytesPerSector * (fat.ReservedSectors + fat.FatCount * fat.SectorsPerFat) + rootSize - 2L * fat.ClusterSize
                        fat.SerialNumber = BitConverter.ToUInt32(buffer, 67)
                        fat.VolumeLabel = Encoding.ASCII.GetString(buffer, 71, 11).Trim()
                        fat.RootCluster = BitConverter.ToUInt32(buffer, 44)
                        detected = True
                    End If
                End If

                ' NTFS
                If Not detected Then
                    Dim ntfsName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                    If ntfsName <> StringTable.Get(-1211228753) Then
                        detected = False
                    Else
                        Dim ntfs = New Ext2Volume()
                        target.FileSystem = ntfs
                        ntfs.SectorsPerCluster = buffer(13)
                        ntfs.BytesPerSector = BitConverter.ToUInt16(buffer, 11)
                        ntfs.OemName = Encoding.ASCII.GetString(buffer, 3, 8).Trim()
                        ' NTFS stores 64-bit sector and MFT cluster numbers at 40, 48 and 56.
                        ntfs.TotalSectors = BitConverter.ToInt64(buffer, 40)
                        ntfs.MftCluster = BitConverter.ToInt64(buffer, 48)
                        ntfs.MftMirrorCluster = BitConverter.ToInt64(buffer, 56)
                        ntfs.SerialNumber = BitConverter.ToUInt32(buffer, 72)
                        Dim clusterValue As Integer = buffer(13)
                        ' The SectorsPerCluster set at 151 is replaced here. Bytes above 128 are
                        ' treated as a negative power of two: 246 gives 246 - 256 = -10, so the
                        ' value becomes 1 << 10 = 1024.
                        If clusterValue <= 128 Then
                            ntfs.SectorsPerCluster = clusterValue
                        Else
                            ntfs.SectorsPerCluster = 1 << (0 - (clusterValue - 256))
                        End If
                        detected = True
                    End If
                End If

                ' exFAT
                If Not detected Then
                    Dim isExFat = True
                    Dim baseOffset As Integer = 0
                    ' The exFAT name is checked at the main boot sector, then at 6144 and 49152,
                    ' which are 12 sectors of 512 and of 4096 bytes. The first offset that matches
                    ' becomes baseOffset for every field read below.
                    Dim exFatName = Encoding.ASCII.GetString(buffer, baseOffset + 3, 8).Trim()
                    If exFatName <> StringTable.Get(-1211228782) Then
                        baseOffset = 6144
                        exFatName = Encoding.ASCII.GetString(buffer, baseOffset + 3, 8).Trim()
                        If exFatName <> StringTable.Get(-1211228782) Then
                            baseOffset = 49152
                            exFatName = Encoding.ASCII.GetString(buffer, baseOffset + 3, 8).Trim()
                            If exFatName <> StringTable.Get(-1211228782) Then
                                isExFat = False
                            End If
                        End If
                    End If
                    If isExFat Then
                        Dim exFat = New FatVolume()
                        exFat.FatType = 32
                        exFat.FileSystemName = StringTable.Get(-1211234517)
                        target.FileSystem = exFat
                        ' Bytes 108 and 109 hold shift counts: 9 gives 512-byte sectors, and 3
                        ' then gives 8 sectors per cluster. The FAT and cluster-heap offsets are
                        ' sector numbers and are converted to bytes.
                        exFat.BytesPerSector = 1 << buffer(baseOffset + 108)
                        exFat.TotalSectors = BitConverter.ToInt64(buffer, baseOffset + 72)
                        exFat.FatOffset = BitConverter.ToUInt32(buffer, baseOffset + 80) * exFat.BytesPerSector
                        exFat.SectorsPerCluster = 1 << buffer(baseOffset + 109)
                        ' As in the FAT branches, two clusters are subtracted so that cluster n is
                        ' found at DataOffset + n times ClusterSize.
                        exFat.DataOffset = BitConverter.ToUInt32(buffer, baseOffset + 88) * exFat.BytesPerSector - 2L * exFat.ClusterSize
                        exFat.RootCluster = BitConverter.ToUInt32(buffer, baseOffset + 96)
                        exFat.SerialNumber = BitConverter.ToUInt32(buffer, baseOffset + 100)
                    End If
                    detected = isExFat
                End If

                ' Superblock at 1024
                If Not detected Then
                    Dim superBlock As lw.SuperBlock
                    ' The structure is read from offset 1024 of the buffer, and only its IsValid
                    ' result decides whether this probe matches.
                    BenchMath.ReadStruct(Of lw.SuperBlock)(buffer, 1024, superBlock)
                    If Not superBlock.IsValid Then
                        detected = False
                    Else
                        Dim info = New VolumeInfo()
                        info.BlockSize = superBlock.BlockSize
                        info.BlockCount = superBlock.BlockCount
                        info.VolumeName = superBlock.VolumeName
                        target.FileSystem = info
                        detected = True
                    End If
                End If

                If Not detected Then
                    Try
                        Dim magic = Encoding.ASCII.GetString(buffer, 0, 4)
                        If magic <> StringTable.Get(-1211228794) Then
                            detected = False
                        Else
                            ' The 16-bit length at 102 is big-endian: bytes 0x00 and 0x20 give 32,
                            ' so the tag is read at offset 64.
                            Dim nameLength As Long = (CUShort(buffer(102)) << 8) Or buffer(103)
                            Dim tagOffset As Long = 2L * nameLength
                            Dim tag = Encoding.ASCII.GetString(buffer, CInt(tagOffset), 4)
                            If tag <> StringTable.Get(-1211228787) Then
                                detected = False
                            Else
                                target.FileSystem = New XfsVolume()
                                detected = True
                            End If
                        End If
                    Catch ex As Exception
                        ' A length near 65535 puts the tag offset past the buffer's end (131070 +
                        ' 4 > 131072). The resulting exception is caught here and counts as no
                        ' match.
                        detected = False
                    End Try
                End If
            Finally
                If target.FileSystem IsNot Nothing Then
                    ' The lock keeps the header line and the property lines together relative to
                    ' other code that locks the same root.
                    SyncLock LogSync.SyncRoot
                        Logger.Write(StringTable.Get(-1211228913), target.DisplayName, target.FileSystem.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        For Each entry As KeyValuePair(Of String, String) In target.FileSystem.GetProperties()
                            Logger.Write(StringTable.Get(-1211228680), entry.Key, entry.Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Next
                    End SyncLock
                Else
                    Logger.Write(StringTable.Get(-1211228714), target.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            End Try
            ' The partition is written and added to Disk.Partitions whether or not a file system
            ' was detected.
            PartitionWriter.Write(newPartition)
            Disk.Partitions.Add(newPartition)
            DialogResult = True
            Close()
        End Sub

        Private Sub PageCancellation(sender As Object, e As RoutedEventArgs)
            ' Setting DialogResult to false tells the caller that no partition was added.
            DialogResult = False
            Close()
        End Sub
    End Class
End Namespace
