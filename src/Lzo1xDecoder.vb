''' <summary>
''' LZO1X decoder for the compressed segments of Btrfs file extents (BlockMerger.DeviceEntry).
''' </summary>
Friend NotInheritable Class Lzo1xDecoder

    ''' <summary>
    ''' Decodes the LZO1X block of <paramref name="length"/> bytes at <paramref name="sourcePosition"/>
    ''' into <paramref name="target"/> at <paramref name="targetPosition"/>, writing at most
    ''' <paramref name="space"/> bytes. Both positions move past what was read and written. Returns 0
    ''' when the block ends where it should, else a negative code (-4 input overrun, -5 output
    ''' overrun, -6 match before the output start, -8 input left over).
    ''' </summary>
    Friend Shared Function Decompress(source As Byte(), target As Byte(), ByRef sourcePosition As Integer, ByRef targetPosition As Integer, length As Integer, space As Integer) As Integer
        Dim ip As Integer = sourcePosition
        Dim inputEnd As Integer = sourcePosition + length
        Dim op As Integer = targetPosition
        Dim outputStart As Integer = targetPosition
        Dim outputEnd As Integer = Math.Min(targetPosition + space, target.Length)
        Dim state As Integer = 0
        Dim t As Integer
        Dim matchPosition As Integer
        Dim nextLiterals As Integer
        Dim result As Integer = -4

        Try
            If inputEnd > source.Length Then inputEnd = source.Length
            If ip >= inputEnd Then Return -4
            Dim literalRun As Integer = -1
            If source(ip) > 17 Then
                t = source(ip) - 17
                ip += 1
                If t < 4 Then
                    If Not CopyLiterals(source, ip, inputEnd, target, op, outputEnd, t, result) Then Return result
                    state = t
                Else
                    literalRun = t
                End If
            End If

            Do
                If literalRun < 0 Then
                    If ip >= inputEnd Then Return -4
                    t = source(ip)
                    ip += 1
                    ' A literal run; a zero byte extends it by 255 per following zero.
                    If t < 16 AndAlso state = 0 Then
                        If t = 0 Then t = 15 + ReadRun(source, ip, inputEnd)
                        literalRun = t + 3
                    End If
                End If
                If literalRun >= 0 Then
                    If Not CopyLiterals(source, ip, inputEnd, target, op, outputEnd, literalRun, result) Then Return result
                    literalRun = -1
                    state = 4
                    Continue Do
                End If

                If t < 16 Then
                    nextLiterals = t And 3
                    If ip >= inputEnd Then Return -4
                    If state <> 4 Then
                        ' Two bytes from up to 1 KiB back.
                        matchPosition = op - 1 - (t >> 2) - (CInt(source(ip)) << 2)
                        t = 2
                    Else
                        ' Three bytes from 2 to 3 KiB back, right after a literal run.
                        matchPosition = op - 2049 - (t >> 2) - (CInt(source(ip)) << 2)
                        t = 3
                    End If
                    ip += 1
                ElseIf t >= 64 Then
                    nextLiterals = t And 3
                    If ip >= inputEnd Then Return -4
                    matchPosition = op - 1 - ((t >> 2) And 7) - (CInt(source(ip)) << 3)
                    ip += 1
                    t = (t >> 5) + 1
                ElseIf t >= 32 Then
                    t = (t And 31) + 2
                    If t = 2 Then t += 31 + ReadRun(source, ip, inputEnd)
                    If ip + 2 > inputEnd Then Return -4
                    Dim distance As Integer = source(ip) Or (CInt(source(ip + 1)) << 8)
                    ip += 2
                    matchPosition = op - 1 - (distance >> 2)
                    nextLiterals = distance And 3
                Else
                    ' 16 to 31: a far match, or the end marker when the distance is zero.
                    matchPosition = op - ((t And 8) << 11)
                    t = (t And 7) + 2
                    If t = 2 Then t += 7 + ReadRun(source, ip, inputEnd)
                    If ip + 2 > inputEnd Then Return -4
                    Dim distance As Integer = source(ip) Or (CInt(source(ip + 1)) << 8)
                    ip += 2
                    matchPosition -= distance >> 2
                    nextLiterals = distance And 3
                    If matchPosition = op Then
                        If t <> 3 Then
                            result = -1
                        ElseIf ip = inputEnd Then
                            result = 0
                        Else
                            result = -8
                        End If
                        Exit Do
                    End If
                    matchPosition -= 16384
                End If

                If matchPosition < outputStart Then Return -6
                If op + t > outputEnd Then Return -5
                ' Byte by byte, since a match may overlap the bytes it produces.
                For i As Integer = 0 To t - 1
                    target(op + i) = target(matchPosition + i)
                Next
                op += t
                state = nextLiterals
                If Not CopyLiterals(source, ip, inputEnd, target, op, outputEnd, nextLiterals, result) Then Return result
            Loop
        Catch ex As ArgumentException
            Return -4
        Finally
            sourcePosition = ip
            targetPosition = op
        End Try
        Return result
    End Function

    Private Shared Function CopyLiterals(source As Byte(), ByRef ip As Integer, inputEnd As Integer, target As Byte(), ByRef op As Integer, outputEnd As Integer, count As Integer, ByRef result As Integer) As Boolean
        If ip + count > inputEnd Then
            result = -4
        ElseIf op + count > outputEnd Then
            result = -5
        Else
            Array.Copy(source, ip, target, op, count)
            ip += count
            op += count
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads a run length: 255 for each zero byte, then the first nonzero byte.
    ''' </summary>
    Private Shared Function ReadRun(source As Byte(), ByRef ip As Integer, inputEnd As Integer) As Integer
        Dim total As Integer = 0
        While ip < inputEnd AndAlso source(ip) = 0
            total += 255
            ip += 1
        End While
        If ip >= inputEnd Then Throw New ArgumentException()
        total += source(ip)
        ip += 1
        Return total
    End Function

End Class
