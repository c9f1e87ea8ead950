' A folder-derived item that always holds exactly one version entry, _node, created in the
' constructor or replaced on deserialization. The version id is stored in that entry's size, and
' deletion state is delegated to it. Version-list edits are refused: removal and setting
' ExtraVersions throw, and only index 0 resolves.
Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential)>
Friend MustInherit Class VersionedItem
    Inherits Views.ArchiveFolder

    Protected _node As Views.FileEntry = Nothing
    Private _priority As Integer = 1

    Public Sub New(device As StorageDevice)
        MyBase.New(device)
        _node = New Views.FileEntry(Me)
    End Sub

    ''' <summary>
    ''' The version id is the entry's size value; SetVersionId writes it back there.
    ''' </summary>
    Friend Function GetVersionId() As Long
        Return _node.GetSize()
    End Function

    Friend Sub SetVersionId(value As Long)
        _node.SetSize(value)
    End Sub

    Friend Overrides Function IsDeleted() As Boolean
        Return _node.IsDeleted()
    End Function

    Friend Overrides Sub SetDeleted(value As Boolean)
        _node.SetDeleted(value)
    End Sub

    Friend Overridable ReadOnly Property GetPriority() As Integer
        Get
            Return _priority
        End Get
    End Property

    ''' <summary>
    ''' Each Get returns a new empty list, so items added to it are never kept.
    ''' </summary>
    Public Overrides Property ExtraVersions As List(Of Views.FileEntry)
        Get
            Return New List(Of Views.FileEntry)
        End Get
        Set(value As List(Of Views.FileEntry))
            Throw New InvalidOperationException
        End Set
    End Property

    Friend Overrides Function GetEntryCount() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Index 0 is the only valid version number.
    ''' </summary>
    Friend Overrides Function GetEntry(versionNo As Integer) As Views.FileEntry
        Trace.Assert(versionNo = 0)
        Return _node
    End Function

    Friend Overrides Sub RemoveEntry(versionNo As Integer)
        Throw New InvalidOperationException(StringResolver.Lookup(-2108053164))
    End Sub

    ''' <summary>
    ''' The match is by reference, so an equal but distinct entry returns -1.
    ''' </summary>
    Friend Overrides Function IndexOfEntry(entry As Views.FileEntry) As Integer
        If _node Is entry Then Return 0
        Return -1
    End Function

    Friend Overrides Sub Serialize()
        MyBase.Serialize()
        _node.Serialize()
    End Sub

    ''' <summary>
    ''' The base state is read first, and only then does the scanner supply the new entry, which
    ''' reads its own data.
    ''' </summary>
    Friend Overrides Sub Deserialize(scanner As IScanner)
        MyBase.Deserialize(scanner)
        _node = scanner.GetItemInfo(Me)
        _node.Deserialize(scanner)
    End Sub

End Class
