''' <summary>
''' The decoders CodecBase.Create makes, and the modes they run in.
''' </summary>
Friend NotInheritable Class Codecs
    Friend Enum CodecKind
        Jpeg
    End Enum
End Class

''' <summary>Transformed lossless data holds colour differences that are turned back to RGB.</summary>
Friend Enum DecodeMode
    Standard
    Transformed
End Enum

Friend Enum EntropyMode
    None
    Huffman
    Lossless
End Enum

''' <summary>Progress of a TIFF directory: None when it holds nothing to decode.</summary>
Friend Enum ReadState
    None
    NotProcessed
End Enum
