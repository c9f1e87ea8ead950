' Serializes and restores one block header record in a fixed field order through BinaryIo's shared
' output stream and buffer, and derives an 8-byte checksum from some of its fields plus a slice of
' record data. Write and Read must handle the same fields in the same order and widths, because
' the fixed-width fields carry no markers of their own. The Identifier entry list sits between the
' 8-byte group and the 4-byte group. Boolean states such as folder, resident or deleted are packed
' into bits of Flags through HasFlag and SetFlag, names are stored as StringInterner indexes, and
' segments are stored as positions in Segments.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Partial Public NotInheritable Class BlockTreeReader
    Inherits ScopedBase
    Implements IScanner

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Partial Friend NotInheritable Class BlockHeader

        ''' <summary>
        ''' Emits the header least-significant byte first, one field at a time, reusing
        ''' BinaryIo.Buffer as scratch space. The layout is six 8-byte values, the Identifier list,
        ''' five 4-byte values, three 2-byte values, two single bytes, the 8-byte checksum, then
        ''' Flags and SegmentIndex. Any change to this order or to a width must be made in Read as
        ''' well.
        ''' </summary>
        Friend Sub Write()
            Dim longValue As Long
            Dim intValue As Integer
            Dim uintValue As UInteger
            Dim ushortValue As UShort
            Dim ulongValue As ULong

            longValue = CreatedTicks
            ' Masking with 255 keeps each value in 0..255 so CByte cannot overflow, even when the
            ' arithmetic shift of a negative Long sign-extends. For example, 0x0102 gives
            ' Buffer(0)=2 and Buffer(1)=1, and -1 gives 255 in all eight bytes.
            BinaryIo.Buffer(0) = CByte(longValue And 255L)
            BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            longValue = ModifiedTicks
            BinaryIo.Buffer(0) = CByte(longValue And 255L)
            BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            longValue = ChangedTicks
            BinaryIo.Buffer(0) = CByte(longValue And 255L)
            BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            longValue = AccessedTicks
            BinaryIo.Buffer(0) = CByte(longValue And 255L)
            BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            longValue = LastCluster
            BinaryIo.Buffer(0) = CByte(longValue And 255L)
            BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            longValue = DataSize
            BinaryIo.Buffer(0) = CByte(longValue And 255L)
            BinaryIo.Buffer(1) = CByte((longValue >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((longValue >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((longValue >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((longValue >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((longValue >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((longValue >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((longValue >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            ' The Identifier list is written by EntryList at this exact point, so whatever length
            ' it emits moves every later field; Read must call the matching EntryList reader at
            ' the same position.
            EntryList.Write(Identifier)

            uintValue = ParentRecord
            BinaryIo.Buffer(0) = CByte(uintValue And 255UI)
            BinaryIo.Buffer(1) = CByte((uintValue >> 8) And 255UI)
            BinaryIo.Buffer(2) = CByte((uintValue >> 16) And 255UI)
            BinaryIo.Buffer(3) = CByte((uintValue >> 24) And 255UI)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            intValue = NameIndex
            ' Integer values use the same mask-and-shift scheme, so a negative NameIndex or
            ' UseCount still produces its two's-complement bytes.
            BinaryIo.Buffer(0) = CByte(intValue And 255)
            BinaryIo.Buffer(1) = CByte((intValue >> 8) And 255)
            BinaryIo.Buffer(2) = CByte((intValue >> 16) And 255)
            BinaryIo.Buffer(3) = CByte((intValue >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            uintValue = RecordNumber
            BinaryIo.Buffer(0) = CByte(uintValue And 255UI)
            BinaryIo.Buffer(1) = CByte((uintValue >> 8) And 255UI)
            BinaryIo.Buffer(2) = CByte((uintValue >> 16) And 255UI)
            BinaryIo.Buffer(3) = CByte((uintValue >> 24) And 255UI)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            uintValue = BaseRecord
            BinaryIo.Buffer(0) = CByte(uintValue And 255UI)
            BinaryIo.Buffer(1) = CByte((uintValue >> 8) And 255UI)
            BinaryIo.Buffer(2) = CByte((uintValue >> 16) And 255UI)
            BinaryIo.Buffer(3) = CByte((uintValue >> 24) And 255UI)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            intValue = UseCount
            BinaryIo.Buffer(0) = CByte(intValue And 255)
            BinaryIo.Buffer(1) = CByte((intValue >> 8) And 255)
            BinaryIo.Buffer(2) = CByte((intValue >> 16) And 255)
            BinaryIo.Buffer(3) = CByte((intValue >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            ushortValue = DataEnd
            BinaryIo.Buffer(0) = CByte(ushortValue And 255US)
            ' Shifting a UShort right by 8 leaves at most 8 bits, so the high byte needs no mask
            ' before CByte.
            BinaryIo.Buffer(1) = CByte(ushortValue >> 8)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 2)

            ushortValue = DataStart
            BinaryIo.Buffer(0) = CByte(ushortValue And 255US)
            BinaryIo.Buffer(1) = CByte(ushortValue >> 8)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 2)

            ushortValue = DataLength
            BinaryIo.Buffer(0) = CByte(ushortValue And 255US)
            BinaryIo.Buffer(1) = CByte(ushortValue >> 8)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 2)

            ' Kind and SectorCount each take one byte, so CByte(Kind) only succeeds for enum
            ' values in 0..255.
            BinaryIo.Buffer(0) = CByte(Kind)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)

            BinaryIo.Buffer(0) = SectorCount
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)

            ulongValue = GetChecksum()
            BinaryIo.Buffer(0) = CByte(ulongValue And 255UL)
            BinaryIo.Buffer(1) = CByte((ulongValue >> 8) And 255UL)
            BinaryIo.Buffer(2) = CByte((ulongValue >> 16) And 255UL)
            BinaryIo.Buffer(3) = CByte((ulongValue >> 24) And 255UL)
            BinaryIo.Buffer(4) = CByte((ulongValue >> 32) And 255UL)
            BinaryIo.Buffer(5) = CByte((ulongValue >> 40) And 255UL)
            BinaryIo.Buffer(6) = CByte((ulongValue >> 48) And 255UL)
            BinaryIo.Buffer(7) = CByte((ulongValue >> 56) And 255UL)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            uintValue = CUInt(Flags)
            BinaryIo.Buffer(0) = CByte(uintValue And 255UI)
            BinaryIo.Buffer(1) = CByte((uintValue >> 8) And 255UI)
            BinaryIo.Buffer(2) = CByte((uintValue >> 16) And 255UI)
            BinaryIo.Buffer(3) = CByte((uintValue >> 24) And 255UI)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

            uintValue = SegmentIndex
            BinaryIo.Buffer(0) = CByte(uintValue And 255UI)
            BinaryIo.Buffer(1) = CByte((uintValue >> 8) And 255UI)
            BinaryIo.Buffer(2) = CByte((uintValue >> 16) And 255UI)
            BinaryIo.Buffer(3) = CByte((uintValue >> 24) And 255UI)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        End Sub

        ''' <summary>
        ''' Rebuilds a header by reading the stream in the same order Write produced it. ReadExact
        ''' refills Buffer from offset 0 each time, so every field must be decoded before the next
        ''' read overwrites it.
        ''' </summary>
        Friend Shared Function Read() As BlockHeader
            Dim result As New BlockHeader

            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            ' BitConverter decodes in the machine's byte order, which matches Write's explicit
            ' least-significant-first bytes on little-endian hosts.
            result.CreatedTicks = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            result.ModifiedTicks = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            result.ChangedTicks = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            result.AccessedTicks = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            result.LastCluster = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            result.DataSize = BitConverter.ToInt64(BinaryIo.Buffer, 0)

            result.Identifier = EntryList.ReadEntries(Of EntryList.RangeEntry)()

            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            result.ParentRecord = BitConverter.ToUInt32(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            result.NameIndex = BitConverter.ToInt32(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            result.RecordNumber = BitConverter.ToUInt32(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            result.BaseRecord = BitConverter.ToUInt32(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            result.UseCount = BitConverter.ToInt32(BinaryIo.Buffer, 0)

            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 2)
            result.DataEnd = BitConverter.ToUInt16(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 2)
            result.DataStart = BitConverter.ToUInt16(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 2)
            result.DataLength = BitConverter.ToUInt16(BinaryIo.Buffer, 0)

            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
            ' CType to an enum does not validate, so any byte value, including one with no named
            ' EntryKind member, is stored as is.
            result.Kind = CType(BinaryIo.Buffer(0), EntryKind)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
            result.SectorCount = BinaryIo.Buffer(0)

            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            ' bytes refers to the shared buffer rather than a copy, so the checksum has to be
            ' decoded before the next ReadExact overwrites it.
            Dim bytes() As Byte = BinaryIo.Buffer
            ' The bytes are assembled least significant first, so bytes 01 02 03 04 05 06 07 08
            ' produce Checksum 0x0807060504030201.
            result.Checksum = CULng(bytes(0)) Or
                (CULng(bytes(1)) << 8) Or
                (CULng(bytes(2)) << 16) Or
                (CULng(bytes(3)) << 24) Or
                (CULng(bytes(4)) << 32) Or
                (CULng(bytes(5)) << 40) Or
                (CULng(bytes(6)) << 48) Or
                (CULng(bytes(7)) << 56)

            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            ' Flags is restored as the raw 32-bit pattern, so bits with no named EntryFlags member
            ' survive a round trip unchanged.
            result.Flags = CType(BitConverter.ToUInt32(BinaryIo.Buffer, 0), EntryFlags)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            result.SegmentIndex = BitConverter.ToUInt32(BinaryIo.Buffer, 0)

            Return result
        End Function

        ''' <summary>
        ''' Hashes CreatedTicks, ModifiedTicks, AccessedTicks, DataSize, ParentRecord, NameIndex, RecordNumber,
        ''' BaseRecord, DataEnd, DataStart and DataLength in that order, then the data bytes.
        ''' ChangedTicks, LastCluster, Identifier, UseCount, Kind, SectorCount, Flags and
        ''' SegmentIndex are not covered, so changing them leaves the result unchanged. The result
        ''' is also stored in Checksum.
        ''' </summary>
        Friend Function ComputeChecksum(recordData() As Byte) As ULong
            ' BitConverter.GetBytes takes its width from each field's declared type and uses the
            ' machine's byte order, so both factors shape the hashed bytes and therefore the
            ' checksum.
            Dim data() As Byte = ByteArrayUtil.ConcatBytes(BitConverter.GetBytes(CreatedTicks), BitConverter.GetBytes(ModifiedTicks))
            data = ByteArrayUtil.ConcatBytes(data, BitConverter.GetBytes(AccessedTicks))
            data = ByteArrayUtil.ConcatBytes(data, BitConverter.GetBytes(DataSize))
            data = ByteArrayUtil.ConcatBytes(data, BitConverter.GetBytes(ParentRecord))
            data = ByteArrayUtil.ConcatBytes(data, BitConverter.GetBytes(NameIndex))
            data = ByteArrayUtil.ConcatBytes(data, BitConverter.GetBytes(RecordNumber))
            data = ByteArrayUtil.ConcatBytes(data, BitConverter.GetBytes(BaseRecord))
            data = ByteArrayUtil.ConcatBytes(data, BitConverter.GetBytes(DataEnd))
            data = ByteArrayUtil.ConcatBytes(data, BitConverter.GetBytes(DataStart))
            data = ByteArrayUtil.ConcatBytes(data, BitConverter.GetBytes(DataLength))

            Dim dataBytes() As Byte
            ' When DataLength is 0, nothing is appended and recordData is never read.
            If DataLength > 0 Then
                ' VB array bounds are inclusive, so DataLength - 1 allocates exactly DataLength
                ' bytes.
                dataBytes = New Byte(DataLength - 1) {}
                ' The copy takes recordData(DataStart) through recordData(DataStart + DataLength -
                ' 1). For DataStart 16 and DataLength 4 that is bytes 16..19. Array.Copy throws if
                ' that range runs past the end of recordData.
                Array.Copy(recordData, CInt(DataStart), dataBytes, 0, CInt(DataLength))
                data = ByteArrayUtil.ConcatBytes(data, dataBytes)
            End If

            Dim hash() As Byte
            Using sha As New SHA1Cng()
                hash = sha.ComputeHash(data)
            End Using
            ' Only the first 8 of SHA-1's 20 hash bytes are kept, combined least significant first
            ' in the same way Read decodes the stored checksum.
            Checksum = CULng(hash(0)) Or
                (CULng(hash(1)) << 8) Or
                (CULng(hash(2)) << 16) Or
                (CULng(hash(3)) << 24) Or
                (CULng(hash(4)) << 32) Or
                (CULng(hash(5)) << 40) Or
                (CULng(hash(6)) << 48) Or
                (CULng(hash(7)) << 56)
            Return Checksum
        End Function

        ''' <summary>
        ''' RecordSize is derived only from SectorCount in whole 512-byte units; nothing else stores
        ''' a size.
        ''' </summary>
        Friend Property RecordSize As Long
            Get
                ' The multiplication is done in Long, so the largest count, 255, gives 130560.
                Return CLng(SectorCount) * 512L
            End Get
            Set(value As Long)
                Trace.Assert(value > 0L)
                ' 130560 is 255 * 512, the largest size a byte-wide SectorCount can represent.
                Trace.Assert(value <= 130560L)
                ' Integer division truncates. A value of 1000 stores 1 sector, so RecordSize then
                ' reads 512, and a value of 100 passes both asserts but stores 0.
                SectorCount = CByte(value \ 512L)
            End Set
        End Property

        Private Function HasFlag(flag As EntryFlags) As Boolean
            ' Returns True if any bit of flag is set, so a combined mask returns True when even
            ' one of its bits is present.
            Return (CUInt(Flags) And CUInt(flag)) <> 0UI
        End Function

        Private Sub SetFlag(flag As EntryFlags, value As Boolean)
            ' The flag's bits are cleared first, so setting value False clears them and setting
            ' value True ends with them set, whatever their earlier state.
            Flags = CType(CUInt(Flags) And Not CUInt(flag), EntryFlags)
            If value Then
                Flags = Flags Or flag
            End If
        End Sub

        Friend Function IsFolder() As Boolean
            ' The folder state is kept in the EntryFlags.[ReadOnly] bit; IsFolder and SetFolder
            ' must keep using the same bit, and it must not be reused for another state.
            Return HasFlag(EntryFlags.[ReadOnly])
        End Function

        Friend Sub SetFolder(value As Boolean)
            SetFlag(EntryFlags.[ReadOnly], value)
        End Sub

        Friend Function HasData() As Boolean
            ' The has-data state is stored in the Hidden bit and the attribute-list state in the
            ' System bit. Each getter is paired with the setter that uses the same bit below.
            Return HasFlag(EntryFlags.Hidden)
        End Function

        Friend Sub SetHasData(value As Boolean)
            SetFlag(EntryFlags.Hidden, value)
        End Sub

        Friend Function HasAttributeList() As Boolean
            Return HasFlag(EntryFlags.System)
        End Function

        Friend Sub SetHasAttributeList(value As Boolean)
            SetFlag(EntryFlags.System, value)
        End Sub

        Friend Function IsResident() As Boolean
            ' The resident state is stored in the Archive bit and the has-times state in the
            ' Encrypted bit. Write and Read carry them as part of the 32-bit Flags value.
            Return HasFlag(EntryFlags.Archive)
        End Function

        Friend Sub SetResident(value As Boolean)
            SetFlag(EntryFlags.Archive, value)
        End Sub

        Friend Function HasTimes() As Boolean
            Return HasFlag(EntryFlags.Encrypted)
        End Function

        Friend Sub SetHasTimes(value As Boolean)
            SetFlag(EntryFlags.Encrypted, value)
        End Sub

        Friend Sub AddSegment(entries As EntryList, size As Long)
            ' Taken before Add, so SegmentIndex points at the segment just appended; after the empty
            ' slot 0, the first call gives 1.
            SegmentIndex = CUInt(Segments.Count)
            Segments.Add(New SegmentLink(entries, size))
        End Sub

        Friend Function HasSegments() As Boolean
            ' A SegmentIndex of 0 means no segment has been added, which matches slot 0 of
            ' Segments being left empty.
            Return CLng(SegmentIndex) > 0L
        End Function

        Friend Function CurrentSegment() As EntryList
            ' CInt throws for a SegmentIndex above Integer.MaxValue, and the list lookup throws
            ' when the index is beyond Segments. When HasSegments is False, this returns whatever
            ' slot 0 holds.
            Return Segments(CInt(SegmentIndex)).Segment
        End Function

        Friend Function CurrentSegmentSize() As Long
            Return Segments(CInt(SegmentIndex)).Size
        End Function

        Friend Function GetName() As String
            ' Only NameIndex is serialized, not the text, so after Read the name resolves only
            ' where StringInterner maps that index.
            Return StringInterner.Resolve(NameIndex)
        End Function

        Friend Sub SetName(name As String)
            NameIndex = StringInterner.Intern(name)
        End Sub

        Friend Function IsDeleted() As Boolean
            ' The deleted state is stored in the Dirty bit, separate from every bit used above.
            Return HasFlag(EntryFlags.Dirty)
        End Function

        Friend Sub SetDeleted(value As Boolean)
            SetFlag(EntryFlags.Dirty, value)
        End Sub

        Public Overrides Function ToString() As String
            ' The format arguments are, in order, RecordNumber, BaseRecord, one of two looked-up
            ' texts chosen by IsFolder, the resolved name, Kind and DataSize.
            Return String.Format(StringResolver.Lookup(-2108036019), RecordNumber, BaseRecord, If(IsFolder(), StringResolver.Lookup(-2108036094), StringResolver.Lookup(-2108036033)), GetName(), Kind, DataSize)
        End Function

        Partial Friend NotInheritable Class SegmentLink
            ''' <summary>
            ''' Pairs an entry list with its size so that CurrentSegment and CurrentSegmentSize can
            ''' read both from one Segments slot.
            ''' </summary>
            Public Sub New(entries As EntryList, size As Long)
                Segment = entries
                Me.Size = size
            End Sub
        End Class

    End Class

End Class
