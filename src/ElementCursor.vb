Friend MustInherit Class ElementCursor(Of T As Structure)
    Inherits Device

    Private _position As Long

    Public MustOverride Function CreateCursor() As ElementCursor(Of T)

    Protected Sub New(session As HandleSession, options As DeviceOptions)
        MyBase.New(session, options)
    End Sub

    Public Function GetPosition() As Long
        Return _position
    End Function

    Private Sub SetPosition(value As Long)
        _position = value
    End Sub

    Protected Sub SeekElements(offset As Long)
        SelectHandle(GetCurrentHandle().Value)
        SetOffset(offset)
        ' Position counts whole elements of T. Offset 24 with an 8-byte T gives 3, and a partial
        ' element is truncated.
        SetPosition(GetOffset() \ PlatformHelper.GetMarshalSize(Of T)())
    End Sub

    ''' <summary>
    ''' Here position is taken as given and is not derived from offset.
    ''' </summary>
    Protected Sub Seek(offset As Long, position As Long)
        SelectHandle(GetCurrentHandle().Value)
        SetOffset(offset)
        SetPosition(position)
    End Sub
End Class
