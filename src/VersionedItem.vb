Imports System.Runtime.InteropServices

''' <summary>
''' An item that holds exactly one version, _node, at index 0. Adding or setting other versions is
''' rejected.
''' </summary>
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
    ''' The version id is stored in the node's size field.
    ''' </summary>
    Friend Function GetVersionId() As Long
        Return _node.GetSize()
    End Function

    Friend Sub SetVersionId(value As Long)
        _node.SetSize(value)
    End Sub

    Friend Overrides Property IsActive() As Boolean
        Get
            Return _node.IsActive
        End Get
        Set(value As Boolean)
            _node.IsActive = value
        End Set
    End Property

    Friend Overrides ReadOnly Property GetPriority() As Integer
        Get
            Return _priority
        End Get
    End Property

    Public Overrides Property ExtraVersions As List(Of Views.FileEntry)
        Get
            ' A new empty list is returned on each read, so adding to it changes nothing.
            Return New List(Of Views.FileEntry)
        End Get
        Set(value As List(Of Views.FileEntry))
            Throw New InvalidOperationException
        End Set
    End Property

    Friend Overrides ReadOnly Property Version(versionNo As Integer) As Views.FileEntry
        Get
            ' Only version 0 exists. Other numbers fail the assertion but still return _node.
            Trace.Assert(versionNo = 0)
            Return _node
        End Get
    End Property

    Friend Overrides Sub RejectVersionSet(versionNo As Integer)
        Throw New InvalidOperationException(StringResolver.Lookup(-2108053164))
    End Sub

    Friend Overrides ReadOnly Property IndexOfVersion(entry As Views.FileEntry) As Integer
        Get
            If _node Is entry Then Return 0
            Return -1
        End Get
    End Property

    Friend Overrides Sub ResetVersion()
        MyBase.ResetVersion()
        _node.WriteState()
    End Sub

    Friend Overrides Sub ReadFrom(scanner As IScanner)
        MyBase.ReadFrom(scanner)
        ' This replaces the node made in the constructor with the scanner's, and only then does
        ' the node read its own state.
        _node = scanner.GetItemInfo(Me)
        _node.ReadFrom(scanner)
    End Sub

End Class
