''' <summary>
''' Base of the parity RAID volumes (RAID 5 and RAID 6). The stripe size is the block size of
''' RaidArray. The parity disk of stripe row r is (ParityStart + ParityStep * r) Mod member count,
''' and ParityLayout says where the data blocks of a row start.
''' </summary>
Friend MustInherit Class Layouts
    Inherits RaidArray

    Friend Enum ParityMode As Byte
        ' Data continues on the disk after the parity disk and wraps around.
        Symmetric = 0
        ' Data starts at disk 0 in every row and skips the parity disk.
        Asymmetric = 1
    End Enum

    Friend ParityStart As Long
    Friend ParityStep As Long
    Friend ParityLayout As ParityMode

    ''' <summary>
    ''' After the RaidArray fields: parity start and step as 8 bytes each, then the layout byte.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        BitConverter.GetBytes(ParityStart).CopyTo(BinaryIo.Buffer, 0)
        BitConverter.GetBytes(ParityStep).CopyTo(BinaryIo.Buffer, 8)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 16)
        BinaryIo.Output.WriteByte(CByte(ParityLayout))
    End Sub

    Friend Overrides Sub LoadID()
        MyBase.LoadID()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 16)
        ParityStart = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        ParityStep = BitConverter.ToInt64(BinaryIo.Buffer, 8)
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
        ParityLayout = CType(BinaryIo.Buffer(0), ParityMode)
    End Sub
End Class
