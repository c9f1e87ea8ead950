' Two exception types that each pass one fixed ErrorCode to their Check base. PrefixedWriter2
' writes a fixed prefix and then its inner element, which is either given directly or built from
' an index. HashState2 keeps four 64-bit accumulators that a native routine updates, and reduces
' them to one value by XORing two of them.
Imports System.Globalization
Imports System.Runtime.InteropServices

Friend NotInheritable Class InvalidKernelArgumentsException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.InvalidKernelArguments)
    End Sub
End Class

Friend NotInheritable Class InvalidArgumentIndexException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.InvalidArgumentIndex)
    End Sub
End Class

Friend NotInheritable Class PrefixedWriter2
    Inherits Element

    Private m_inner As Element

    Friend Sub New(inner As Element)
        Me.m_inner = inner
    End Sub

    Friend Sub New(index As Integer)
        Dim buffer As New MarkupBuffer
        ' Invariant culture renders 1234 as "1234" on every machine, with no culture-dependent
        ' formatting.
        buffer.AppendItem(index.ToString(CultureInfo.InvariantCulture))
        Me.m_inner = buffer
    End Sub

    Friend Function GetInnerWriter() As Element
        Return Me.m_inner
    End Function

    Public Sub WriteTo(writer As IndentedStringWriter2, context As SqlContext)
        writer.Write(StringResolver.Lookup(-2107949659))
        GetInnerWriter().WriteTo(writer, context)
    End Sub

End Class

Friend NotInheritable Class HashState2
    Inherits StreamingHashBase

    Private hash1 As ULong
    Private hash2 As ULong
    Private hash3 As ULong
    Private hash4 As ULong

    <DllImport("Native.dll", EntryPoint:="hzfl4full", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub UpdateByZlibHash(bytes() As Byte, startPos As Long, nlength As Long, ByRef S0 As ULong, ByRef S1 As ULong, ByRef S2 As ULong, ByRef S3 As ULong)
    End Sub

    Protected Overrides Sub OnCopyFrom(scheme As StreamingHashBase)
        ' CType throws InvalidCastException if the source is any other StreamingHashBase type.
        Dim source As HashState2 = CType(scheme, HashState2)
        hash1 = source.hash1
        hash2 = source.hash2
        hash3 = source.hash3
        hash4 = source.hash4
    End Sub

    Protected Overrides Sub OnBegin()
        hash1 = 0UL
        hash2 = 0UL
        hash3 = 0UL
        hash4 = 0UL
    End Sub

    Protected Overrides Sub OnWrite(bytes() As Byte, startPos As Long, nlength As Long)
        ' Lengths must be multiples of four. For example, 8 passes, while 6 fails because 6 And 3
        ' is 2.
        Trace.Assert((nlength And 3L) = 0L)
        ' The accumulators are passed ByRef, so the native call updates these fields in place and
        ' the state carries across successive writes.
        UpdateByZlibHash(bytes, startPos, nlength, hash1, hash2, hash3, hash4)
    End Sub

    Protected Overrides Sub OnFinish()
        ' Only the second and fourth accumulators form the result, although all four are carried
        ' through writes and copies.
        _valueLow = hash2 Xor hash4
        raw = 0UL
    End Sub

    ''' <summary>
    ''' Gives the same value as beginning, writing this one range and finishing: the state starts at
    ''' zero, gets one native update, and returns the second accumulator XOR the fourth.
    ''' </summary>
    Public Shared Function ComputeHash(bytes() As Byte, startPos As Long, nlength As Long) As ULong
        Trace.Assert((nlength And 3L) = 0L)
        Dim KHash1 As ULong = 0UL
        Dim KHash2 As ULong = 0UL
        Dim KHash3 As ULong = 0UL
        Dim KHash4 As ULong = 0UL
        UpdateByZlibHash(bytes, startPos, nlength, KHash1, KHash2, KHash3, KHash4)
        Return KHash2 Xor KHash4
    End Function
End Class
