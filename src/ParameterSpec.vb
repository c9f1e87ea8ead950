''' <summary>
''' Describes one database parameter: its name, DbType and whether null is allowed.
''' </summary>
Friend NotInheritable Class ParameterSpec
    Friend Sub New(parameterName As String, parameterType As Data.DbType, nullable As Boolean)
        Me.Name = parameterName
        Me.DbType = parameterType
        Me.IsNullable = nullable
    End Sub

    Friend Name As String
    Friend DbType As Data.DbType
    Friend IsNullable As Boolean
End Class
