''' <summary>
''' Supplies, for each integer and floating-point primitive, a value whose every bit is set, with no
''' shared state and no required call order. Unsigned widths return MaxValue, while signed widths
''' apply Not to zero, which in two's complement yields -1; for example, Not CType(0, Int16) is
''' &amp;HFFFF, read as -1. The floating-point methods reinterpret an all-ones integer: Single takes
''' the four bytes of Int32 -1 through BitConverter, allocating an array on each call, and Double
''' maps Int64 -1 directly. Under IEEE 754 these patterns are NaN, so comparing the results with =
''' is always False, even against themselves; compare their bits instead.
''' </summary>
Friend NotInheritable Class BitPatterns
    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function AllOnesByte() As Byte
        Return Byte.MaxValue
    End Function

    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function AllOnesSByte() As SByte
        Return Not CType(0, SByte)
    End Function

    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function AllOnesUShort() As UInt16
        Return UInt16.MaxValue
    End Function

    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function AllOnesShort() As Int16
        Return Not CType(0, Int16)
    End Function

    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function AllOnesUInt() As UInt32
        Return UInt32.MaxValue
    End Function

    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function AllOnesInt() As Int32
        Return Not 0
    End Function

    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function AllOnesULong() As UInt64
        Return Not CType(0, UInt64)
    End Function

    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function AllOnesLong() As Int64
        Return Not CType(0, Int64)
    End Function

    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function AllOnesFloat() As Single
        Return BitConverter.ToSingle(BitConverter.GetBytes(-1), 0)
    End Function

    <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function AllOnesDouble() As Double
        Return BitConverter.Int64BitsToDouble(-1L)
    End Function
End Class
