''' <summary>
''' Passes a key and a nonce slice to NativeCrypto.Dd32, asserting that size fits within the nonce
''' array, and casts the result to DecompressResult.
''' </summary>
Friend NotInheritable Class HashStateFactory
    Shared debug_mode As Boolean = False

    Public Sub New()
    End Sub

    Friend Shared Function CreateHashState(key As Byte(), pos As Integer, nonce As Byte(), offset As Integer, size As Integer) As DecompressResult
        Diagnostics.Trace.Assert(size <= nonce.Length)
        Return DirectCast(NativeCrypto.Dd32(key, pos, nonce, offset, size), DecompressResult)
    End Function
End Class
