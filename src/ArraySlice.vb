' A lightweight view over part of an array, or over a string when T is Char, stored as the
' underlying object, a start index and a length. The public constructors check bounds, while the
' Friend constructor and Slice pass raw fields through. The top bit of the length field is a flag:
' GetLength, IsEmpty and ToString mask it off, and Slice keeps it. GetSpan and ArrayMemory supply
' the span copies, and equality compares the object reference and the raw fields.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

<MarkerAttribute3>
Partial Friend Structure ArraySlice(Of T)
    Private ReadOnly _object As Object
    Private ReadOnly _index As Integer
    ''' <summary>
    ''' The low 31 bits hold the element count and bit 31 is carried as a flag, so read the count
    ''' through GetLength rather than this field.
    ''' </summary>
    Private ReadOnly _length As Integer

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub New(items As T())
        If items Is Nothing Then
            _object = Nothing
            _index = 0
            _length = 0
            Return
        End If
        _object = items
        _index = 0
        _length = items.Length
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub New(items As T(), start As Integer, length As Integer)
        If items Is Nothing Then
            If start <> 0 OrElse length <> 0 Then
                ThrowHelper.ThrowArgumentOutOfRange()
            End If
            _object = Nothing
            _index = 0
            _length = 0
            Return
        End If
        ' Compares length against items.Length - start so that start + length cannot overflow;
        ' with 5 items, start 3 and length 2 pass, while length 3 throws.
        If start < 0 OrElse start > items.Length OrElse length < 0 OrElse length > items.Length - start Then
            ThrowHelper.ThrowArgumentOutOfRange()
        End If
        _object = items
        _index = start
        _length = length
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub New(source As Object, start As Integer, length As Integer)
        _object = source
        _index = start
        _length = length
    End Sub

    Public Shared Widening Operator CType(items As T()) As ArraySlice(Of T)
        Return New ArraySlice(Of T)(items)
    End Operator

    Public Shared Widening Operator CType(segment As ArraySegment(Of T)) As ArraySlice(Of T)
        ' A default ArraySegment has no array and a zero offset and count, so it becomes an empty
        ' slice instead of throwing.
        Return New ArraySlice(Of T)(segment.Array, segment.Offset, segment.Count)
    End Operator

    Public Shared Function Empty() As ArraySlice(Of T)
        ' Nothing is the default structure: no object, index 0 and length 0.
        Return Nothing
    End Function

    Public Function GetLength() As Integer
        Return _length And Integer.MaxValue
    End Function

    Public Function IsEmpty() As Boolean
        Return (_length And Integer.MaxValue) = 0
    End Function

    Public Overrides Function ToString() As String
        If GetType(T) Is GetType(Char) Then
            ' When the slice comes from a string, Substring reads it directly instead of going
            ' through a span.
            Dim text As String = TryCast(_object, String)
            If text Is Nothing Then
                Return GetSpan().ToString()
            End If
            Return text.Substring(_index, _length And Integer.MaxValue)
        End If
        Return String.Format(StringResolver.Lookup(-2107922399), GetType(T).Name, _length And Integer.MaxValue)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Slice(start As Integer) As ArraySlice(Of T)
        Dim current As Integer = _length
        Dim actualLength As Integer = current And Integer.MaxValue
        If start < 0 OrElse start > actualLength Then
            ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.start)
        End If
        ' Subtracting from the raw length keeps the flag bit: a flagged length of 5 sliced at 2
        ' stays flagged with a count of 3.
        Return New ArraySlice(Of T)(_object, _index + start, current - start)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Slice(start As Integer, length As Integer) As ArraySlice(Of T)
        Dim current As Integer = _length
        Dim actualLength As Integer = _length And Integer.MaxValue
        If start < 0 OrElse start > actualLength OrElse length < 0 OrElse length > actualLength - start Then
            ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.start)
        End If
        ' The requested length is combined with the original flag bit, so slicing never sets or
        ' clears it.
        Return New ArraySlice(Of T)(_object, _index + start, length Or (current And Integer.MinValue))
    End Function

    Public Sub CopyTo(destination As ArrayMemory(Of T))
        GetSpan().CopyTo(destination.GetSpan())
    End Sub

    Public Function Contains(destination As ArrayMemory(Of T)) As Boolean
        ' Returns the result of TryCopyTo on the spans, so a copy that cannot be made yields False
        ' instead of an exception.
        Return GetSpan().TryCopyTo(destination.GetSpan())
    End Function

    Public Function ToArray() As T()
        Return GetSpan().ToArray()
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is ArraySlice(Of T) Then
            Dim other As ArraySlice(Of T) = DirectCast(obj, ArraySlice(Of T))
            Return Equals2(other)
        End If
        If TypeOf obj Is ArrayMemory(Of T) Then
            Dim memory As ArrayMemory(Of T) = DirectCast(obj, ArrayMemory(Of T))
            Return Equals2(CType(memory, ArraySlice(Of T)))
        End If
        Return False
    End Function

    Public Function Equals2(other As ArraySlice(Of T)) As Boolean
        ' Compares the raw length, so two slices with the same count but different flag bits are
        ' not equal.
        Return _object Is other._object AndAlso _index = other._index AndAlso _length = other._length
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Overrides Function GetHashCode() As Integer
        ' Every slice without an object hashes to 0, whatever its index and length.
        If _object Is Nothing Then
            Return 0
        End If
        Dim objectHash As Integer = _object.GetHashCode()
        Dim value As Integer = _index
        Dim indexHash As Integer = value.GetHashCode()
        value = _length
        Return CombineHashCodes(objectHash, indexHash, value.GetHashCode())
    End Function

    Private Shared Function CombineHashCodes(left As Integer, right As Integer) As Integer
        ' Computes left * 33 in 64 bits, keeps the low 32 bits and reads them back as a signed
        ' value before the XOR: left -1 gives -33, which is then XORed with right.
        Dim combined As Long = ((CLng(left) << 5) + left) And &HFFFFFFFFL
        Return CInt(If(combined > Integer.MaxValue, combined - &H100000000L, combined)) Xor right
    End Function

    Private Shared Function CombineHashCodes(first As Integer, second As Integer, third As Integer) As Integer
        Return CombineHashCodes(CombineHashCodes(first, second), third)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Function GetParts(<Out> ByRef start As Integer, <Out> ByRef length As Integer) As Object
        start = _index
        length = _length
        Return _object
    End Function
End Structure
