''' <summary>
''' A kernel item that adds Stride, Length and IsEnabled after the base fields.
''' </summary>
Public NotInheritable Class RecordBase
    Inherits KernelItem

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(source As RecordBase)
        MyBase.New(source)
        Me.Stride = source.Stride
        Me.Length = source.Length
        Me.IsEnabled = source.IsEnabled
    End Sub

    Friend Overrides Function GetName() As String
        Return _kindName
    End Function

    ''' <summary>
    ''' Field order Stride, Length, IsEnabled must match the read method below. The shared scratch
    ''' buffer BinaryIo.Buffer must hold at least 8 bytes.
    ''' </summary>
    Friend Overrides Sub Serialize()
        MyBase.Serialize()
        Dim value As Long = Me.Stride
        Dim bytes As Byte() = BinaryIo.Buffer
        ' Little-endian byte order, e.g. Stride 0x0102 is written as 02 01 00 00 00 00 00 00,
        ' which BitConverter.ToInt64 reads back on a little-endian machine.
        bytes(0) = CByte(value And 255L)
        bytes(1) = CByte((value >> 8) And 255L)
        bytes(2) = CByte((value >> 16) And 255L)
        bytes(3) = CByte((value >> 24) And 255L)
        bytes(4) = CByte((value >> 32) And 255L)
        bytes(5) = CByte((value >> 40) And 255L)
        bytes(6) = CByte((value >> 48) And 255L)
        bytes(7) = CByte((value >> 56) And 255L)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

        value = Me.Length
        bytes = BinaryIo.Buffer
        bytes(0) = CByte(value And 255L)
        bytes(1) = CByte((value >> 8) And 255L)
        bytes(2) = CByte((value >> 16) And 255L)
        bytes(3) = CByte((value >> 24) And 255L)
        bytes(4) = CByte((value >> 32) And 255L)
        bytes(5) = CByte((value >> 40) And 255L)
        bytes(6) = CByte((value >> 48) And 255L)
        bytes(7) = CByte((value >> 56) And 255L)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

        If Me.IsEnabled Then
            BinaryIo.Buffer(0) = 1
        Else
            BinaryIo.Buffer(0) = 0
        End If
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
    End Sub

    ''' <summary>
    ''' Reads in the same order the fields were written. A flag byte other than 0 or 1 throws, so
    ''' corrupt data is not taken as True.
    ''' </summary>
    Friend Overrides Sub Deserialize()
        MyBase.Deserialize()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        Me.Stride = BitConverter.ToInt64(BinaryIo.Buffer, 0)

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        Me.Length = BitConverter.ToInt64(BinaryIo.Buffer, 0)

        Dim flag As Boolean = False
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
        If BinaryIo.Buffer(0) = 0 Then
            flag = False
        ElseIf BinaryIo.Buffer(0) = 1 Then
            flag = True
        Else
            Throw New InvalidOperationException(StringResolver.Lookup(-2108160375))
        End If
        Me.IsEnabled = flag
    End Sub

    ''' <summary>
    ''' Decimal arithmetic keeps index * Stride from overflowing partway through. The final
    ''' conversion throws OverflowException if the sum does not fit in a Long. For example, BaseOffset
    ''' 4096, index 3 and Stride 512 give 5632.
    ''' </summary>
    Friend Function ComputeOffset(index As ULong) As Long
        Return CType(CDec(MyBase.BaseOffset) + CDec(index) * CDec(Me.Stride), Long)
    End Function

    Private _kindName As String = StringResolver.Lookup(-2108075406)
    Friend Stride As Long
    Friend Length As Long
    Friend IsEnabled As Boolean
End Class

''' <summary>
''' Snapshot device. Entries maps block numbers of Members(0) to block numbers in the copy-on-write
''' store Members(1). Unmapped blocks are read from Members(0).
''' </summary>
Friend NotInheritable Class PageMap
    Inherits RaidArray

    Public Sub New()
        MyBase.New()
    End Sub

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return _kind
    End Function

    ''' <summary>
    ''' Writes the keys, then the values, each as an Int32 count followed by raw 8-byte longs. A
    ''' Dictionary enumerates Keys and Values in matching order, so index i pairs up again on read.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        Dim keys As Long() = Me.Entries.Keys.ToArray()
        Dim values As Long() = Me.Entries.Values.ToArray()
        Dim items As Long() = keys
        Dim count As Integer
        Dim bytes As Byte()
        Dim byteCount As Integer

        If items Is Nothing Then
            count = -1
            bytes = BinaryIo.Buffer
            bytes(0) = CByte(count And 255)
            bytes(1) = CByte((count >> 8) And 255)
            bytes(2) = CByte((count >> 16) And 255)
            bytes(3) = CByte((count >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        Else
            count = items.Length
            bytes = BinaryIo.Buffer
            bytes(0) = CByte(count And 255)
            bytes(1) = CByte((count >> 8) And 255)
            bytes(2) = CByte((count >> 16) And 255)
            bytes(3) = CByte((count >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            If items.Length > 0 Then
                byteCount = items.Length * 8
                ' The buffer only grows; ReDim Preserve leaves it at least byteCount long for
                ' later calls. For example, 100 entries need 800 bytes.
                If BinaryIo.Buffer.Length < byteCount Then
                    ReDim Preserve BinaryIo.Buffer(byteCount - 1)
                End If
                Buffer.BlockCopy(items, 0, BinaryIo.Buffer, 0, items.Length * 8)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, items.Length * 8)
            End If
        End If

        items = values
        If items Is Nothing Then
            count = -1
            bytes = BinaryIo.Buffer
            bytes(0) = CByte(count And 255)
            bytes(1) = CByte((count >> 8) And 255)
            bytes(2) = CByte((count >> 16) And 255)
            bytes(3) = CByte((count >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        Else
            count = items.Length
            bytes = BinaryIo.Buffer
            bytes(0) = CByte(count And 255)
            bytes(1) = CByte((count >> 8) And 255)
            bytes(2) = CByte((count >> 16) And 255)
            bytes(3) = CByte((count >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            If items.Length > 0 Then
                byteCount = items.Length * 8
                If BinaryIo.Buffer.Length < byteCount Then
                    ReDim Preserve BinaryIo.Buffer(byteCount - 1)
                End If
                Buffer.BlockCopy(items, 0, BinaryIo.Buffer, 0, items.Length * 8)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, items.Length * 8)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors Serialize; a negative count reads as Nothing. Entries is cleared only after both
    ''' arrays are read and their lengths agree, so a length mismatch leaves the current map
    ''' untouched.
    ''' </summary>
    Friend Overrides Sub LoadID()
        MyBase.LoadID()
        Dim keys, values As Long()
        Dim count As Integer
        Dim items As Long()
        Dim byteCount As Integer

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        count = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        If count < 0 Then
            items = Nothing
        Else
            items = New Long(count - 1) {}
            If count > 0 Then
                byteCount = count * 8
                If BinaryIo.Buffer.Length < byteCount Then
                    ReDim Preserve BinaryIo.Buffer(byteCount - 1)
                End If
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, count * 8)
                Buffer.BlockCopy(BinaryIo.Buffer, 0, items, 0, count * 8)
            End If
        End If
        keys = items

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        count = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        If count < 0 Then
            items = Nothing
        Else
            items = New Long(count - 1) {}
            If count > 0 Then
                byteCount = count * 8
                If BinaryIo.Buffer.Length < byteCount Then
                    ReDim Preserve BinaryIo.Buffer(byteCount - 1)
                End If
                BinaryIo.ReadExact(BinaryIo.Buffer, 0, count * 8)
                Buffer.BlockCopy(BinaryIo.Buffer, 0, items, 0, count * 8)
            End If
        End If
        values = items

        If keys.Length <> values.Length Then
            Throw New Helpers.DataException(StringResolver.Lookup(-2108146422))
        End If

        Me.Entries.Clear()

        For index As Integer = 0 To keys.Length - 1
            ' Add throws ArgumentException on a duplicate block number.
            Me.Entries.Add(keys(index), values(index))
        Next
    End Sub

    Public Overrides Property DisplayModel As String
        Get
            Return StringResolver.Lookup(-2108146187)
        End Get

        Set(ByVal value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Uses both members, so at least two are required.
    ''' </summary>
    Friend Overrides Function GetDetectionKey() As String
        Return StringResolver.Lookup(-2108146181) & Me.Members(0).GetDetectionKey() & StringResolver.Lookup(-2108082850) & Members(1).GetDetectionKey()
    End Function

    ''' <summary>
    ''' The size is that of the origin member alone.
    ''' </summary>
    Friend Overrides Function GetSize() As Long
        Return Me.Members(0).GetSize()
    End Function

    Friend Overrides Sub AttachChild(name As String, mode As StorageDevice2.AccessMode, mode2 As StorageDevice2.AccessMode2, size As Long, child As StorageDevice2)
        Throw New NotImplementedException()
    End Sub

    Friend Overrides Sub Initialize()
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' True only if every block in the range is unmapped and unreadable in Members(0). Any remapped
    ''' block, or any readable origin piece, gives False. A count of 0 gives True.
    ''' </summary>
    Friend Overrides Function IsRangeUnreadable(offset As Long, count As Long) As Boolean
        Dim length As Long

        While count > 0
            Dim blockStart As Long = SizeFormatter.AlignDown(offset, GetBlockSize())
            Dim inBlock As Long = offset - blockStart
            ' The step never runs past blockStart + GetBlockSize(), so each step looks up a single
            ' map entry.
            length = Math.Min(GetBlockSize() - inBlock, count)
            Dim mapped As Long

            ' With a 4096-byte block and a _blockShift of 12, blockStart 8192 gives key 2.
            If Me.Entries.TryGetValue(blockStart >> _blockShift, mapped) Then
                Return False
            End If

            If Not Me.Members(0).IsRangeUnreadable(offset, length) Then
                Return False
            End If

            offset += length
            count -= length
        End While

        Return True
    End Function

    ''' <summary>
    ''' Splits the request at block boundaries. Remapped pieces go to the Members(1) collector and
    ''' the rest to the Members(0) collector, both keeping their buffer positions. Both collectors
    ''' return to the pool in Finally, even when reading throws.
    ''' </summary>
    Protected Overrides Function TryReadAt(offset As Long, buffer() As Byte, count As Long, position As Integer, baseIndex As Integer) As Boolean
        Dim length As Long
        Dim originReads As SegmentCollector = SegmentCollector.SegmentPool.Rent()
        Dim cowReads As SegmentCollector = SegmentCollector.SegmentPool.Rent()
        Dim blockStart, inBlock As Long
        Try
            While count > 0
                blockStart = SizeFormatter.AlignDown(offset, GetBlockSize())
                inBlock = offset - blockStart
                length = Math.Min(GetBlockSize() - inBlock, count)
                Dim mapped As Long

                If Me.Entries.TryGetValue(blockStart >> _blockShift, mapped) Then
                    ' For example, mapped 5, shift 12 and inBlock 100 read from offset 20580 in
                    ' Members(1).
                    cowReads.AddSegment((mapped << _blockShift) + inBlock, position, length)
                Else
                    originReads.AddSegment(offset, position, length)
                End If

                ' CInt throws if the position passes Int32.MaxValue.
                position = CInt(position + length)
                offset += length
                count -= length
            End While

            ' And rather than AndAlso, so both members are read even when the first fails.
            Return originReads.WriteSegments(Members(0), buffer, baseIndex) And cowReads.WriteSegments(Members(1), buffer, baseIndex)
        Finally
            SegmentCollector.SegmentPool.[Return](originReads)
            SegmentCollector.SegmentPool.[Return](cowReads)
        End Try
    End Function

    Friend Overrides Function TryReadRaw(offset As Long, buffer() As Byte, count As Long, position As Integer, baseIndex As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Private _kind As StorageDevice2.DiskKind = StorageDevice2.DiskKind.DmSnap
    Friend Entries As New System.Collections.Generic.Dictionary(Of Long, Long)
End Class
