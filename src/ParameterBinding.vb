''' <summary>
''' Pairs a SourceColumn with a System.Data.DbType; the parameterless constructor leaves Source as
''' Nothing and DataType at its default.
''' </summary>
Friend NotInheritable Class ParameterBinding
    Friend DataType As System.Data.DbType
    Friend Source As SourceColumn

    Public Sub New()
    End Sub

    Public Sub New(ByVal column As SourceColumn, ByVal parameterType As System.Data.DbType)
        Me.New()
        Source = column
        DataType = parameterType
    End Sub
End Class
