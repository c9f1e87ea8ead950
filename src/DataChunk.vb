''' <summary>
''' A buffer segment with a stream position, a start offset and a length.
''' </summary>
Friend NotInheritable Class DataChunk
    Inherits Segment

    ''' <summary>
    ''' Position in the stream.
    ''' </summary>
    Private _streamPosition As Int64

    ''' <summary>
    ''' Byte buffer.
    ''' </summary>
    Private ReadOnly _bytebuffer As Byte()

    ''' <summary>
    ''' Char buffer.
    ''' </summary>
    Private ReadOnly _charBuffer As Char()

    ''' <summary>
    ''' Offset within the buffer.
    ''' </summary>
    Private _offset As Int32

    ''' <summary>
    ''' Number of units.
    ''' </summary>
    Private _count As Int32

    ''' <summary>
    ''' Initialize a new instance over a byte buffer.
    ''' </summary>
    ''' <param name="streamPosition">Initial stream position.</param>
    ''' <param name="buffer">Byte buffer.</param>
    ''' <param name="offset">Offset within the buffer.</param>
    ''' <param name="count">Number of units.</param>
    Friend Sub New(streamPosition As Int64, buffer As Byte(), offset As Int32, count As Int32)
        _streamPosition = streamPosition
        _bytebuffer = buffer
        _offset = offset
        _count = count
    End Sub

    ''' <summary>
    ''' Initialize a new instance over a character buffer.
    ''' </summary>
    ''' <param name="streamPosition">Initial stream position.</param>
    ''' <param name="buffer">Character buffer.</param>
    ''' <param name="offset">Offset within the buffer.</param>
    ''' <param name="count">Number of units.</param>
    Friend Sub New(streamPosition As Int64, buffer As Char(), offset As Int32, count As Int32)
        _streamPosition = streamPosition
        _charBuffer = buffer
        _offset = offset
        _count = count
    End Sub

    ''' <summary>
    ''' Gets the position in the stream.
    ''' </summary>
    ''' <returns>The position in the stream.</returns>
    Public Function GetPosition() As Int64
        ' Position is 64-bit so chunks can sit beyond 2 GB in the stream, while offset and count
        ' stay within one array.
        Return _streamPosition
    End Function

    ''' <summary>
    ''' Updates the position in the stream.
    ''' </summary>
    ''' <param name="position">The new position.</param>
    Public Sub SetPosition(position As Int64)
        _streamPosition = position
    End Sub

    ''' <summary>
    ''' Gets the byte buffer.
    ''' </summary>
    ''' <returns>The byte buffer.</returns>
    Public Function GetBytes() As Byte()
        Return _bytebuffer
    End Function

    ''' <summary>
    ''' Gets the character buffer.
    ''' </summary>
    ''' <returns>The character buffer.</returns>
    Public Function GetChars() As Char()
        Return _charBuffer
    End Function

    ''' <summary>
    ''' Gets the offset within the buffer.
    ''' </summary>
    ''' <returns>The offset within the buffer.</returns>
    Public Function GetStart() As Int32
        Return _offset
    End Function

    ''' <summary>
    ''' Sets the offset within the buffer.
    ''' </summary>
    ''' <param name="offset">The new offset within the buffer.</param>
    Public Sub SetStart(offset As Int32)
        _offset = offset
    End Sub

    ''' <summary>
    ''' Gets the number of units.
    ''' </summary>
    ''' <returns>The number of units.</returns>
    Public Function GetLength() As Int32
        Return _count
    End Function

    ''' <summary>
    ''' Sets the number of units.
    ''' </summary>
    ''' <param name="value">The new count.</param>
    Public Sub SetLength(value As Int32)
        _count = value
    End Sub
End Class
