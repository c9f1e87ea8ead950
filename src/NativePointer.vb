Imports System.Runtime.CompilerServices

''' <summary>
''' Holds an address as UIntPtr; multiplication wraps at the width of the running process's
''' pointers.
''' </summary>
Friend Structure NativePointer
    Private Sub New(adr As UInteger)
        _address = New UIntPtr(adr)
    End Sub

    Private Sub New(adr As ULong)
        _address = New UIntPtr(adr)
    End Sub

    Public Shared Widening Operator CType(adr As UInteger) As NativePointer
        Return New NativePointer(adr)
    End Operator

    ''' <summary>
    ''' The unsigned bits are reinterpreted as signed, so on 32-bit an address of 2^31 or more
    ''' becomes a negative IntPtr instead of overflowing.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal adr As NativePointer) As IntPtr
        If IntPtr.Size = 4 Then
            Return New IntPtr(BitConverter.ToInt32(BitConverter.GetBytes(adr._address.ToUInt32()), 0))
        End If

        Return New IntPtr(BitConverter.ToInt64(BitConverter.GetBytes(adr._address.ToUInt64()), 0))
    End Operator

    Public Shared Narrowing Operator CType(ByVal adr As Int32) As NativePointer
        ' The mask keeps the two's-complement bits, so -1 becomes address 0xFFFFFFFF rather than
        ' throwing.
        Return New NativePointer(CUInt(adr And &HFFFFFFFFL))
    End Operator

    Public Shared Narrowing Operator CType(ByVal adr As NativePointer) As UIntPtr
        Return adr._address
    End Operator

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator *(ByVal left As NativePointer, ByVal right As NativePointer) As NativePointer
        ' On 32-bit the product is cut to its low 32 bits, e.g. 0x10000 * 0x10000 gives 0.
        If IntPtr.Size = 4 Then
            Return New NativePointer(CUInt((CULng(left._address.ToUInt32()) * CULng(right._address.ToUInt32())) And &HFFFFFFFFUL))
        Else
            Return New NativePointer(left._address.ToUInt64() * right._address.ToUInt64())
        End If
    End Operator

    Private ReadOnly _address As UIntPtr
End Structure
