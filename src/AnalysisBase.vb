Imports System.Runtime.InteropServices

''' <summary>
''' Base of the APFS stage (ApfsScanner): the stage's own root folder, its counters, and the
''' decmpfs records that its files' versions share.
''' </summary>
Friend MustInherit Class AnalysisBase
    Inherits ScopedBase

    Private ReadOnly _rootFolder As Views.FolderNode
    Friend DirectoryCount As Long
    Friend ProcessedCount As Long
    Friend SkippedCount As Long

    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer)
        MyBase.New(host, device, index)
        _rootFolder = New Views.FolderNode(Me)
    End Sub

    Friend Function GetRootFolder() As Views.FolderNode
        Return _rootFolder
    End Function

    Protected Overrides Function CreateRoot() As Views.FolderNode
        Return _rootFolder
    End Function

    Friend Overrides Function CanWrite() As Boolean
        Return False
    End Function

    Friend Overrides Function GetDeviceStatus() As Levels.ChunkMap
        Return Levels.ChunkMap.Basic
    End Function

    Friend Overrides Function GetStatusCode() As TimeConversion.FileSystemType
        Return TimeConversion.FileSystemType.APFS
    End Function

    Friend Overrides Function GetName() As String
        Return TimeConversion.FileSystemType.APFS.ToString()
    End Function

    Friend Overrides Function GetRootContainer() As Views.FolderNode
        Return New LongPairRecord(Me, 0UL, 0UL)
    End Function

    ''' <summary>
    ''' A decmpfs record: the compression type and uncompressed size of a file, and where its
    ''' compressed bytes lie: inline in a tree node (BlockIndex is the node's device offset,
    ''' DataOffset and DataLength the bytes in it), or in the data stream SourceObject.
    ''' </summary>
    Friend NotInheritable Class CacheRecord
        Inherits CacheEntryBase

        Friend SourceObject As ULong
        Friend Extents As EntryList
        Friend CompressionType As UInteger
        Friend UncompressedSize As Long
        Friend DataOffset As Long
        Friend DataLength As Long
        Friend BlockIndex As Long
    End Class

    ''' <summary>
    ''' decmpfs header: magic 'fpmc', compression type, uncompressed size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Friend Structure CompressionHeader
        Friend Magic As UInteger
        Friend CompressionType As UInteger
        Friend UncompressedSize As Long
    End Structure
End Class
