''' <summary>
''' Byte-array helpers that join two or many arrays into a new one and compare whole arrays or
''' equal-length ranges byte by byte. The functions share no state and can be called in any order.
''' </summary>
Friend Module ByteArrayUtil
    ''' <summary>
    ''' A Nothing argument counts as empty, so ConcatBytes(Nothing, {1, 2}) returns a new array {1,
    ''' 2}, and two Nothing arguments give an empty array.
    ''' </summary>
    Friend Function ConcatBytes(
        ByVal first() As Byte, ByVal second() As Byte) As Byte()

        Dim firstLength As Integer = 0
        Dim secondLength As Integer = 0

        If Not first Is Nothing Then firstLength = first.Length
        If Not second Is Nothing Then secondLength = second.Length

        ' When both lengths are 0 the upper bound is -1, which declares a zero-length array rather
        ' than failing.
        Dim result(0 To (firstLength + secondLength) - 1) As Byte

        If Not first Is Nothing Then System.Array.Copy(first, 0, result, 0, firstLength)
        If Not second Is Nothing Then System.Array.Copy(second, 0, result, firstLength, secondLength)
        Return result
    End Function

    ''' <summary>
    ''' Sizes the result in a first pass, then copies each part at the running position; unlike
    ''' ConcatBytes, it dereferences every part, so none may be Nothing.
    ''' </summary>
    Friend Function ConcatAll(ByVal parts()() As Byte) As Byte()
        Dim total As Integer = 0

        For i As Integer = 0 To parts.Length - 1
            total += parts(i).Length
        Next

        Dim result(0 To total - 1) As Byte

        Dim position As Integer = 0
        For j As Integer = 0 To parts.Length - 1
            System.Array.Copy(parts(j), 0, result, position, parts(j).Length)
            position += parts(j).Length
        Next

        Return result
    End Function

    ''' <summary>
    ''' Two Nothing arrays are equal; one Nothing against any array, even an empty one, is not.
    ''' </summary>
    Friend Function ArraysEqual(ByVal first() As Byte, ByVal second() As Byte) As Boolean
        If first Is Nothing AndAlso second Is Nothing Then
            Return True
        End If
        If first Is Nothing OrElse second Is Nothing Then
            Return False
        End If
        If Not first.Length = second.Length Then
            Return False
        End If

        Dim i As Integer
        For i = 0 To first.Length - 1
            If Not first(i) = second(i) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' The caller must keep both ranges inside their arrays; a count of 0 or less returns True.
    ''' </summary>
    Friend Function RangeEqual(ByVal first() As Byte, ByVal firstOffset As Integer, ByVal second() As Byte, ByVal secondOffset As Integer, ByVal count As Integer) As Boolean
        System.Diagnostics.Trace.Assert(first IsNot Nothing)
        System.Diagnostics.Trace.Assert(second IsNot Nothing)

        Dim i As Integer
        For i = 0 To count - 1
            If first(firstOffset + i) <> second(secondOffset + i) Then
                Return False
            End If
        Next
        Return True
    End Function
End Module
