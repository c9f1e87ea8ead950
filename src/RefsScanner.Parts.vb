' The parts of the ReFS stage (RefsScanner.vb) that its code uses and does not hold: the members
' that rebuild a saved scan, the row flags, the file version, the volume's write and attach
' members, and the loading of a band that no object-table row has mapped yet.

Partial Friend NotInheritable Class RefsScanner

    Friend Overrides Function GetRootContainer() As Views.FolderNode
        Return New ObjectNode(New VolumeContext(Me, VolumeVersion.V1, Long.MinValue))
    End Function

    Friend Overrides Function GetLeafItem() As Views.ArchiveFolder
        Return New ObjectBinding(Me)
    End Function

    Friend Overrides Function GetItemInfo(folder As Views.ArchiveFolder) As Views.FileEntry
        Return New ProxyWrapper(folder)
    End Function

    ''' <summary>
    ''' The 16-bit flags of a node row (row bytes 8..9).
    ''' </summary>
    <Flags>
    Friend Enum RowFlags As UShort
        KeyNotPresent = 2
        EntryUnused = 4
        ContainsEmbeddedNode = 8
    End Enum

    ''' <summary>
    ''' One version of a found file: its size and times, and where its stream row lies.
    ''' </summary>
    Friend NotInheritable Class ProxyWrapper
        Inherits Views.FileEntry

        Friend Extent As ObjectBinding.ExtentInfo

        Public Sub New(group As Views.ArchiveFolder)
            MyBase.New(group)
        End Sub
    End Class

    Partial Friend NotInheritable Class VolumeFile

        ''' <summary>
        ''' The volume is only read.
        ''' </summary>
        Friend Overrides Function TryReadRaw(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' The volume is made by the stage, never opened from a path.
        ''' </summary>
        Friend Overrides Sub AttachChild(path As String, mode As StorageDevice2.AccessMode, mode2 As StorageDevice2.AccessMode2, size As Long, parent As StorageDevice2)
            Throw New InvalidOperationException()
        End Sub
    End Class

    Partial Friend NotInheritable Class VolumeContext

        ''' <summary>
        ''' A band that no object-table row has mapped is taken as not moved: it maps onto the
        ''' same physical band, as bands 0 and 1 do. The row is stored at generation 0, so a row
        ''' that the scan finds later replaces it.
        ''' </summary>
        Friend Sub LoadRecord(band As Long, ByRef record As NodeRecord)
            record.objectKey = band
            record.extentStart = band * 65536 - 131072
            record.extentCount = 65536
            recordMap.Put(band, record, 0UL)
        End Sub
    End Class
End Class
