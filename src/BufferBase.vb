''' <summary>
''' Byte-addressed view of a file that reads it one segment of the given capacity at a time through
''' ReadSegment. Bytes handed to the constructor (count bytes from start, standing at file offset
''' position) are served without reading. Segment buffers are kept per name for the next reader
''' until ReleaseBuffers.
''' </summary>
Friend MustInherit Class BufferBase
    Implements IDisposable

    Private Shared ReadOnly FreeBuffers As New Dictionary(Of String, Stack(Of Byte()))

    Protected BufferData As Byte()
    Private ReadOnly _name As String
    Private ReadOnly _capacity As Long
    Private _segmentStart As Long = -1
    Private ReadOnly _data As Byte()
    Private ReadOnly _dataStart As Long
    Private ReadOnly _dataCount As Long
    Private ReadOnly _dataPosition As Long

    Protected Sub New(name As String, capacity As Long)
        Me.New(name, capacity, Nothing, 0, 0, 0)
    End Sub

    Protected Sub New(name As String, capacity As Long, data As Byte(), start As Long, count As Long, position As Long)
        _name = name
        _capacity = capacity
        _data = data
        _dataStart = start
        _dataCount = count
        _dataPosition = position
        SyncLock FreeBuffers
            Dim free As Stack(Of Byte()) = Nothing
            If FreeBuffers.TryGetValue(name, free) AndAlso free.Count > 0 AndAlso free.Peek().Length = capacity Then BufferData = free.Pop()
        End SyncLock
        If BufferData Is Nothing Then BufferData = New Byte(CInt(capacity) - 1) {}
    End Sub

    ''' <summary>Fills BufferData with length bytes of the file from offset.</summary>
    Protected MustOverride Sub ReadSegment(offset As Long, length As Long)

    Default Friend ReadOnly Property Item(offset As Long) As Byte
        Get
            If _data IsNot Nothing AndAlso offset >= _dataPosition AndAlso offset < _dataPosition + _dataCount Then
                Return _data(CInt(_dataStart + offset - _dataPosition))
            End If
            Dim segment As Long = offset - offset Mod _capacity
            If segment <> _segmentStart Then
                ReadSegment(segment, _capacity)
                _segmentStart = segment
            End If
            Return BufferData(CInt(offset - segment))
        End Get
    End Property

    Friend Function ReadUInt32BigEndian(offset As Long) As UInteger
        Return CUInt(Item(offset)) << 24 Or CUInt(Item(offset + 1)) << 16 Or CUInt(Item(offset + 2)) << 8 Or Item(offset + 3)
    End Function

    Friend Function ReadUInt32LittleEndian(offset As Long) As UInteger
        Return Item(offset) Or CUInt(Item(offset + 1)) << 8 Or CUInt(Item(offset + 2)) << 16 Or CUInt(Item(offset + 3)) << 24
    End Function

    ''' <summary>Drops the kept segment buffers, at the end of a scan.</summary>
    Friend Shared Sub ReleaseBuffers()
        SyncLock FreeBuffers
            FreeBuffers.Clear()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If BufferData Is Nothing Then Return
        SyncLock FreeBuffers
            Dim free As Stack(Of Byte()) = Nothing
            If Not FreeBuffers.TryGetValue(_name, free) Then
                free = New Stack(Of Byte())()
                FreeBuffers(_name) = free
            End If
            free.Push(BufferData)
        End SyncLock
        BufferData = Nothing
    End Sub
End Class
