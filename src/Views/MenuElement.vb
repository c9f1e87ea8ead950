Namespace Views
Public NotInheritable Class MenuElement
    Public Sub New(ByVal itemName As String, ByVal itemValue As String)
        Me.Name = itemName
        Me.Value = itemValue
    End Sub
    Public Property Name As String = String.Empty
    Public Property Value As String = String.Empty
    ''' <summary>
    ''' Being observable, added children show up in any view bound to this collection.
    ''' </summary>
    Public Property Children As New ObjectModel.ObservableCollection(Of MenuElement)
    Public Overrides Function ToString() As String
        ' Builds the text by passing Name and Value to a format string obtained from
        ' StringResolver.
        Return String.Format(StringResolver.Lookup(-2108134447), Name, Value)
    End Function
    ''' <summary>
    ''' Returns the new child so the caller can attach grandchildren to it.
    ''' </summary>
    Friend Function AddChild(childName As String, childValue As String) As MenuElement
        Dim itm = New MenuElement(childName, childValue)
        Children.Add(itm)
        Return itm
    End Function
End Class
End Namespace
