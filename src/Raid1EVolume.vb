''' <summary>
''' RAID 1E: every block is stored twice. With the Adjacent layout, copy c (0 or 1) of block b is
''' chunk 2b + c of the member chunks counted row by row, so it lies on member (2b + c) Mod n in
''' row (2b + c) \ n. A read falls back to the second copy.
''' </summary>
Friend NotInheritable Class Raid1EVolume
    Inherits RaidArray

    Friend Enum StripeMode As Byte
        Adjacent = 0
    End Enum

    Friend Layout As StripeMode

    Public Sub New()
        DisplayModel = "RAID 1E"
    End Sub

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return StorageDevice2.DiskKind.Raid1E
    End Function

    Friend Overrides Function GetDetectionKey() As String
        Return String.Format("RAID1E {0} {1}" & vbNewLine & "{2}", GetBlockSize(), Layout, GetMemberKeys())
    End Function

    Friend Overrides Function GetSize() As Long
        Return (MinimumOrder >> _blockShift) * Members.Count \ 2 << _blockShift
    End Function

    Protected Overrides Function TryReadAt(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        Dim memberCount As Long = Members.Count
        Return ReadByBlock(offset, buffer, count, bufferOffset,
            Function(block, inBlock, chunk, at)
                Dim copyIndex As Long = block * 2
                If Members(CInt(copyIndex Mod memberCount)).TryReadCached((copyIndex \ memberCount << _blockShift) + inBlock, buffer, chunk, at, flags) Then Return True
                copyIndex += 1
                Return Members(CInt(copyIndex Mod memberCount)).TryReadCached((copyIndex \ memberCount << _blockShift) + inBlock, buffer, chunk, at, flags)
            End Function)
    End Function
End Class
