''' <summary>
''' What a restored folder tree asks of the stage that owns it: new nodes to read into, and the
''' details of a file group. StorageDevice implements it for every stage.
''' </summary>
Friend Interface IScanner
    Function CreateFolder() As Views.FolderNode
    Function CreateFileGroup() As Views.ArchiveFolder
    Function GetItemInfo(folder As Views.ArchiveFolder) As Views.FileEntry
End Interface
