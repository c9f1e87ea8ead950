' TEMPORARY. HostContext builds one stage per file-system type; the stages below have issues of
' their own that have not landed yet. Until each lands, its class stands here under its own name
' and finds nothing, so that the scan engine builds and runs. Each stage's issue deletes its class
' from this file (the NTFS issue deletes ByteBuffer2); the file goes once it is empty.

Friend MustInherit Class TemporaryStage
    Inherits ScopedBase

    Private ReadOnly _kind As TimeConversion.FileSystemType
    Private ReadOnly _root As Views.FolderNode

    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer, kind As TimeConversion.FileSystemType)
        MyBase.New(host, device, index)
        _kind = kind
        _root = New Views.FolderNode(Me)
    End Sub

    Friend Overrides Function CanWrite() As Boolean
        Return False
    End Function

    Friend Overrides Function GetStatusCode() As TimeConversion.FileSystemType
        Return _kind
    End Function

    Friend Overrides Function GetDeviceStatus() As Levels.ChunkMap
        Return Levels.ChunkMap.Basic
    End Function

    Friend Overrides Function GetRootContainer() As Views.FolderNode
        Return New Views.FolderNode(Me)
    End Function

    Friend Overrides Function GetLeafItem() As Views.ArchiveFolder
        Return New AgTable.CarvedFile(Nothing, 0)
    End Function

    Friend Overrides Function GetItemInfo(folder As Views.ArchiveFolder) As Views.FileEntry
        Return New Views.FileEntry(folder)
    End Function

    Friend Overrides Function GetName() As String
        Return _kind.ToString()
    End Function

    Protected Overrides Function CreateRoot() As Views.FolderNode
        Return _root
    End Function

    Friend Overrides Sub Submit(buffer As TimeConversion.PinnedScanBuffer)
    End Sub

    Friend Overrides Sub ReportStatus(status As TimeConversion.ScanStatus)
    End Sub

    Friend Overrides Sub SetIdle(idle As Boolean)
    End Sub

    Friend Overrides Sub Reset()
        ReadyEvent.Set()
    End Sub
End Class

Friend NotInheritable Class ApfsScanner
    Inherits TemporaryStage
    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer)
        MyBase.New(host, device, index, TimeConversion.FileSystemType.APFS)
    End Sub
End Class
