''' <summary>
''' Holds a descriptor's width, height, depth, offset, size and flags, which anyone can read but
''' only derived classes can set. Derived classes also get LoadCollection, which lists supported
''' image formats with the two-call OpenCL pattern on the session's native handle. Check throws on
''' any error code either call returns.
''' </summary>
Friend MustInherit Class BaseDescriptor
    Inherits Device

    Private _width As Integer
    Public Function GetWidth() As Integer
        Return _width
    End Function
    Protected Sub SetWidth(ByVal value As Integer)
        _width = value
    End Sub

    Private _height As Integer
    Public Function GetHeight() As Integer
        Return _height
    End Function
    Protected Sub SetHeight(ByVal value As Integer)
        _height = value
    End Sub

    Private _depth As Integer
    Public Function GetDepth() As Integer
        Return _depth
    End Function
    Protected Sub SetDepth(ByVal value As Integer)
        _depth = value
    End Sub

    Private _offset As Long
    Public Function GetOffset() As Long
        Return _offset
    End Function
    Protected Sub SetOffset(ByVal value As Long)
        _offset = value
    End Sub

    Private _size As Long
    Public Function GetSize() As Long
        Return _size
    End Function
    Protected Sub SetSize(ByVal value As Long)
        _size = value
    End Sub

    Private _flags As Integer
    Public Function GetFlags() As Integer
        Return _flags
    End Function
    Protected Sub SetFlags(ByVal value As Integer)
        _flags = value
    End Sub

    Protected Sub New(ByVal session As HandleSession, ByVal options As DeviceOptions)
        MyBase.New(session, options)
    End Sub

    Protected Shared Function LoadCollection(ByVal session As HandleSession, ByVal options As DeviceOptions, ByVal imageInfo As Info) _
        As ICollection(Of ReferencePair)

        Dim count As Integer

        ' The first call passes zero entries and no array, so the native side only writes the
        ' number of supported formats into count.
        Check.ThrowOnError(OpenClNative2.clGetSupportedImageFormats(session.GetHandle(), options, imageInfo, 0, Nothing, count))
        Dim arr(count - 1) As ReferencePair
        ' The second call fills arr. Count is passed both as capacity and as output, so it ends up
        ' holding the number of formats actually written.
        Check.ThrowOnError(
            OpenClNative2.clGetSupportedImageFormats(session.GetHandle(), options, imageInfo, count, arr, count))
        Return New ObjectModel.Collection(Of ReferencePair)(arr)
    End Function

End Class
