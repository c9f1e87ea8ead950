Namespace Views
Public Class RibbonPartitionTab
    Inherits Fluent.RibbonTabItem
    ''' <summary>
    ''' Empty here; subclasses can override it to set up the tab.
    ''' </summary>
    Friend Overridable Sub Initialize()
    End Sub
End Class
End Namespace
