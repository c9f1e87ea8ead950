Imports System.Collections.Specialized
Imports System.Windows

Namespace Views
Public NotInheritable Class OpenedDevicesPage
    Inherits DiskSelectionViewModel

    Private _command As RemoteControlBase.Command = RemoteControlBase.Command.OpenedDevices

    Public Sub New()
        MyBase.New(False)
        InitializeComponent()
        SetDataGrid(ItemsGrid)
        _diskViewSource.Source = PageGroups.OpenedPages
        AddHandler _diskViewSource.Filter, AddressOf OnFilter
        ItemsGrid.ItemsSource = _diskViewSource.View
        _viewHost.GetHeaderTab().Header = StringResolver.Lookup(-2108053470)
        ' The list is shared through PageGroups, so this handler also sees devices opened or
        ' closed elsewhere.
        AddHandler PageGroups.OpenedPages.CollectionChanged, AddressOf OnOpenedPagesChanged
        ' The Analyze chain opens the devices it finds from its worker thread.
        System.Windows.Data.BindingOperations.EnableCollectionSynchronization(PageGroups.OpenedPages, PageGroups.OpenedPages)
        _viewHost.GetToolItem1().Visibility = Visibility.Collapsed
        _viewHost.GetToolItem2().Visibility = Visibility.Collapsed
        _viewHost.GetToolItem3().Visibility = Visibility.Collapsed
        _viewHost.GetToolItem4().Visibility = Visibility.Collapsed
        _viewHost.GetToolItem5().IsEnabled = True
    End Sub

    Friend Overrides Sub FlushState()
        PageGroups.SaveItems()
    End Sub

    Friend Overrides Function GetCommand() As RemoteControlBase.Command
        Return _command
    End Function

    Public Overrides Function GetDisks() As IEnumerable(Of StorageDevice2)
        Return PageGroups.OpenedPages
    End Function


    ''' <summary>
    ''' A newly opened device gets its filtered partition view, as the disk list's devices do, and
    ''' the filter buttons are rebuilt for the changed list, on the UI thread.
    ''' </summary>
    Private Sub OnOpenedPagesChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        Dispatcher.BeginInvoke(New Action(
            Sub()
                If e.NewItems IsNot Nothing Then
                    For Each device As StorageDevice2 In e.NewItems
                        device.PartitionsView = New System.Windows.Data.CollectionViewSource With {.Source = device.Partitions}
                        AddHandler device.PartitionsView.Filter, AddressOf OnFilter
                    Next
                End If
                ReloadDisks()
            End Sub))
    End Sub



End Class
End Namespace
