Imports System.Runtime.InteropServices

''' <summary>
''' Version 0.90 RAID member superblock: 4096 bytes of little-endian (or byte-swapped) 32-bit
''' words, placed near the end of the member; the data starts at the member's first byte.
''' </summary>
<StructLayout(LayoutKind.Explicit, Size:=4096)>
Friend NotInheritable Class FileEntryHeader
    <FieldOffset(0)> Friend Signature As UInteger
    <FieldOffset(4)> Friend MajorVersion As UInteger
    <FieldOffset(8)> Friend MinorVersion As UInteger
    <FieldOffset(12)> Friend PatchVersion As UInteger
    <FieldOffset(20)> Friend SetId As UInteger
    <FieldOffset(24)> Friend CreationTime As UInteger
    <FieldOffset(28)> Friend Level As Integer
    <FieldOffset(32)> Friend SizeKb As UInteger
    <FieldOffset(40)> Friend MemberCount As UInteger
    <FieldOffset(52)> Private SetId1 As UInteger
    <FieldOffset(56)> Private SetId2 As UInteger
    <FieldOffset(60)> Private SetId3 As UInteger
    <FieldOffset(128)> Friend UpdateTime As UInteger
    <FieldOffset(132)> Friend State As UInteger
    <FieldOffset(136)> Friend ActiveCount As UInteger
    <FieldOffset(140)> Friend WorkingCount As UInteger
    <FieldOffset(144)> Friend FailedCount As UInteger
    <FieldOffset(148)> Friend SpareCount As UInteger
    <FieldOffset(152)> Friend Checksum As UInteger
    <FieldOffset(156)> Friend Events As ULong
    <FieldOffset(256)> Friend Flags As UInteger
    <FieldOffset(260)> Friend ChunkSize As UInteger
    ' Slot of this member in the array, from the descriptor of this disk at word 992.
    <FieldOffset(3980)> Friend Depth As UInteger

    ''' <summary>
    ''' The set id words as text, such as "0a1b2c3d:...".
    ''' </summary>
    Friend ReadOnly Property Label As String
        Get
            Return String.Format("{0:x8}:{1:x8}:{2:x8}:{3:x8}", SetId, SetId1, SetId2, SetId3)
        End Get
    End Property

    ' The data of a version 0.90 member starts at its first byte.
    Friend ReadOnly Property StartOffset As Long
        Get
            Return 0
        End Get
    End Property

    Friend ReadOnly Property Capacity As Long
        Get
            Return CLng(SizeKb) * 1024
        End Get
    End Property

    ''' <summary>
    ''' The signature is accepted as stored or byte-reversed. The version must be 0.90 or 0.0, the
    ''' creation time and chunk size nonzero, and the member count from 1 to 255.
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean
        Get
            If Signature <> 2838187772UI Then
                Dim raw As Byte() = BitConverter.GetBytes(Signature)
                If BitConverter.ToUInt32(New Byte() {raw(3), raw(2), raw(1), raw(0)}, 0) <> 2838187772UI Then Return False
            End If
            If MajorVersion <> 0 Or (MinorVersion <> 90 And MinorVersion <> 0) Then Return False
            If CreationTime = 0 OrElse ChunkSize = 0 Then Return False
            Return MemberCount > 0 AndAlso MemberCount <= 255
        End Get
    End Property
End Class
