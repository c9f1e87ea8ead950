''' <summary>
''' Stores each distinct string once as UTF-8 bytes and hands out integer handles that Resolve turns
''' back into the string. Intern encodes and hashes the value, and the low 3 hash bits pick one of 8
''' categories. Each category has its own lock, byte chunks, packed entry list and two hash maps,
''' and Intern searches these for equal bytes before appending a new entry. A handle is the entry
''' index shifted left 3 bits with the category in the low 3 bits, and -1 stands for a null or empty
''' string. The shared constructor builds all per-category state before any other member runs.
''' </summary>
Friend NotInheritable Class StringInterner

    ''' <summary>
    ''' One lock per category, taken by Intern around every read and write of that category's
    ''' chunks, fill, entries and maps, and by ReportStatistics.
    ''' </summary>
    Private Shared locks() As SizeFormatter.LockHandle

    ' Number of bytes used in the last chunk of each category
    Private Shared chunkFill() As Long

    ' Array is 8 objects for each category.
    ' Each category has list of 8 megabyte chunks
    ' Chunks store UTF-8 bytes
    Private Shared ReadOnly chunks As Generic.List(Of Byte())()

    ' Packed entries of each category; a handle is (index << 3) Or category
    Private Shared ReadOnly entries() As ValueList(Of ULong)

    ' Maps a hash to the single entry that has it
    Private Shared ReadOnly singleIndexes() As ShardedDictionary(Of ULong, Integer)

    ' Used when two or more entries are assigned to one hash
    Private Shared ReadOnly multiIndexes() As ShardedDictionary(Of ULong, Generic.List(Of Integer))

    ''' <summary>
    ''' Each of the 8 categories starts with one empty chunk and an empty entry (0) at index 0, so
    ''' no value gets handle 0, which LongPairRecord takes for no name. The hash bits above the 3
    ''' category bits pick the map partitions.
    ''' </summary>
    Shared Sub New()
        ReDim locks(7), chunkFill(7), chunks(7), entries(7), singleIndexes(7), multiIndexes(7)
        For category As Integer = 0 To 7
            locks(category) = New SizeFormatter.LockHandle()
            chunks(category) = New Generic.List(Of Byte()) From {New Byte(0 To 8388607) {}}
            entries(category) = New ValueList(Of ULong) From {0UL}
            singleIndexes(category) = New ShardedDictionary(Of ULong, Integer)(3)
            multiIndexes(category) = New ShardedDictionary(Of ULong, Generic.List(Of Integer))(3)
        Next
    End Sub

    ''' <summary>
    ''' Bit layout is offset in bits 0-31, chunk in bits 32-43, length in bits 44-59 and category in
    ''' bits 60-62. For example, offset 100, chunk 1, length 5 and category 3 give 100 Or (1
    ''' &lt;&lt; 32) Or (5 &lt;&lt; 44) Or (3 &lt;&lt; 60). The 16-bit length field is why Intern
    ''' rejects more than 65535 bytes.
    ''' </summary>
    Private Shared Function PackEntry(ByVal offset As Integer, ByVal chunk As Integer, ByVal length As Integer, ByVal category As Integer) As ULong
        Return CULng(offset) Or (CULng(chunk) << 32) Or (CULng(length) << 44) Or (CULng(category) << 60)
    End Function

    Private Shared Sub UnpackEntry(ByVal entry As ULong, ByRef offset As Integer, ByRef chunk As Integer, ByRef length As Integer, ByRef category As Integer)
        offset = CInt(entry And &HFFFFFFFFUL)
        chunk = CInt((entry >> 32) And &HFFFUL)
        length = CInt((entry >> 44) And &HFFFFUL)
        category = CInt((entry >> 60) And &H7UL)
    End Sub

    ''' <summary>
    ''' Entry 0 is the placeholder stored at index 0 of every category, so it decodes to an empty
    ''' string without touching any chunk.
    ''' </summary>
    Private Shared Function DecodeEntry(ByVal entry As ULong) As String

        If entry = 0 Then
            Return String.Empty
        End If

        Dim offset As Integer
        Dim chunk As Integer
        Dim length As Integer
        Dim category As Integer

        UnpackEntry(entry, offset, chunk, length, category)

        Return Text.Encoding.UTF8.GetString(StringInterner.chunks(category).Item(chunk), offset, length)

    End Function

    ''' <summary>
    ''' The caller's array can be longer than length because it comes from a pool, so only the first
    ''' length bytes are compared. The lengths are checked first, and the placeholder entry never
    ''' matches.
    ''' </summary>
    Private Shared Function EntryEquals(ByVal bytes() As Byte, ByVal length As Integer, ByVal entry As ULong) As Boolean

        If entry = 0 Then
            Return False
        End If

        Dim offset As Integer
        Dim chunk As Integer
        Dim storedLength As Integer
        Dim category As Integer

        UnpackEntry(entry, offset, chunk, storedLength, category)

        If storedLength <> length Then
            Return False
        End If

        Dim stored() As Byte = StringInterner.chunks(category).Item(chunk)

        For index As Integer = 0 To length - 1
            If bytes(index) <> stored(offset + index) Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Each byte is XORed in twice, once unshifted and once shifted left by 8 to 39 bits. Index 0
    ''' shifts by 8, index 1 by 15 and index 5 by ((35 And 31) + 8) = 11. The shifted copies never
    ''' reach the low 3 bits, so the category depends only on length + 1 and the bytes. For "a"
    ''' (byte 97), the low bits are 2 Xor 97 = ...011, giving category 3.
    ''' </summary>
    Private Shared Function ComputeHash(ByVal bytes() As Byte, ByVal length As Integer) As ULong

        Dim hash As ULong = CULng(length + 1)

        For index As Integer = 0 To length - 1
            Dim value As ULong = bytes(index)
            Dim shift As Integer = ((index * 7) And 31) + 8
            hash = hash Xor (value << shift) Xor value
        Next

        Return hash

    End Function

    Friend Shared Sub ReportStatistics()

        Dim largest As Long = 0
        Dim smallest As Long = Long.MaxValue
        Dim sizes(0 To 7) As String

        For category As Integer = 0 To 7

            SyncLock StringInterner.locks(category)

                ' Each chunk before the last is counted as a full 8388608 bytes. The space left
                ' unused at the end of such a chunk is included in this count.
                Dim used As Long = (StringInterner.chunks(category).Count - 1) * 8388608L + StringInterner.chunkFill(category)

                sizes(category) = SizeFormatter.FormatSize(used)

                largest = Math.Max(largest, used)
                smallest = Math.Min(smallest, used)

            End SyncLock

        Next

        ' Logs the ratio of the largest category size to the smallest, with the smallest clamped
        ' to 1 so that empty categories cannot cause a division by zero. The formatted
        ' per-category sizes are joined into the same message.
        TraceLog.LogMessage(StringResolver.Lookup(-2108140280), (largest / Math.Max(smallest, 1)), String.Join(StringResolver.Lookup(-2108081314), sizes), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub

    Friend Shared Function Intern(ByVal value As String) As Integer

        ' Null and empty both map to -1, the value that Resolve treats as empty.
        If String.IsNullOrEmpty(value) Then
            Return -1
        End If

        Dim byteCount As Integer = Text.Encoding.UTF8.GetByteCount(value)
        If byteCount > 65535 Then
            Throw New ArgumentOutOfRangeException("value")
        End If
        ' The rented buffer may be larger than byteCount, so byteCount is passed everywhere
        ' instead of buffer.Length. The Finally block returns the buffer even when a Return inside
        ' the lock exits early.
        Dim buffer() As Byte = BufferPool.RentBuffer(byteCount)
        Dim handle As Integer

        Try

            ' -= Encode and get hash =-

            Text.Encoding.UTF8.GetBytes(value, 0, value.Length, buffer, 0)

            Dim hash As ULong = StringInterner.ComputeHash(buffer, byteCount)
            Dim category As Integer = CInt(hash And &H7UL) ' Category

            SyncLock StringInterner.locks(category)

                Dim index As Integer = -1
                Dim entryList As ValueList(Of ULong) = StringInterner.entries(category)
                Dim singleMap As ShardedDictionary(Of ULong, Integer) = StringInterner.singleIndexes(category)
                Dim multiMap As ShardedDictionary(Of ULong, Generic.List(Of Integer)) = StringInterner.multiIndexes(category)

                ' A hit whose bytes differ is a hash collision. In that case index keeps the old
                ' entry's position so that the code below can move it into the multi map.
                If singleMap.TryGetValue(hash, index) Then

                    If StringInterner.EntryEquals(buffer, byteCount, entryList(index)) Then
                        handle = (index << 3) Or category
                        Return handle
                    End If

                Else

                    ' Setting -1 here makes index >= 0 mean "exactly one other entry already has
                    ' this hash" in the branch further down.
                    index = -1

                End If

                Dim sharedIndexes As Generic.List(Of Integer) = Nothing

                If multiMap.TryGetValue(hash, sharedIndexes) Then

                    For position As Integer = 0 To sharedIndexes.Count - 1
                        If StringInterner.EntryEquals(buffer, byteCount, entryList(sharedIndexes(position))) Then
                            handle = (sharedIndexes(position) << 3) Or category
                            Return handle
                        End If
                    Next

                Else

                    sharedIndexes = Nothing

                End If

                ' This is the count before the append, and it is always at least 1 because of the
                ' placeholder at index 0.
                Dim newIndex As Integer = CInt(entryList.GetCount()) ' Index of the new entry
                Dim chunkList As Generic.List(Of Byte()) = StringInterner.chunks(category) ' Get Target Chunk list

                Dim target() As Byte

                ' A string is never split across chunks. With a fill of 8388600 and 10 bytes to
                ' add, 8388610 is over the limit, so a fresh chunk is started, the value is
                ' written at offset 0 and the old chunk's tail stays unused.
                If StringInterner.chunkFill(category) + byteCount <= 8388608L Then
                    target = chunkList.Item(chunkList.Count - 1)
                Else
                    target = New Byte(0 To 8388607) {}
                    chunkList.Add(target)
                    StringInterner.chunkFill(category) = 0
                End If

                Array.Copy(buffer, 0, target, StringInterner.chunkFill(category), byteCount)

                ' The current fill is the value's start offset, so it must be packed before the
                ' fill is advanced.
                Dim packed As ULong = PackEntry(CInt(StringInterner.chunkFill(category)), chunkList.Count - 1, byteCount, category) ' (Offset, Chunk, Length, Category)
                entryList.AddValue(packed)
                StringInterner.chunkFill(category) += byteCount

                ' There are three cases: the hash already has a list, the hash has one colliding
                ' entry that must be promoted to a list, or the hash is new.
                If sharedIndexes IsNot Nothing Then
                    sharedIndexes.Add(newIndex) ' Add the index to the existing list
                ElseIf index >= 0 Then
                    sharedIndexes = New Generic.List(Of Integer)(2) ' Set to a list() object
                    sharedIndexes.Add(index)
                    sharedIndexes.Add(newIndex)
                    ' After promotion the hash lives only in the multi map, so later lookups miss
                    ' the single map and search the list instead.
                    multiMap(hash) = sharedIndexes
                    singleMap.Remove(hash) ' Remove the Single entry object
                Else
                    singleMap.Add(hash, newIndex) ' Map the hash to the single index
                End If

                ' For example, index 5 in category 3 gives (5 << 3) Or 3 = 43.
                handle = (newIndex << 3) Or category
                Return handle

            End SyncLock

        Finally

            BufferPool.ReturnBuffer(buffer)

        End Try

    End Function

    ''' <summary>
    ''' This reverses the handle packing: 43 And 7 gives category 3, and 43 &gt;&gt; 3 gives index
    ''' 5.
    ''' </summary>
    Friend Shared Function Resolve(ByVal handle As Integer) As String

        If (handle = -1) Then
            Return String.Empty
        Else
            Return StringInterner.DecodeEntry(StringInterner.entries(CInt(handle And 7L))(handle >> 3))
        End If

    End Function

    ''' <summary>
    ''' Interns 1000 random numeric strings, about half of them lengthened by one extra number and
    ''' some by a second. It then asserts that each handle resolves back to its string and that -1
    ''' resolves to an empty string. Repeated random values exercise the path that finds an existing
    ''' entry.
    ''' </summary>
    Friend Shared Sub RunSelfTest()

        Dim count As Integer = 1000
        Dim values(0 To count - 1) As String
        Dim generator As New Random
        Dim [handles]() As Integer

        For index As Integer = 0 To count - 1
            values(index) = generator.Next.ToString
        Next

        For index As Integer = 0 To count - 1
            If generator.Next(2) = 0 Then
                values(index) = values(index) & generator.Next.ToString
            End If
        Next

        For index As Integer = 0 To count - 1
            If generator.Next(5) = 0 Then
                values(index) = values(index) & generator.Next.ToString
            End If
        Next

        ReDim [handles](0 To count - 1)

        For index As Integer = 0 To count - 1
            [handles](index) = StringInterner.Intern(values(index))
        Next

        Trace.Assert(StringInterner.Resolve(-1) = String.Empty)

        For index As Integer = 0 To count - 1
            Trace.Assert(Resolve([handles](index)) = values(index))
        Next

    End Sub

End Class
