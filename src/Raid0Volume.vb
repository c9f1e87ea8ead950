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

    ''' <summary>
    ''' Every block is read even when an earlier one fails; the result is False if any failed.
    ''' </summary>
    Protected Overrides Function TryReadAt(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        If Not TryReadFull(offset, buffer, count, bufferOffset, StorageDevice2.AccessMode.Normal) Then Return False
        Dim result As Boolean = True
        Dim memberCount As Long = Members.Count
        Do While count > 0
            Dim block As Long = offset >> _blockShift
            Dim inBlock As Long = offset And _blockMask
            Dim chunk As Long = Math.Min(count, GetBlockSize() - inBlock)
            Dim memberOffset As Long = (block \ memberCount << _blockShift) + inBlock
            If Not Members(CInt(block Mod memberCount)).TryReadCached(memberOffset, buffer, chunk, bufferOffset, flags) Then result = False
            offset += chunk
            bufferOffset = CInt(bufferOffset + chunk)
            count -= chunk
        Loop
        Return result
    End Function
End Class
