Namespace Views
''' <summary>
''' One line of a folder's statistics (FolderNode.Stats): what is counted and its formatted count.
''' </summary>
Public NotInheritable Class ExportStatistic
    Public Sub New(ByVal label As String, ByVal value As String)
        Me.Label = label
        Me.Value = value
    End Sub

    Public ReadOnly Property Label As String
    Public ReadOnly Property Value As String
End Class
End Namespace
