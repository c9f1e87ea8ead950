''' <summary>
''' A thin device: Entries maps its block numbers to block numbers of the pool's data device
''' Members(0). Blocks without an entry were never written and read as zeros.
''' </summary>
Friend NotInheritable Class ThinVolume
    Inherits RaidArray

    Friend Entries As New Dictionary(Of Long, Long)
    Friend VirtualSize As Long

    Public Sub New()
        DisplayModel = "Thin"
    End Sub

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return StorageDevice2.DiskKind.DmThin
    End Function

    Friend Overrides Function GetDetectionKey() As String
        Return String.Format("Thin {0} {1} {2}" & vbNewLine & "{3}", VirtualSize, GetBlockSize(), Entries.Count, Members(0).GetDetectionKey())
    End Function

    Friend Overrides Function GetSize() As Long
        Return VirtualSize
    End Function

    ''' <summary>
    ''' After the RaidArray fields: the size, the entry count, then each block pair, 8 bytes each.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        BinaryIo.Output.Write(BitConverter.GetBytes(VirtualSize), 0, 8)
        BinaryIo.Output.Write(BitConverter.GetBytes(Entries.Count), 0, 4)
        For Each entry As KeyValuePair(Of Long, Long) In Entries
            BinaryIo.Output.Write(BitConverter.GetBytes(entry.Key), 0, 8)
            BinaryIo.Output.Write(BitConverter.GetBytes(entry.Value), 0, 8)
        Next
    End Sub

    Friend Overrides Sub LoadID()
        MyBase.LoadID()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 12)
        VirtualSize = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        Dim count As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 8)
        Entries.Clear()
        For i As Integer = 0 To count - 1
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 16)
            Entries.Add(BitConverter.ToInt64(BinaryIo.Buffer, 0), BitConverter.ToInt64(BinaryIo.Buffer, 8))
        Next
    End Sub

    Protected Overrides Function TryReadAt(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        Return ReadByBlock(offset, buffer, count, bufferOffset,
            Function(block, inBlock, chunk, at)
                Dim mapped As Long
                If Entries.TryGetValue(block, mapped) Then Return Members(0).TryReadCached((mapped << _blockShift) + inBlock, buffer, chunk, at, flags)
                Array.Clear(buffer, at, CInt(chunk))
                Return True
            End Function)
    End Function
End Class
