Friend NotInheritable Class LzDecoder
    Private Shared errorLogged As Boolean = False

    ''' <summary>
    ''' Returns 0 when output is filled to outputLength, 1 when input runs out first, and 3 for a
    ''' back-reference outside the output or any exception. Output must hold at least outputLength
    ''' bytes.
    ''' </summary>
    Friend Shared Function Decompress(ByVal input() As Byte, ByVal inputOffset As Integer, ByVal output() As Byte, ByVal inputLength As Integer, ByVal outputLength As Integer) As DecompressResult
        Try
            Dim d As Integer = inputOffset
            Dim dMax As Integer = inputOffset + inputLength
            Dim o As Integer = 0
            Dim savedO As Integer = 0

            Dim len As Integer
            Dim ctrl As Integer = 0

            ' The first shift turns &H80 into &H100, which forces a control byte to be read before
            ' the first item. Control bits are then used lowest first, one per item.
            Dim mask As Integer = 1 << &H7
            Dim maxO As Integer = outputLength
            Dim maski As Integer = -1

            ' if o >= maxO then we stop with no error

            While o < maxO
                maski += 1

                ' The mask decides, bit by bit, whether the next item is a literal or a match.
                mask <<= 1
                If mask = &H100 Then
                    mask = &H1
                    ctrl = input(d)
                    d += 1
                    If d >= dMax Then Return DecompressResult.InputEnded
                End If

                If (ctrl And mask) <> 0 Then
                    ' a match: copy from earlier in the decompressed buffer

                    If d + 1 >= dMax Then ' we need at least 2 bytes from the compressed buffer
                        Return DecompressResult.InputEnded
                    End If

                    ' Match length is the top six bits of the first byte plus 3, giving 3 to 66.
                    ' For example, bytes &H0D &H05 give a length of 6.
                    len = (input(d) >> 2) + 3 ' get the match length from the first byte
                    ' The offset is the low two bits of the first byte and the whole second byte,
                    ' giving 0 to 1023. For &H0D &H05 that is &H105 = 261 bytes back.
                    Dim offset As Integer = ((CInt(input(d)) << 8) Or input(d + 1)) And &H3FF
                    d += 2

                    savedO = o - offset

                    If savedO < 0 Then Return DecompressResult.Failed

                    While True

                        If o >= maxO Then
                            Exit While ' Output is full
                        End If
                        If savedO >= maxO Then
                            Return DecompressResult.Failed
                        End If

                        len -= 1

                        If len < 0 Then
                            Exit While ' The match has ended
                        End If

                        ' Bytes are copied one at a time, so an offset shorter than the length
                        ' repeats the pattern. For example, offset 1 repeats the last byte.
                        output(o) = output(savedO)
                        savedO += 1
                        o += 1

                    End While

                    If o >= maxO Then Exit While

                    If d >= dMax Then Return DecompressResult.InputEnded
                Else
                    ' a literal byte
                    output(o) = input(d)
                    d += 1
                    o += 1

                    If o >= maxO Then Exit While

                    If d >= dMax Then Return DecompressResult.InputEnded
                End If
            End While

            Return DecompressResult.Complete
        Catch ex As Exception
            ' Only the first failure in the process is logged, and later ones return 3 silently.
            If errorLogged = False Then
                errorLogged = True
                TraceLog.LogMessage(StringResolver.Lookup(-2108067522), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
            Return DecompressResult.Failed
        End Try
    End Function
End Class
