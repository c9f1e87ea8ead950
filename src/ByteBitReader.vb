''' <summary>
''' Bit reader over a small byte array with no stuffed bytes. HuffmanDecoder rents one from Pool to
''' probe its codes.
''' </summary>
Friend NotInheritable Class ByteBitReader
    Inherits BitReader2
    Implements IResettable, CacheItem

    Friend Shared Pool As New ObjectPool(Of ByteBitReader)("ByteBitReader")

    ''' <summary>Starts reading data from its first bit.</summary>
    Friend Sub Load(data As Byte())
        Me.Data = data
        BytePosition = 0
        Reset()
    End Sub

    Private Sub Clear() Implements IResettable.Reset
        Load(Nothing)
    End Sub

    Private Sub Prepare() Implements IResettable.RefreshFromPool
    End Sub

    Private Function EstimatedSize() As Long Implements CacheItem.GetByteSize
        Return 64L
    End Function
End Class
