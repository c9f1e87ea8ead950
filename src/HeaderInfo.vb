''' <summary>
''' Holds an id and a flag byte copied from a NativeMethods2.CacheInfo, taking Id from its mru field
''' and Flags from its mrv field.
''' </summary>
Friend NotInheritable Class HeaderInfo
    Public Id As Integer
    Public Flags As Byte

    Private Sub New(
        ByVal idValue As Integer,
        ByVal flagsValue As Byte)

        Me.Id = idValue
        Me.Flags = flagsValue
    End Sub

    Friend Sub New(ByVal info As NativeMethods2.CacheInfo)
        Me.New(info.mru, info.mrv)
    End Sub
End Class
