' Copies bytes between managed arrays and unmanaged memory. CopyToNative allocates through
' NativeMemory.Allocate and returns the block to the caller; nothing in this module frees it.
Imports System.Runtime.InteropServices

Friend Module NativeBuffer

    Public Function CopyToArray(ByVal nativeMemory As IntPtr, ByVal size As Integer) As Byte()

        ' A zero pointer gives Nothing, while size 0 gives an empty array.
        If nativeMemory = IntPtr.Zero Then Return Nothing
        If size = 0 Then Return New Byte() {}

        Dim data(0 To size - 1) As Byte
        Marshal.Copy(nativeMemory, data, 0, size)
        Return data
    End Function

    Public Function CopyToNative(ByVal data As Byte()) As IntPtr
        Dim temp As Integer = 0
        Return CopyToNative(data, temp)
    End Function

    Public Function CopyToNative(ByVal data As Byte(), ByRef size As Integer) As IntPtr

        ' For Nothing, size keeps whatever value the caller passed in.
        If data Is Nothing Then Return IntPtr.Zero

        size = data.Length
        ' An empty array sets size to 0 and allocates nothing.
        If size = 0 Then Return IntPtr.Zero

        Dim pointer As IntPtr = NativeMemory.Allocate(size)
        ' When allocation fails, size has already been set to data.Length even though no memory
        ' was returned.
        If pointer = IntPtr.Zero Then Return IntPtr.Zero

        Marshal.Copy(data, 0, pointer, size)
        Return pointer
    End Function
End Module
