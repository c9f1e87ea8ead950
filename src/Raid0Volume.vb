''' <summary>
''' RAID 0: block b of the volume lies on member b Mod n, in row b \ n of that member.
''' </summary>
Friend NotInheritable Class Raid0Volume
    Inherits RaidArray


    Public Sub New()
        DisplayModel = "RAID 0"
    End Sub

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return StorageDevice2.DiskKind.Raid0
    End Function

    Friend Overrides Function GetDetectionKey() As String
        Return String.Format("RAID0 {0}" & vbNewLine & "{1}", GetBlockSize(), GetMemberKeys())
    End Function

    ''' <summary>
    ''' Whole stripe rows of the smallest member, times the member count.
    ''' </summary>
    Friend Overrides Function GetSize() As Long
        Return (MinimumOrder >> _blockShift << _blockShift) * Members.Count
    End Function

    Protected Overrides Function TryReadAt(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        Dim memberCount As Long = Members.Count
        Return ReadByBlock(offset, buffer, count, bufferOffset,
            Function(block, inBlock, chunk, at) Members(CInt(block Mod memberCount)).TryReadCached((block \ memberCount << _blockShift) + inBlock, buffer, chunk, at, flags))
    End Function
End Class
