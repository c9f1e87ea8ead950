Namespace Views
''' <summary>
''' A found file: one or more versions (FileEntry), as a stage found them. Reading a version goes
''' BeginRead, PrepareRead, then ReadData or ReadBlock as often as needed, then EndRead; each is
''' passed the stage that found the file. Subclasses do the work in OpenCore, LoadCore, ReadCore,
''' QueryCore and CloseCore. Open and load run once per version however many readers share it;
''' the last EndRead closes it.
''' </summary>
Friend MustInherit Class ArchiveFolder
    Inherits GroupNode

    Private _openCounts As Dictionary(Of Integer, Integer)
    Private _loaded As HashSet(Of Integer)
    Private _isExpanded As Boolean

    Public Sub New(ByVal owner As Object)
        MyBase.New(owner)
    End Sub

    Friend MustOverride Function GetEntryCount() As Integer
    Friend MustOverride Function GetEntry(ByVal index As Integer) As FileEntry
    Friend MustOverride Function IndexOfEntry(ByVal entry As FileEntry) As Integer
    Friend MustOverride Sub RemoveEntry(ByVal index As Integer)
    Public MustOverride Property ExtraVersions As List(Of FileEntry)

    Protected MustOverride Sub OpenCore(ByVal owner As Object, ByVal index As Integer)
    Protected MustOverride Sub LoadCore(ByVal owner As Object, ByVal index As Integer)
    Protected MustOverride Sub ReadCore(ByVal owner As Object, ByVal position As Long, ByVal count As Long, ByVal buffer As Byte(), ByVal offset As Long, ByVal index As Integer)
    Protected MustOverride Sub CloseCore(ByVal owner As Object, ByVal index As Integer)

    ''' <summary>
    ''' Reads like ReadCore and tells how much of the range no found data covered.
    ''' </summary>
    Friend Overridable Function QueryCore(ByVal owner As Object, ByVal position As Long, ByVal count As Long, ByVal buffer As Byte(), ByVal offset As Long, ByVal index As Integer) As SelectionState
        ReadCore(owner, position, count, buffer, offset, index)
        Return New SelectionState()
    End Function

    ''' <summary>
    ''' A stage that keeps its own verdict on a version returns it here; Unknown lets the checker
    ''' read the file.
    ''' </summary>
    Friend Overridable Function GetCheckStatus(ByVal device As StorageDevice, ByVal index As Integer) As StorageDevice.ItemStatus
        Return StorageDevice.ItemStatus.Unknown
    End Function

    ''' <summary>
    ''' True when the file is to be checked whatever its extension.
    ''' </summary>
    Friend Overridable Function ForceCheck() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The licence level that saving or copying this file needs: the level of the stage that found it.
    ''' </summary>
    Friend Function GetAccessLevel() As AccessChecks.AccessLevel
        Return CType(CType(GetTag(), StorageDevice).GetDeviceStatus(), AccessChecks.AccessLevel)
    End Function

    ''' <summary>
    ''' The extension without its dot, or an empty string.
    ''' </summary>
    Friend Function GetExtension() As String
        Return IO.Path.GetExtension(GetName()).TrimStart("."c)
    End Function

    Friend Function GetTimestamp() As Long
        Return GetEntry(0).GetModifyTime()
    End Function

    Friend Sub SetCreateTime(ByVal ticks As Long)
        GetEntry(0).SetCreateTime(ticks)
    End Sub

    Friend Sub SetModifyTime(ByVal ticks As Long)
        GetEntry(0).SetModifyTime(ticks)
    End Sub

    Public Property IsExpanded As Boolean
        Get
            Return _isExpanded
        End Get
        Set(value As Boolean)
            If _isExpanded <> value Then
                _isExpanded = value
                If IsModified() Then RaisePropertyChanged("IsExpanded")
            End If
        End Set
    End Property

#Region "Reading"
    Friend Sub BeginRead(ByVal owner As Object, ByVal index As Integer)
        SyncLock Me
            If _openCounts Is Nothing Then _openCounts = New Dictionary(Of Integer, Integer)
            Dim count As Integer = 0
            _openCounts.TryGetValue(index, count)
            _openCounts(index) = count + 1
            If count = 0 Then OpenCore(owner, index)
        End SyncLock
    End Sub

    Friend Sub PrepareRead(ByVal owner As Object, ByVal index As Integer)
        SyncLock Me
            If _loaded Is Nothing Then _loaded = New HashSet(Of Integer)
            If _loaded.Add(index) Then LoadCore(owner, index)
        End SyncLock
    End Sub

    Friend Sub ReadData(ByVal owner As Object, ByVal position As Long, ByVal count As Long, ByVal buffer As Byte(), ByVal offset As Long, ByVal index As Integer)
        SyncLock Me
            ReadCore(owner, position, count, buffer, offset, index)
        End SyncLock
    End Sub

    Friend Function ReadBlock(ByVal owner As Object, ByVal position As Long, ByVal count As Long, ByVal buffer As Byte(), ByVal offset As Long, ByVal index As Integer) As SelectionState
        SyncLock Me
            Return QueryCore(owner, position, count, buffer, offset, index)
        End SyncLock
    End Function

    ''' <summary>
    ''' An EndRead without its BeginRead throws KeyNotFoundException.
    ''' </summary>
    Friend Sub EndRead(ByVal owner As Object, ByVal index As Integer)
        SyncLock Me
            Dim count As Integer = _openCounts(index) - 1
            If count > 0 Then
                _openCounts(index) = count
                Return
            End If
            _openCounts.Remove(index)
            If _loaded IsNot Nothing Then _loaded.Remove(index)
            CloseCore(owner, index)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Cuts position and count to 0..length and moves offset by the same amount; when anything was
    ''' cut, the whole requested range is first filled with FillPattern (or zeros). Returns False
    ''' when nothing is left to read. Example: length 100, position -10, count 30 gives position 0,
    ''' count 20, offset +10.
    ''' </summary>
    Protected Shared Function ClipRange(ByVal length As Long, ByRef position As Long, ByRef count As Long, ByRef offset As Long, ByVal buffer As Byte()) As Boolean
        Dim fillOffset As Long = offset
        Dim fillCount As Long = count
        Dim clipped As Boolean = False
        If position < 0 Then
            count += position
            offset -= position
            position = 0
            clipped = True
        End If
        If position + count > length Then
            count = length - position
            clipped = True
        End If
        If clipped Then Fill(buffer, fillOffset, fillCount)
        Return count > 0
    End Function

    Private Shared Sub Fill(ByVal buffer As Byte(), ByVal offset As Long, ByVal count As Long)
        Dim pattern As Byte() = FillPattern.Pattern
        If pattern Is Nothing OrElse pattern.Length = 0 Then
            Array.Clear(buffer, CInt(offset), CInt(count))
            Return
        End If
        For i As Long = 0 To count - 1
            buffer(CInt(offset + i)) = pattern(CInt(i Mod pattern.Length))
        Next
    End Sub

    ''' <summary>
    ''' Reads position..position+count of a file laid out by ranges. Each range maps Length blocks
    ''' from logical block Offset onto disk block Address; a block is blockSize bytes and disk
    ''' block 0 starts at baseOffset. A range with a negative address holds no data and reads as
    ''' zeros; bytes that no range covers get the fill pattern. cursor is scratch for the search.
    ''' When state is given, it counts the bytes that did not come from the disk.
    ''' </summary>
    Friend Shared Sub CopyRanges(ByVal ranges As EntryList, ByVal reader As StorageDevice2, ByVal blockSize As Long, ByVal baseOffset As Long, ByVal position As Long, ByVal count As Long, ByVal buffer As Byte(), ByVal offset As Long, ByVal cursor As EntryList.RangeEntry, ByVal state As SelectionState)
        If blockSize = 0 OrElse count <= 0 Then Return
        While count > 0
            cursor.Offset = position \ blockSize
            Dim index As Integer = ranges.BinarySearch(cursor)
            ' The complement of a miss is the insertion point; the range before it is the last one
            ' starting at or before the block.
            If index < 0 Then index = (Not index) - 1
            Dim chunk As Long = 0
            Dim within As Long = 0
            If index >= 0 Then
                within = position - ranges(index).Offset * blockSize
                chunk = Math.Min(ranges(index).GetLength() * blockSize - within, count)
            End If
            If chunk <= 0 Then
                ' No range covers the block: the pattern runs up to the next range, or to the end.
                chunk = count
                If index + 1 < ranges.Count Then chunk = Math.Min(count, ranges(index + 1).Offset * blockSize - position)
                Fill(buffer, offset, chunk)
                If state IsNot Nothing Then state.MissingBytes += chunk
            ElseIf ranges(index).Address < 0 Then
                Array.Clear(buffer, CInt(offset), CInt(chunk))
                If state IsNot Nothing Then state.MissingBytes += chunk
            Else
                reader.TryReadCached(ranges(index).Address * blockSize + baseOffset + within, buffer, chunk, CInt(offset), 0)
            End If
            offset += chunk
            position += chunk
            count -= chunk
        End While
    End Sub

    Protected Shared Function GetRangeState(ByVal ranges As EntryList, ByVal reader As StorageDevice2, ByVal blockSize As Long, ByVal baseOffset As Long, ByVal position As Long, ByVal count As Long, ByVal buffer As Byte(), ByVal offset As Long, ByVal index As Integer, ByVal cursor As EntryList.RangeEntry) As SelectionState
        Dim state As New SelectionState()
        CopyRanges(ranges, reader, blockSize, baseOffset, position, count, buffer, offset, cursor, state)
        Return state
    End Function

    ''' <summary>
    ''' What a block read found: how many of its bytes no found data covered.
    ''' </summary>
    Friend NotInheritable Class SelectionState
        Friend MissingBytes As Long
    End Class
#End Region

#Region "Check state"
    Public Overrides Property IsChecked As Boolean?
        Get
            Return CheckState
        End Get
        Set(value As Boolean?)
            SetChecked(value)
        End Set
    End Property

    ''' <summary>
    ''' Every version takes the value; the versions do not report back while this runs.
    ''' </summary>
    Friend Overrides Sub SetChecked(ByVal value As Boolean?)
        If Not value.HasValue Then Throw New InvalidOperationException()
        If value.Equals(CheckState) Then Return
        Dim previous As Boolean? = CheckState
        CheckedCount = If(value.Value, GetEntryCount(), 0)
        UncheckedCount = If(value.Value, 0, GetEntryCount())
        PartialCount = 0
        CheckedFlag = value.Value
        ViewItemBase.Counter += 1
        For i As Integer = 0 To GetEntryCount() - 1
            GetEntry(i).IsChecked = value
        Next
        ViewItemBase.Counter -= 1
        CheckState = value
        If GetParent() IsNot Nothing AndAlso ViewItemBase.Counter = 0 Then GetParent().ChangeCheckedState(previous, value)
        If IsModified() Then RaisePropertyChanged("IsChecked")
    End Sub

    Friend Sub ResetState()
        For i As Integer = 0 To GetEntryCount() - 1
            GetEntry(i).ResetChecked()
        Next
        UncheckedCount = GetEntryCount()
        CheckedCount = 0
        PartialCount = 0
        CheckState = False
        CheckedFlag = False
    End Sub

    ''' <summary>
    ''' True while the file is shown in a list, so that its changes are raised to the view.
    ''' </summary>
    Friend Sub SetState(ByVal shown As Boolean)
        SetModified(shown)
        For i As Integer = 0 To GetEntryCount() - 1
            GetEntry(i).UpdateChecked(shown)
        Next
    End Sub
#End Region

End Class
End Namespace
