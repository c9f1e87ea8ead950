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
        Dim count As Integer
        Dim e As Integer
        Dim buffer As Byte()
        Dim offset As Integer
        count = PageGroups.OpenedPages.Count
        buffer = BinaryIo.Buffer
        offset = 0
        ' The count is stored low byte first in four bytes, which is the layout
        ' BitConverter.ToInt32 reads back in RestoreItems on little-endian Windows. For example,
        ' 300 becomes 44, 1, 0, 0.
        buffer(offset + 0) = CByte(count And 255)
        buffer(offset + 1) = CByte((count >> 8) And 255)
        buffer(offset + 2) = CByte((count >> 16) And 255)
        buffer(offset + 3) = CByte((count >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        ' Device headers follow the count in list order. RestoreItems reads exactly that many
        ' disks back, so both loops must stay in step.
        For e = 0 To PageGroups.OpenedPages.Count - 1

            PageGroups.OpenedPages(e).WriteHeader()

        Next
    End Sub

    Friend Shared Sub RestoreItems()
        Dim count As Integer
        Dim e As Integer
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        count = BitConverter.ToInt32(BinaryIo.Buffer, 0)

        ' A zero or negative count restores nothing.
        For e = 0 To count - 1
            Dim device As StorageDevice2 = StorageDevice2.ReadDisk()
            PageGroups.TryAddPage(device, device.ViewGroup)
        Next
    End Sub

    Friend Overrides Function GetCommand() As RemoteControlBase.Command
        Return _command
    End Function

    Public Overrides Function GetDisks() As IEnumerable(Of StorageDevice2)
        Return PageGroups.OpenedPages
    End Function


    ''' <summary>
    ''' Each change of the list posts ShowOpenedDevices to the UI thread.
    ''' </summary>
    Private Sub OnOpenedPagesChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        Dispatcher.BeginInvoke(New Action(AddressOf ShowOpenedDevices))
    End Sub

    ''' <summary>
    ''' Every opened device that has no filtered partition view yet gets one, as the disk list's
    ''' devices do, and the filter buttons are rebuilt for the changed list. Devices added in a row
    ''' (a session's import, the Analyze chain) post one update each, and the first reload already
    ''' reads the views of them all.
    ''' </summary>
    Private Sub ShowOpenedDevices()
        For Each device As StorageDevice2 In PageGroups.OpenedPages
            If device.PartitionsView Is Nothing Then
                device.PartitionsView = New System.Windows.Data.CollectionViewSource With {.Source = device.Partitions}
                AddHandler device.PartitionsView.Filter, AddressOf OnFilter
            End If
        Next
        ReloadDisks()
    End Sub



End Class
End Namespace
