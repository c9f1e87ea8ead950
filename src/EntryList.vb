''' <summary>
''' Keeps an ordered list of RangeEntry records, each mapping a run of logical offsets starting at
''' Offset to a run of addresses starting at Address, and stores the list through BinaryIo.
''' AppendRange builds the list so that offsets stay gapless: a range that starts where the last
''' entry's addresses end lengthens that entry, and any other range becomes a new entry at the next
''' offset. Write emits an Int32 count followed by each entry's 24-byte WriteTo record, and
''' ReadEntries reads the same layout back through ReadFrom. Both go through the shared
''' BinaryIo.Buffer scratch array.
''' </summary>
Public NotInheritable Class EntryList
    Inherits CountedList(Of EntryList.RangeEntry)

    Friend Shared ReadOnly Registry As New ObjectPool(Of EntryList)(StringResolver.Lookup(-2108160711))


    Friend Shared Sub Write(ByVal list As EntryList)
        Dim buffer() As Byte
        Dim value As Integer

        ' A count of -1 marks a missing list, and ReadEntries turns it back into Nothing. The
        ' count is written little-endian through the shared BinaryIo.Buffer scratch buffer.
        If list Is Nothing Then
            ' Write out an empty cache.
            value = -1
            ' -1 comes out as four 255 bytes, which ReadEntries reads back as a negative count.
            buffer = BinaryIo.Buffer
            buffer(0) = CByte(value And 255)
            buffer(1) = CByte((value >> 8) And 255)
            buffer(2) = CByte((value >> 16) And 255)
            buffer(3) = CByte((value >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            Return
        End If

        ' Write out the cache.
        value = list.Count
        buffer = BinaryIo.Buffer
        buffer(0) = CByte(value And 255)
        buffer(1) = CByte((value >> 8) And 255)
        buffer(2) = CByte((value >> 16) And 255)
        buffer(3) = CByte((value >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

        ' Entries are written in list order with no separator, so a reader relies on the count to
        ' know where the list ends.
        Dim lastIndex As Integer = (list.Count - 1)
        Dim index As Integer = 0
        While index <= lastIndex
            list(index).WriteTo()
            index += 1
        End While
    End Sub

    ''' <summary>
    ''' EntryType must have a parameterless constructor and be a RangeEntry, so a subclass with its
    ''' own ReadFrom or length storage can be read back; the list holds each one as a RangeEntry.
    ''' </summary>
    Friend Shared Function ReadEntries(Of EntryType As {New, RangeEntry})() As EntryList
        ' Read the number of entries.
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim entryCount As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        ' Any negative count, not just -1, yields Nothing.
        If (entryCount < 0) Then
            Return Nothing
        End If

        ' Read each entry.
        Dim list As New EntryList()
        ' A zero count gives an empty list, which differs from the Nothing returned for a negative
        ' count.
        If (entryCount > 0) Then
            Dim lastIndex As Integer = (entryCount - 1)
            Dim index As Integer = 0
            While index <= lastIndex
                Dim entry As New EntryType()
                entry.ReadFrom()
                list.Add(entry)

                index += 1
            End While
        End If

        Return list
    End Function

    ''' <summary>
    ''' Example: on an empty list, AppendRange(1000, 50) adds Offset 0, Address 1000, length 50.
    ''' AppendRange(1050, 20) then meets that entry's end address and grows it to 70, and
    ''' AppendRange(5000, 10) adds Offset 70, Address 5000, length 10.
    ''' </summary>
    Friend Sub AppendRange(ByVal address As Long, ByVal length As Long)
        Dim first As RangeEntry
        If (Count = 0) Then
            first = New RangeEntry() With _
            {.Offset = 0, _
             .Address = address}
            first.SetLength(length)
            Add(first)
            Return
        End If

        ' Otherwise we are adding onto the last entry, enlarging it if possible.
        Dim last As RangeEntry = Me(Count - 1)
        ' A negative Address is its own end address, so a later range at that same negative
        ' address is merged into the entry.
        If (last.GetEndAddress() = address) Then
            ' Extend the previous entry's bytes.
            With last
                .SetLength(.GetLength() + length)
            End With
        Else
            ' Add an entry.
            Dim entry As New RangeEntry()
            entry.Offset = last.GetEndOffset()
            entry.Address = address
            entry.SetLength(length)
            Add(entry)
        End If
    End Sub

    ''' <summary>
    ''' Writes the count, then one trace line for each entry together with its index.
    ''' </summary>
    Friend Sub LogEntries()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108160766), Count, Nothing, Nothing, Nothing, Nothing, _
                Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim lastIndex As Integer = (Count - 1)
        Dim index As Integer = 0
        While index <= lastIndex
            TraceLog.WriteToFile(StringResolver.Lookup(-2108160540), index, Me(index), Nothing, Nothing, Nothing, Nothing, Nothing, _
                    Nothing, Nothing, Nothing)
            index += 1
        End While
    End Sub


    ''' <summary>
    ''' Maps Offset to Address over GetLength bytes. The length sits behind overridable accessors,
    ''' and every use of it here goes through them, so a subclass can change how it is stored.
    ''' </summary>
    Public Class RangeEntry
        Implements System.IComparable(Of RangeEntry), IResettable, CacheItem

        Friend Offset As Long
        Friend Address As Long

        Private lengthValue As Long
        Friend Shared EntryRegistry As New ObjectPool(Of RangeEntry)(StringResolver.Lookup(-2108160644))


        Public Sub New()
        End Sub

        Friend Overridable Function GetLength() As Long
            Return lengthValue
        End Function

        Friend Overridable Sub SetLength(ByVal length As Long)
            lengthValue = length
        End Sub

        ''' <summary>
        ''' Writes Offset, Address and length as three little-endian Int64 values, 24 bytes in the
        ''' order ReadFrom expects.
        ''' </summary>
        Friend Overridable Sub WriteTo()
            Dim buffer() As Byte
            Dim value As Long

            value = Offset
            buffer = BinaryIo.Buffer
            buffer(0) = CByte(value And 255L)
            buffer(1) = CByte((value >> 8) And 255L)
            buffer(2) = CByte((value >> 16) And 255L)
            buffer(3) = CByte((value >> 24) And 255L)
            buffer(4) = CByte((value >> 32) And 255L)
            buffer(5) = CByte((value >> 40) And 255L)
            buffer(6) = CByte((value >> 48) And 255L)
            buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            value = Address
            buffer = BinaryIo.Buffer
            buffer(0) = CByte(value And 255L)
            buffer(1) = CByte((value >> 8) And 255L)
            buffer(2) = CByte((value >> 16) And 255L)
            buffer(3) = CByte((value >> 24) And 255L)
            buffer(4) = CByte((value >> 32) And 255L)
            buffer(5) = CByte((value >> 40) And 255L)
            buffer(6) = CByte((value >> 48) And 255L)
            buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            value = GetLength()
            buffer = BinaryIo.Buffer
            buffer(0) = CByte(value And 255L)
            buffer(1) = CByte((value >> 8) And 255L)
            buffer(2) = CByte((value >> 16) And 255L)
            buffer(3) = CByte((value >> 24) And 255L)
            buffer(4) = CByte((value >> 32) And 255L)
            buffer(5) = CByte((value >> 40) And 255L)
            buffer(6) = CByte((value >> 48) And 255L)
            buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
        End Sub

        Friend Overridable Sub ReadFrom()
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            Offset = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            Address = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            SetLength(BitConverter.ToInt64(BinaryIo.Buffer, 0))
        End Sub

        ''' <summary>
        ''' Orders by Offset alone, so entries with equal offsets compare as equal whatever their
        ''' Address or length.
        ''' </summary>
        Friend Function CompareTo(ByVal other As RangeEntry) As Integer Implements IComparable(Of RangeEntry).CompareTo
            Return Offset.CompareTo(other.Offset)
        End Function

        Friend Function GetEndAddress() As Long
            If (Address < 0) Then
                ' This could be an invalid file handle or a valid 0 size file, either way
                ' we return it as is.
                Return Address
            End If

            ' Expand out the location based on the length of the record.
            Return Address + GetLength()
        End Function

        Friend Function GetEndOffset() As Long
            Return Offset + GetLength()
        End Function

        Private Sub ResetEntry() Implements IResettable.Reset
            Offset = 0
            Address = 0
            SetLength(0)
        End Sub

        Private Sub ReleaseEntry() Implements IResettable.RefreshFromPool
        End Sub

        ''' <summary>
        ''' Reports a fixed 48, independent of the field values.
        ''' </summary>
        Private Function GetCacheSize() As Long Implements CacheItem.GetByteSize
            Return 48
        End Function

        ''' <summary>
        ''' Shows both offsets, both addresses and the length; a negative Address is shown as its
        ''' own end.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(StringResolver.Lookup(-2108160704), _
                                 Offset, GetEndOffset(), _
                                 Address, GetEndAddress(), _
                                 GetLength())
        End Function
    End Class

    ''' <summary>
    ''' Describes a span inside one entry. The constructor takes the end before the start, so
    ''' argument order matters.
    ''' </summary>
    Public NotInheritable Class RangeSegment
        Friend StartOffset As Long
        Friend EndOffset As Long
        Friend Size As Long
        Friend Entry As RangeEntry

        Public Sub New(ByVal segmentEntry As RangeEntry, ByVal segmentEnd As Long, ByVal segmentStart As Long, ByVal segmentSize As Long)
            Me.Entry = segmentEntry
            Me.EndOffset = segmentEnd
            Me.StartOffset = segmentStart
            Me.Size = segmentSize
        End Sub
    End Class
End Class
