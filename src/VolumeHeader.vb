Imports System.Runtime.InteropServices

''' <summary>
''' Version 1 RAID member superblock (4096 bytes, little-endian). Sector numbers count 512-byte
''' sectors; DataOffset and HeaderSector are counted from the member's first sector.
''' </summary>
<StructLayout(LayoutKind.Explicit, Size:=4096)>
Friend NotInheritable Class VolumeHeader
    <FieldOffset(0)> Friend Signature As UInteger
    <FieldOffset(4)> Friend MajorVersion As UInteger
    <FieldOffset(32), MarshalAs(UnmanagedType.ByValArray, SizeConst:=32, ArraySubType:=UnmanagedType.U1)> Private nameChars As Char()
    <FieldOffset(72)> Friend Kind As Integer
    <FieldOffset(80)> Friend CapacitySectors As Long
    <FieldOffset(88)> Friend ChunkSectors As UInteger
    <FieldOffset(92)> Friend MemberCount As UInteger
    <FieldOffset(128)> Friend DataOffset As Long
    <FieldOffset(136)> Friend DataSize As Long
    <FieldOffset(144)> Friend HeaderSector As Long
    <FieldOffset(160)> Friend MemberIndex As UInteger
    <FieldOffset(256), MarshalAs(UnmanagedType.ByValArray, SizeConst:=1920)> Friend MemberRoles As UShort()

    Friend ReadOnly Property Label As String
        Get
            Return New String(nameChars).TrimEnd(ControlChars.NullChar)
        End Get
    End Property

    ''' <summary>
    ''' Where the data starts in the member, in bytes.
    ''' </summary>
    Friend ReadOnly Property StartOffset As Long
        Get
            Return DataOffset * 512
        End Get
    End Property

    ''' <summary>
    ''' Slot of this member in the array.
    ''' </summary>
    Friend ReadOnly Property Depth As Integer
        Get
            Return MemberRoles(CInt(MemberIndex))
        End Get
    End Property

    Friend ReadOnly Property IsValid As Boolean
        Get
            Return Signature = 2838187772UI AndAlso MajorVersion = 1 AndAlso MemberCount > 0 AndAlso MemberCount <= 255 AndAlso MemberIndex < MemberRoles.Length
        End Get
    End Property
End Class
