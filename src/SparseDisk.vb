Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Sparse extent image. The grain map built in OnOpened maps grain-aligned disk offsets to byte
''' offsets in the file, and reads use that map.
''' </summary>
Friend NotInheritable Class SparseDisk
    Inherits MappedFileSource

    ''' <summary>
    '''   Header of a sparse extent.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private NotInheritable Class Header
        ''' <summary>
        '''   Magic number.
        ''' </summary>
        <FieldOffset(0)> Friend _magic As UInteger

        ''' <summary>
        '''   Version.
        ''' </summary>
        <FieldOffset(4)> Friend _version As UInteger

        ''' <summary>
        '''   Flags.
        ''' </summary>
        <FieldOffset(8)> Friend _flags As UInteger

        ''' <summary>
        '''   Extent size in sectors.
        ''' </summary>
        <FieldOffset(12)> Friend _capacity As UInteger

        ''' <summary>
        '''   Grain size in sectors.
        ''' </summary>
        <FieldOffset(16)> Friend _grainSize As Integer

        ''' <summary>
        '''   Grain directory offset in sectors.
        ''' </summary>
        <FieldOffset(20)> Friend _grainDirectoryOffset As Integer

        ''' <summary>
        '''   Number of grain directory entries.
        ''' </summary>
        <FieldOffset(24)> Friend _grainCount As Integer

        Public Overrides Function ToString() As String
            Return StringResolver.Lookup(-2108122633) & StringResolver.Lookup(-2108122675) & _magic.ToString(StringResolver.Lookup(-2108079866)) & StringResolver.Lookup(-2108082850) &
                StringResolver.Lookup(-2108122659) & _version.ToString(StringResolver.Lookup(-2108079866)) & StringResolver.Lookup(-2108082850) &
                StringResolver.Lookup(-2108122707) & _flags.ToString(StringResolver.Lookup(-2108079866)) & StringResolver.Lookup(-2108082850) &
                StringResolver.Lookup(-2108122696) & _capacity.ToString(StringResolver.Lookup(-2108051296)) & StringResolver.Lookup(-2108082850) &
                StringResolver.Lookup(-2108122741) & _grainSize.ToString(StringResolver.Lookup(-2108051296)) & StringResolver.Lookup(-2108082850) &
                StringResolver.Lookup(-2108123034) & _grainDirectoryOffset.ToString(StringResolver.Lookup(-2108051296)) & StringResolver.Lookup(-2108082850) &
                StringResolver.Lookup(-2108123016) & _grainCount.ToString(StringResolver.Lookup(-2108079866)) & StringResolver.Lookup(-2108082850)
        End Function
    End Class

    Private _typeName As String = StringResolver.Lookup(-2108123049)
    Private _diskKind As StorageDevice2.DiskKind = StorageDevice2.DiskKind.VmdkCowd

    ''' <summary>
    ''' The key is the disk byte offset where a grain starts, and the value is the file byte offset
    ''' of that grain. Absent keys read as zeros.
    ''' </summary>
    Private _grainMap As ShardedDictionary(Of Long, Long)

    Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
        Return _typeName
    End Function

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return _diskKind
    End Function

    Friend Overrides Function GetDetectionKey() As String
        Return String.Format(StringResolver.Lookup(-2108123097), _deviceId)
    End Function

    ''' <summary>
    '''   Reads the header and the grain directory of the image.
    '''   After calling this, _currentOffset and Position will have values,
    '''   and the grain map is filled.
    ''' </summary>
    ''' <exception cref="InvalidOperationException">
    '''   Thrown if the header is not valid or the grain tables cannot be read.
    ''' </exception>
    Protected Overrides Sub OnOpened()
        Dim hdr As New Header()

        ' The buffer is sized to the marshalled header, which is 28 bytes given the last field at
        ' offset 24.
        Dim headerBytes As Byte() = New Byte(Marshal.SizeOf(hdr) - 1) {}
        ReadBlock(0L, headerBytes, headerBytes.Length, 0, 0)

        Dim structBytes As Byte() = headerBytes
        Dim structOffset As Long = 0L
        Dim structTarget As Header = hdr
        Dim pin As GCHandle = Nothing
        Dim pinnedAddress As IntPtr = Nothing
        Trace.Assert(structBytes.Length >= structOffset + Marshal.SizeOf(structTarget))
        ' The array is pinned so its address stays fixed while PtrToStructure copies into hdr, and
        ' it is released straight after.
        pin = GCHandle.Alloc(structBytes, GCHandleType.Pinned)
        pinnedAddress = pin.AddrOfPinnedObject()
        Marshal.PtrToStructure(New IntPtr(pinnedAddress.ToInt64() + structOffset), structTarget)
        pin.Free()

        TraceLog.WriteToFile(StringResolver.Lookup(-2108123085), hdr.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        '1. Check for invalid values of the magic number and corrupt flag bits.
        If hdr._magic <> &H44574F43UI Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108123127))
        ElseIf (hdr._flags And (Not 3UI)) <> 0 Then
            ' Only the two low flag bits may be set, and any higher bit rejects the image.
            Throw New InvalidOperationException(StringResolver.Lookup(-2108122909) & hdr._flags.ToString(StringResolver.Lookup(-2108079866)))
        ElseIf hdr._grainSize <= 0 OrElse hdr._grainCount < 0 OrElse hdr._grainDirectoryOffset < 0 Then
            ' The grain size is the divisor for every offset, so it must be positive. A negative
            ' count or offset would give negative array sizes or file positions.
            Throw New InvalidOperationException("Invalid grain layout in header: " & hdr.ToString())
        End If

        'If passed then we can set our disk- and sector sizes, and create the grain tables
        '(their entries are spread around a file, so we do before any read operations then store
        'them in a more sensible way).

        _currentOffset = hdr._grainSize * 512L
        ' _currentOffset is the grain size in bytes, for example 128 sectors * 512 = 65536. Its
        ' base-2 logarithm, rounded to an integer (16 here), is passed to the dictionary
        ' constructor.
        _grainMap = New ShardedDictionary(Of Long, Long)(CInt(Math.Log(_currentOffset, 2)))
        ' Position is set to the disk size in bytes, which is capacity sectors * 512.
        Position = CLng(hdr._capacity) * 512L

        TraceLog.WriteToFile(StringResolver.Lookup(-2108122943), hdr._grainCount, hdr._grainDirectoryOffset * 512L, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        'Only as many directory entries as the extent capacity can address are used.
        Dim sectorsPerTable As Long = CLng(hdr._grainSize) * 4096L
        ' Each grain table has 4096 entries, so one table covers grainSize * 4096 sectors. For
        ' example, grainSize 128 with capacity 2097152 sectors gives 524288 sectors per table and
        ' 4 tables needed, rounded up.
        Dim tablesNeeded As Long = (CLng(hdr._capacity) + sectorsPerTable - 1L) \ sectorsPerTable
        ' Directory entries beyond what the capacity can address are ignored. A result of zero
        ' gives empty arrays, and the loop below does not run.
        Dim dirEntries As Integer = CInt(Math.Min(CLng(hdr._grainCount), tablesNeeded))

        ' Each directory entry is a 4-byte sector number of a grain table.
        Dim gdRaw = New Byte(((dirEntries * 4) - 1)) {}
        Dim grainDir() As UInteger = New UInteger((dirEntries - 1)) {}
        If Not ReadBlock(hdr._grainDirectoryOffset * 512L, gdRaw, gdRaw.Length, 0, 0) Then
            Throw New InvalidOperationException("grain directory read failed.")
        End If
        System.Buffer.BlockCopy(gdRaw, 0, grainDir, 0, gdRaw.Length)

        ' One grain table is 4096 entries * 4 bytes = 16384 bytes, and this buffer is reused for
        ' every table.
        Dim gtRaw = New Byte((16384 - 1)) {}
        Dim grainTable() As UInteger = New UInteger((4096 - 1)) {}

        Dim i = 0L

        While i <= (grainDir.Length - 1)
            Dim gtLoc As Long = grainDir(CInt(i)) 'Find a grain table location in the list...
            ' A zero entry means the table is not stored, so all of its grains read as zeros.
            If gtLoc <> 0 Then 'But only deal with those that are represented in the file.
                Dim readLoc = gtLoc * 512L
                If Not ReadBlock(readLoc, gtRaw, gtRaw.Length, 0, 0) Then
                    Throw New InvalidOperationException("grain table read failed.")
                End If
                System.Buffer.BlockCopy(gtRaw, 0, grainTable, 0, gtRaw.Length)

                Dim j = 0L

                While j <= (grainTable.Length - 1)
                    ' The table entry is the grain's sector in the file.
                    Dim grainLoc = CLng(grainTable(CInt(j))) * 512L

                    If grainLoc <> 0 Then
                        'For grains that are represented in the file, we add the
                        'right value at the right place in our mapping.
                        Dim ofs = ((4096L * i) + j) * _currentOffset
                        ' The key is the disk offset: (table index * 4096 + entry index) grains
                        ' times the grain bytes. For example, table 1, entry 3 with 64 KiB grains
                        ' gives (4096 + 3) * 65536.
                        _grainMap.Add(ofs, grainLoc)
                    End If

                    j += 1L
                End While
            End If

            i += 1L
        End While

        TraceLog.WriteToFile(StringResolver.Lookup(-2108123003), _grainMap.Count, SizeFormatter.FormatSize(_grainMap.Count * _currentOffset), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    '''   Reads data from the image; areas that are not stored in the file are cleared.
    ''' </summary>
    Protected Overrides Function TryReadAt(ByVal ofs As Long, ByVal buf() As Byte, ByVal len As Long,
                                           ByVal bufIndex As Integer, ByVal timeout As Integer) As Boolean

        ' If the underlying read fails, the whole requested range is overwritten with zeros, or
        ' with FillPattern repeated from its first byte at bufIndex, and False is returned.
        If Not TryReadFull(ofs, buf, len, bufIndex, StorageDevice2.AccessMode.VmdkExtent) Then
            Dim target As Byte() = buf
            Dim start As Long = bufIndex
            Dim count As Long = len
            If FillPattern.Pattern.Length = 0 Then
                NativeCrypto.Zerofill(target, CInt(start), CInt(count))
            Else
                Dim patternIndex As Integer = 0
                For k As Long = start To start + count - 1L
                    target(CInt(k)) = FillPattern.Pattern(patternIndex)
                    patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
                Next
            End If
            Return False
        End If

        ' A timeout of 0 means the instance default is used.
        If timeout = 0 Then timeout = _timeoutMs

        ' The lock serializes the reads and the statistics fields updated below.
        SyncLock _readBuffers
            Dim deltaOfs = Math.Abs(ofs - _elapsedBase)

            ' A read that does not start where the previous one ended is counted here, and
            ' _slowOperations adds up the jump distance in bytes.
            If deltaOfs <> 0 Then _queuedBytesPeak += 1
            _slowOperations += deltaOfs
            _elapsedBase = ofs + len

            Dim remainingLen = len
            Dim clock = New UptimeClock()

            Do Until remainingLen <= 0

                ' Each piece stays inside one grain. For example, with 65536-byte grains, ofs
                ' 70000 and len 100000 give a first piece of 61072 bytes at 4464 into the grain
                ' keyed 65536.
                Dim sectorOfs = ofs Mod _currentOffset

                Dim sectorLen = Math.Min(remainingLen, _currentOffset - sectorOfs)

                Dim key = SizeFormatter.AlignDown(ofs, _currentOffset)

                Dim sectorLoc As Long

                ' A missing key or a zero location means the grain is not stored in the file, so
                ' this piece reads as zeros.
                If Not _grainMap.TryGetValue(key, sectorLoc) OrElse (sectorLoc = 0) Then
                    Array.Clear(buf, bufIndex, CInt(sectorLen))
                Else
                    Dim dataLoc = sectorLoc + sectorOfs

                    ' A failed read of an allocated grain also leaves zeros for that piece, and
                    ' the method still returns True.
                    If Not ReadBlock(dataLoc, buf, sectorLen, bufIndex, timeout) Then
                        Array.Clear(buf, bufIndex, CInt(sectorLen))
                    End If
                End If

                ofs += sectorLen
                remainingLen -= sectorLen
                bufIndex = CInt(bufIndex + sectorLen)

            Loop

            ' The full requested length is counted, including zero-filled pieces.
            Interlocked.Add(_bytesTransferred, len)

            RecordElapsed(clock.Elapsed)
        End SyncLock
        Return True
    End Function

End Class
