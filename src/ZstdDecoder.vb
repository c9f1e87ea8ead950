''' <summary>
''' Zstandard decoder for compressed Btrfs file extents (BlockMerger.DeviceEntry), handed on to
''' the ZstdSharp.Port package.
''' </summary>
Friend NotInheritable Class ZstdDecoder

    ''' <summary>
    ''' Decodes the frame at the start of the first <paramref name="sourceLength"/> bytes of
    ''' <paramref name="source"/> into <paramref name="target"/>, at most
    ''' <paramref name="capacity"/> bytes. An extent's frame may be followed by padding, so
    ''' decoding stops at the frame's end; with <paramref name="keepPartial"/> damaged data keeps
    ''' what was decoded before the damage. Returns the number of bytes written.
    ''' </summary>
    Friend Shared Function Decompress(source As Byte(), target As Byte(), dictionary As Byte(), workspace As Object, sourceLength As Long, capacity As Integer, keepPartial As Boolean) As Integer
        Dim written As Integer = 0
        Using input As New IO.MemoryStream(source, 0, CInt(Math.Min(sourceLength, source.Length)))
            Using decoder As New ZstdSharp.DecompressionStream(input)
                If dictionary IsNot Nothing Then decoder.LoadDictionary(dictionary)
                Try
                    Do While written < capacity
                        Dim count As Integer = decoder.Read(target, written, capacity - written)
                        If count <= 0 Then Exit Do
                        written += count
                    Loop
                Catch ex As ZstdSharp.ZstdException When keepPartial
                End Try
            End Using
        End Using
        Return written
    End Function

End Class
