''' <summary>
''' Finds the file system of each device that the disk list's drive scan or the hub's open-files
''' path lists, and of the partitions listed for it, from its boot sector, as the other versions'
''' disk lists do at the same place. The recovery scan hands the result to its stages as
''' StorageDevice2._detectedBootSector: a TextureInfo for FAT and exFAT, a ByteBuffer2 for NTFS.
''' </summary>
Public NotInheritable Class Tracer
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The device and each of its partitions get the boot sector found at their start, or Nothing.
    ''' </summary>
    Friend Shared Sub WriteEvent(device As StorageDevice2)
        DetectFileSystem(device)
        For Each partition As StorageDevice2 In device.Partitions
            DetectFileSystem(partition)
        Next
    End Sub

    ''' <summary>
    ''' 128 KiB are read once and shared by the detectors; the first that matches wins. The kinds
    ''' are told apart by the fields each format defines, since the main version compares name
    ''' fields only through hidden strings.
    ''' </summary>
    Private Shared Sub DetectFileSystem(target As StorageDevice2)
        Dim buffer(131071) As Byte
        target.TryReadCached(0L, buffer, buffer.Length, 0, 0)
        target._detectedBootSector = If(TryReadFat(buffer), If(TryReadNtfs(buffer), TryReadExFat(buffer)))
    End Sub

    ''' <summary>
    ''' FAT: the BIOS parameter block, with the 32-bit counts where the 16-bit ones are zero. The
    ''' cluster count tells the table width, as the format defines it: under 4085 FAT12, which the
    ''' FAT stage does not read (it reads 16- and 32-bit tables), under 65525 FAT16, else FAT32.
    ''' Cluster n lies at BaseOffset + n * cluster size, so BaseOffset is two clusters before the data area.
    ''' </summary>
    Private Shared Function TryReadFat(buffer As Byte()) As KernelItem
        Dim bytesPerSector As Long = BitConverter.ToUInt16(buffer, 11)
        Dim sectorsPerCluster As Long = buffer(13)
        Dim reservedSectors As Long = BitConverter.ToUInt16(buffer, 14)
        Dim fatCount As Long = buffer(16)
        Dim sectorsPerFat As Long = BitConverter.ToUInt16(buffer, 22)
        If sectorsPerFat = 0L Then sectorsPerFat = BitConverter.ToUInt32(buffer, 36)
        Dim totalSectors As Long = BitConverter.ToUInt16(buffer, 19)
        If totalSectors = 0L Then totalSectors = BitConverter.ToUInt32(buffer, 32)
        If BitConverter.ToUInt16(buffer, 510) <> &HAA55 OrElse bytesPerSector < 512 OrElse (bytesPerSector And (bytesPerSector - 1)) <> 0 OrElse
           sectorsPerCluster = 0 OrElse (sectorsPerCluster And (sectorsPerCluster - 1)) <> 0 OrElse reservedSectors = 0 OrElse fatCount = 0 OrElse sectorsPerFat = 0 Then
            Return Nothing
        End If
        Dim rootEntries As Long = BitConverter.ToUInt16(buffer, 17)
        Dim rootStart As Long = bytesPerSector * (reservedSectors + fatCount * sectorsPerFat)
        Dim dataStart As Long = rootStart + SizeFormatter.AlignUp(rootEntries * 32L, bytesPerSector)
        Dim clusters As Long = (totalSectors * bytesPerSector - dataStart) \ (bytesPerSector * sectorsPerCluster)
        If clusters < 4085 Then Return Nothing

        Dim info As New TextureInfo With {.Format = StringResolver.Lookup(-2108079322)}
        info.SetBitDepth(If(clusters < 65525, 16, 32))
        info.SetBytesPerSector(bytesPerSector)
        info.SetSectorsPerCluster(sectorsPerCluster)
        info.SetTableOffset(bytesPerSector * reservedSectors)
        info.BaseOffset = dataStart - 2L * info.GetClusterSize()
        If info.GetBitDepth() = 32 Then
            info.SetRootCluster(BitConverter.ToUInt32(buffer, 44))
        Else
            ' The root directory lies before the clusters: each entry's place, taken down to the
            ' cluster grid as the FAT stage takes a found entry, maps to the root.
            Dim places As New HashSet(Of Long)
            For entry As Long = 0 To rootEntries - 1
                places.Add(FatVolume.AlignDown(rootStart + 32L * entry, info.BaseOffset, info.GetClusterSize()))
            Next
            info.Values = places.ToArray()
        End If
        Return info
    End Function

    ''' <summary>
    ''' NTFS: no reserved sectors and no allocation tables, and the master file table's cluster set.
    ''' A sectors-per-cluster byte above 128 is a negative power of two: 244 gives 1 &lt;&lt; 12.
    ''' </summary>
    Private Shared Function TryReadNtfs(buffer As Byte()) As KernelItem
        Dim bytesPerSector As Long = BitConverter.ToUInt16(buffer, 11)
        If BitConverter.ToUInt16(buffer, 510) <> &HAA55 OrElse bytesPerSector < 512 OrElse BitConverter.ToUInt16(buffer, 14) <> 0 OrElse buffer(16) <> 0 OrElse BitConverter.ToInt64(buffer, 48) <= 0L Then
            Return Nothing
        End If
        Dim info As New ByteBuffer2 With {.Capacity = bytesPerSector}
        info.SetBytesPerSector(bytesPerSector)
        info.SetSectorsPerCluster(If(buffer(13) <= 128, CLng(buffer(13)), 1L << (256 - buffer(13))))
        Return info
    End Function

    ''' <summary>
    ''' exFAT: bytes 11 to 63, where FAT keeps its parameter block, are zero, and the sizes are
    ''' powers of two (shift 9 is 512 bytes). Tried at 0, then at 6144 and 49152, the backup boot
    ''' sector of 512- and 4096-byte sectors. The heap offset is in sectors; BaseOffset is two clusters
    ''' before it, so cluster 2 maps to the heap's start.
    ''' </summary>
    Private Shared Function TryReadExFat(buffer As Byte()) As KernelItem
        For Each start As Integer In New Integer() {0, 6144, 49152}
            If BitConverter.ToUInt16(buffer, start + 510) = &HAA55 AndAlso buffer(start + 108) >= 9 AndAlso buffer(start + 108) <= 12 AndAlso
               buffer.Skip(start + 11).Take(53).All(Function(b) b = 0) Then
                Dim info As New TextureInfo With {.Format = StringResolver.Lookup(-2108073853)}
                info.SetBytesPerSector(1L << buffer(start + 108))
                info.SetSectorsPerCluster(1L << buffer(start + 109))
                info.SetTableOffset(BitConverter.ToUInt32(buffer, start + 80) * info.GetBytesPerSector())
                info.BaseOffset = BitConverter.ToUInt32(buffer, start + 88) * info.GetBytesPerSector() - 2L * info.GetClusterSize()
                info.SetRootCluster(BitConverter.ToUInt32(buffer, start + 96))
                Return info
            End If
        Next
        Return Nothing
    End Function
End Class
