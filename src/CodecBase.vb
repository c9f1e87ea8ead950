''' <summary>
''' Base of the image decoders (JpegDecoder and the TIFF directory readers). A decoder reads its
''' entropy-coded input through BitReader2, records the position it reached, and can keep a copy of
''' its state as a checkpoint to resume from.
''' </summary>
Friend MustInherit Class CodecBase
    Inherits BitReader2

    ''' <summary>
    ''' How much of each decoded block is written to the frame. Validate writes nothing; it is used
    ''' without a frame to check that the data decodes.
    ''' </summary>
    Friend Enum DecodeFlags
        None = 0
        Full = 1
        FirstLine = 2
        Edges = 3
        Validate = 4
    End Enum

    Friend Enum DecodeStatus
        None = 0
        Ready = 1
    End Enum

    ''' <summary>Key of the shared pools and caches this decoder rents from.</summary>
    Friend _cacheKey As Long
    ''' <summary>Copy of the state taken before each decoded unit.</summary>
    Friend _checkpoint As CodecBase
    ''' <summary>Input position just past the decoded data.</summary>
    Friend _endPosition As Long
    ''' <summary>Input ranges the decode used.</summary>
    Friend UsedRanges As New IntervalSet()

    Friend Shared Function Create(kind As Codecs.CodecKind) As CodecBase
        Select Case kind
            Case Codecs.CodecKind.Jpeg
                Return New JpegDecoder(DecodeMode.Standard, 1)
            Case Else
                Throw New Helpers.EngineException()
        End Select
    End Function

    ''' <summary>The input, which the bit reader reads from.</summary>
    Protected Property _data As Byte()
        Get
            Return Data
        End Get
        Set(value As Byte())
            Data = value
        End Set
    End Property

    ''' <summary>The bit reader's byte position in the input.</summary>
    Protected Property _position As Integer
        Get
            Return BytePosition
        End Get
        Set(value As Integer)
            BytePosition = value
        End Set
    End Property

    Friend Overloads Overridable Sub CopyStateTo(target As CodecBase)
        MyBase.CopyStateTo(target)
        target._cacheKey = _cacheKey
        target._endPosition = _endPosition
    End Sub

    Friend MustOverride Function Clone() As CodecBase

    Friend MustOverride Function ReadHeaders(data As Byte(), offset As Long) As Long

    Friend MustOverride Function Decode(data As Byte(), offset As Long, image As Frame, limit As Long, keepCheckpoint As Boolean, flags As DecodeFlags) As Boolean

    Friend MustOverride Function ContinueDecode(data As Byte(), image As Frame, limit As Long, keepCheckpoint As Boolean, rows As Integer, flags As DecodeFlags) As Boolean

    ''' <summary>True once the data was decoded to its end without an error.</summary>
    Friend Overridable Function IsDecodable() As Boolean
        Return False
    End Function

    Friend Overridable Sub Release()
        If _checkpoint IsNot Nothing Then _checkpoint.Release()
        _checkpoint = Nothing
    End Sub

    Friend Overridable ReadOnly Property Status As DecodeStatus
        Get
            Return DecodeStatus.None
        End Get
    End Property

    Friend Overridable Function GetStatus() As DecodeStatus
        Return Status
    End Function

    Friend Overridable ReadOnly Property CurrentRestartMarker As Integer
        Get
            Return -1
        End Get
    End Property

    Friend Overridable Function GetDepth() As Integer
        Return -1
    End Function
End Class
