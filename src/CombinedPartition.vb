''' <summary>
''' A range of Members(0): Length bytes from Offset. PartitionView is the same view over the whole
''' member.
''' </summary>
Friend NotInheritable Class CombinedPartition
    Inherits Views.PartitionGroup

    Friend Enum PartitionOrigin As Byte
        Table = 0
        ' Taken over from the partition table of another disk.
        Stolen = 1
    End Enum

    Friend Offset As Long
    Friend Length As Long
    Friend Origin As PartitionOrigin
    Private _partitionName As String

    Public Sub New()
    End Sub

    Public Sub New(member As StorageDevice2, start As Long)
        Members.Add(member)
        Offset = start
        Length = Math.Max(member.GetSize() - start, 0L)
    End Sub

    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        BitConverter.GetBytes(Offset).CopyTo(BinaryIo.Buffer, 0)
        BitConverter.GetBytes(Length).CopyTo(BinaryIo.Buffer, 8)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 16)
        BinaryIo.Output.WriteByte(CByte(Origin))
    End Sub

    Friend Overrides Sub LoadID()
        MyBase.LoadID()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 16)
        Offset = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        Length = BitConverter.ToInt64(BinaryIo.Buffer, 8)
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
        Origin = CType(BinaryIo.Buffer(0), PartitionOrigin)
    End Sub

    Public Overrides Property DisplayPartitionName As String
        Get
            Return _partitionName
        End Get
        Set(value As String)
            _partitionName = value
        End Set
    End Property

    Public Overrides Property DisplayName As String
        Get
            If Not String.IsNullOrEmpty(_partitionName) Then Return _partitionName
            Return String.Format("{0} @ {1}", Members(0).DisplayName, Offset)
        End Get
        Set(value As String)
            _partitionName = value
        End Set
    End Property

    Public Overrides Property DisplayModel As String
        Get
            Return Members(0).DisplayModel
        End Get
        Set(value As String)
            Throw New InvalidOperationException()
        End Set
    End Property

    Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
        Return DisplayName
    End Function

    Friend Overrides Function GetDetectionKey() As String
        Return String.Format("Partition {0} {1}" & vbNewLine & "{2}", Offset, Length, Members(0).GetDetectionKey())
    End Function

    Friend Overrides Function GetSize() As Long
        Return Length
    End Function

    Friend Overrides Function GetWindowSize() As Long
        Return Math.Max(Math.Min(Length, Members(0).GetWindowSize() - Offset), 0L)
    End Function

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return StorageDevice2.DiskKind.SimplePartition
    End Function

    Friend Overrides Function IsRangeUnreadable(start As Long, count As Long) As Boolean
        Return Members(0).IsRangeUnreadable(Offset + start, count)
    End Function

    Friend Overrides Sub AttachChild(name As String, mode As StorageDevice2.AccessMode, mode2 As StorageDevice2.AccessMode2, size As Long, parent As StorageDevice2)
        Throw New InvalidOperationException()
    End Sub

    Friend Overrides Sub Initialize()
    End Sub

    Friend Overrides Sub Refresh()
    End Sub

    Friend Overrides Function IsReady() As Boolean
        Return Members(0).IsReady()
    End Function

    Protected Overrides Function TryReadAt(start As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        Return Members(0).TryReadCached(Offset + start, buffer, count, bufferOffset, flags)
    End Function

    Friend Overrides Function TryReadRaw(start As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        Return Members(0).TryReadRaw(Offset + start, buffer, count, bufferOffset, flags)
    End Function
End Class
