' Declares a native CRC-32C routine that extends a running seed over length bytes of buffer,
' beginning at start.
Imports System.Runtime.InteropServices

Friend NotInheritable Class NativeCrc
    Public Sub New()
    End Sub

    <DllImport("Native", EntryPoint:="crc32c_append", CallingConvention:=CallingConvention.Cdecl)>
    Friend Shared Function Crc32cAppend(seed As UInteger, buffer As Byte(), start As Integer, length As Integer) As UInteger
    End Function

End Class
