Imports Fluent

Namespace Views

    Partial Public NotInheritable Class PageListWindow
        Inherits RibbonWindow
        Public Items As New List(Of StorageDevice2)
        Dim currentPosition As Long = 0

        Public Sub New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
