''' <summary>
''' Holds a column's ordinal and kind byte, filled either field by field or copied from a native
''' column-info value.
''' </summary>
Friend NotInheritable Class ColumnTag
    Public Ordinal As Integer
    Public Kind As Byte

    Friend Sub New()
    End Sub

    Friend Sub New(info As NativeMethods2.ColumnInfo)
        Me.New(info.Ordinal, info.Kind)
    End Sub

    Private Sub New(ordinalValue As Integer, kindValue As Byte)
        Ordinal = ordinalValue
        Kind = kindValue
    End Sub
End Class
