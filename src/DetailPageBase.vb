Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Base of the drive details pages: the device they show, its data list and log tree, and the
''' ModeSwitchPanel ribbon tab that refreshes the page and shows the list or the tree.
''' </summary>
Public MustInherit Class DetailPageBase
    Inherits RemoteControlBase

    Friend _device As StorageDevice2
    Protected _contextTab As Views.RibbonPartitionTab

    Protected Sub New()
        _contextTab = New Views.ModeSwitchPanel(Me)
    End Sub

    Friend Overrides Function GetCommand() As Command
        Return Command.None
    End Function

    Public Overrides Function GetRibbonTab() As Views.RibbonPartitionTab
        Return _contextTab
    End Function

    ''' <summary>
    ''' A details page keeps nothing in the session.
    ''' </summary>
    Friend Overrides Sub FlushState()
    End Sub

    ''' <summary>
    ''' Reads the device's data again into the lists already shown.
    ''' </summary>
    Friend MustOverride Sub Reload()

    Friend MustOverride ReadOnly Property GetItemsList As ListView

    Friend MustOverride ReadOnly Property GetTreeView As TreeView

    Friend Sub ApplyChanges()
        Reload()
    End Sub

    Friend Function GetViewPanel() As UIElement
        Return GetItemsList
    End Function

    Friend Function GetEditPanel() As UIElement
        Return GetTreeView
    End Function
End Class
