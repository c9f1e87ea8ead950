''' <summary>
''' Dictionary from string keys to Binding values, comparing keys through a
''' CaseInsensitiveStringComparer.
''' </summary>
Friend NotInheritable Class StringAceMap
    Inherits Dictionary(Of String, Binding)

    Public Sub New()
        MyBase.New(New CaseInsensitiveStringComparer())
    End Sub
End Class
