''' <summary>
''' Reads a byte array most significant bit first. FillBuffer appends whole bytes from Data,
''' starting at BytePosition, to the low end of BitBuffer, and ReadBit, ReadBits and SkipBits take
''' bits off its top. When HasEscape is set, a 0 byte that follows a 255 byte is dropped. Reads
''' signal exhaustion through a ByRef endOfData flag instead of throwing. Nothing here assigns Data,
''' so a derived class must set it before the first read.
''' </summary>
Friend MustInherit Class BitReader2
    ''' <summary>
    ''' Holds only the BitCount unread bits, right-aligned; each read masks off the bits it
    ''' consumed.
    ''' </summary>
    Friend BitBuffer As Int64 = 0
    Friend BitCount As Integer = 0
    Protected Data() As Byte

    Protected BytePosition As Integer
    Protected HasEscape As Boolean

    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Clears the buffered bits only; BytePosition and HasEscape are kept.
    ''' </summary>
    Protected Sub Reset()

        BitBuffer = 0
        BitCount = 0
    End Sub

    ''' <summary>
    ''' Copies the position and buffered bits but not Data, so the target goes on reading its own
    ''' array from the same point.
    ''' </summary>
    Friend Sub CopyStateTo(ByVal target As BitReader2)
        target.BytePosition = BytePosition
        target.HasEscape = HasEscape
        target.BitCount = BitCount
        target.BitBuffer = BitBuffer
    End Sub

    Private Sub FillBuffer(ByVal bitsNeeded As Integer, ByRef endOfData As Boolean)
        Try
            endOfData = False

            Dim dataLength As Integer = Data.Length
            While (BitCount < bitsNeeded)
                If BytePosition >= dataLength Then
                    endOfData = True
                    Exit Sub
                End If
                ' read 8-bit

                Dim value As Integer = Data(BytePosition)
                BytePosition += 1

                ' With escaping on, a 0 right after a 255 is consumed and dropped, while the 255
                ' itself is still buffered; a 255 that is the last byte ends the fill without
                ' being buffered.
                If value = 255 AndAlso HasEscape Then
                    If BytePosition >= dataLength Then
                        endOfData = True
                        Exit Sub
                    End If

                    If Data(BytePosition) = 0 Then
                        BytePosition += 1
                    End If
                End If

                ' insert it to the buffer.
                BitBuffer <<= 8
                BitBuffer = BitBuffer Or CLng(value)

                BitCount += 8
            End While

        Catch ex As System.IndexOutOfRangeException
            endOfData = True : Exit Sub
        End Try
    End Sub

    Friend Function ReadBit(ByRef endOfData As Boolean) As Int64
        If (BitCount < 1) Then
            FillBuffer(1, endOfData)
        End If

        If (endOfData) Then Return (0) ' Empty stream -> end.
        ' Example: BitBuffer 101b with BitCount 3 gives shift 2 and result 1; BitCount becomes 2
        ' and the mask 11b leaves 01b.
        Dim shift As Integer = (BitCount - 1)

        ' gets 1 bit
        Dim result As Int64 = (BitBuffer >> shift)

        BitCount -= 1
        BitBuffer = (BitBuffer And ((1L << BitCount) - 1))

        Return result
    End Function

    Friend Function ReadBits(ByVal count As Integer, ByRef endOfData As Boolean) As Int64
        Dim result As Int64

        ' Counts over 16 are refused by flagging end of data.
        If (count > 16) Then
            endOfData = True
            Return 0
        End If
        If (BitCount < count) Then
            FillBuffer(count, endOfData)
        End If

        If (endOfData) Then Return 0 ' empty stream -> end.

        ' Example: &HABCD held in 16 bits with count 4 gives shift 12 and result &HA, leaving
        ' &HBCD in 12 bits.
        Dim shift As Integer = BitCount - count

        If (shift < 0) Then
            endOfData = True
            Return 0
        End If

        result = (BitBuffer >> shift)

        BitCount -= count
        BitBuffer = (BitBuffer And ((1 << BitCount) - 1))

        Return result
    End Function

    Friend Sub SkipBits(ByVal count As Integer, ByRef endOfData As Boolean)
        If (count > 16) Then
            endOfData = True : Return
        End If

        If (BitCount < count) Then
            FillBuffer(count, endOfData)
        End If

        If (endOfData) Then Return ' empty stream -> end.

        BitCount -= count
        BitBuffer = (BitBuffer And ((1 << BitCount) - 1))
    End Sub

    Friend Overridable Function GetBytePosition() As Long
        Return BytePosition
    End Function

    Friend Overridable Function GetBitPosition() As Long
        ' Whole bytes taken from Data, including dropped escape bytes, less the bits still
        ' buffered; BytePosition 3 with 5 buffered bits gives 19.
        Return BytePosition * 8 - BitCount
    End Function
End Class
