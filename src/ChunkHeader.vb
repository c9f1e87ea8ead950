Friend NotInheritable Class ChunkHeader
    Inherits EntryBase

    Public Sub New()
    End Sub

    Public Overrides Function ToString() As String
        ' The format string must take seven arguments, in this order.
        Return String.Format(StringResolver.Lookup(-2108059084), Hash, Version, Label, Kind, Offset, Size, Checksum)
    End Function

    Friend Kind As Byte
    Friend Size As ULong
    Friend Offset As ULong
    Friend Checksum As ULong
End Class
