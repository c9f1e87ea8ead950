' Persists and restores the scanner's accumulated state as one binary stream, and supplies the
' fixed status values and view objects the base type asks for. WriteHeader emits the base header,
' the default buffer and the record cache, then the record store, the name set, the offset list,
' the attribute records, the index roots and the tree keys, each collection as a 32-bit count
' followed by its items. ReadHeader consumes the same sequence in the same order, so a field
' added, removed or moved in one must be changed identically in the other. Fixed-width numbers are
' staged in the shared BinaryIo.Buffer and written least significant byte first.
Partial Public NotInheritable Class BlockTreeReader
    Inherits ScopedBase
    Implements IScanner

    Private attributeIndexes As New Dictionary(Of Guid, SortedList(Of ULong, NodeWriter))
    Private pendingIndexes As New Dictionary(Of Guid, SortedList(Of ULong, NodeWriter))
    Private nextId As Integer = 0
    ''' <summary>
    ''' Starts with one Nothing entry, so a fresh instance already reports a tree count of one and
    ''' WriteHeader writes that entry; ReadHeader clears the list before refilling it from the
    ''' stream.
    ''' </summary>
    Private trees As New List(Of CacheKey) From {Nothing}
    ''' <summary>
    ''' Built once with the instance; CreateRoot hands back this same node every time, unlike
    ''' GetRootContainer, which makes a new node on each call.
    ''' </summary>
    Private rootContext As Views.FolderNode = New Views.FolderNode(Me) With {.Label = StringResolver.Lookup(-2108085272)}
    Private mode As Levels.ChunkMap = Levels.ChunkMap.Files
    Private label As String = StringResolver.Lookup(-2108049343)
    Private isReadOnly As Boolean = False
    Private fileSystem As TimeConversion.FileSystemType = TimeConversion.FileSystemType.NTFS
    Private Defaults As ByteBuffer2
    ''' <summary>
    ''' Holds the byte ranges that Submit registers for its third signature; a later signature hit
    ''' whose absolute offset falls inside one of them is logged instead of queued. It is serialized
    ''' right after Defaults.
    ''' </summary>
    Private recordCache As New IntervalSet
    ''' <summary>
    ''' Parsed records keyed by their absolute device offset; Reset fills it, and WriteHeader stores
    ''' each key as 8 bytes ahead of the record's own data.
    ''' </summary>
    Private recordStore As SparseTable(Of BlockHeader)
    Private names As New HashSet(Of String)
    Private offsets As New List(Of Long)
    Private attributes As New List(Of AttributeRecord)
    Private indexRoots As New List(Of Extent)
    ''' <summary>
    ''' Maps a parent id read from an index block to the offsets of every index block naming that
    ''' parent; the sorted dictionary keeps parents in ascending id order.
    ''' </summary>
    Private parentChildren As New SortedDictionary(Of Long, List(Of Long))
    Private sizeMap As New MultiValueMap(Of ULong, Long)
    ''' <summary>
    ''' Each parsed record's offset mapped to its checksum, the reverse direction of sizeMap.
    ''' </summary>
    Private offsetMap As New SplitDictionary(Of Long, ULong)

    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer, buffer As ByteBuffer2)
        MyBase.New(host, device, index)
        ' The record store is created from 512 and the device size, so the device must already
        ' report its size when the scanner is built.
        Me.recordStore = New SparseTable(Of BlockHeader)(512L, device.GetSize())
        ' Without a supplied buffer the defaults start empty with a 512-byte capacity; otherwise a
        ' new ByteBuffer2 is built from the one given.
        If buffer Is Nothing Then
            Me.Defaults = New ByteBuffer2 With {.Capacity = 512L}
        Else
            Me.Defaults = New ByteBuffer2(buffer)
        End If
    End Sub

    Protected Overrides Function CreateRoot() As Views.FolderNode
        Return Me.rootContext
    End Function

    Friend Overrides Function GetDeviceStatus() As Levels.ChunkMap
        Return Me.mode
    End Function

    Friend Overrides Function GetName() As String
        Return Me.label
    End Function

    Friend Overrides Function CanWrite() As Boolean
        Return Me.isReadOnly
    End Function

    Friend Overrides Function GetStatusCode() As TimeConversion.FileSystemType
        Return Me.fileSystem
    End Function

    ''' <summary>
    ''' The base header must come first and the remaining fields in exactly the order ReadHeader
    ''' reads them. Counts are 32-bit and keys and offsets 64-bit, lowest byte first; for example a
    ''' count of 300 is written as the bytes 2C 01 00 00.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        Me.Defaults.Serialize()
        Me.recordCache.Serialize()

        Dim key As CacheKey
        Dim entryCount As Integer = Me.recordStore.Count()
        Dim countBuffer() As Byte = Nothing
        Dim countPosition As Integer = 0
        Dim countValue As Integer = 0

        countValue = entryCount
        countPosition = 0
        ' BinaryIo.Buffer is a shared scratch array: each value is staged in its first bytes and
        ' written out at once, which frees it for the next value.
        countBuffer = BinaryIo.Buffer
        countBuffer(countPosition + 0) = CByte(countValue And &HFF)
        countBuffer(countPosition + 1) = CByte(countValue >> 8 And &HFF)
        countBuffer(countPosition + 2) = CByte(countValue >> 16 And &HFF)
        countBuffer(countPosition + 3) = CByte(countValue >> 24 And &HFF)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

        ' Each entry is its offset key as 8 bytes followed by whatever BlockHeader.Write emits;
        ' ReadHeader relies on that pairing to rebuild the store.
        For Each keyvalue As KeyValuePair(Of Long, BlockHeader) In Me.recordStore
            Dim record As Long = keyvalue.Key
            Dim buffer() As Byte = Nothing
            Dim bufferPos As Integer = 0
            Dim localValue As Long = 0
            localValue = record
            bufferPos = 0
            buffer = BinaryIo.Buffer
            buffer(bufferPos + 0) = CByte(localValue And &HFFL)
            buffer(bufferPos + 1) = CByte(localValue >> 8 And &HFFL)
            buffer(bufferPos + 2) = CByte(localValue >> 16 And &HFFL)
            buffer(bufferPos + 3) = CByte(localValue >> 24 And &HFFL)
            buffer(bufferPos + 4) = CByte(localValue >> 32 And &HFFL)
            buffer(bufferPos + 5) = CByte(localValue >> 40 And &HFFL)
            buffer(bufferPos + 6) = CByte(localValue >> 48 And &HFFL)
            buffer(bufferPos + 7) = CByte(localValue >> 56 And &HFFL)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            keyvalue.Value.Write()
        Next

        ' save hashset
        Dim nameSet As HashSet(Of String) = Me.names
        Dim text As String = Nothing
        Dim bytes() As Byte = Nothing
        Dim length As Integer = 0
        Dim target() As Byte = Nothing
        Dim position As Integer = 0
        Dim value As Integer = 0

        Trace.Assert(nameSet IsNot Nothing, StringResolver.Lookup(-2108130992))
        ' The set's count precedes the strings; each string is a 32-bit length and then its UTF-8
        ' bytes, with -1 marking a null entry and 0 an empty one.
        length = nameSet.Count
        value = length
        position = 0
        target = BinaryIo.Buffer
        target(position + 0) = CByte(value And &HFF)
        target(position + 1) = CByte(value >> 8 And &HFF)
        target(position + 2) = CByte(value >> 16 And &HFF)
        target(position + 3) = CByte(value >> 24 And &HFF)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

        For Each text In nameSet
            ' A null name is written as length -1 with no payload, which ReadHeader turns back
            ' into Nothing.
            If text Is Nothing Then
                bytes = Nothing

                If bytes Is Nothing Then
                    length = -1
                    value = length
                    position = 0
                    target = BinaryIo.Buffer
                    target(position + 0) = CByte(value And &HFF)
                    target(position + 1) = CByte(value >> 8 And &HFF)
                    target(position + 2) = CByte(value >> 16 And &HFF)
                    target(position + 3) = CByte(value >> 24 And &HFF)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                ElseIf bytes.Length = 0 Then
                    length = 0
                    value = length
                    position = 0
                    target = BinaryIo.Buffer
                    target(position + 0) = CByte(value And &HFF)
                    target(position + 1) = CByte(value >> 8 And &HFF)
                    target(position + 2) = CByte(value >> 16 And &HFF)
                    target(position + 3) = CByte(value >> 24 And &HFF)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                Else
                    length = bytes.Length
                    value = length
                    position = 0
                    target = BinaryIo.Buffer
                    target(position + 0) = CByte(value And &HFF)
                    target(position + 1) = CByte(value >> 8 And &HFF)
                    target(position + 2) = CByte(value >> 16 And &HFF)
                    target(position + 3) = CByte(value >> 24 And &HFF)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                    BinaryIo.Output.Write(bytes, 0, bytes.Length)
                End If

            Else
                ' The prefix holds the UTF-8 byte count, not the character count; a four-character
                ' name containing one two-byte character is written with length 5.
                bytes = System.Text.Encoding.UTF8.GetBytes(text)
                If bytes Is Nothing Then
                    length = -1
                    value = length
                    position = 0
                    target = BinaryIo.Buffer
                    target(position + 0) = CByte(value And &HFF)
                    target(position + 1) = CByte(value >> 8 And &HFF)
                    target(position + 2) = CByte(value >> 16 And &HFF)
                    target(position + 3) = CByte(value >> 24 And &HFF)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                ElseIf bytes.Length = 0 Then
                    length = 0
                    value = length
                    position = 0
                    target = BinaryIo.Buffer
                    target(position + 0) = CByte(value And &HFF)
                    target(position + 1) = CByte(value >> 8 And &HFF)
                    target(position + 2) = CByte(value >> 16 And &HFF)
                    target(position + 3) = CByte(value >> 24 And &HFF)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                Else
                    length = bytes.Length
                    value = length
                    position = 0
                    target = BinaryIo.Buffer
                    target(position + 0) = CByte(value And &HFF)
                    target(position + 1) = CByte(value >> 8 And &HFF)
                    target(position + 2) = CByte(value >> 16 And &HFF)
                    target(position + 3) = CByte(value >> 24 And &HFF)
                    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                    BinaryIo.Output.Write(bytes, 0, bytes.Length)
                End If

            End If
        Next

        Dim offsetList As List(Of Long) = Me.offsets
        Dim head1 As Integer
        Dim needed As Integer
        Dim buffer1() As Byte = Nothing
        Dim bufferPos1 As Integer = 0
        Dim localValue1 As Long = 0
        Dim l As Integer = 0

        ' A missing list is written as count -1; otherwise the count is followed by all offsets in
        ' a single write.
        If offsetList Is Nothing Then
            l = -1
            value = l
            position = 0
            target = BinaryIo.Buffer
            target(position + 0) = CByte(value And &HFF)
            target(position + 1) = CByte(value >> 8 And &HFF)
            target(position + 2) = CByte(value >> 16 And &HFF)
            target(position + 3) = CByte(value >> 24 And &HFF)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        Else
            l = offsetList.Count
            value = l
            position = 0
            target = BinaryIo.Buffer
            target(position + 0) = CByte(value And &HFF)
            target(position + 1) = CByte(value >> 8 And &HFF)
            target(position + 2) = CByte(value >> 16 And &HFF)
            target(position + 3) = CByte(value >> 24 And &HFF)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            If offsetList.Count > 0 Then
                needed = offsetList.Count * 8
                ' The shared buffer grows to hold every offset at once, e.g. 600 offsets need 4800
                ' bytes; ReDim Preserve keeps the array's existing contents.
                If BinaryIo.Buffer.Length < needed Then ReDim Preserve BinaryIo.Buffer(needed - 1)
                For head1 = 0 To offsetList.Count - 1
                    buffer1 = BinaryIo.Buffer
                    bufferPos1 = head1 * 8
                    localValue1 = offsetList(head1)
                    buffer1(bufferPos1 + 0) = CByte(localValue1 And &HFFL)
                    buffer1(bufferPos1 + 1) = CByte(localValue1 >> 8 And &HFFL)
                    buffer1(bufferPos1 + 2) = CByte(localValue1 >> 16 And &HFFL)
                    buffer1(bufferPos1 + 3) = CByte(localValue1 >> 24 And &HFFL)
                    buffer1(bufferPos1 + 4) = CByte(localValue1 >> 32 And &HFFL)
                    buffer1(bufferPos1 + 5) = CByte(localValue1 >> 40 And &HFFL)
                    buffer1(bufferPos1 + 6) = CByte(localValue1 >> 48 And &HFFL)
                    buffer1(bufferPos1 + 7) = CByte(localValue1 >> 56 And &HFFL)
                Next
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, offsetList.Count * 8)
            End If
        End If

        entryCount = Me.attributes.Count
        countValue = entryCount
        countPosition = 0
        countBuffer = BinaryIo.Buffer
        countBuffer(countPosition + 0) = CByte(countValue And &HFF)
        countBuffer(countPosition + 1) = CByte(countValue >> 8 And &HFF)
        countBuffer(countPosition + 2) = CByte(countValue >> 16 And &HFF)
        countBuffer(countPosition + 3) = CByte(countValue >> 24 And &HFF)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        For i1 As Integer = 0 To Me.attributes.Count - 1
            Me.attributes(i1).Write()
        Next

        entryCount = Me.indexRoots.Count
        countValue = entryCount
        countPosition = 0
        countBuffer = BinaryIo.Buffer
        countBuffer(countPosition + 0) = CByte(countValue And &HFF)
        countBuffer(countPosition + 1) = CByte(countValue >> 8 And &HFF)
        countBuffer(countPosition + 2) = CByte(countValue >> 16 And &HFF)
        countBuffer(countPosition + 3) = CByte(countValue >> 24 And &HFF)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        For i2 As Integer = 0 To Me.indexRoots.Count - 1
            Me.indexRoots(i2).WriteHeader()
        Next

        entryCount = Me.trees.Count
        countValue = entryCount
        countPosition = 0
        countBuffer = BinaryIo.Buffer
        countBuffer(countPosition + 0) = CByte(countValue And &HFF)
        countBuffer(countPosition + 1) = CByte(countValue >> 8 And &HFF)
        countBuffer(countPosition + 2) = CByte(countValue >> 16 And &HFF)
        countBuffer(countPosition + 3) = CByte(countValue >> 24 And &HFF)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        For i3 As Integer = 0 To Me.trees.Count - 1
            key = Me.trees(i3)
            key.Write()
        Next
    End Sub

    ''' <summary>
    ''' Reads the stream back in exactly the order WriteHeader produced it, after the base header.
    ''' Defaults is replaced by a fresh ByteBuffer2 before deserializing, and the name set, offset
    ''' list and tree list are cleared before they are filled.
    ''' </summary>
    Friend Overrides Sub ReadHeader()
        MyBase.ReadHeader()
        Me.Defaults = New ByteBuffer2
        Me.Defaults.Deserialize()
        Me.recordCache.Deserialize()

        Dim source() As Byte = Nothing
        Dim position As Integer = 0

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        position = 0
        source = BinaryIo.Buffer
        ' The loop limit is evaluated once, so the count read here survives the body reusing
        ' BinaryIo.Buffer for each 8-byte key.
        For i5 As Integer = 0 To BitConverter.ToInt32(source, position) - 1
            Dim bufferRecord() As Byte = Nothing
            Dim ser As Integer = 0
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            ser = 0
            bufferRecord = BinaryIo.Buffer
            Dim record As Long = BitConverter.ToInt64(bufferRecord, ser)

            ' The record is read directly after its key, matching the key-then-record pairs
            ' written by WriteHeader.
            Dim header As BlockHeader = BlockHeader.Read()
            Me.recordStore.Add3(record, header)
        Next

        Dim nameSet As HashSet(Of String) = Me.names
        Dim count As Integer
        Dim bufferLength As Integer
        Dim text As String
        Dim bytes() As Byte
        Dim data() As Byte

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        position = 0
        source = BinaryIo.Buffer
        count = BitConverter.ToInt32(source, position)
        nameSet.Clear()
        For head As Integer = 0 To count - 1
            bytes = Nothing
            text = Nothing
            data = Nothing
            bufferLength = 0
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            position = 0
            source = BinaryIo.Buffer
            bufferLength = BitConverter.ToInt32(source, position)
            ' Length -1 restores a null name and 0 an empty array; a positive length is read into
            ' its own array, so a name is not limited by the shared buffer's size.
            If bufferLength < 0 Then
                data = Nothing
            ElseIf bufferLength = 0 Then
                data = New Byte() {}
            Else
                Dim chunk(bufferLength - 1) As Byte
                BinaryIo.ReadExact(chunk, 0, bufferLength)
                data = chunk
            End If
            bytes = data

            If bytes Is Nothing Then
                text = Nothing
            Else
                text = System.Text.Encoding.UTF8.GetString(bytes)
            End If
            nameSet.Add(text)
        Next

        Dim offsetList As List(Of Long) = Me.offsets
        Dim lengthValue As Integer = 0
        Dim needed As Integer = 0
        offsetList.Clear()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        position = 0
        source = BinaryIo.Buffer
        lengthValue = BitConverter.ToInt32(source, position)
        Trace.Assert(lengthValue >= 0)
        If lengthValue > 0 Then
            needed = lengthValue * 8
            ' Grows the shared buffer so all offsets arrive in one read; each 8-byte slot is then
            ' decoded in order.
            If BinaryIo.Buffer.Length < needed Then ReDim Preserve BinaryIo.Buffer(needed - 1)

            BinaryIo.ReadExact(BinaryIo.Buffer, 0, lengthValue * 8)
            For head1 As Integer = 0 To lengthValue - 1
                offsetList.Add(BitConverter.ToInt64(BinaryIo.Buffer, head1 * 8))
            Next
        End If

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        position = 0
        source = BinaryIo.Buffer
        For i6 As Integer = 0 To BitConverter.ToInt32(source, position) - 1
            Dim attribute As New AttributeRecord
            attribute.Read()
            Me.attributes.Add(attribute)
        Next

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        position = 0
        source = BinaryIo.Buffer
        For h1 As Integer = 0 To BitConverter.ToInt32(source, position) - 1
            Dim extentItem As New Extent
            extentItem.ReadHeader()
            Me.indexRoots.Add(extentItem)
        Next

        Me.trees.Clear()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        position = 0
        source = BinaryIo.Buffer
        For h2 As Integer = 0 To BitConverter.ToInt32(source, position) - 1
            ' Each key comes from CacheKey.Read and lands in the list cleared above, so the
            ' initial Nothing entry survives only if the stream holds it.
            Me.trees.Add(CacheKey.Read())
        Next
    End Sub

    Friend Overrides Function GetRootContainer() As Views.FolderNode
        ' Returns a new folder node on every call, separate from rootContext.
        Return New Views.FolderNode(Me)
    End Function

    Friend Overrides Function GetLeafItem() As Views.ArchiveFolder
        Return New NodeWriter(Me)
    End Function

    Friend Overrides Function GetItemInfo(folder As Views.ArchiveFolder) As Views.FileEntry
        Return New Views.FileEntry(folder)
    End Function

End Class
