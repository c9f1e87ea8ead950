' Holds a named string value together with an observable list of child nodes, so nodes form a tree
' that AddChild can build top-down. The constructor always creates an empty Children collection,
' so a new node's list is not Nothing unless a caller replaces it.
Imports System.Collections.ObjectModel

Namespace App.Ribbon
Public NotInheritable Class ConfigNode

    Private _name As String
    Private _value As String
    Private _children As ObservableCollection(Of ConfigNode)

    Public Sub New(ByVal name As String, ByVal value As String)
        Me.Name = String.Empty
        Me.Value = String.Empty
        Me.Children = New ObservableCollection(Of ConfigNode)()
        Me.Name = name
        Me.Value = value
    End Sub

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property

    Public Property Children() As ObservableCollection(Of ConfigNode)
        Get
            Return _children
        End Get
        Set(ByVal value As ObservableCollection(Of ConfigNode))
            _children = value
        End Set
    End Property

    ''' <summary>
    ''' Passes Name and Value as the first and second arguments to a format string taken from the
    ''' resource strings.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format(ResourceStrings.GetString(36868142), Me.Name, Me.Value)
    End Function

    ''' <summary>
    ''' Creates the child, appends it to this node's Children and returns it so callers can keep
    ''' nesting. Nothing checks names, so duplicates are kept side by side.
    ''' </summary>
    Friend Function AddChild(ByVal name As String, ByVal value As String) As ConfigNode
        Dim child As ConfigNode = New ConfigNode(name, value)
        Me.Children.Add(child)
        Return child
    End Function
End Class
End Namespace
