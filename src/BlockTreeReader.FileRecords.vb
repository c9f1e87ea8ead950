Partial Public NotInheritable Class BlockTreeReader

    ''' <summary>
    ''' Checks a FILE record (signature, sizes and the update sequence in the last two bytes of
    ''' every 512-byte step), puts the saved bytes back, and reads its attributes. Returns Nothing
    ''' when a check fails. recordSize gets the record's allocated size.
    ''' Fields: RecordNumber is the record number, BaseRecord the base record (its own number for a
    ''' base record), ParentRecord the parent folder, DataSize the data size, LastCluster the last
    ''' cluster of the data, DataStart..DataEnd the data runs (or resident data) in the
    ''' record and DataLength their length; the times are local DateTime ticks.
    ''' </summary>
    Private Function ParseRecord(data() As Byte, length As Long, offset As Long, ByRef recordSize As Long) As BlockHeader
        If length < 48 OrElse data(0) <> 70 OrElse data(1) <> 73 OrElse data(2) <> 76 OrElse data(3) <> 69 Then Return Nothing
        Dim usaOffset As Integer = BitConverter.ToUInt16(data, 4)
        Dim usaCount As Integer = BitConverter.ToUInt16(data, 6)
        recordSize = BitConverter.ToUInt32(data, 28)
        ' Offsets in the record are kept as UShort, so a record ends below 64 KiB.
        If usaCount < 2 OrElse recordSize <> (usaCount - 1) * 512L OrElse recordSize > Math.Min(length, 65024L) OrElse usaOffset + usaCount * 2 > recordSize Then Return Nothing
        For i As Integer = 1 To usaCount - 1
            Dim tail As Integer = i * 512 - 2
            If data(tail) <> data(usaOffset) OrElse data(tail + 1) <> data(usaOffset + 1) Then Return Nothing
            data(tail) = data(usaOffset + 2 * i)
            data(tail + 1) = data(usaOffset + 2 * i + 1)
        Next

        Dim header As New BlockHeader
        header.RecordSize = recordSize
        Dim flags As Integer = BitConverter.ToUInt16(data, 22)
        header.SetDeleted((flags And 1) = 0)
        header.SetFolder((flags And 2) <> 0)
        header.RecordNumber = BitConverter.ToUInt32(data, 44)
        Dim baseRecord As Long = BitConverter.ToInt64(data, 32) And &HFFFFFFFFFFFFL
        header.BaseRecord = If(baseRecord = 0, header.RecordNumber, CUInt(baseRecord))

        Dim position As Integer = BitConverter.ToUInt16(data, 20)
        While position + 24 <= recordSize
            Dim type As UInteger = BitConverter.ToUInt32(data, position)
            Dim attributeLength As Integer = BitConverter.ToInt32(data, position + 4)
            Dim nonResident As Boolean = data(position + 8) <> 0
            Dim value As Integer = position + BitConverter.ToUInt16(data, position + 20)
            If type = &HFFFFFFFFUI OrElse attributeLength < If(nonResident, 64, 24) OrElse position + attributeLength > recordSize OrElse (Not nonResident AndAlso value > position + attributeLength) Then Exit While
            Select Case type
                Case &H10UI
                    If Not nonResident AndAlso value + 32 <= recordSize Then
                        header.CreatedTicks = epoch.AddTicks(BitConverter.ToInt64(data, value)).Add(utcOffset).Ticks
                        header.ModifiedTicks = epoch.AddTicks(BitConverter.ToInt64(data, value + 8)).Add(utcOffset).Ticks
                        header.ChangedTicks = epoch.AddTicks(BitConverter.ToInt64(data, value + 16)).Add(utcOffset).Ticks
                        header.AccessedTicks = epoch.AddTicks(BitConverter.ToInt64(data, value + 24)).Add(utcOffset).Ticks
                        header.SetHasTimes(True)
                    End If
                Case &H20UI
                    header.SetHasAttributeList(True)
                    If nonResident Then
                        Dim runs As New EntryList
                        DecodeRuns(data, position + BitConverter.ToUInt16(data, position + 32), runs, position + attributeLength)
                        header.AddSegment(runs, BitConverter.ToInt64(data, position + 48))
                    End If
                Case &H30UI
                    ' A DOS name (namespace 2) gives way to any other name of the record.
                    If Not nonResident AndAlso value + 66 <= recordSize AndAlso value + 66 + data(value + 64) * 2 <= recordSize AndAlso (header.NameIndex = -1 OrElse header.Kind = EntryKind.Dos) Then
                        header.ParentRecord = BitConverter.ToUInt32(data, value)
                        header.Kind = CType(data(value + 65), EntryKind)
                        header.SetName(Text.Encoding.Unicode.GetString(data, value + 66, data(value + 64) * 2))
                    End If
                Case &H80UI
                    If data(position + 9) = 0 Then
                        header.SetHasData(True)
                        header.SetResident(Not nonResident)
                        If nonResident Then
                            If BitConverter.ToInt64(data, position + 16) = 0 Then
                                header.DataSize = BitConverter.ToInt64(data, position + 48)
                                header.LastCluster = BitConverter.ToInt64(data, position + 24)
                            End If
                            header.DataStart = CUShort(Math.Min(position + BitConverter.ToUInt16(data, position + 32), position + attributeLength))
                            header.DataEnd = CUShort(position + attributeLength)
                        Else
                            header.DataStart = CUShort(value)
                            header.DataEnd = CUShort(Math.Min(value + BitConverter.ToUInt32(data, position + 16), recordSize))
                            header.DataSize = header.DataEnd - header.DataStart
                        End If
                        header.DataLength = header.DataEnd - header.DataStart
                    End If
            End Select
            position += attributeLength
        End While
        Return header
    End Function

    ''' <summary>
    ''' Appends the data runs found at start (up to limit) to runs: each run is a header byte
    ''' (low half: size of the length, high half: size of the signed cluster step), the length and
    ''' the step. A run with no step is sparse and gets address -1.
    ''' </summary>
    Private Sub DecodeRuns(data() As Byte, start As Integer, runs As EntryList, limit As Integer)
        Dim cluster As Long = 0
        While start < limit AndAlso data(start) <> 0
            Dim lengthSize As Integer = data(start) And 15
            Dim stepSize As Integer = data(start) >> 4
            If lengthSize = 0 OrElse lengthSize > 8 OrElse stepSize > 8 OrElse start + 1 + lengthSize + stepSize > limit Then Exit While
            Dim count As Long = 0
            For i As Integer = lengthSize To 1 Step -1
                count = (count << 8) Or data(start + i)
            Next
            If stepSize = 0 Then
                runs.AppendRange(-1, count)
            Else
                Dim [step] As Long = If(data(start + lengthSize + stepSize) >= 128, -1L, 0L)
                For i As Integer = lengthSize + stepSize To lengthSize + 1 Step -1
                    [step] = ([step] << 8) Or data(start + i)
                Next
                cluster += [step]
                runs.AppendRange(cluster, count)
            End If
            start += 1 + lengthSize + stepSize
        End While
    End Sub

    ''' <summary>
    ''' Finds the volumes from the $MFT records that Reset kept, then builds each volume's tree
    ''' again from the records.
    ''' </summary>
    Friend Overrides Sub SetIdle(idle As Boolean)
        For Each offset As Long In offsets.ToArray()
            ReadVolumeBlocks(offset)
        Next
        GetRoot().Subdirs.Clear()
        For i As Integer = 0 To attributes.Count - 1
            BuildNodeGraph(attributes(i), i)
        Next
    End Sub

    ''' <summary>
    ''' Record flags. ReadOnly: a folder. Hidden: the record holds unnamed data. System: it has an
    ''' attribute list. Archive: the data is resident. Encrypted: the times were read. Dirty: the
    ''' record is not in use (deleted).
    ''' </summary>
    <Flags>
    Friend Enum EntryFlags As UInteger
        None = 0
        [ReadOnly] = 1
        Hidden = 2
        System = 4
        Archive = 8
        Encrypted = 16
        Dirty = 32
    End Enum

    ''' <summary>
    ''' The namespace of the name a record was given.
    ''' </summary>
    Friend Enum EntryKind As Byte
        Posix = 0
        Win32 = 1
        Dos = 2
        Win32AndDos = 3
    End Enum

    Partial Friend NotInheritable Class BlockHeader
        Friend CreatedTicks As Long
        Friend ModifiedTicks As Long
        Friend ChangedTicks As Long
        Friend AccessedTicks As Long
        Friend LastCluster As Long
        Friend DataSize As Long
        Friend Identifier As EntryList
        Friend ParentRecord As UInteger
        Friend NameIndex As Integer = -1
        Friend RecordNumber As UInteger
        Friend BaseRecord As UInteger
        Friend UseCount As Integer
        Friend DataEnd As UShort
        Friend DataStart As UShort
        Friend DataLength As UShort
        Friend Kind As EntryKind
        Friend SectorCount As Byte
        Friend Checksum As ULong
        Friend Flags As EntryFlags
        ''' <summary>
        ''' Slot 0 stands for no attribute list, so HasSegments tells whether one was found.
        ''' </summary>
        Friend SegmentIndex As UInteger
        Friend Segments As New List(Of SegmentLink) From {New SegmentLink(Nothing, 0)}

        Friend Function GetChecksum() As ULong
            Return Checksum
        End Function

        ''' <summary>
        ''' The runs of a non-resident attribute list and its size in bytes.
        ''' </summary>
        Partial Friend NotInheritable Class SegmentLink
            Friend Segment As EntryList
            Friend Size As Long
        End Class
    End Class

    ''' <summary>
    ''' One NTFS volume found: where it starts, its cluster and record sizes, and the runs of its
    ''' MFT (Extents) with the record numbers they hold.
    ''' </summary>
    Friend NotInheritable Class AttributeRecord
        Friend PartitionOffset As Long
        Friend ClusterSize As Long
        Friend RecordSize As Long
        Friend Key As String
        Friend Extents As New List(Of Extent)
        Friend RecordIds As New IntervalSet
        Friend ParentIds As New IntervalSet
        Friend RecordRanges As New IntervalSet

        ''' <summary>
        ''' Three 8-byte values, the key (4-byte UTF-8 length, -1 for Nothing), the extents, then
        ''' the three sets. Read takes the same order.
        ''' </summary>
        Friend Sub Write()
            For Each value As Long In New Long() {PartitionOffset, ClusterSize, RecordSize}
                WriteLong(value)
            Next
            Dim bytes() As Byte = If(Key Is Nothing, Nothing, Text.Encoding.UTF8.GetBytes(Key))
            WriteLong(If(bytes Is Nothing, -1, bytes.Length), 4)
            If bytes IsNot Nothing Then BinaryIo.Output.Write(bytes, 0, bytes.Length)
            WriteLong(Extents.Count, 4)
            For Each item As Extent In Extents
                item.WriteHeader()
            Next
            RecordIds.Serialize()
            ParentIds.Serialize()
            RecordRanges.Serialize()
        End Sub

        Friend Sub Read()
            PartitionOffset = ReadLong()
            ClusterSize = ReadLong()
            RecordSize = ReadLong()
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            Dim size As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
            If size >= 0 Then
                Dim bytes(size - 1) As Byte
                BinaryIo.ReadExact(bytes, 0, size)
                Key = Text.Encoding.UTF8.GetString(bytes)
            End If
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            For i As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1
                Dim item As New Extent
                item.ReadHeader()
                Extents.Add(item)
            Next
            RecordIds.Deserialize()
            ParentIds.Deserialize()
            RecordRanges.Deserialize()
        End Sub
    End Class

    ''' <summary>
    ''' A run of MFT records on the disk: its byte address, the number of its first record, the
    ''' record size and its length in bytes. Extents sort by first record.
    ''' </summary>
    Friend NotInheritable Class Extent
        Implements IComparable(Of Extent)

        Friend Address As Long
        Friend FirstRecord As Long
        Friend RecordSize As Long
        Private _length As Long

        Public Sub New()
        End Sub

        Public Sub New(address As Long, firstRecord As Long, recordSize As Long, length As Long)
            Me.Address = address
            Me.FirstRecord = firstRecord
            Me.RecordSize = recordSize
            _length = length
        End Sub

        Friend Function GetLength() As Long
            Return _length
        End Function

        Friend Sub SetLength(value As Long)
            _length = value
        End Sub

        Friend Function GetEndAddress() As Long
            Return Address + _length
        End Function

        Friend Function RecordCount() As Long
            Return _length \ RecordSize
        End Function

        ''' <summary>
        ''' The numbers of the records the extent holds.
        ''' </summary>
        Friend Iterator Function RecordIds() As IEnumerable(Of UInteger)
            For i As Long = FirstRecord To FirstRecord + RecordCount() - 1
                Yield CUInt(i)
            Next
        End Function

        ''' <summary>
        ''' The folders its records name as parents are only known from the records themselves.
        ''' </summary>
        Friend Function ParentIds() As IEnumerable(Of UInteger)
            Return New UInteger() {}
        End Function

        Friend Function CompareTo(other As Extent) As Integer Implements IComparable(Of Extent).CompareTo
            Return FirstRecord.CompareTo(other.FirstRecord)
        End Function

        Friend Sub WriteHeader()
            For Each value As Long In New Long() {Address, FirstRecord, RecordSize, _length}
                WriteLong(value)
            Next
        End Sub

        Friend Sub ReadHeader()
            Address = ReadLong()
            FirstRecord = ReadLong()
            RecordSize = ReadLong()
            _length = ReadLong()
        End Sub
    End Class

    Friend Shared Sub WriteLong(value As Long, Optional size As Integer = 8)
        For i As Integer = 0 To size - 1
            BinaryIo.Buffer(i) = CByte((value >> (8 * i)) And 255L)
        Next
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, size)
    End Sub

    Friend Shared Function ReadLong() As Long
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        Return BitConverter.ToInt64(BinaryIo.Buffer, 0)
    End Function

    ''' <summary>
    ''' A file found in an MFT: the records that hold its unnamed data (AddRecord), read through
    ''' the volume trees(TreeIndex) names (partition offset in Low, cluster size in High). Loading
    ''' reads those records again and maps the data runs (DataMap) or keeps the resident data.
    ''' </summary>
    Friend NotInheritable Class NodeWriter
        Inherits VersionedItem

        Friend TreeIndex As Integer
        Friend DataMap As RunMap
        Private records As New List(Of DataRecord)

        Public Sub New(owner As BlockTreeReader)
            MyBase.New(owner)
        End Sub

        Friend Sub AddRecord(number As Long, resident As Boolean, diskOffset As Long, recordSize As Long, dataOffset As Integer, dataLength As Integer)
            records.Add(New DataRecord With {.Number = number, .Resident = resident, .DiskOffset = diskOffset, .RecordSize = recordSize, .DataOffset = dataOffset, .DataLength = dataLength})
        End Sub

        ''' <summary>
        ''' Maps only the data of the records numbered number, from cluster start on.
        ''' </summary>
        Friend Sub SelectAttribute(number As Long, start As Long, index As Integer)
            records.RemoveAll(Function(item) item.Number <> number)
            LoadCore(GetTag(), index)
            DataMap.Ranges.RemoveAll(Function(range) range.GetEndOffset() <= start)
        End Sub

        Friend Sub Release(index As Integer)
            CloseCore(GetTag(), index)
        End Sub

        ''' <summary>
        ''' The disk offset of byte position of the data, or -1 where no run covers it.
        ''' </summary>
        Friend Function FindRecordOffset(position As Long) As Long
            Dim reader As BlockTreeReader = DirectCast(GetTag(), BlockTreeReader)
            Dim tree As CacheKey = reader.trees(TreeIndex)
            Dim clusterSize As Long = CLng(tree.High)
            For Each range As EntryList.RangeEntry In DataMap.Ranges
                If range.Address >= 0 AndAlso position >= range.Offset * clusterSize AndAlso position < range.GetEndOffset() * clusterSize Then
                    Return (range.Address - range.Offset) * clusterSize + position + CLng(tree.Low)
                End If
            Next
            Return -1
        End Function

        Protected Overrides Sub OpenCore(owner As Object, index As Integer)
        End Sub

        Protected Overrides Sub LoadCore(owner As Object, index As Integer)
            Dim reader As BlockTreeReader = DirectCast(owner, BlockTreeReader)
            DataMap = New RunMap
            For Each item As DataRecord In records
                Dim data(CInt(item.RecordSize) - 1) As Byte
                reader._scope.TryReadCached(item.DiskOffset, data, item.RecordSize, 0, 0)
                If reader.ParseRecord(data, item.RecordSize, item.DiskOffset, 0) Is Nothing Then Continue For
                If item.Resident Then
                    DataMap.Resident = New Byte(item.DataLength - 1) {}
                    Array.Copy(data, item.DataOffset, DataMap.Resident, 0, item.DataLength)
                Else
                    reader.DecodeRuns(data, item.DataOffset, DataMap.Ranges, item.DataOffset + item.DataLength)
                End If
            Next
        End Sub

        Protected Overrides Sub ReadCore(owner As Object, position As Long, count As Long, buffer() As Byte, offset As Long, index As Integer)
            Dim reader As BlockTreeReader = DirectCast(owner, BlockTreeReader)
            If Not ClipRange(GetVersionId(), position, count, offset, buffer) Then Return
            If DataMap.Resident IsNot Nothing Then
                Dim available As Long = Math.Max(0L, Math.Min(count, DataMap.Resident.Length - position))
                Array.Copy(DataMap.Resident, position, buffer, offset, available)
                Array.Clear(buffer, CInt(offset + available), CInt(count - available))
            Else
                Dim tree As CacheKey = reader.trees(TreeIndex)
                CopyRanges(DataMap.Ranges, reader._scope, CLng(tree.High), CLng(tree.Low), position, count, buffer, offset, DataMap.Cursor, Nothing)
            End If
        End Sub

        Protected Overrides Sub CloseCore(owner As Object, index As Integer)
            DataMap = Nothing
        End Sub

        ''' <summary>
        ''' After the version: the tree index, the record count and per record its number,
        ''' resident flag, disk offset, record size, data offset and data length.
        ''' </summary>
        Friend Overrides Sub Serialize()
            MyBase.Serialize()
            WriteLong(TreeIndex, 4)
            WriteLong(records.Count, 4)
            For Each item As DataRecord In records
                For Each value As Long In New Long() {item.Number, If(item.Resident, 1, 0), item.DiskOffset, item.RecordSize, item.DataOffset, item.DataLength}
                    WriteLong(value)
                Next
            Next
        End Sub

        Friend Overrides Sub Deserialize(scanner As IScanner)
            MyBase.Deserialize(scanner)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            TreeIndex = BitConverter.ToInt32(BinaryIo.Buffer, 0)
            For i As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 4) - 1
                records.Add(New DataRecord With {.Number = ReadLong(), .Resident = ReadLong() <> 0, .DiskOffset = ReadLong(), .RecordSize = ReadLong(), .DataOffset = CInt(ReadLong()), .DataLength = CInt(ReadLong())})
            Next
        End Sub

        Private NotInheritable Class DataRecord
            Friend Number As Long
            Friend Resident As Boolean
            Friend DiskOffset As Long
            Friend RecordSize As Long
            Friend DataOffset As Integer
            Friend DataLength As Integer
        End Class

        Friend NotInheritable Class RunMap
            Friend Ranges As New EntryList
            Friend Cursor As New EntryList.RangeEntry
            Friend Resident As Byte()
        End Class
    End Class

End Class

''' <summary>
''' The NTFS stage's settings that HostContext hands on per drive: the record size to start from.
''' </summary>
Public NotInheritable Class ByteBuffer2
    Inherits KernelItem

    Friend Capacity As Long

    Public Sub New()
    End Sub

    Public Sub New(source As ByteBuffer2)
        MyBase.New(source)
        Capacity = source.Capacity
    End Sub

    Friend Overrides Function GetName() As String
        Return TimeConversion.FileSystemType.NTFS.ToString()
    End Function

    Friend Overrides Sub Serialize()
        MyBase.Serialize()
        BlockTreeReader.WriteLong(Capacity)
    End Sub

    Friend Overrides Sub Deserialize()
        MyBase.Deserialize()
        Capacity = BlockTreeReader.ReadLong()
    End Sub
End Class
