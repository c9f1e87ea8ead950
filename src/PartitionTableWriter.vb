''' <summary>
''' Stand-in for the SSD-cached volume stage of the Analyze chain and its device. The layout of the
''' cache metadata is not in the sources, so Scan and HasCacheMetadata find nothing, and a cached volume loaded
''' from a saved session reads its origin member, Members(0), as it is.
''' </summary>
Friend NotInheritable Class PartitionTableWriter
    Inherits RaidArray

    Friend Shared Sub Scan(items As List(Of Object))
    End Sub

    ''' <summary>
    ''' True when device holds cache metadata, with its description in text.
    ''' </summary>
    Friend Shared Function HasCacheMetadata(device As StorageDevice2, ByRef text As String) As Boolean
        Return False
    End Function

    Public Sub New()
        DisplayModel = "Cached volume"
    End Sub

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return StorageDevice2.DiskKind.SynologyCached
    End Function

    Friend Overrides Function GetDetectionKey() As String
        Return "Cached" & vbNewLine & Members(0).GetDetectionKey()
    End Function

    Friend Overrides Function GetSize() As Long
        Return Members(0).GetSize()
    End Function

    Protected Overrides Function TryReadAt(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        Return Members(0).TryReadCached(offset, buffer, count, bufferOffset, flags)
    End Function
End Class
