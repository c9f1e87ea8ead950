Imports System.Runtime.InteropServices

Friend NotInheritable Class Sha256Native
    ''' <summary>
    ''' The first call throws DllNotFoundException if the Native library cannot be loaded.
    ''' </summary>
    <DllImport("Native", EntryPoint:="SHA256LoLe")>
    Friend Shared Function SHA256LoLe(ByVal data As Byte(), offset As UInteger, length As UInteger) As ULong
    End Function

    <DllImport("Native", EntryPoint:="sha256_8x_btrfs")>
    Private Shared Sub Sha256x8Btrfs(ByVal data As Byte(), offset As Integer, results As ULong())
    End Sub

    ''' <summary>
    ''' With AVX2, all eight hashes come from one native call; otherwise SHA256LoLe is called once
    ''' per slot. results needs at least eight elements.
    ''' </summary>
    Friend Shared Sub Hash8Way(ByVal data As Byte(), offset As Integer, results As ULong())
        If (CpuFeatures.Features And CpuFeatures.CpuFlags.AVX2) <> 0 Then
            Sha256x8Btrfs(data, offset, results)

            Return
        End If

        For index As Integer = 0 To 7
            results(index) = SHA256LoLe(data, CUInt(offset + index * 512), 4096UI)
        Next
    End Sub
End Class
