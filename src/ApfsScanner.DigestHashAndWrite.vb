' Turns a FileDigest's fields into bytes in two ways. ComputeDigest appends them to a reused
' in-memory buffer and hashes that into a CacheKey. WriteFields streams them to BinaryIo.Output as
' a length-prefixed record. Both encode each Long as eight little-endian bytes with the same
' shift-and-mask steps. The digest covers code, key, revision, payload, extra, counter, nonce,
' checksum and flags, with arrays appended raw. The written record uses a different order, adds
' header and footer, writes counter twice and prefixes every array with a 32-bit length, so the
' bytes hashed are never the bytes written.
Partial Friend NotInheritable Class ApfsScanner
    Inherits AnalysisBase
    Implements IScanner

    Partial Friend NotInheritable Class FileDigest
        Inherits CacheEntryBase

        ''' <summary>
        ''' Builds one contiguous byte image of the fields and hashes it into a CacheKey. The order
        ''' is fixed: code, key, revision, payload, extra, counter, nonce, checksum, flags.
        ''' Reordering these steps, or inserting a field between them, changes every digest
        ''' produced, so keys computed before such a change no longer match keys computed after it.
        ''' </summary>
        Public Function ComputeDigest() As CacheKey
            ' The buffer comes from ByteBuffer.Cached.Value rather than being allocated here, so
            ' its Data array and Capacity carry over between calls. Clear is called first so bytes
            ' from an earlier digest are not hashed into this one. Only the hash leaves this
            ' method, never the buffer.
            Dim buffer As ByteBuffer = ByteBuffer.Cached.Value
            buffer.Clear()
            Dim value As Long
            Dim position As Integer
            Dim bytes As Byte()
            Dim count As Integer

            ' code
            value = code
            ' Grows by doubling until the next 8 bytes fit, then resizes Data once to the new
            ' Capacity, keeping its contents. For example, with Capacity 16 and Length 12, 20 > 16
            ' doubles Capacity to 32, and Data becomes 32 elements long before the write.
            If buffer.Length + 8 > buffer.Capacity Then
                Do
                    buffer.Capacity *= 2
                Loop While buffer.Length + 8 > buffer.Capacity
                ReDim Preserve buffer.Data(buffer.Capacity - 1)
            End If
            position = buffer.Length
            ' Writes least significant byte first. Masking with 255L keeps each shifted value in
            ' 0..255, so CByte cannot overflow, even for negative values whose arithmetic shift
            ' fills with sign bits. For example, 258 (&H102) gives 02 01 00 00 00 00 00 00, and -1
            ' gives eight FF bytes.
            buffer.Data(position + 0) = CByte(value And 255L)
            buffer.Data(position + 1) = CByte((value >> 8) And 255L)
            buffer.Data(position + 2) = CByte((value >> 16) And 255L)
            buffer.Data(position + 3) = CByte((value >> 24) And 255L)
            buffer.Data(position + 4) = CByte((value >> 32) And 255L)
            buffer.Data(position + 5) = CByte((value >> 40) And 255L)
            buffer.Data(position + 6) = CByte((value >> 48) And 255L)
            buffer.Data(position + 7) = CByte((value >> 56) And 255L)
            ' Length is advanced only after all eight bytes are stored, so the next field starts
            ' right after this one.
            buffer.Length += 8

            ' key
            bytes = key
            ' Arrays are appended with no length in front, and a Nothing array adds no bytes,
            ' exactly like an empty one. The digest therefore cannot tell Nothing from empty for
            ' key, payload, extra or nonce.
            If bytes IsNot Nothing Then
                count = bytes.Length
                ' Same doubling growth as for the fixed 8-byte fields, but sized by this array's
                ' length. A 100-byte key with Length 8 and Capacity 64 doubles once to 128.
                If buffer.Length + count > buffer.Capacity Then
                    Do
                        buffer.Capacity *= 2
                    Loop While buffer.Length + count > buffer.Capacity
                    ReDim Preserve buffer.Data(buffer.Capacity - 1)
                End If
                ' Copies the whole array at the current end. Length then moves past it so that
                ' revision lands directly after the key bytes.
                Array.Copy(bytes, 0, buffer.Data, buffer.Length, count)
                buffer.Length += count
            End If

            ' revision
            value = revision
            If buffer.Length + 8 > buffer.Capacity Then
                Do
                    buffer.Capacity *= 2
                Loop While buffer.Length + 8 > buffer.Capacity
                ReDim Preserve buffer.Data(buffer.Capacity - 1)
            End If
            position = buffer.Length
            buffer.Data(position + 0) = CByte(value And 255L)
            buffer.Data(position + 1) = CByte((value >> 8) And 255L)
            buffer.Data(position + 2) = CByte((value >> 16) And 255L)
            buffer.Data(position + 3) = CByte((value >> 24) And 255L)
            buffer.Data(position + 4) = CByte((value >> 32) And 255L)
            buffer.Data(position + 5) = CByte((value >> 40) And 255L)
            buffer.Data(position + 6) = CByte((value >> 48) And 255L)
            buffer.Data(position + 7) = CByte((value >> 56) And 255L)
            buffer.Length += 8

            ' payload
            bytes = payload
            ' payload and extra are appended back to back with no separator or length. Payload
            ' {1,2} with extra Nothing hashes the same bytes as payload {1} with extra {2}. Only
            ' the combined byte sequence of the two affects the result.
            If bytes IsNot Nothing Then
                count = bytes.Length
                If buffer.Length + count > buffer.Capacity Then
                    Do
                        buffer.Capacity *= 2
                    Loop While buffer.Length + count > buffer.Capacity
                    ReDim Preserve buffer.Data(buffer.Capacity - 1)
                End If
                Array.Copy(bytes, 0, buffer.Data, buffer.Length, count)
                buffer.Length += count
            End If

            ' extra
            bytes = extra
            If bytes IsNot Nothing Then
                count = bytes.Length
                If buffer.Length + count > buffer.Capacity Then
                    Do
                        buffer.Capacity *= 2
                    Loop While buffer.Length + count > buffer.Capacity
                    ReDim Preserve buffer.Data(buffer.Capacity - 1)
                End If
                Array.Copy(bytes, 0, buffer.Data, buffer.Length, count)
                buffer.Length += count
            End If

            ' counter
            value = counter
            If buffer.Length + 8 > buffer.Capacity Then
                Do
                    buffer.Capacity *= 2
                Loop While buffer.Length + 8 > buffer.Capacity
                ReDim Preserve buffer.Data(buffer.Capacity - 1)
            End If
            position = buffer.Length
            buffer.Data(position + 0) = CByte(value And 255L)
            buffer.Data(position + 1) = CByte((value >> 8) And 255L)
            buffer.Data(position + 2) = CByte((value >> 16) And 255L)
            buffer.Data(position + 3) = CByte((value >> 24) And 255L)
            buffer.Data(position + 4) = CByte((value >> 32) And 255L)
            buffer.Data(position + 5) = CByte((value >> 40) And 255L)
            buffer.Data(position + 6) = CByte((value >> 48) And 255L)
            buffer.Data(position + 7) = CByte((value >> 56) And 255L)
            buffer.Length += 8

            ' nonce
            bytes = nonce
            ' nonce sits between two fixed 8-byte fields, counter and checksum, so its bytes are
            ' framed only by their position.
            If bytes IsNot Nothing Then
                count = bytes.Length
                If buffer.Length + count > buffer.Capacity Then
                    Do
                        buffer.Capacity *= 2
                    Loop While buffer.Length + count > buffer.Capacity
                    ReDim Preserve buffer.Data(buffer.Capacity - 1)
                End If
                Array.Copy(bytes, 0, buffer.Data, buffer.Length, count)
                buffer.Length += count
            End If

            ' checksum
            value = checksum
            If buffer.Length + 8 > buffer.Capacity Then
                Do
                    buffer.Capacity *= 2
                Loop While buffer.Length + 8 > buffer.Capacity
                ReDim Preserve buffer.Data(buffer.Capacity - 1)
            End If
            position = buffer.Length
            buffer.Data(position + 0) = CByte(value And 255L)
            buffer.Data(position + 1) = CByte((value >> 8) And 255L)
            buffer.Data(position + 2) = CByte((value >> 16) And 255L)
            buffer.Data(position + 3) = CByte((value >> 24) And 255L)
            buffer.Data(position + 4) = CByte((value >> 32) And 255L)
            buffer.Data(position + 5) = CByte((value >> 40) And 255L)
            buffer.Data(position + 6) = CByte((value >> 48) And 255L)
            buffer.Data(position + 7) = CByte((value >> 56) And 255L)
            buffer.Length += 8

            ' flags
            value = flags
            ' flags is the last field hashed. Any field added after it changes the length and
            ' content hashed and so every resulting key.
            If buffer.Length + 8 > buffer.Capacity Then
                Do
                    buffer.Capacity *= 2
                Loop While buffer.Length + 8 > buffer.Capacity
                ReDim Preserve buffer.Data(buffer.Capacity - 1)
            End If
            position = buffer.Length
            buffer.Data(position + 0) = CByte(value And 255L)
            buffer.Data(position + 1) = CByte((value >> 8) And 255L)
            buffer.Data(position + 2) = CByte((value >> 16) And 255L)
            buffer.Data(position + 3) = CByte((value >> 24) And 255L)
            buffer.Data(position + 4) = CByte((value >> 32) And 255L)
            buffer.Data(position + 5) = CByte((value >> 40) And 255L)
            buffer.Data(position + 6) = CByte((value >> 48) And 255L)
            buffer.Data(position + 7) = CByte((value >> 56) And 255L)
            buffer.Length += 8

            Dim result As CacheKey
            Dim hashKey As CacheKey
            If buffer.Length = 0 Then
                result = CacheKey.Empty
            Else
                ' Hashes only bytes 0 through Length-1, not the spare capacity past Length that
                ' may still hold older data. NativeHash fills the Low and High parts of hashKey,
                ' which is returned as the key.
                ChecksumSelfTest.NativeHash(buffer.Data, 0L, CLng(buffer.Length), hashKey.Low, hashKey.High)
                result = hashKey
            End If
            Return result
        End Function

        ''' <summary>
        ''' Writes one FileDigest to BinaryIo.Output as a flat record. Each field's bytes are staged
        ''' in the shared BinaryIo.Buffer and written before the next field reuses it, so that
        ''' buffer must hold at least 8 bytes. A reader has to consume fields in exactly this order
        ''' and with these sizes to stay aligned.
        ''' </summary>
        Friend Shared Sub WriteFields(item As ApfsScanner.FileDigest)
            Dim value As Long
            Dim length As Integer
            Dim bytes As Byte()

            ' code
            value = item.code
            ' Same little-endian layout as in ComputeDigest. Indexes 0 to 7 hold the low to high
            ' bytes of code, and all eight go out in one Write.
            BinaryIo.Buffer(0) = CByte(value And 255L)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((value >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((value >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((value >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            ' key
            bytes = item.key
            ' Every array is written as a 4-byte little-endian Integer length, then its bytes.
            ' Nothing is written as length -1 and empty as length 0, so unlike the digest, the
            ' record keeps the two apart.
            If bytes Is Nothing Then
                length = -1
                ' With length = -1, masking each shifted byte with 255 gives FF FF FF FF. Nothing
                ' follows, because there are no bytes.
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            ElseIf bytes.Length = 0 Then
                ' Zero length writes 00 00 00 00 and no data bytes, so the next field starts right
                ' after the prefix.
                length = 0
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            Else
                ' A 300-byte key writes the prefix 2C 01 00 00, then the 300 bytes straight from
                ' the array, not through BinaryIo.Buffer.
                length = bytes.Length
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                BinaryIo.Output.Write(bytes, 0, bytes.Length)
            End If

            ' revision
            value = item.revision
            ' revision follows the key's prefix and bytes, matching its position after key in the
            ' digest.
            BinaryIo.Buffer(0) = CByte(value And 255L)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((value >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((value >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((value >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            ' payload
            bytes = item.payload
            If bytes Is Nothing Then
                length = -1
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            ElseIf bytes.Length = 0 Then
                length = 0
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            Else
                length = bytes.Length
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                BinaryIo.Output.Write(bytes, 0, bytes.Length)
            End If

            ' counter
            value = item.counter
            ' counter's first copy comes right after payload, whereas the digest places extra
            ' before counter.
            BinaryIo.Buffer(0) = CByte(value And 255L)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((value >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((value >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((value >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            ' extra
            bytes = item.extra
            ' extra comes after counter here, the reverse of the digest's order.
            If bytes Is Nothing Then
                length = -1
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            ElseIf bytes.Length = 0 Then
                length = 0
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            Else
                length = bytes.Length
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                BinaryIo.Output.Write(bytes, 0, bytes.Length)
            End If

            ' header
            bytes = item.header
            ' header is serialized but never hashed by ComputeDigest, so two items differing only
            ' in header get the same CacheKey.
            If bytes Is Nothing Then
                length = -1
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            ElseIf bytes.Length = 0 Then
                length = 0
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            Else
                length = bytes.Length
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                BinaryIo.Output.Write(bytes, 0, bytes.Length)
            End If

            ' footer
            bytes = item.footer
            ' footer is serialized but not part of the digest either, and uses the same -1 / 0 /
            ' length prefix rule.
            If bytes Is Nothing Then
                length = -1
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            ElseIf bytes.Length = 0 Then
                length = 0
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            Else
                length = bytes.Length
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                BinaryIo.Output.Write(bytes, 0, bytes.Length)
            End If

            ' counter
            value = item.counter
            ' A second 8-byte copy of counter, written after footer. A reader must take these 8
            ' bytes here, or nonce and everything after it would be read from the wrong position.
            BinaryIo.Buffer(0) = CByte(value And 255L)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((value >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((value >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((value >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            ' nonce
            bytes = item.nonce
            ' nonce keeps its digest position between counter and checksum, but here it carries
            ' its own length prefix.
            If bytes Is Nothing Then
                length = -1
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            ElseIf bytes.Length = 0 Then
                length = 0
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            Else
                length = bytes.Length
                BinaryIo.Buffer(0) = CByte(length And 255)
                BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
                BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
                BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                BinaryIo.Output.Write(bytes, 0, bytes.Length)
            End If

            ' checksum
            value = item.checksum
            BinaryIo.Buffer(0) = CByte(value And 255L)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((value >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((value >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((value >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            ' flags
            value = item.flags
            ' flags closes the record as eight little-endian bytes. No terminator or total length
            ' is written, so the record's end is known only by reading every field in order.
            BinaryIo.Buffer(0) = CByte(value And 255L)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((value >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((value >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((value >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
        End Sub
    End Class
End Class
