''' <summary>
''' Reads the directories of a TIFF file (tags, strips, sub-directories and the furthest offset
''' they reach) without decoding image data.
''' </summary>
Friend NotInheritable Class HeaderParser
    Inherits TiffDirectoryReader

    Protected Overrides Sub AdvanceState(ByVal directory As ImageDirectory, ByRef state As ReadState, ByRef codec As CodecBase)
        state = ReadState.None
        codec = Nothing
    End Sub

    Friend Overrides Function Clone() As CodecBase
        Dim copy As New HeaderParser()
        CopyStateTo(copy)
        Return copy
    End Function
End Class
