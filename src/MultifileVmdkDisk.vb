' Presents several extent files, listed in a text descriptor, as one contiguous disk. AttachChild
' reads the descriptor and opens each extent as a SparseImageStream in parallel. It fills three
' parallel lists with the extent objects, their lengths and their start offsets in bytes. Reads
' and readability checks walk those lists to map a disk offset to an extent and split a request at
' extent boundaries. Size and detection key are built by summing or joining per-extent values, and
' Initialize calls each extent's Initialize and empties the lists, as the failure path of
' AttachChild also does.
Imports System.IO

Friend NotInheritable Class MultifileVmdkDisk
    Inherits VirtualDiskBase

    ''' <summary>
    ''' The three lists share indexes: entry i of each describes the same extent. Entries follow
    ''' descriptor order, which is also the order in which extents lie end to end on the disk.
    ''' </summary>
    Private _FilePathes As New List(Of StorageDevice2)
    Private _FileLengths As New List(Of Long)
    Private _FileOffsets As New List(Of Long)
    Private _filePath As String = StringResolver.Lookup(-2108122572)
    ''' <summary>
    ''' These are fixed values, so format detection always reports True and IsDamaged always reports
    ''' False.
    ''' </summary>
    Private _isMultifile As Boolean = True
    Private _diskStyle As StorageDevice2.DiskKind = StorageDevice2.DiskKind.MultifileVmdk
    Private _isMultifileCusum As Boolean = False
    Public Overrides Property DisplayName As String
        Get
            Return String.Format(StringResolver.Lookup(-2108122623), _deviceId)
        End Get
        Set(value As String)
            ' DisplayName is built from _deviceId, so assigning it is rejected.
            Throw New InvalidOperationException
        End Set
    End Property
    Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
        Return _filePath
    End Function
    Friend Overrides Function GetDetectionKey() As String
        Dim result As String = StringResolver.Lookup(-2108122605)
        ' Each extent adds its size and its own detection key, so changing, resizing or reordering
        ' any extent changes the result.
        For i = 0 To _FilePathes.Count - 1
            result &= String.Format(StringResolver.Lookup(-2108081228), _FilePathes(i).GetSize(), _FilePathes(i).GetDetectionKey())
        Next
        Return result
    End Function
    Friend Overrides Function IsFormatDetected() As Boolean
        Return _isMultifile
    End Function
    Friend Overrides Function GetSize() As Long
        Dim size As Long = 0
        For i = 0 To _FilePathes.Count - 1
            size += _FilePathes(i).GetSize()
        Next
        Return size
    End Function
    Friend Overrides Function GetWindowSize() As Long
        Dim size As Long = 0
        For i = 0 To _FilePathes.Count - 1
            size += _FilePathes(i).GetWindowSize()
        Next
        Return size
    End Function
    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return _diskStyle
    End Function
    Friend Overrides Function IsDamaged() As Boolean
        Return _isMultifileCusum
    End Function
    Friend Overrides Sub AttachChild(sourcePath As String, accessMode As StorageDevice2.AccessMode, accessMode2 As StorageDevice2.AccessMode2, size As Long, parent As StorageDevice2)
        Dim lineString As String
        _FilePathes.Clear()
        _FileLengths.Clear()
        _FileOffsets.Clear()
        _deviceId = sourcePath
        Dim sourceFile As New FileInfo(_deviceId)
        ' A descriptor larger than 1 MiB (1,048,576 bytes) is rejected before the whole file is
        ' read into memory.
        If sourceFile.Length > 1024 * 1024 Then
            Throw New Helpers.DataException(StringResolver.Lookup(-2108122398))
        End If

        Dim lines = File.ReadAllLines(sourcePath)
        Dim lines_i = New List(Of String)

        For i = 0 To lines.Length - 1
            lineString = lines(i)
            lineString = lineString.Trim
            ' A line counts as an extent line only if, after trimming, it is longer than five
            ' characters and its first three characters match the looked-up prefix. Every other
            ' line is skipped.
            If lineString.Length > 5 Then
                If lineString.Substring(0, 3) = StringResolver.Lookup(-2108122412) Then
                    lines_i.Add(lineString)
                    ' Placeholder entries give each list its final length here. The parallel loop
                    ' below then only replaces items by index, so no list changes structure while
                    ' several threads write to it.
                    _FilePathes.Add(Nothing)
                    _FileLengths.Add(0)
                    _FileOffsets.Add(0)
                End If
            End If
        Next
        ' A descriptor with no extent line is treated as an error, not as an empty disk.
        If lines_i.Count = 0 Then
            Throw New Helpers.DataException(StringResolver.Lookup(-2108122402))
        End If

        Try
            Parallel.For(0, _FilePathes.Count,
             Sub(index)
                 ' Fields are split on runs of spaces. Field 1 is the extent size in 512-byte
                 ' sectors, field 2 must match a looked-up value, field 3 is the extent file name,
                 ' and the optional field 4 is a start offset in sectors.
                 Dim fields = lines_i.Item(index).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

                 Dim fileSize As Long = CLng(fields(1))
                 If Not fields(2) = StringResolver.Lookup(-2108122498) Then
                     Throw New Helpers.DataException(StringResolver.Lookup(-2108122557))
                 End If
                 Dim startOffSet As Long = 0
                 If fields.Length >= 5 Then
                     startOffSet = CLng(fields(4))
                 End If

                 ' For example, a size field of 2048 gives 2048 * 512 = 1,048,576 bytes, and an
                 ' offset field of 8 gives 4,096 bytes.
                 _FileLengths.Item(index) = fileSize * 512
                 _FileOffsets.Item(index) = startOffSet * 512
                 Dim item = New SparseImageStream
                 ' A looked-up substring is removed from the name, which is then resolved against
                 ' the descriptor's directory and checked by ResolveExtentPath before the extent
                 ' is attached.
                 DirectCast(item, MappedFileSource).AttachChild(ResolveExtentPath(Path.GetDirectoryName(Me._deviceId) & StringResolver.Lookup(-2108087127), fields(3).Replace(StringResolver.Lookup(-2108072355), String.Empty)), 0, 0, -1, Nothing)
                 _FilePathes.Item(index) = item
             End Sub)
        Catch
            For res = 0 To _FilePathes.Count - 1
                _FilePathes.Item(res)?.Initialize()
            Next
            _FilePathes.Clear()
            _FileLengths.Clear()
            _FileOffsets.Clear()
            Throw
        End Try

        Return
    End Sub
    ''' <summary>
    ''' Rejects a name that, once made absolute, falls outside the base directory. The separator
    ''' added to the base stops a sibling folder whose name merely begins with the same text from
    ''' passing. The combined path is returned, not the absolute one.
    ''' </summary>
    Private Shared Function ResolveExtentPath(prefix As String, name As String) As String
        Dim baseFull As String = Path.GetFullPath(prefix)
        If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseFull &= Path.DirectorySeparatorChar
        End If
        Dim combined As String = prefix & name
        Dim full As String = Path.GetFullPath(combined)
        If Not full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
            Throw New Helpers.DataException(StringResolver.Lookup(-2108122557))
        End If
        Return combined
    End Function
    ''' <summary>
    ''' This calls Initialize on every slot directly, so it expects each slot to hold an attached
    ''' extent.
    ''' </summary>
    Friend Overrides Sub Initialize()
        For res = 0 To _FilePathes.Count - 1
            _FilePathes.Item(res).Initialize()
        Next
        _FilePathes.Clear()
        _FileLengths.Clear()
        _FileOffsets.Clear()
    End Sub
    Friend Overrides Sub Refresh()
    End Sub
    ''' <summary>
    ''' Returns True only when every piece of the range is reported unreadable by its extent or lies
    ''' past the last extent. The first readable piece returns False at once, and a length of zero
    ''' returns True.
    ''' </summary>
    Friend Overrides Function IsRangeUnreadable(offset As Long, length As Long) As Boolean
        Dim diskOffset As Long
        Dim sumSectionOffset As Long
        While length > 0
            diskOffset = 0
            Dim diskIndex As Integer = 0
            ' Each piece's extent is found by a linear scan from the start. With lengths of 1 MiB
            ' and 2 MiB, offset 1,572,864 is not below 1,048,576, so the scan moves to index 1,
            ' where it is below 3,145,728. The extent-relative offset is 524,288, plus that
            ' extent's start offset.
            While diskIndex < _FilePathes.Count
                If offset < diskOffset + _FileLengths.Item(diskIndex) Then Exit While
                diskOffset += _FileLengths.Item(diskIndex)
                diskIndex += 1
            End While
            If diskIndex >= _FilePathes.Count Then
                Return True
            End If
            sumSectionOffset = offset - diskOffset
            ' A piece never runs past the end of its extent; the rest of the range is handled by
            ' the next pass at the next extent.
            Dim currentSectorLen As Long = Math.Min(length, _FileLengths.Item(diskIndex) - sumSectionOffset)
            If Not _FilePathes.Item(diskIndex).IsRangeUnreadable(sumSectionOffset + _FileOffsets.Item(diskIndex), currentSectorLen) Then
                Return False
            End If
            length -= currentSectorLen
            offset += currentSectorLen
        End While
        Return True
    End Function
    ''' <summary>
    ''' TryReadFull must pass before anything is read. The range must lie inside the extents: past
    ''' the end, diskIndex equals the extent count and Item throws ArgumentOutOfRangeException.
    ''' Every extent's part is read even after one fails; the result is False if any failed.
    ''' </summary>
    Protected Overrides Function TryReadAt(offset As Long, buffer() As Byte, length As Long, start As Integer, index As Integer) As Boolean
        Dim diskIndex As Integer
        Dim diskOffset As Long
        Dim sumSectionOffset As Long
        If Not TryReadFull(offset, buffer, length, start, 0) Then
            Return False
        End If
        ' The requested length is saved because the loop consumes length, and the byte counter
        ' grows by the full request.
        Dim reqlen = length
        Dim result As Boolean = True
        Dim clock As New UptimeClock()
        While length > 0
            diskOffset = 0
            diskIndex = 0
            While diskIndex < _FilePathes.Count
                If offset < diskOffset + _FileLengths.Item(diskIndex) Then Exit While
                diskOffset += _FileLengths.Item(diskIndex)
                diskIndex += 1
            End While
            sumSectionOffset = offset - diskOffset
            Dim currentSectorLen As Long = Math.Min(length, _FileLengths.Item(diskIndex) - sumSectionOffset)
            If Not _FilePathes.Item(diskIndex).TryReadCached(sumSectionOffset + _FileOffsets.Item(diskIndex), buffer, currentSectorLen, start, index) Then
                result = False
            End If
            length -= currentSectorLen
            offset += currentSectorLen
            ' start moves forward with each piece, so consecutive extents fill the buffer one
            ' after another.
            start = CInt(start + currentSectorLen)
        End While
        Threading.Interlocked.Add(_bytesTransferred, reqlen)
        RecordElapsed(clock.Elapsed)
        Return result
    End Function
    Friend Overrides Function TryReadRaw(offset As Long, buffer() As Byte, length As Long, start As Integer, index As Integer) As Boolean
        ' This disk does not offer raw reads; callers get NotSupportedException.
        Throw New NotSupportedException()
    End Function
    Friend Overrides Function IsReady() As Boolean
        Return True
    End Function
End Class
