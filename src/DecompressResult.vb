''' <summary>
''' Result of LzDecoder.Decompress: the output was filled, the input ran out first, or the data
''' was bad (a back-reference outside the output, or an exception).
''' </summary>
Friend Enum DecompressResult
    Complete = 0
    InputEnded = 1
    Failed = 3
End Enum
