Imports Views

''' <summary>
''' Stage 5, HFS+ and HFSX: the volume header (or the alternate one at the volume's end) gives the
''' volume and the catalog file's extents; the catalog B-tree's leaf nodes give the folders and
''' files, each file's data through the extents of its data fork.
''' </summary>
Friend NotInheritable Class Stage5Scanner
    Inherits VolumeStage

    ''' <summary>
    ''' Seconds from 1904, where HFS+ dates start, to 1970.
    ''' </summary>
    Private Const EpochDifference As Long = 2082844800L

    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer)
        MyBase.New(host, device, index, TimeConversion.FileSystemType.HfsPlus, TimeConversion.FileSystemType.HfsPlus.ToString())
    End Sub

    Private Shared Function UInt16BE(data As Byte(), at As Integer) As Integer
        Return (CInt(data(at)) << 8) Or data(at + 1)
    End Function

    Private Shared Function UInt32BE(data As Byte(), at As Integer) As Long
        Return (CLng(UInt16BE(data, at)) << 16) Or UInt16BE(data, at + 2)
    End Function

    ''' <summary>
    ''' The signature H+ with version 4 or HX with version 5, and a block size that is a power of
    ''' two of at least 512.
    ''' </summary>
    Private Shared Function IsValid(data As Byte(), at As Integer) As Boolean
        Dim signature As Integer = UInt16BE(data, at)
        If Not ((signature = &H482B AndAlso UInt16BE(data, at + 2) = 4) OrElse (signature = &H4858 AndAlso UInt16BE(data, at + 2) = 5)) Then Return False
        Dim blockSize As Long = UInt32BE(data, at + &H28)
        Return blockSize >= 512 AndAlso (blockSize And (blockSize - 1)) = 0
    End Function

    Protected Overrides Function FindVolume(data As Byte(), position As Integer) As Long
        Return If(IsValid(data, position), 1024, -1)
    End Function

    Protected Overrides Sub ReadVolume(start As Long, folder As FolderNode)
        Dim header As Byte() = ReadAt(start + 1024, 512)
        Try
            ReadCatalog(start, header, folder)
        Catch ex As IO.InvalidDataException
            ' The header found may be the alternate one, 1024 bytes before the volume's end; a
            ' volume whose own header is whole is read from that one, else through the alternate.
            Dim volumeStart As Long = start + 2048 - UInt32BE(header, &H28) * UInt32BE(header, &H2C)
            If volumeStart < 0 OrElse IsValid(ReadAt(volumeStart + 1024, 512), 0) Then Throw
            ReadCatalog(volumeStart, header, folder)
        End Try
    End Sub

    ''' <summary>
    ''' A fork's extents (eight of start block and block count, after the fork's sizes) as byte
    ''' ranges of the drive.
    ''' </summary>
    Private Shared Function ForkRanges(data As Byte(), at As Integer, start As Long, blockSize As Long) As EntryList
        Dim ranges As New EntryList()
        For i As Integer = 0 To 7
            Dim count As Long = UInt32BE(data, at + 20 + i * 8)
            If count > 0 Then ranges.AppendRange(start + UInt32BE(data, at + 16 + i * 8) * blockSize, count * blockSize)
        Next
        Return ranges
    End Function

    ''' <summary>
    ''' Reads the leaf nodes of the catalog that the header names in their chain, then places each
    ''' folder and file under its parent folder; the root folder has the id 2.
    ''' </summary>
    Private Sub ReadCatalog(start As Long, header As Byte(), volume As FolderNode)
        If Not IsValid(header, 0) Then Throw New IO.InvalidDataException()
        Dim blockSize As Long = UInt32BE(header, &H28)
        Dim catalog As EntryList = ForkRanges(header, &H110, start, blockSize)
        Dim node As Byte() = ReadRanges(catalog, 512)
        Dim nodeSize As Integer = UInt16BE(node, 32)
        If node(8) <> 1 OrElse nodeSize < 512 OrElse (nodeSize And (nodeSize - 1)) <> 0 Then Throw New IO.InvalidDataException()

        Dim folders As New Dictionary(Of Long, KeyValuePair(Of Long, String))
        Dim files As New List(Of Object())
        Dim seen As New HashSet(Of Long)
        Dim number As Long = UInt32BE(node, 24)
        While number <> 0 AndAlso seen.Add(number)
            node = ReadRanges(catalog, nodeSize, number * nodeSize)
            If node(8) <> &HFF Then Exit While
            For i As Integer = 0 To UInt16BE(node, 10) - 1
                Dim record As Integer = UInt16BE(node, nodeSize - 2 * (i + 1))
                Dim parent As Long = UInt32BE(node, record + 2)
                Dim name As String = Text.Encoding.BigEndianUnicode.GetString(node, record + 8, 2 * UInt16BE(node, record + 6))
                Dim data As Integer = record + 2 + UInt16BE(node, record)
                Select Case UInt16BE(node, data)
                    Case 1
                        folders(UInt32BE(node, data + 8)) = New KeyValuePair(Of Long, String)(parent, name)
                    Case 2
                        Dim modified As Long = UInt32BE(node, data + 16)
                        files.Add(New Object() {parent, name, (UInt32BE(node, data + 88) << 32) Or UInt32BE(node, data + 92), ForkRanges(node, data + 88, start, blockSize), If(modified = 0, 0, modified - EpochDifference)})
                End Select
            Next
            number = UInt32BE(node, 0)
        End While

        Dim made As New Dictionary(Of Long, FolderNode) From {{2, volume}}
        For Each file As Object() In files
            AddFile(PlaceFolder(CLng(file(0)), folders, made, volume), CStr(file(1)), CLng(file(2)), DirectCast(file(3), EntryList), CLng(file(4)))
        Next
        For Each id As Long In folders.Keys
            PlaceFolder(id, folders, made, volume)
        Next
    End Sub

    ''' <summary>
    ''' The folder of an id, made under its parent first; an id whose chain does not reach the root
    ''' is placed in the volume's folder.
    ''' </summary>
    Private Function PlaceFolder(id As Long, folders As Dictionary(Of Long, KeyValuePair(Of Long, String)), made As Dictionary(Of Long, FolderNode), volume As FolderNode) As FolderNode
        Dim folder As FolderNode = Nothing
        If made.TryGetValue(id, folder) Then Return folder
        Dim entry As KeyValuePair(Of Long, String)
        If Not folders.TryGetValue(id, entry) Then Return volume
        made(id) = volume
        folder = AddFolder(PlaceFolder(entry.Key, folders, made, volume), entry.Value)
        made(id) = folder
        Return folder
    End Function
End Class
