' Builds a tree of name/value nodes: each node starts with an empty observable child collection,
' and AddChild creates, appends and returns a child so callers can nest further levels.
Namespace App.Ribbon
Public NotInheritable Class ConfigNode
    Public Sub New(ByVal nodeName As String, ByVal nodeValue As String)
        Name = String.Empty

        Value = String.Empty
        Me.Children = New ObjectModel.ObservableCollection(Of ConfigNode)
        Name = nodeName
        Value = nodeValue
    End Sub

    Public Property Name As String

    Public Property Value As String

    Public Property Children As ObjectModel.ObservableCollection(Of ConfigNode)

    Public Overrides Function ToString() As String
        Return String.Format(oj.ges(123671384), Name, Value)
    End Function

    Friend Function AddChild(ByVal nodeName As String, ByVal nodeValue As String) As ConfigNode
        Dim child As New ConfigNode(nodeName, nodeValue)
        ' Names are not checked for duplicates, so repeated calls append separate children in call
        ' order.
        Children.Add(child)
        Return child
    End Function
End Class
End Namespace
