' Holds a name and a string value plus an observable list of child nodes, forming a tree that
' callers grow through AddSubitem, which creates, attaches and returns each child so deeper levels
' can be added to it in turn.
Imports System.Collections.ObjectModel

Namespace App.Layout
    Public NotInheritable Class ConfigNode
        Private nameText As String
        Private valueText As String
        Private subitemList As ObservableCollection(Of ConfigNode)

        Public Sub New(ByVal nodeName As String, ByVal nodeValue As String)
            ' Defaults are set and a fresh child list is created before the arguments are stored,
            ' so every new node starts with a non-null Subitems list.
            Name = String.Empty
            Value = String.Empty
            Subitems = New ObservableCollection(Of ConfigNode)()
            Name = nodeName
            Value = nodeValue
        End Sub

        Public Property Name() As String
            Get
                Return nameText
            End Get
            Set(ByVal value As String)
                nameText = value
            End Set
        End Property

        Public Property Value() As String
            Get
                Return valueText
            End Get
            Set(ByVal value As String)
                valueText = value
            End Set
        End Property

        Public Property Subitems() As ObservableCollection(Of ConfigNode)
            Get
                Return subitemList
            End Get
            Set(ByVal value As ObservableCollection(Of ConfigNode))
                subitemList = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' Fills the pattern returned by Strings.ahm for this key with Name and Value.
            Return String.Format(Strings.ahm(1821481076), Name, Value)
        End Function

        Friend Function AddSubitem(ByVal nodeName As String, ByVal nodeValue As String) As ConfigNode
            Dim child As New ConfigNode(nodeName, nodeValue)
            ' Adding through the ObservableCollection raises its change notification; children
            ' keep call order and duplicate names are accepted.
            Subitems.Add(child)
            Return child
        End Function
    End Class
End Namespace
