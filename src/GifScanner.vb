Friend NotInheritable Class GifScanner
    ''' <summary>
    ''' Returns the offset just past the trailer, counted from the reader's start. Returns -1 on a
    ''' bad signature, an unknown block marker, a block past dataEnd or more than 10001 blocks.
    ''' </summary>
    Friend Shared Function FindGifEnd(folder As Views.ArchiveFolder, device As StorageDevice, index As Integer, data As Byte(), start As Long, length As Long) As Long
        Dim pos As Long

        Using reader As New StripeReader(StringResolver.Lookup(-2108053416), device, folder, index, 8192L, data, start, length, 0L)
            Dim dataEnd As Long = folder.GetEntry(index).GetSize()

            ' Checks the four bytes of the GIF8 signature; the version letters after them are not
            ' checked.
            If reader(0L) <> 71 Then
                Return -1L
            End If
            If reader(1L) <> 73 Then
                Return -1L
            End If
            If reader(2L) <> 70 Then
                Return -1L
            End If
            If reader(3L) <> 56 Then
                Return -1L
            End If

            ' The logical screen descriptor ends at 13. Bit 7 of its packed byte adds a colour
            ' table of 3 * 2^(n+1) bytes, e.g. n = 7 gives 768.
            Dim screenFlags As Integer = reader(10L)
            pos = 13L
            If (screenFlags And 128) <> 0 Then
                Dim tableSize As Long = (1 << ((screenFlags And 7) + 1)) * 3
                pos += tableSize
            End If

            Dim subBlockSize As Long

            For blockIndex As Integer = 0 To 10000
                If pos > dataEnd Then
                    Return -1L
                End If

                Dim marker As Byte = reader(pos + 0L)
                Dim label As Byte = reader(pos + 1L)

                Select Case marker
                    ' Extension introducer and label; its sub-blocks follow.
                    Case 33
                        pos += 2L
                    ' Image descriptor: 10 bytes plus the LZW code-size byte make 11, plus a local
                    ' colour table if bit 7 is set.
                    Case 44
                        Dim imageFlags As Byte = reader(pos + 9L)
                        If (imageFlags And 128) <> 0 Then
                            Dim tableSize As Long = (1 << ((imageFlags And 7) + 1)) * 3
                            pos += tableSize
                        End If
                        pos += 11L
                    Case 59
                        Return pos + 1L
                    Case Else
                        Return -1L
                End Select

                ' Sub-blocks are length-prefixed, and a zero length ends the chain.
                Do
                    subBlockSize = reader(pos)
                    pos += subBlockSize + 1L
                    If pos > dataEnd Then
                        Return -1L
                    End If
                Loop While subBlockSize <> 0L
            Next

            Return -1L
        End Using
    End Function
End Class
