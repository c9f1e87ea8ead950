' Maps a fixed binary record spanning bytes 0 to 314 onto fields at explicit byte offsets and
' exposes them in usable form. Character blocks are marshalled as one byte per character. The text
' accessors strip NUL characters and trim whitespace. The 16-bit and 64-bit numeric fields are
' returned with their byte order reversed. ToString combines two swapped words, the title and two
' swapped longs into one line.
Imports System.Runtime.InteropServices

''' <summary>
''' Fixed layout record read from binary data.
''' </summary>
<StructLayout(LayoutKind.Explicit)>
Friend NotInheritable Class FixedRecord
    ''' <summary>
    ''' The offsets and SizeConst values describe the unmanaged layout used when the record is
    ''' marshalled. With U1 each character takes one byte, so Code covers bytes 0 to 7.
    ''' </summary>
    <FieldOffset(0), MarshalAs(UnmanagedType.ByValArray, SizeConst:=8, ArraySubType:=UnmanagedType.U1)>
    Private codeChars As Char()
    ''' <summary>
    ''' headerValue fills bytes 8 to 11, followed by the two 16-bit words at 12 and 14.
    ''' </summary>
    <FieldOffset(8)>
    Private headerValue As UInteger
    <FieldOffset(12)>
    Private firstWord As UShort
    <FieldOffset(14)>
    Private secondWord As UShort

    ''' <summary>
    ''' Four 8-byte reserved fields cover bytes 16 to 47.
    ''' </summary>
    <FieldOffset(16)>
    Private reserved1 As ULong
    <FieldOffset(24)>
    Private reserved2 As ULong
    <FieldOffset(32)>
    Private reserved3 As ULong
    <FieldOffset(40)>
    Private reserved4 As ULong

    ''' <summary>
    ''' The text blocks run back to back: title at 48 to 111, two extra blocks at 112 to 175 and 176
    ''' to 239, and name at 240 to 271.
    ''' </summary>
    <FieldOffset(48), MarshalAs(UnmanagedType.ByValArray, SizeConst:=64, ArraySubType:=UnmanagedType.U1)>
    Private titleChars As Char()
    <FieldOffset(112), MarshalAs(UnmanagedType.ByValArray, SizeConst:=64, ArraySubType:=UnmanagedType.U1)>
    Private extraChars1 As Char()
    <FieldOffset(176), MarshalAs(UnmanagedType.ByValArray, SizeConst:=64, ArraySubType:=UnmanagedType.U1)>
    Private extraChars2 As Char()
    <FieldOffset(240), MarshalAs(UnmanagedType.ByValArray, SizeConst:=32, ArraySubType:=UnmanagedType.U1)>
    Private nameChars As Char()

    ''' <summary>
    ''' reservedWord covers bytes 272 and 273; the four 64-bit values start at 283 and are packed
    ''' one after another up to byte 314.
    ''' </summary>
    <FieldOffset(272)>
    Private reservedWord As UShort
    <FieldOffset(283)>
    Private firstLong As ULong
    <FieldOffset(291)>
    Private secondLong As ULong
    <FieldOffset(299)>
    Private thirdLong As ULong
    <FieldOffset(307)>
    Private fourthLong As ULong
    Public Sub New()
    End Sub

    Friend ReadOnly Property Code() As String
        Get
            ' Unlike Title and GetName, Code keeps NUL characters and spaces exactly as stored.
            Return New String(codeChars)
        End Get
    End Property
    ''' <summary>
    ''' Swaps the two bytes, e.g. 1234h becomes 3412h; shifting a UShort discards any bits pushed
    ''' past bit 15.
    ''' </summary>
    Friend ReadOnly Property FirstWordSwapped() As UShort
        Get
            Dim temp As UShort = firstWord
            Dim tempByte As UShort = 0
            Dim temp1 As UShort = temp And &HFFUS
            tempByte = temp >> 8
            Return (temp1 << 8) Or tempByte
        End Get
    End Property
    Private ReadOnly Property SecondWordSwapped() As UShort
        Get
            Dim temp As UShort = secondWord
            Dim tempByte As UShort = 0
            Dim temp1 As UShort = temp And &HFFUS
            tempByte = temp >> 8
            Return (temp1 << 8) Or tempByte
        End Get
    End Property

    Friend ReadOnly Property Title() As String
        Get
            ' Every NUL is removed, not only trailing ones, before surrounding whitespace is
            ' trimmed; GetName below applies the same rule to the 32-byte name block.
            Dim text As String = (New String(titleChars)).Replace(Chr(0), String.Empty)
            Return text.Trim
        End Get
    End Property
    Friend Function GetName() As String
        Dim text As String = (New String(nameChars)).Replace(Chr(0), String.Empty)
        Return text.Trim
    End Function
    Friend ReadOnly Property FirstLongSwapped() As ULong
        Get
            ' Reverses all eight bytes, e.g. 0102030405060708h becomes 0807060504030201h. In the
            ' return expression And binds tighter than Or, so the first term is the top byte
            ' masked and moved to the bottom.
            Dim avi As ULong = firstLong
            Dim tempByte0 As ULong = 0
            Dim tempByte1 As ULong = 0
            Dim tempByte2 As ULong = 0
            Dim tempByte3 As ULong = 0
            Dim tempByte4 As ULong = 0
            Dim tempByte5 As ULong = 0
            Dim tempByte6 As ULong = 0

            tempByte0 = avi And &HFFUL
            tempByte1 = (avi >> 8) And &HFFUL
            tempByte2 = (avi >> 16) And &HFFUL
            tempByte3 = (avi >> 24) And &HFFUL
            tempByte4 = (avi >> 32) And &HFFUL
            tempByte5 = (avi >> 40) And &HFFUL
            tempByte6 = (avi >> 48) And &HFFUL

            Return (avi >> 56) And &HFFUL Or (tempByte6 << 8) Or (tempByte5 << 16) Or (tempByte4 << 24) Or (tempByte3 << 32) Or
                    (tempByte2 << 40) Or (tempByte1 << 48) Or (tempByte0 << 56)
        End Get
    End Property

    ''' <summary>
    ''' Same eight-byte reversal as FirstLongSwapped, applied to the value at offset 291.
    ''' </summary>
    Friend ReadOnly Property SecondLongSwapped() As ULong
        Get
            Dim avi As ULong = secondLong
            Dim tempByte0 As ULong = 0
            Dim tempByte1 As ULong = 0
            Dim tempByte2 As ULong = 0
            Dim tempByte3 As ULong = 0
            Dim tempByte4 As ULong = 0
            Dim tempByte5 As ULong = 0
            Dim tempByte6 As ULong = 0

            tempByte0 = avi And &HFFUL
            tempByte1 = (avi >> 8) And &HFFUL
            tempByte2 = (avi >> 16) And &HFFUL
            tempByte3 = (avi >> 24) And &HFFUL
            tempByte4 = (avi >> 32) And &HFFUL
            tempByte5 = (avi >> 40) And &HFFUL
            tempByte6 = (avi >> 48) And &HFFUL

            Return (avi >> 56) And &HFFUL Or (tempByte6 << 8) Or (tempByte5 << 16) Or (tempByte4 << 24) Or (tempByte3 << 32) Or
                    (tempByte2 << 40) Or (tempByte1 << 48) Or (tempByte0 << 56)
        End Get
    End Property

    ''' <summary>
    ''' Same eight-byte reversal, applied to the value at offset 299.
    ''' </summary>
    Friend ReadOnly Property ThirdLongSwapped() As ULong
        Get
            Dim avi As ULong = thirdLong
            Dim tempByte0 As ULong = 0
            Dim tempByte1 As ULong = 0
            Dim tempByte2 As ULong = 0
            Dim tempByte3 As ULong = 0
            Dim tempByte4 As ULong = 0
            Dim tempByte5 As ULong = 0
            Dim tempByte6 As ULong = 0

            tempByte0 = avi And &HFFUL
            tempByte1 = (avi >> 8) And &HFFUL
            tempByte2 = (avi >> 16) And &HFFUL
            tempByte3 = (avi >> 24) And &HFFUL
            tempByte4 = (avi >> 32) And &HFFUL
            tempByte5 = (avi >> 40) And &HFFUL
            tempByte6 = (avi >> 48) And &HFFUL

            Return (avi >> 56) And &HFFUL Or (tempByte6 << 8) Or (tempByte5 << 16) Or (tempByte4 << 24) Or (tempByte3 << 32) Or
                    (tempByte2 << 40) Or (tempByte1 << 48) Or (tempByte0 << 56)
        End Get
    End Property

    ''' <summary>
    ''' Same eight-byte reversal, applied to the value at offset 307.
    ''' </summary>
    Friend ReadOnly Property FourthLongSwapped() As ULong
        Get
            Dim avi As ULong = fourthLong
            Dim tempByte0 As ULong = 0
            Dim tempByte1 As ULong = 0
            Dim tempByte2 As ULong = 0
            Dim tempByte3 As ULong = 0
            Dim tempByte4 As ULong = 0
            Dim tempByte5 As ULong = 0
            Dim tempByte6 As ULong = 0

            tempByte0 = avi And &HFFUL
            tempByte1 = (avi >> 8) And &HFFUL
            tempByte2 = (avi >> 16) And &HFFUL
            tempByte3 = (avi >> 24) And &HFFUL
            tempByte4 = (avi >> 32) And &HFFUL
            tempByte5 = (avi >> 40) And &HFFUL
            tempByte6 = (avi >> 48) And &HFFUL

            Return (avi >> 56) And &HFFUL Or (tempByte6 << 8) Or (tempByte5 << 16) Or (tempByte4 << 24) Or (tempByte3 << 32) Or
                    (tempByte2 << 40) Or (tempByte1 << 48) Or (tempByte0 << 56)
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' The numbers print in decimal after byte swapping, giving the pattern first/second/title
        ' - firstLong:secondLong.
        Dim text As String = String.Format("{0}/{1}/{2} - {3}:{4}", FirstWordSwapped, SecondWordSwapped, Title, FirstLongSwapped, SecondLongSwapped)
        Return text
    End Function
End Class
