''' <summary>
''' A recognized boot sector or volume header: where the data area starts (BaseOffset), the bytes per
''' sector and the sectors per cluster. GetName names its kind. Serialize writes these fields to
''' the session stream and Deserialize reads them back in the same order;
''' subclasses add their own fields after them.
''' </summary>
Public MustInherit Class KernelItem
    Friend BaseOffset As Long
    Private _bytesPerSector As Long
    Private _sectorsPerCluster As Long

    Public Sub New()
    End Sub

    Public Sub New(source As KernelItem)
        BaseOffset = source.BaseOffset
        _bytesPerSector = source._bytesPerSector
        _sectorsPerCluster = source._sectorsPerCluster
    End Sub

    Friend MustOverride Function GetName() As String

    Friend Function GetBytesPerSector() As Long
        Return _bytesPerSector
    End Function

    Friend Sub SetBytesPerSector(value As Long)
        _bytesPerSector = value
    End Sub

    Friend Sub SetSectorsPerCluster(value As Long)
        _sectorsPerCluster = value
    End Sub

    ''' <summary>
    ''' The cluster size in bytes: sectors per cluster times bytes per sector.
    ''' </summary>
    Friend Function GetClusterSize() As Long
        Return _sectorsPerCluster * _bytesPerSector
    End Function

    Friend Overridable Sub Serialize()
        For Each value As Long In New Long() {BaseOffset, _bytesPerSector, _sectorsPerCluster}
            For i As Integer = 0 To 7
                BinaryIo.Buffer(i) = CByte((value >> (8 * i)) And 255L)
            Next
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
        Next
    End Sub

    Friend Overridable Sub Deserialize()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        BaseOffset = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        _bytesPerSector = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        _sectorsPerCluster = BitConverter.ToInt64(BinaryIo.Buffer, 0)
    End Sub
End Class
