Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Friend Module MemoryAccess
    ''' <summary>
    ''' Adds in Int64. On 32-bit, the IntPtr constructor throws OverflowException if the result does
    ''' not fit.
    ''' </summary>
    Public Function OffsetPointer(pointer As IntPtr, offset As Integer) As IntPtr
        Return New IntPtr(pointer.ToInt64() + offset)
    End Function

    ''' <summary>
    ''' alignment must be a power of two. For example, AlignUp(13, 8) = 16 and AlignUp(16, 8) = 16.
    ''' </summary>
    Public Function AlignUp(value As Integer, alignment As Integer) As Integer
        Dim mask As Integer = alignment - 1
        Return (value + mask) And Not mask
    End Function

    ''' <summary>
    ''' For example, AlignOffset(10, 3, 8) aligns 13 and gives 16.
    ''' </summary>
    Public Function AlignOffset(value As Integer, offset As Integer, alignment As Integer) As Integer
        Return AlignUp(value + offset, alignment)
    End Function

    Public Function ReadInt32(pointer As IntPtr, offset As Integer) As Integer
        Return Marshal.ReadInt32(pointer, offset)
    End Function

    Public Function ReadInt64(pointer As IntPtr, offset As Integer) As Long
        Return Marshal.ReadInt64(pointer, offset)
    End Function

    ''' <summary>
    ''' Marshal has no double reader, so the 64-bit pattern is reinterpreted.
    ''' </summary>
    Public Function ReadDouble(pointer As IntPtr, offset As Integer) As Double
        Return BitConverter.Int64BitsToDouble(Marshal.ReadInt64(pointer, offset))
    End Function

    Public Function ReadIntPtr(pointer As IntPtr, offset As Integer) As IntPtr
        Return Marshal.ReadIntPtr(pointer, offset)
    End Function

    Public Sub WriteInt32(pointer As IntPtr, offset As Integer, value As Integer)
        Marshal.WriteInt32(pointer, offset, value)
    End Sub

    Public Sub WriteInt64(pointer As IntPtr, offset As Integer, value As Long)
        Marshal.WriteInt64(pointer, offset, value)
    End Sub

    Public Sub WriteDouble(pointer As IntPtr, offset As Integer, value As Double)
        Marshal.WriteInt64(pointer, offset, BitConverter.DoubleToInt64Bits(value))
    End Sub

    Public Sub WriteIntPtr(pointer As IntPtr, offset As Integer, value As IntPtr)
        Marshal.WriteIntPtr(pointer, offset, value)
    End Sub

    ''' <summary>
    ''' With useIdentity, any GetHashCode override is ignored and reference identity decides.
    ''' Nothing gives 0 on both paths.
    ''' </summary>
    Public Function GetHashCodeOrIdentity(value As Object, useIdentity As Boolean) As Integer
        If useIdentity Then
            Return RuntimeHelpers.GetHashCode(value)
        End If

        If value Is Nothing Then
            Return 0
        End If

        Return value.GetHashCode()
    End Function
End Module
