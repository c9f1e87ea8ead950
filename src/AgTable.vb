Imports Views

''' <summary>
''' Stage 10 (RAW), one per drive. While the drive is read it looks at the start of every sector
''' for a known file signature (Detect) and keeps where each kind of file starts (PositionsByExtension, by
''' extension). The file-system stages put the positions of the files they found into ClaimedPositions, one
''' set per file-system type. At the end every signature hit that no file system claimed becomes
''' a found file in a folder per kind: the files that no file system lists.
''' </summary>
Friend NotInheritable Class AgTable
    Inherits ScopedBase

    ''' <summary>
    ''' Per file-system type, the byte positions where that stage found the start of a file.
    ''' </summary>
    Friend ClaimedPositions(10) As PartitionedHashSet(Of Long)
    ''' <summary>
    ''' Upper-case extension with its dot (".JPG"), or a whole name from KindFileNames, to the positions
    ''' where a file of that kind starts.
    ''' </summary>
    Friend PositionsByExtension As New Dictionary(Of String, List(Of Long))
    ''' <summary>
    ''' Whole file names that stand for a kind by themselves; none of the known kinds needs one.
    ''' </summary>
    Friend Shared ReadOnly KindFileNames As New HashSet(Of String)
    ''' <summary>
    ''' The extensions of the known kinds, upper case with the dot.
    ''' </summary>
    Friend Shared ReadOnly KindExtensions As New HashSet(Of String)
    Friend Shared ReadOnly ResultPool As New ObjectPool(Of CountedList(Of LaunchOptions))("AgTable.ResultPool")
    Friend Shared ReadOnly Signatures As LaunchOptions()
    Private Shared ReadOnly _searchStates As New List(Of SearchState)

    Private ReadOnly _hits As New SortedDictionary(Of Long, LaunchOptions)
    Private ReadOnly _root As FolderNode

    Shared Sub New()
        Signatures = New LaunchOptions() {
            Kind("JPEG image", 67108864, {"jpg", "jpeg", "jpe"}, 0, &HFF, &HD8, &HFF),
            Kind("PNG image", 67108864, {"png"}, 0, &H89, &H50, &H4E, &H47, &HD, &HA, &H1A, &HA),
            Kind("GIF image", 67108864, {"gif"}, 0, &H47, &H49, &H46, &H38),
            Kind("PDF document", 1073741824, {"pdf"}, 0, &H25, &H50, &H44, &H46, &H2D),
            Kind("ZIP archive", 1073741824, {"zip", "docx", "xlsx", "pptx", "odt"}, 0, &H50, &H4B, &H3, &H4),
            Kind("RIFF media", 1073741824, {"avi", "wav", "webp"}, 0, &H52, &H49, &H46, &H46),
            Kind("MPEG-4 media", 1073741824, {"mp4", "mov", "m4a", "3gp"}, 4, &H66, &H74, &H79, &H70)}
        For Each options As LaunchOptions In Signatures
            For Each extension As String In options.Inputs
                KindExtensions.Add("." & extension.ToUpperInvariant())
            Next
            For Each prefix As PrefixNode In options.Modules
                AddSearchState(prefix.CreateTable())
            Next
            For Each node As TreeNode In options.Resources
                AddSearchState(node.CreateNode())
            Next
        Next
    End Sub

    ''' <summary>
    ''' A kind whose key bytes stand at offset from the file start: at 0 as a prefix, elsewhere as
    ''' a tree node with every byte marked.
    ''' </summary>
    Private Shared Function Kind(description As String, maxSize As Long, extensions As String(), offset As Integer, ParamArray key As Byte()) As LaunchOptions
        Dim options As New LaunchOptions With {.Title = description, .Description = description, .Inputs = extensions, .MemoryLimit = maxSize}
        If offset = 0 Then
            options.Modules = New PrefixNode() {New PrefixNode With {._label = options, ._sequence = key}}
        Else
            Dim markers As Byte() = New Byte(key.Length - 1) {}
            For i As Integer = 0 To markers.Length - 1
                markers(i) = 255
            Next
            options.Resources = New TreeNode() {New TreeNode With {.Owner = options, .Offset = offset, .Keys = key, .Markers = markers}}
        End If
        Return options
    End Function

    ''' <summary>
    ''' States that look at the same byte position are merged, so Detect reads each position once.
    ''' </summary>
    Private Shared Sub AddSearchState(state As SearchState)
        Dim target As SearchState = _searchStates.Find(Function(s) s.Level = state.Level)
        If target Is Nothing Then
            _searchStates.Add(state)
            Return
        End If
        For b As Integer = 0 To 255
            If state.Prefixes(b) IsNot Nothing Then
                If target.Prefixes(b) Is Nothing Then target.Prefixes(b) = New List(Of PrefixNode)
                target.Prefixes(b).AddRange(state.Prefixes(b))
            End If
            If state.Children(b) IsNot Nothing Then
                If target.Children(b) Is Nothing Then target.Children(b) = New List(Of TreeNode)
                target.Children(b).AddRange(state.Children(b))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds to results every kind whose signature matches a file starting at data(offset).
    ''' </summary>
    Friend Shared Sub Detect(data As Byte(), offset As Integer, results As CountedList(Of LaunchOptions))
        For Each state As SearchState In _searchStates
            Dim at As Integer = offset + state.Level
            If at >= data.Length Then Continue For
            Dim value As Byte = data(at)
            If state.Prefixes(value) IsNot Nothing Then
                For Each prefix As PrefixNode In state.Prefixes(value)
                    If Matches(data, offset, prefix._sequence, Nothing) AndAlso Not results.Contains(prefix._label) Then results.Add(prefix._label)
                Next
            End If
            If state.Children(value) IsNot Nothing Then
                For Each node As TreeNode In state.Children(value)
                    If Matches(data, offset + node.Offset, node.Keys, node.Markers) AndAlso Not results.Contains(node.Owner) Then results.Add(node.Owner)
                Next
            End If
        Next
    End Sub

    Private Shared Function Matches(data As Byte(), start As Integer, key As Byte(), markers As Byte()) As Boolean
        If start + key.Length > data.Length Then Return False
        For j As Integer = 0 To key.Length - 1
            Dim mask As Byte = If(markers Is Nothing, CByte(255), markers(j))
            If (data(start + j) And mask) <> (key(j) And mask) Then Return False
        Next
        Return True
    End Function

    Public Sub New(host As HostContext, device As StorageDevice2, index As Integer)
        MyBase.New(host, device, index)
        For i As Integer = 0 To ClaimedPositions.Length - 1
            ClaimedPositions(i) = New PartitionedHashSet(Of Long)()
            ClaimedPositions(i)._partitions = New HashSet(Of Long)(ThreadSlot.SlotCount - 1) {}
            For slot As Integer = 0 To ThreadSlot.SlotCount - 1
                ClaimedPositions(i)._partitions(slot) = New HashSet(Of Long)
            Next
        Next
        _root = New FolderNode(Me)
    End Sub

    Friend Overrides Function CanWrite() As Boolean
        Return False
    End Function

    Friend Overrides Function GetStatusCode() As TimeConversion.FileSystemType
        Return TimeConversion.FileSystemType.RAW
    End Function

    Friend Overrides Function GetDeviceStatus() As Levels.ChunkMap
        Return Levels.ChunkMap.Basic
    End Function

    Friend Overrides Function GetRootContainer() As FolderNode
        Return New FolderNode(Me)
    End Function

    Friend Overrides Function GetLeafItem() As ArchiveFolder
        Return New CarvedFile(Me, 0)
    End Function

    Friend Overrides Function GetItemInfo(folder As ArchiveFolder) As FileEntry
        Return New FileEntry(folder)
    End Function

    Friend Overrides Function GetName() As String
        Return TimeConversion.FileSystemType.RAW.ToString()
    End Function

    Protected Overrides Function CreateRoot() As FolderNode
        Return _root
    End Function

    Friend Overrides Sub Reset()
        ReadyEvent.Set()
    End Sub


    ''' <summary>
    ''' Looks at the start of every 512-byte sector of the chunk.
    ''' </summary>
    Friend Overrides Sub Submit(buffer As TimeConversion.PinnedScanBuffer)
        Dim found As CountedList(Of LaunchOptions) = ResultPool.Rent()
        Try
            For i As Integer = 0 To CInt(buffer.BytesWritten) - 1 Step 512
                found.Clear()
                Detect(buffer.Buffer, i, found)
                If found.Count = 0 Then Continue For
                Dim position As Long = buffer.LastOffset + i
                _hits(position) = found(0)
                For Each extension As String In found(0).Inputs
                    Dim key As String = "." & extension.ToUpperInvariant()
                    Dim positions As List(Of Long) = Nothing
                    If Not PositionsByExtension.TryGetValue(key, positions) Then
                        positions = New List(Of Long)
                        PositionsByExtension.Add(key, positions)
                    End If
                    positions.Add(position)
                Next
            Next
        Finally
            ResultPool.Return(found)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after every file-system stage, so their claims are complete.
    ''' </summary>
    Friend Overrides Sub ReportStatus(status As TimeConversion.ScanStatus)
        SetIdle(True)
        LogStatus(status)
    End Sub

    ''' <summary>
    ''' Shows the files found so far, each in a folder of its kind, in place of those shown before. A
    ''' found file runs to the next signature on the drive, to its kind's size limit, or to the
    ''' drive end.
    ''' </summary>
    Friend Overrides Sub SetIdle(idle As Boolean)
        _root.Subdirs.Clear()
        SetBusyCount(0)
        Dim positions As New List(Of Long)(_hits.Keys)
        Dim folders As New Dictionary(Of LaunchOptions, FolderNode)
        For i As Integer = 0 To positions.Count - 1
            Dim position As Long = positions(i)
            If IsClaimed(position) Then Continue For
            Dim options As LaunchOptions = _hits(position)
            Dim limit As Long = If(i + 1 < positions.Count, positions(i + 1), _scope.GetSize())
            Dim size As Long = Math.Min(limit - position, options.MemoryLimit)
            Dim folder As FolderNode = Nothing
            If Not folders.TryGetValue(options, folder) Then
                folder = New FolderNode(Me)
                folder.SetName(options.Title)
                folder.SetParent(_root)
                _root.Subdirs.Add(folder)
                folders.Add(options, folder)
            End If
            Dim file As New CarvedFile(Me, position)
            file.SetName(String.Concat(position.ToString(Globalization.CultureInfo.InvariantCulture), ".", options.Inputs(0)))
            file.SetVersionId(size)
            file.SetParent(folder)
            folder.Files.Add(file)
            SetBusyCount(GetBusyCount() + 1)
        Next
    End Sub

    Private Function IsClaimed(position As Long) As Boolean
        For i As Integer = 0 To ClaimedPositions.Length - 1
            If i <> CInt(TimeConversion.FileSystemType.RAW) AndAlso ClaimedPositions(i).Contains3(position) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' One byte position that Detect looks at: per byte value found there, the prefixes and the
    ''' tree nodes to test in full.
    ''' </summary>
    Friend NotInheritable Class SearchState
        Friend Level As Integer
        Friend Prefixes As List(Of PrefixNode)()
        Friend Children As List(Of TreeNode)()
    End Class

    ''' <summary>
    ''' A file found by its signature alone: Position on the drive, its size as version id.
    ''' </summary>
    Friend NotInheritable Class CarvedFile
        Inherits VersionedItem

        Friend Position As Long

        Public Sub New(owner As AgTable, position As Long)
            MyBase.New(owner)
            Me.Position = position
        End Sub

        Protected Overrides Sub OpenCore(owner As Object, index As Integer)
        End Sub

        Protected Overrides Sub LoadCore(owner As Object, index As Integer)
        End Sub

        Protected Overrides Sub ReadCore(owner As Object, position As Long, count As Long, buffer As Byte(), offset As Long, index As Integer)
            If ClipRange(GetVersionId(), position, count, offset, buffer) Then
                DirectCast(owner, AgTable)._scope.TryReadCached(Me.Position + position, buffer, count, CInt(offset), 0)
            End If
        End Sub

        Protected Overrides Sub CloseCore(owner As Object, index As Integer)
        End Sub

        Friend Overrides Sub Serialize()
            MyBase.Serialize()
            For i As Integer = 0 To 7
                BinaryIo.Buffer(i) = CByte((Position >> (8 * i)) And 255L)
            Next
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
        End Sub

        Friend Overrides Sub Deserialize(scanner As IScanner)
            MyBase.Deserialize(scanner)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            Position = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        End Sub
    End Class

End Class
