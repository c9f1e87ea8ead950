' Maps a fixed binary record onto fields at explicit byte offsets, with undeclared gaps between
' some of them. Signature decides the byte order: when it equals &H11DE11DE, ToString and
' SwappedIndex reverse the bytes of the keys and the index before use. The Friend fields,
' including the keys themselves, are exposed exactly as stored.
Imports System.Runtime.InteropServices

''' <summary>
''' Pack 1 with explicit offsets fixes each field at its listed byte, so moving or resizing a field
''' changes the layout it mirrors.
''' </summary>
<StructLayout(LayoutKind.Explicit, Pack:=1)>
Public NotInheritable Class PackedRecord

    <FieldOffset(0)> Friend Signature As UInt32
    <FieldOffset(4)> Private field04 As UInt32
    <FieldOffset(8)> Private field08 As UInt64
    <FieldOffset(16)> Private field10 As UInt64
    <FieldOffset(24)> Private field18 As UInt64
    ''' <summary>
    ''' Marshaled as 8 one-byte characters filling bytes 32 to 39.
    ''' </summary>
    <FieldOffset(32), MarshalAs(UnmanagedType.ByValArray, SizeConst:=8, ArraySubType:=UnmanagedType.U1)> Private nameChars() As Char
    <FieldOffset(40)> Private field28 As UInt32
    <FieldOffset(44)> Private field2C As UInt32
    <FieldOffset(48)> Private field30 As Byte
    <FieldOffset(49)> Private field31 As Byte
    <FieldOffset(50)> Private field32 As Byte
    <FieldOffset(96)> Friend PrimaryKey As UInt64
    <FieldOffset(104)> Friend SecondaryKey As UInt64
    ''' <summary>
    ''' A Byte-sized enum at offset 112; the next field starts at 116.
    ''' </summary>
    <FieldOffset(112)> Private role As RecordRole
    <FieldOffset(116)> Private field74 As UInt32
    <FieldOffset(120)> Private field78 As UInt64
    <FieldOffset(128)> Private field80 As UInt16
    <FieldOffset(130)> Private indexValue As UInt16
    <FieldOffset(132)> Friend Left As UInt16
    <FieldOffset(134)> Friend Right As UInt16
    <FieldOffset(136)> Private field88 As UInt32

    <FieldOffset(192)> Private fieldC0 As UInt32
    <FieldOffset(196)> Private fieldC4 As UInt32
    <FieldOffset(200)> Private fieldC8 As UInt32
    <FieldOffset(204)> Private fieldCC As UInt32
    <FieldOffset(208)> Friend Cell0 As UInt32
    <FieldOffset(212)> Friend Cell1 As UInt32
    <FieldOffset(216)> Friend Cell2 As UInt32
    <FieldOffset(220)> Friend Cell3 As UInt32
    <FieldOffset(224)> Friend Cell4 As UInt32
    <FieldOffset(228)> Friend Cell5 As UInt32
    <FieldOffset(232)> Private fieldE8 As UInt32
    <FieldOffset(236)> Private fieldEC As UInt32
    <FieldOffset(240)> Private fieldF0 As UInt32
    <FieldOffset(244)> Private fieldF4 As UInt32
    <FieldOffset(248)> Private fieldF8 As UInt32
    <FieldOffset(252)> Private fieldFC As UInt32

    ''' <summary>
    ''' All 8 characters are kept, including any trailing zero characters.
    ''' </summary>
    Private ReadOnly Property NameText As String
        Get
            Return New String(nameChars)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim primary As UInt64 = PrimaryKey
        ' Reverses all eight bytes: &H0102030405060708 becomes &H0807060504030201.
        If Signature = &H11DE11DEUI Then
            primary = ((primary >> 56) And &HFFUL) Or (((primary >> 48) And &HFFUL) << 8) Or (((primary >> 40) And &HFFUL) << 16) Or (((primary >> 32) And &HFFUL) << 24) Or
                      (((primary >> 24) And &HFFUL) << 32) Or (((primary >> 16) And &HFFUL) << 40) Or (((primary >> 8) And &HFFUL) << 48) Or ((primary And &HFFUL) << 56)
        End If

        Dim secondary As UInt64 = SecondaryKey
        If Signature = &H11DE11DEUI Then
            secondary = ((secondary >> 56) And &HFFUL) Or (((secondary >> 48) And &HFFUL) << 8) Or (((secondary >> 40) And &HFFUL) << 16) Or (((secondary >> 32) And &HFFUL) << 24) Or
                        (((secondary >> 24) And &HFFUL) << 32) Or (((secondary >> 16) And &HFFUL) << 40) Or (((secondary >> 8) And &HFFUL) << 48) Or ((secondary And &HFFUL) << 56)
        End If

        ' Shows the name, then both keys after any swap, then the role.
        Return String.Format(StringResolver.Lookup(-2108069493),
                             NameText, primary, secondary, role)
    End Function

    ''' <summary>
    ''' Reverses the two bytes when the signature matches, so &amp;H1234 becomes &amp;H3412. The
    ''' result is widened to Integer, so it is never negative.
    ''' </summary>
    Friend Function SwappedIndex() As Integer
        Dim value As UInt16 = indexValue
        If Signature = &H11DE11DEUI Then
            value = ((value And &HFFUS) << 8) Or (value >> 8)
        End If
        Return value
    End Function

    Friend Enum RecordRole As Byte
        Anchor = 0
        Primary = 1
        Secondary = 2
    End Enum

End Class
