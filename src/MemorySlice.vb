' Describes a range of T0 items as a start and an end position, each pairing a backing object (a
' chain segment, an array, a SegmentSourceBase manager or a string) with an index encoded through
' SliceIndex. The constructors check their input and choose the encoding, and GetIndex later
' recovers the plain index. Slice and GetPosition turn item offsets into positions through Seek,
' which stays inside the start object when the offset fits and otherwise walks the chain with
' SeekMultiSegment up to the end segment.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

<MarkerAttribute3>
Partial Friend Structure MemorySlice(Of T0)
    ''' <summary>
    ''' Both positions are set once in a constructor; only the low 31 bits of each raw index serve
    ''' as the offset.
    ''' </summary>
    Private ReadOnly _start As SlicePosition
    Private ReadOnly _end As SlicePosition

    ''' <summary>
    ''' Stores the given objects and indexes unchanged, with no checks and no SliceIndex encoding,
    ''' so callers must pass indexes that are already encoded.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub New(ByVal startObject As Object, ByVal startIndex As Integer, ByVal endObject As Object, ByVal endIndex As Integer)
        _start = New SlicePosition(startObject, startIndex)
        _end = New SlicePosition(endObject, endIndex)
    End Sub

    Public Sub New(ByVal startSegment As ChainNode(Of T0), ByVal startIndex As Integer, ByVal endSegment As ChainNode(Of T0), ByVal endIndex As Integer)
        ' Indexes are compared as unsigned 32-bit numbers, so a negative index such as -1 counts
        ' as 4294967295 and fails the payload length check. Segments are ordered by stamp, and on
        ' one segment the end index may equal but not precede the start.
        If startSegment Is Nothing OrElse endSegment Is Nothing OrElse _
           (startSegment IsNot endSegment AndAlso startSegment.GetStamp() > endSegment.GetStamp()) OrElse _
           (CLng(startSegment.GetPayload().GetLength()) And &HFFFFFFFFL) < (CLng(startIndex) And &HFFFFFFFFL) OrElse _
           (CLng(endSegment.GetPayload().GetLength()) And &HFFFFFFFFL) < (CLng(endIndex) And &HFFFFFFFFL) OrElse _
           (startSegment Is endSegment AndAlso endIndex < startIndex) Then
            ThrowHelper.ThrowSegmentError(Of T0)(startSegment, startIndex, endSegment)
        End If
        _start = New SlicePosition(startSegment, SliceIndex.SegmentStart(startIndex))
        _end = New SlicePosition(endSegment, SliceIndex.SegmentEnd(endIndex))
    End Sub

    Public Sub New(ByVal items As T0())
        If items Is Nothing Then
            ThrowHelper.ThrowArgumentNull(ArgumentNames.array)
        End If
        _start = New SlicePosition(items, SliceIndex.ArrayStart(0))
        _end = New SlicePosition(items, SliceIndex.ArrayEnd(items.Length))
    End Sub

    Public Sub New(ByVal items As T0(), ByVal startIndex As Integer, ByVal count As Integer)
        ' The same unsigned comparison rejects a negative startIndex or count; e.g. with 10 items,
        ' start 4 and count 7 fails because 7 exceeds the 6 items left.
        If items Is Nothing OrElse _
           (CLng(startIndex) And &HFFFFFFFFL) > CLng(items.Length) OrElse _
           (CLng(count) And &HFFFFFFFFL) > CLng(items.Length - startIndex) Then
            ThrowHelper.ThrowArrayError(items, startIndex)
        End If
        _start = New SlicePosition(items, SliceIndex.ArrayStart(startIndex))
        _end = New SlicePosition(items, SliceIndex.ArrayEnd(startIndex + count))
    End Sub

    Public Sub New(ByVal memory As ArraySlice(Of T0))
        Dim items As T0()
        Dim startIndex As Integer
        Dim manager As SegmentSourceBase(Of T0) = Nothing
        Dim index As Integer
        Dim count As Integer
        ' Backing sources are tried in order: a SegmentSourceBase manager, then an array, then a
        ' string when T0 is Char; anything else throws.
        If MemoryAccess.TryGetManager(Of T0, SegmentSourceBase(Of T0))(memory, manager, index, count) Then
            _start = New SlicePosition(manager, SliceIndex.ManagerStart(index))
            _end = New SlicePosition(manager, SliceIndex.ManagerEnd(index + count))
            Return
        End If
        Dim text As String = Nothing
        Dim textStart As Integer
        Dim segment As ArraySegment(Of T0) = Nothing
        If MemoryAccess.TryGetArray(Of T0)(memory, segment) Then
            items = segment.Array
            startIndex = segment.Offset
            _start = New SlicePosition(items, SliceIndex.ArrayStart(startIndex))
            _end = New SlicePosition(items, SliceIndex.ArrayEnd(startIndex + segment.Count))
            Return
        End If
        If GetType(T0) Is GetType(Char) Then
            ' CObj boxes the generic value so it can be cast to ArraySlice(Of Char), which holds
            ' because T0 was just checked to be Char.
            If Not MemoryAccess.TryGetString(DirectCast(CObj(memory), ArraySlice(Of Char)), text, textStart, count) Then
                ThrowHelper.ThrowInvalidOperation()
            End If
            _start = New SlicePosition(text, SliceIndex.StringStart(textStart))
            _end = New SlicePosition(text, SliceIndex.StringEnd(textStart + count))
            Return
        End If
        ThrowHelper.ThrowInvalidOperation()
        _start = Nothing
        _end = Nothing
    End Sub

    Public Shared ReadOnly Empty As MemorySlice(Of T0) = New MemorySlice(Of T0)(BitScanHelper.TypeCache(Of T0).EmptyArray)

    Public Function Length() As Long
        Return ComputeLength()
    End Function

    Public Function IsEmpty() As Boolean
        Return Length() = 0L
    End Function

    Public Function ToSequence() As ArraySlice(Of T0)
        Return GetFirstBuffer()
    End Function

    Public Function Start() As SlicePosition
        Return _start
    End Function

    Public Function [End]() As SlicePosition
        Return _end
    End Function

    Public Function Slice(ByVal startOffset As Integer, ByVal count As Integer) As MemorySlice(Of T0)
        Return Slice(CLng(startOffset), CLng(count))
    End Function

    Public Function Slice(ByVal startOffset As Integer, ByVal endPos As SlicePosition) As MemorySlice(Of T0)
        Return Slice(CLng(startOffset), endPos)
    End Function

    Public Function Slice(ByVal startPos As SlicePosition, ByVal count As Integer) As MemorySlice(Of T0)
        Return Slice(startPos, CLng(count))
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Slice(ByVal startPos As SlicePosition, ByVal endPos As SlicePosition) As MemorySlice(Of T0)
        ' Both positions are checked against this range before the slice is built; GetIndex has
        ' already cleared bit 31, so CUInt only changes the type.
        BoundsCheck(CUInt(MemorySlice(Of T0).GetIndex(startPos)), startPos.GetTarget(), CUInt(MemorySlice(Of T0).GetIndex(endPos)), endPos.GetTarget())
        Return SliceImpl(startPos, endPos)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Slice(ByVal startPos As SlicePosition) As MemorySlice(Of T0)
        BoundsCheck(startPos)
        Return SliceImpl(startPos, _end)
    End Function

    Public Function Slice(ByVal startOffset As Long) As MemorySlice(Of T0)
        ' A negative offset throws, and 0 returns this range itself without seeking.
        If startOffset < 0L Then
            ThrowHelper.ThrowLongRange(startOffset)
        End If
        If startOffset = 0L Then
            Return Me
        End If
        ' e.g. when GetIndex gives 2 and 12 on one array, offset 3 yields a position at index 5.
        Dim begin As SlicePosition = Seek(_start, _end, startOffset, ArgumentNames.start)
        Return SliceImpl(begin, _end)
    End Function

    Public Function GetEnumerator() As MemorySlice(Of T0).Enumerator2
        Return New MemorySlice(Of T0).Enumerator2(Me)
    End Function

    Public Function GetPosition(ByVal offset As Long) As SlicePosition
        Return GetPosition(offset, _start)
    End Function

    Public Function GetPosition(ByVal offset As Long, ByVal origin As SlicePosition) As SlicePosition
        If offset < 0L Then
            ThrowHelper.ThrowArgumentOutOfRangeIndex()
        End If
        ' Counts offset items forward from origin and limits the result by this range's end, not
        ' by its start.
        Return Seek(origin, _end, offset, ArgumentNames.offset)
    End Function

    Public Function TryGet(ByRef position As SlicePosition, <Out> ByRef memory As ArraySlice(Of T0), ByVal advance As Boolean) As Boolean
        Dim nextPos As SlicePosition
        ' TryGetBuffer yields the buffer at position and the position after it; position moves
        ' only when advance is True, so a caller can peek without stepping.
        Dim result As Boolean = TryGetBuffer(position, memory, nextPos)
        If advance Then
            position = nextPos
        End If
        Return result
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Function Seek(<InAttribute, MarkerAttribute3> ByRef startPos As SlicePosition, <InAttribute, MarkerAttribute3> ByRef endPos As SlicePosition, ByVal offset As Long, ByVal argument As ArgumentNames) As SlicePosition
        Dim startIndex As Integer = MemorySlice(Of T0).GetIndex(startPos)
        Dim startObject As Object
        Dim currentLength As Integer
        Dim endIndex As Integer = MemorySlice(Of T0).GetIndex(endPos)
        startObject = startPos.GetTarget()
        Dim endObject As Object = endPos.GetTarget()
        ' Within one object the offset only has to fit between the two indexes; across objects the
        ' start must be a chain segment, and its remaining items are used first.
        If startObject IsNot endObject Then
            Dim segment As ChainNode(Of T0) = DirectCast(startObject, ChainNode(Of T0))
            ' e.g. payload 8 with startIndex 3 leaves 5, so offset 7 moves on with 2 still to
            ' skip; offset exactly 5 also moves on, to index 0 of a later segment.
            currentLength = segment.GetPayload().GetLength() - startIndex
            If currentLength <= offset Then
                If currentLength < 0 Then
                    ThrowHelper.ThrowArgumentOutOfRangeMessage()
                End If
                Return MemorySlice(Of T0).SeekMultiSegment(segment.GetNext(), endObject, endIndex, offset - currentLength, argument)
            End If
        ElseIf endIndex - startIndex < offset Then
            ThrowHelper.ThrowArgumentOutOfRangeForArgument(argument)
        End If
        Return New SlicePosition(startObject, startIndex + CInt(offset))
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Function SeekMultiSegment(ByVal segment As ChainNode(Of T0), ByVal endObject As Object, ByVal endIndex As Integer, ByVal offset As Long, ByVal argument As ArgumentNames) As SlicePosition
        ' Stops at the end segment; an earlier segment whose payload is longer than the remaining
        ' offset holds the result, and empty payloads are skipped.
        Do While segment IsNot Nothing AndAlso segment IsNot endObject
            Dim memory As ArraySlice(Of T0) = segment.GetPayload()
            Dim memoryLength As Integer = memory.GetLength()
            If memoryLength > offset Then
                Return New SlicePosition(segment, CInt(offset))
            End If
            offset -= memoryLength
            segment = segment.GetNext()
        Loop
        ' Running off the chain, or needing more items than endIndex in the end segment, throws
        ' with the caller's argument name.
        If segment Is Nothing OrElse endIndex < offset Then
            ThrowHelper.ThrowArgumentOutOfRangeForArgument(argument)
        End If
        Return New SlicePosition(segment, CInt(offset))
    End Function

    ''' <summary>
    ''' Performs Seek's multi-segment step for a count and reports errors as the length argument; a
    ''' count strictly below the items left stays in the start object.
    ''' </summary>
    Private Shared Function SeekFromChunk(ByVal segment As ChainNode(Of T0), ByVal startObject As Object, ByVal startIndex As Integer, ByVal endObject As Object, ByVal endIndex As Integer, ByVal count As Long) As SlicePosition
        Dim memory As ArraySlice(Of T0) = segment.GetPayload()
        Dim currentLength As Integer = memory.GetLength() - startIndex
        If currentLength > count Then
            Return New SlicePosition(startObject, startIndex + CInt(count))
        End If
        If currentLength < 0 Then
            ThrowHelper.ThrowArgumentOutOfRangeMessage()
        End If
        Return MemorySlice(Of T0).SeekMultiSegment(segment.GetNext(), endObject, endIndex, count - currentLength, ArgumentNames.length)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Shared Function GetIndex(<InAttribute, MarkerAttribute3> ByRef position As SlicePosition) As Integer
        ' Clears bit 31; e.g. a raw value of &H80000005 gives 5.
        Return position.GetRawIndex() And Integer.MaxValue
    End Function

    Private Shared Function InRange(ByVal value As UInteger, ByVal lower As UInteger, ByVal upper As UInteger) As Boolean
        ' One unsigned compare tests lower <= value <= upper, because value - lower wraps when
        ' value is below lower; e.g. lower 5, upper 10, value 3 gives 4294967294, which exceeds 5.
        Return ((CLng(value) - lower) And &HFFFFFFFFL) <= ((CLng(upper) - lower) And &HFFFFFFFFL)
    End Function

    Private Shared Function InRange(ByVal value As ULong, ByVal lower As ULong, ByVal upper As ULong) As Boolean
        ' Same wraparound test for 64-bit values; the explicit branches produce the wrapped
        ' difference without ever subtracting below zero.
        Dim left As ULong = If(value >= lower, value - lower, ULong.MaxValue - (lower - value) + 1UL)
        Dim right As ULong = If(upper >= lower, upper - lower, ULong.MaxValue - (lower - upper) + 1UL)
        Return left <= right
    End Function

    Public Structure Enumerator2
        Private ReadOnly _sequence As MemorySlice(Of T0)
        Private _next As SlicePosition
        Private _currentMemory As ArraySlice(Of T0)

        ''' <summary>
        ''' Stores a copy of the sequence and begins at its start with no current buffer.
        ''' </summary>
        Public Sub New(<InAttribute, MarkerAttribute3> ByRef sequence As MemorySlice(Of T0))
            _currentMemory = Nothing
            _next = sequence.Start()
            _sequence = sequence
        End Sub

        Public Function GetCurrent() As ArraySlice(Of T0)
            Return _currentMemory
        End Function
    End Structure
End Structure
