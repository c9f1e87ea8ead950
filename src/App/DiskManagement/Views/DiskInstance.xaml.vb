' A page that shows DiskRegistry.Nodes in a filtered grid and forwards every change to that
' collection through CommandRouter. Saving writes a 4-byte node count followed by each node's own
' serialization. LoadItems reads the count back and creates that many nodes, so the count written
' must equal the number of nodes serialized after it.
Imports System.Windows
Imports System.Collections.Specialized

Namespace App.DiskManagement.Views
Partial Public NotInheritable Class DiskInstance : Inherits DiskPageBase

    Private _viewMode As FormBase.DisplayMode = FormBase.DisplayMode.Grid

    Public Sub New()
        MyBase.New(False)
        InitializeComponent()
        InitializeGrid(ItemGrid)
        ' The filter is attached before the grid is bound, so the grid's first view is already
        ' filtered.
        ItemsViewSource.Source = DiskRegistry.Nodes
        AddHandler ItemsViewSource.Filter, AddressOf ItemsViewSource_Filter
        ItemGrid.ItemsSource = ItemsViewSource.View
        PageMenu.GetMainGroup().Header = StringLookup.GetString(750703740)
        AddHandler DiskRegistry.Nodes.CollectionChanged, AddressOf dataFiles_CollectionChanged
        ' Action buttons 1 to 4 are hidden on this page, and only button 5 is enabled.
        PageMenu.GetActionButton1().Visibility = Visibility.Collapsed
        PageMenu.GetActionButton2().Visibility = Visibility.Collapsed
        PageMenu.GetActionButton3().Visibility = Visibility.Collapsed
        PageMenu.GetActionButton4().Visibility = Visibility.Collapsed
        PageMenu.GetActionButton5().IsEnabled = True
    End Sub

    Friend Overrides Sub SaveToStreamNP()
        Dim count As Integer = DiskRegistry.Nodes.Count

        ' The shared fileMem buffer is reused as scratch space, so its first four bytes are
        ' overwritten here.
        Dim lb As Byte() = BinaryStore.fileMem
        ' The count is split low byte first (little-endian); for example, 300 is written as 44, 1,
        ' 0, 0.
        lb(0) = CByte(count And 255)
        lb(1) = CByte((count >> 8) And 255)
        lb(2) = CByte((count >> 16) And 255)
        lb(3) = CByte((count >> 24) And 255)
        BinaryStore.fileStream.Write(BinaryStore.fileMem, 0, 4)

        ' Nodes serialize themselves in collection order right after the header, so the loader
        ' sees them in the same order.
        For i As Integer = 0 To DiskRegistry.Nodes.Count - 1 Step 1
            DiskRegistry.Nodes.Item(i).SaveToStream()
        Next
    End Sub

    Friend Shared Sub LoadItems()
        Dim count As Integer
        Dim lb As Byte()
        BinaryStore.ReadBytes(BinaryStore.fileMem, 0, 4)
        lb = BinaryStore.fileMem
        ' BitConverter uses the machine's byte order; on little-endian hardware the bytes 44, 1,
        ' 0, 0 give 300 again.
        count = BitConverter.ToInt32(lb, 0)

        ' A count of zero or a negative count skips the loop and adds nothing.
        For i As Integer = 0 To count - 1 Step 1
            Dim vt As DeviceNode = DeviceNode.Create()
            ' Each new node is registered under its own ViewGroup.
            DiskRegistry.Add(vt, vt.ViewGroup)
        Next
    End Sub

    Friend Overrides ReadOnly Property ViewMode As FormBase.DisplayMode
        Get
            Return _viewMode
        End Get
    End Property

    Public Overrides ReadOnly Property Items As IEnumerable(Of DeviceNode)
        Get
            Return DiskRegistry.Nodes
        End Get
    End Property

    Private Sub dataFiles_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' The page, the sender and the event arguments are packed into a three-slot array and
        ' dispatched with an empty string argument.
        Dim args As Object() = New Object(2) {}
        args(0) = Me
        args(1) = sender
        args(2) = e
        CommandRouter.GetInstance().Dispatch(CommandRouter.GetRoute(), "", args)
    End Sub
End Class
End Namespace
