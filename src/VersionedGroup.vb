''' <summary>
''' A base for archive folders whose entries are kept in a VersionTable keyed by CacheKey. Deleted
''' state spans all entries. The entry list is saved and loaded after the base folder data as a
''' count followed by key and entry pairs, with each loaded entry created through the scanner.
''' </summary>
Friend MustInherit Class VersionedGroup
    Inherits Views.ArchiveFolder

    ''' <summary>
    ''' Only the constructor assigns it, so every entry operation works on the same table for the
    ''' object's lifetime.
    ''' </summary>
    Private _table As VersionTable

    Public Sub New(ByVal owner As Object)
        MyBase.New(owner)
        SetTable(New VersionTable())
    End Sub

    Private Function GetTable() As VersionTable
        Return _table
    End Function

    Private Sub SetTable(ByVal value As VersionTable)
        _table = value
    End Sub

    Public Overrides Property ExtraVersions As List(Of Views.FileEntry)
        Get
            Return GetTable().ExtraVersions
        End Get
        Set(ByVal value As List(Of Views.FileEntry))
            Throw New InvalidOperationException()
        End Set
    End Property

    ''' <summary>
    ''' True as soon as any entry is deleted; a group with no entries reports False.
    ''' </summary>
    Friend Overrides Function IsDeleted() As Boolean
        For index As Integer = 0 To GetEntryCount() - 1
            If GetTable().GetByIndex(index).IsDeleted() Then
                Return True
            End If
        Next
        Return False
    End Function

    Friend Overrides Sub SetDeleted(ByVal value As Boolean)
        ' Sets the same flag on every entry; an empty group is left unchanged.
        For index As Integer = 0 To GetEntryCount() - 1
            GetTable().GetByIndex(index).SetDeleted(value)
        Next
    End Sub

    Friend Overrides Function GetEntryCount() As Integer
        Return GetTable().GetCount()
    End Function

    Friend Function Contains2(ByVal key As CacheKey) As Boolean
        Return GetTable().ContainsKey(key)
    End Function

    Friend Sub Add2(ByVal key As CacheKey, ByVal entry As Views.FileEntry)
        GetTable().Add(key, entry)
    End Sub

    Friend Function GetKey(ByVal index As Integer) As CacheKey
        Return GetTable().GetKeyAt(index)
    End Function

    Friend Overrides Function GetEntry(ByVal index As Integer) As Views.FileEntry
        Return GetTable().GetByIndex(index)
    End Function

    Friend Overrides Function IndexOfEntry(ByVal entry As Views.FileEntry) As Integer
        Return GetTable().IndexOf(entry)
    End Function

    Friend Overrides Sub RemoveEntry(ByVal index As Integer)
        GetTable().RemoveAt(index)
    End Sub

    Friend Overrides Sub Serialize()
        MyBase.Serialize()
        ' Layout: 4-byte count, least significant byte first, then for each entry a 16-byte key
        ' and the entry's own data; e.g. 3 entries begin with 03 00 00 00.
        Dim count As Integer = GetEntryCount()
        Dim buffer As Byte() = BinaryIo.Buffer
        Dim offset As Integer = 0
        buffer(offset + 0) = CByte(count And 255)
        buffer(offset + 1) = CByte((count >> 8) And 255)
        buffer(offset + 2) = CByte((count >> 16) And 255)
        buffer(offset + 3) = CByte((count >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        For index As Integer = 0 To GetEntryCount() - 1
            Dim key As CacheKey = GetKey(index)
            WordPairCodec.WriteWordPair(BinaryIo.Buffer, 0, key)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 16)
            GetEntry(index).Serialize()
        Next
    End Sub

    Friend Overrides Sub Deserialize(ByVal scanner As IScanner)
        MyBase.Deserialize(scanner)
        Dim key As CacheKey
        Dim entry As Views.FileEntry
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim buffer As Byte() = BinaryIo.Buffer
        ' The count comes from BitConverter.ToInt32 over the 4 bytes just read; 0 or a negative
        ' count loads no entries.
        For index As Integer = 0 To BitConverter.ToInt32(buffer, 0) - 1
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 16)
            key = WordPairCodec.ReadWordPair(BinaryIo.Buffer, 0)
            ' Each entry comes from the scanner with this group as argument, reads its own data
            ' right after its key as Serialize wrote it, and is then added under that key.
            entry = scanner.GetItemInfo(Me)
            entry.Deserialize(scanner)
            Add2(key, entry)
        Next
    End Sub
End Class
