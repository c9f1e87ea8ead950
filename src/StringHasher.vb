''' <summary>
''' Computes a 32-bit FNV-1a hash over a string's UTF-16 code units, returning 0 for Nothing and the
''' offset basis for an empty string.
''' </summary>
Friend NotInheritable Class StringHasher
    Friend Shared Function ComputeFnvHash(ByVal keyName As String) As UInt32
        Dim hashValue As UInt32 = 0

        If keyName IsNot Nothing Then
            hashValue = &H811C9DC5UI
            For index As Integer = 0 To keyName.Length - 1
                Dim currentChar As UInt32 = CUInt(AscW(keyName(index)))
                ' Forms the product in 64 bits and masks it to the low 32, so the UInt32
                ' conversion never overflows.
                hashValue = CUInt(((currentChar Xor hashValue) * 16777619UL) And &HFFFFFFFFUL)
            Next
        End If

        Return hashValue
    End Function
End Class
