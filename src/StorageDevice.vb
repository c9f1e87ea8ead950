Imports System.Runtime.CompilerServices

Public MustInherit Class StorageDevice
    Implements IScanner
    Private _busyCount As Integer
    Private _idleHandlers As IdleHandler
    Private _refCount As Integer
    Protected _isFaulted As Boolean

    Public IsReady As Boolean

    Private _host As HostContext

    Private _queueIndex As Integer

    Friend BlockCache As ShardedDictionary(Of CacheKey, Views.ArchiveFolder)
    Friend ChunkCache As ShardedDictionary(Of CacheKey, Views.FolderNode)

    Friend ReadyEvent As Threading.AutoResetEvent

    Friend MustOverride Function CanRead() As Boolean
    Friend MustOverride Function CanWrite() As Boolean

    Friend MustOverride Function GetStatusCode() As TimeConversion.FileSystemType
    Friend MustOverride Function GetDeviceStatus() As Levels.ChunkMap

    Friend MustOverride Function GetRootContainer() As Views.FolderNode Implements IScanner.CreateFolder
    Friend MustOverride Function GetLeafItem() As Views.ArchiveFolder Implements IScanner.CreateFileGroup
    Friend MustOverride Function GetItemInfo(folder As Views.ArchiveFolder) As Views.FileEntry Implements IScanner.GetItemInfo

    Friend MustOverride Function GetName() As String

    Friend MustOverride Sub Submit(buffer As TimeConversion.PinnedScanBuffer)

    Protected MustOverride Function CreateRoot() As Views.FolderNode

    Friend MustOverride Sub ReportStatus(status As TimeConversion.ScanStatus)

    Friend MustOverride Sub SetIdle(idle As Boolean)
    Friend MustOverride Sub Reset()

    Friend Shared SharedLock As New SizeFormatter.LockHandle()

    ''' <summary>
    ''' The reference count starts at 1, which DescribeState subtracts when it shows the count.
    ''' </summary>
    Public Sub New(host As HostContext, queueIndex As Integer)
        _busyCount = 0
        SetRefCount(1)
        _isFaulted = False
        IsReady = False
        BlockCache = New ShardedDictionary(Of CacheKey, Views.ArchiveFolder)(0)
        ChunkCache = New ShardedDictionary(Of CacheKey, Views.FolderNode)(0)
        ReadyEvent = New Threading.AutoResetEvent(False)
        SetHost(host)
        _queueIndex = queueIndex
    End Sub

    ''' <summary>
    ''' Record layout: magic, sequence and status code as 4 bytes each, then the busy count as 8
    ''' bytes, all low byte first, then the root tree. ReadHeader reads the same order.
    ''' </summary>
    Friend Overridable Sub WriteHeader()
        Dim magic As UInteger = &HABCDEF00UI
        Dim scratch As Byte() = BinaryIo.Buffer
        scratch(0) = CByte(magic And 255UI)
        scratch(1) = CByte((magic >> 8) And 255UI)
        scratch(2) = CByte((magic >> 16) And 255UI)
        scratch(3) = CByte((magic >> 24) And 255UI)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

        Dim sequence As Integer = BinaryIo.Sequence
        scratch = BinaryIo.Buffer
        scratch(0) = CByte(sequence And 255)
        scratch(1) = CByte((sequence >> 8) And 255)
        scratch(2) = CByte((sequence >> 16) And 255)
        scratch(3) = CByte((sequence >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        ' The sequence wraps at 65536 (65535 becomes 0). Writer and reader each advance it, so
        ' records must be read in the order they were written.
        BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535

        Dim status As Integer = CInt(GetStatusCode())
        scratch = BinaryIo.Buffer
        scratch(0) = CByte(status And 255)
        scratch(1) = CByte((status >> 8) And 255)
        scratch(2) = CByte((status >> 16) And 255)
        scratch(3) = CByte((status >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

        Dim busyCount As Long = GetBusyCount()
        scratch = BinaryIo.Buffer
        scratch(0) = CByte(busyCount And 255L)
        scratch(1) = CByte((busyCount >> 8) And 255L)
        scratch(2) = CByte((busyCount >> 16) And 255L)
        scratch(3) = CByte((busyCount >> 24) And 255L)
        scratch(4) = CByte((busyCount >> 32) And 255L)
        scratch(5) = CByte((busyCount >> 40) And 255L)
        scratch(6) = CByte((busyCount >> 48) And 255L)
        scratch(7) = CByte((busyCount >> 56) And 255L)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

        GetRoot().Serialize()
    End Sub

    Friend Overridable Sub ReadHeader()
        Dim magic As UInteger = &HABCDEF00UI

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim header As UInteger = BitConverter.ToUInt32(BinaryIo.Buffer, 0)

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim sequence As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)

        ' A wrong magic or sequence throws before the sequence is advanced.
        If Not (header = magic) Or Not (sequence = BinaryIo.Sequence) Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108130956))
        End If
        BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        ' The status code is checked only through Trace.Assert and never throws here.
        Trace.Assert(BitConverter.ToInt32(BinaryIo.Buffer, 0) = CInt(GetStatusCode()))

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        ' Eight bytes are stored, but the value is narrowed to Integer. A value outside the Int32
        ' range makes CInt throw OverflowException.
        SetBusyCount(CInt(BitConverter.ToInt64(BinaryIo.Buffer, 0)))

        GetRoot().Deserialize(DirectCast(Me, IScanner))
    End Sub

    Public Function GetBusyCount() As Integer
        Return _busyCount
    End Function

    Public Sub SetBusyCount(value As Integer)
        If _busyCount <> value Then
            Dim oldState As Integer = _busyCount
            _busyCount = value
            ' Handlers fire only when the count leaves zero. Other changes do not fire them, and
            ' setting the same value does nothing.
            If oldState = 0 Then
                ' Copied to a local so a concurrent removal cannot clear it between the check and
                ' the call.
                Dim handler As IdleHandler = _idleHandlers
                If handler IsNot Nothing Then
                    handler.Invoke()
                End If
            End If
        End If
    End Sub

    Public Sub AddIdleListener(value As IdleHandler)
        Dim current As IdleHandler = _idleHandlers
        Dim previous As IdleHandler
        Do
            previous = current
            ' Lock-free update that retries until no other thread replaced the handler list in
            ' between.
            Dim combined As IdleHandler = CType(System.Delegate.Combine(previous, value), IdleHandler)
            current = Threading.Interlocked.CompareExchange(_idleHandlers, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub RemoveIdleListener(value As IdleHandler)
        Dim current As IdleHandler = _idleHandlers
        Dim previous As IdleHandler
        Do
            previous = current
            Dim remaining As IdleHandler = CType(System.Delegate.Remove(previous, value), IdleHandler)
            current = Threading.Interlocked.CompareExchange(_idleHandlers, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Public Function GetRefCount() As Integer
        Return _refCount
    End Function

    Public Sub SetRefCount(value As Integer)
        _refCount = value
    End Sub

    Friend Overridable Function IsAllowed() As Boolean
        Return True
    End Function

    Public Overridable Function DescribeState() As String
        Return String.Format(StringResolver.Lookup(-2108050073), GetBusyCount(), GetRefCount() - 1)
    End Function

    Friend Function GetHost() As HostContext
        Return _host
    End Function

    Friend Sub SetHost(value As HostContext)
        _host = value
    End Sub

    Protected Function GetDepth() As Integer
        Return _queueIndex
    End Function

    Friend Overridable Sub Dispatch(buffer As TimeConversion.PinnedScanBuffer)
    End Sub

    ''' <summary>
    ''' No root is kept here. Every call returns whatever CreateRoot produces.
    ''' </summary>
    Public Function GetRoot() As Views.FolderNode
        Return CreateRoot()
    End Function

    Public Sub SetRoot(value As Views.FolderNode)
        Throw New NotSupportedException()
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Sub QueueIo(source As TimeConversion.PinnedScanBuffer, kind As TimeConversion.SignatureKind, offset As Long, length As Long, owner As Object)
        Dim item As TimeConversion.ScanBuffer = TimeConversion.ScanBuffer.Pool.Rent()
        item.Kind = kind
        item.Index = source.DeviceIndex
        item.Source = source.Device
        item.Data = BufferPool.RentBuffer(CInt(length))
        item.Length = length
        ' Stored as an absolute device offset, while offset itself is relative to the source
        ' buffer.
        item.Offset = source.LastOffset + offset
        item.Owner = owner

        ' Example: BytesWritten 4096, offset 4000, length 200 ends at 4200. That is past the
        ' buffered data, so it is read from the device and the flush flag for that device is set.
        If offset + item.Length <= source.BytesWritten Then
            Array.Copy(source.Buffer, offset, item.Data, 0L, item.Length)
        Else
            source.Device.QueueRead(item.Offset, item.Length, item.Data, 0L)
            GetHost()._needsFlush(source.DeviceIndex) = True
        End If
        ' The queue is chosen first by status code and then by this device's queue index.
        GetHost()._currentQueues(CInt(GetStatusCode()))(GetDepth()).Add(item)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Sub RecordMetric(level As String, message As String, value As Double)
        GetHost().ReportProgress(level, message, value)
    End Sub

    ''' <summary>
    ''' When the first name is in SeenNames, the tree is left unchanged. Otherwise, if the second
    ''' name is seen, or the root holds exactly one subfolder and no files, grandchildren and child
    ''' files move up into the root and the children are dropped. In every other case only empty
    ''' direct subfolders are removed.
    ''' </summary>
    Protected Sub FlattenTree()
        Dim key As String = StringResolver.Lookup(-2108050104)
        Dim seen As Boolean = False
        SyncLock LogHelper.Logger
            seen = LogHelper.SeenNames.Contains(key.ToLowerInvariant())
        End SyncLock

        If Not seen Then
            Dim root As Views.FolderNode = GetRoot()
            key = StringResolver.Lookup(-2108050139)
            seen = False
            SyncLock LogHelper.Logger
                seen = LogHelper.SeenNames.Contains(key.ToLowerInvariant())
            End SyncLock

            If Not seen AndAlso (Not (root.Subdirs.Count = 1) Or root.Files.Count <> 0) Then
                Dim i As Integer = 0
                ' The index advances only when nothing was removed, so the entry that shifts into
                ' place is still checked.
                Do While i < root.Subdirs.Count
                    If root.Subdirs(i).Subdirs.Count = 0 AndAlso root.Subdirs(i).Files.Count = 0 Then
                        root.Subdirs.RemoveAt(i)
                    Else
                        i += 1
                    End If
                Loop
                Return
            End If

            ' A snapshot is needed because root.Subdirs is cleared and rebuilt in the loop below.
            Dim children As Views.FolderNode() = root.Subdirs.ToArray()
            root.Subdirs.Clear()

            For Each child As Views.FolderNode In children
                For j As Integer = 0 To child.Subdirs.Count - 1
                    Dim subdir As Views.FolderNode = child.Subdirs(j)
                    subdir.SetParent(root)
                    root.Subdirs.Add(subdir)
                Next

                For k As Integer = 0 To child.Files.Count - 1
                    Dim file As Views.ArchiveFolder = child.Files(k)
                    file.SetParent(root)
                    root.Files.Add(file)
                Next
            Next
        End If
    End Sub

    Protected Sub RecordLength(length As Long)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108050125), GetName(), length, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        GetHost().RecordProcessed(GetName(), length)
    End Sub

    ''' <summary>
    ''' Depth first, with subfolders handled before the files of the same folder. The visitor runs
    ''' only for files.
    ''' </summary>
    Private Sub VisitTree(folder As Views.FolderNode, visitor As TreeVisitor, state As Object)
        For i As Integer = 0 To folder.Subdirs.Count - 1
            VisitTree(folder.Subdirs(i), visitor, state)
        Next
        For j As Integer = 0 To folder.Files.Count - 1
            visitor.Invoke(folder, folder.Files(j), Me, state)
        Next
    End Sub

    Friend Sub LogStatus(status As TimeConversion.ScanStatus)
        ' The lock is shared by all devices, so the two lines from one call stay adjacent in the
        ' log.
        SyncLock SharedLock
            TraceLog.LogMessage(StringResolver.Lookup(-2108049947), CObj(GetName()), CObj(status), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            TraceLog.LogMessage(StringResolver.Lookup(-2108049925), CObj(BlockCache.Count), CObj(ChunkCache.Count), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End SyncLock
    End Sub

    Private Delegate Sub TreeVisitor(folder As Views.FolderNode, item As Views.ArchiveFolder, device As StorageDevice, state As Object)
    Public Delegate Sub IdleHandler()

    ''' <summary>
    ''' A stage's own verdict on a found version, which the media check takes as it is.
    ''' </summary>
    Friend Enum ItemStatus
        Unknown
        Good
        Bad
        MissingBtrfsChunk
    End Enum
End Class
