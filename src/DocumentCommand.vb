Imports System.IO

''' <summary>
''' A read-only stream over a device's bytes, which the hex viewer shows. Unreadable ranges read
''' as the device fills them.
''' </summary>
Friend NotInheritable Class DocumentCommand
    Inherits Stream

    Private ReadOnly _device As StorageDevice2
    Private _position As Long

    Friend Sub New(device As StorageDevice2)
        _device = device
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return _device.GetSize()
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return _position
        End Get
        Set(value As Long)
            _position = value
        End Set
    End Property

    ''' <summary>
    ''' Reads up to count bytes, fewer only at the end of the device.
    ''' </summary>
    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        count = CInt(Math.Max(0L, Math.Min(count, Length - _position)))
        If count = 0 Then Return 0
        _device.TryReadCached(_position, buffer, count, offset, 0)
        _position += count
        Return count
    End Function

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Select Case origin
            Case SeekOrigin.Current
                offset += _position
            Case SeekOrigin.End
                offset += Length
        End Select
        _position = offset
        Return _position
    End Function

    Public Overrides Sub Flush()
    End Sub

    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        Throw New NotSupportedException()
    End Sub

End Class
