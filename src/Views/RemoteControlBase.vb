''' <summary>
''' Base of the pages that the main window shows in its tabs. A page may bring a ribbon tab, shown
''' while its tab is selected, and flushes its state when its tab closes.
''' </summary>
Public MustInherit Class RemoteControlBase
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' The kind of work a page stands for.
    ''' </summary>
    Friend Enum Command
        None
        SurfaceScan
        ParityLayout
        ShowLayout
        OpenedDevices
        DIAGNOSTICS
    End Enum

    Friend MustOverride Function GetCommand() As Command

    Friend MustOverride Function GetLabel() As String

    Public MustOverride Function GetRibbonTab() As Views.RibbonPartitionTab

    Public MustOverride Sub Reset()

    Public MustOverride Function TryStart() As Boolean

    Public MustOverride Function TryGetKey(ByRef key As String) As Boolean

    ''' <summary>
    ''' Adds the devices this page works on; a page that holds none adds nothing.
    ''' </summary>
    Public Overridable Sub CollectItems(ByVal items As HashSet(Of StorageDevice2))
    End Sub

    Friend MustOverride Sub FlushState()
End Class
