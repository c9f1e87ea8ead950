Imports Org.BouncyCastle.Crypto.Digests

''' <summary>
''' The BLAKE2b checksum of Btrfs (a 256-bit digest), cut to its first four bytes read
''' little-endian, as the sector tables keep it.
''' </summary>
Friend NotInheritable Class Checksum64

    Friend Shared Function Compute(data As Byte(), offset As Integer, length As Integer) As UInteger
        Dim digest As New Blake2bDigest(256)
        Dim hash As Byte() = New Byte(31) {}
        digest.BlockUpdate(data, offset, length)
        digest.DoFinal(hash, 0)
        Return BitConverter.ToUInt32(hash, 0)
    End Function

End Class
