Imports System.Collections.ObjectModel

Namespace Views
''' <summary>
''' A node of a drive's log tree (StorageDevice2.SmartLog): a name, its value text and the nodes
''' below it.
''' </summary>
Public NotInheritable Class SmartLogEntry
    Public Sub New(ByVal name As String, ByVal value As String)
        Me.Name = name
        Me.Value = value
    End Sub

    Public Property Name As String
    Public Property Value As String
    Public ReadOnly Property Children As New ObservableCollection(Of SmartLogEntry)

    Friend Function AddChild(ByVal name As String, ByVal value As String) As SmartLogEntry
        Dim child As New SmartLogEntry(name, value)
        Children.Add(child)
        Return child
    End Function
End Class
End Namespace
