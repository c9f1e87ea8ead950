Imports Views

''' <summary>
''' What the HFS+ (5), ext (6) and F2FS (8) stages share. Submit finds the file system's own
''' superblock in each buffer and keeps where its volume starts; ReportStatus and SetIdle read each
''' volume found from the drive into a folder under the stage's root; files read their data
''' through the byte ranges found for them.
''' </summary>
Friend MustInherit Class VolumeStage
    Inherits ScopedBase

    Private ReadOnly _kind As TimeConversion.FileSystemType
    Private ReadOnly _name As String
    Private ReadOnly _root As FolderNode
    Private ReadOnly _starts As New SortedSet(Of Long)

    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer, kind As TimeConversion.FileSystemType, name As String)
        MyBase.New(host, device, index)
        _kind = kind
        _name = name
        _root = New FolderNode(Me)
    End Sub

    ''' <summary>
    ''' Reads the volume that starts at start into folder; a volume that does not read throws, and
    ''' is left out.
    ''' </summary>
    Protected MustOverride Sub ReadVolume(start As Long, folder As FolderNode)

    Friend Overrides Function CanWrite() As Boolean
        Return True
    End Function

    Friend Overrides Function GetStatusCode() As TimeConversion.FileSystemType
        Return _kind
    End Function

    Friend Overrides Function GetDeviceStatus() As Levels.ChunkMap
        Return Levels.ChunkMap.Files
    End Function

    Friend Overrides Function GetRootContainer() As FolderNode
        Return New FolderNode(Me)
    End Function

    Friend Overrides Function GetLeafItem() As ArchiveFolder
        Return New RangeFile(Me)
    End Function

    Friend Overrides Function GetItemInfo(folder As ArchiveFolder) As FileEntry
        Return New FileEntry(folder)
    End Function

    Friend Overrides Function GetName() As String
        Return _name
    End Function

    Protected Overrides Function CreateRoot() As FolderNode
        Return _root
    End Function

    ''' <summary>
    ''' After the base record, the count of volume starts found and each start, 8 bytes low byte
    ''' first, so that a reopened scan that goes on still reads them.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        Dim starts As New List(Of Long)(_starts)
        BinaryIo.Output.Write(BitConverter.GetBytes(starts.Count), 0, 4)
        For Each start As Long In starts
            BinaryIo.Output.Write(BitConverter.GetBytes(start), 0, 8)
        Next
    End Sub

    Friend Overrides Sub ReadHeader()
        MyBase.ReadHeader()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        For i As Integer = 1 To BitConverter.ToInt32(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            AddVolume(BitConverter.ToInt64(BinaryIo.Buffer, 0))
        Next
    End Sub

    Protected Sub AddVolume(start As Long)
        SyncLock _starts
            _starts.Add(start)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every volume found so far is read again from the drive, so a pause shows the files found
    ''' until then and the end shows them all.
    ''' </summary>
    Friend Overrides Sub ReportStatus(status As TimeConversion.ScanStatus)
        SetIdle(True)
        LogStatus(status)
    End Sub

    Friend Overrides Sub SetIdle(idle As Boolean)
        SyncLock _starts
            _root.Subdirs.Clear()
            _root.Files.Clear()
            SetBusyCount(0)
            For Each start As Long In _starts
                Dim folder As New FolderNode(Me)
                folder.SetName(String.Format(StringResolver.Lookup(-2108094785), _root.Subdirs.Count))
                Try
                    ReadVolume(start, folder)
                    folder.SetParent(_root)
                    _root.Subdirs.Add(folder)
                Catch ex As Exception When TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is IO.InvalidDataException
                    TraceLog.WriteToFile(ex.Message, start)
                End Try
            Next
            FlattenTree()
        End SyncLock
    End Sub

    Friend Overrides Sub Submit(buffer As TimeConversion.PinnedScanBuffer)
        For position As Long = 0 To buffer.BytesWritten - 1 Step 512
            Dim start As Long = FindVolume(buffer.Buffer, CInt(position))
            If start >= 0 Then AddVolume(buffer.LastOffset + position - start)
        Next
    End Sub

    ''' <summary>
    ''' How far before position the volume whose superblock starts at position begins, or -1 when
    ''' no valid superblock starts there.
    ''' </summary>
    Protected MustOverride Function FindVolume(data As Byte(), position As Integer) As Long

    ''' <summary>
    ''' Nothing is queued, so there is nothing to drain.
    ''' </summary>
    Friend Overrides Sub Reset()
        ReadyEvent.Set()
    End Sub

    Protected Function ReadAt(position As Long, count As Integer) As Byte()
        Dim data As Byte() = New Byte(count - 1) {}
        _scope.TryReadCached(position, data, count, 0, 0)
        Return data
    End Function

    Protected Function ReadRanges(ranges As EntryList, count As Long, Optional position As Long = 0) As Byte()
        Dim data As Byte() = New Byte(CInt(count) - 1) {}
        ArchiveFolder.CopyRanges(ranges, _scope, 1L, 0L, position, count, data, 0L, New EntryList.RangeEntry(), Nothing)
        Return data
    End Function

    Protected Function AddFolder(parent As FolderNode, name As String) As FolderNode
        Dim folder As New FolderNode(Me)
        folder.SetName(Helpers.SanitizeFileName(name))
        folder.SetParent(parent)
        parent.Subdirs.Add(folder)
        Return folder
    End Function

    ''' <summary>
    ''' The file's start on the drive is claimed in the drive's AgTable, so RAW does not carve it
    ''' again.
    ''' </summary>
    Protected Function AddFile(parent As FolderNode, name As String, size As Long, ranges As EntryList, modified As Long) As RangeFile
        Dim file As New RangeFile(Me)
        file.SetName(Helpers.SanitizeFileName(name))
        file.SetVersionId(size)
        file.Ranges = ranges
        If modified > 0 Then file.SetModifyTime(TimeConversion.UnixEpoch.AddSeconds(modified).Ticks)
        file.SetParent(parent)
        parent.Files.Add(file)
        SetBusyCount(GetBusyCount() + 1)
        If ranges.Count > 0 AndAlso ranges(0).Address >= 0 Then
            Dim claimed As PartitionedHashSet(Of Long) = GetHost().RawStages(GetDepth()).ClaimedPositions(CInt(_kind))
            Dim slot As Integer = CInt(ranges(0).Address.GetHashCode() And CLng(ThreadSlot.SlotMask))
            SyncLock claimed._partitions(slot)
                claimed._partitions(slot).Add(ranges(0).Address)
            End SyncLock
        End If
        Return file
    End Function

    ''' <summary>
    ''' A found file whose data lies in byte ranges of the drive; a range with a negative address
    ''' is a hole and reads as zeros.
    ''' </summary>
    Friend NotInheritable Class RangeFile
        Inherits VersionedItem

        Friend Ranges As New EntryList()

        Public Sub New(owner As StorageDevice)
            MyBase.New(owner)
        End Sub

        Friend Overrides Sub Serialize()
            MyBase.Serialize()
            EntryList.Write(Ranges)
        End Sub

        Friend Overrides Sub Deserialize(scanner As IScanner)
            MyBase.Deserialize(scanner)
            Ranges = EntryList.ReadEntries(Of EntryList.RangeEntry)()
        End Sub

        Protected Overrides Sub OpenCore(owner As Object, index As Integer)
        End Sub

        Protected Overrides Sub LoadCore(owner As Object, index As Integer)
        End Sub

        Protected Overrides Sub ReadCore(owner As Object, position As Long, count As Long, buffer As Byte(), offset As Long, index As Integer)
            QueryCore(owner, position, count, buffer, offset, index)
        End Sub

        Protected Overrides Sub CloseCore(owner As Object, index As Integer)
        End Sub

        Friend Overrides Function QueryCore(owner As Object, position As Long, count As Long, buffer As Byte(), offset As Long, index As Integer) As SelectionState
            If Not ClipRange(GetVersionId(), position, count, offset, buffer) Then Return New SelectionState()
            Return GetRangeState(Ranges, DirectCast(owner, VolumeStage)._scope, 1L, 0L, position, count, buffer, offset, index, New EntryList.RangeEntry())
        End Function
    End Class
End Class
