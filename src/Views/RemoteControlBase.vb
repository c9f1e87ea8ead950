''' <summary>
''' Base of the pages that the main window shows in its tabs. A page may bring a ribbon tab, shown
''' while its tab is selected, and flushes its state when its tab closes.
''' </summary>
Public MustInherit Class RemoteControlBase
    Inherits System.Windows.Controls.UserControl

    Public MustOverride Function GetRibbonTab() As Views.RibbonPartitionTab

    Friend MustOverride Sub FlushState()

    ''' <summary>
    ''' Adds the devices the page works on; a page without devices adds none.
    ''' </summary>
    Public Overridable Sub CollectItems(items As HashSet(Of StorageDevice2))
    End Sub
End Class
