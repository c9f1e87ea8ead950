''' <summary>
''' Whole-buffer sector hashing for the Btrfs stage (BlockMerger.VerifyStripe): for each 512-byte
''' step, the four Btrfs checksums of the 4 KiB block that starts there, cut to 32 bits.
''' </summary>
Friend NotInheritable Class DiskIo

    ''' <summary>
    ''' Fills the first <paramref name="count"/> sectors from <paramref name="buffer"/>; False when
    ''' a native hash routine cannot be used.
    ''' </summary>
    Friend Shared Function ComputeSectorHashes(buffer As Byte(), sectors As BlockMerger.ChecksumRecord(), count As Integer) As Boolean
        Try
            Parallel.For(0, count \ 8, Sub(group As Integer)
                                           Dim digests As ULong() = New ULong(7) {}
                                           Sha256Native.Hash8Way(buffer, group * 4096, digests)
                                           For index As Integer = group * 8 To group * 8 + 7
                                               Dim offset As Integer = index * 512
                                               sectors(index).Crc32c = NativeCrc.Crc32cAppend(0UI, buffer, offset, 4096)
                                               sectors(index).XxHash = CUInt(NativeCrypto.Xxh64(buffer, offset, 4096, 0UL) And &HFFFFFFFFUL)
                                               sectors(index).Sha256 = CUInt(digests(index - group * 8) And &HFFFFFFFFUL)
                                               sectors(index).Hash64 = Checksum64.Compute(buffer, offset, 4096)
                                           Next
                                       End Sub)
            Return True
        Catch ex As DllNotFoundException
            Return False
        Catch ex As EntryPointNotFoundException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the native routines once, so that a timed call measures hashing only.
    ''' </summary>
    Friend Shared Sub Warmup()
        ComputeSectorHashes(New Byte(8191) {}, New BlockMerger.ChecksumRecord(7) {}, 8)
    End Sub

End Class
