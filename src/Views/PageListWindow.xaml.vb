Imports Fluent

Namespace Views

    Partial Public NotInheritable Class PageListWindow
        Inherits RibbonWindow
        Public Items As New List(Of StorageDevice2)
        Dim currentPosition As Long = 0

        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Lists the disks and partitions that the hub handed in.
        ''' </summary>
        Private Sub OnWindowLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
            ItemList.DisplayMemberPath = "DisplayName"
            ItemList.ItemsSource = Items
        End Sub

        ''' <summary>
        ''' Adds to each listed item a partition that starts at the byte offset typed in ValueBox,
        ''' named as NameBox says, and closes with True so that the hub reloads its list.
        ''' </summary>
        Private Sub OnAddClicked(sender As Object, e As System.Windows.RoutedEventArgs)
            If Not Long.TryParse(ValueBox.Text, currentPosition) Then Return
            For Each item As StorageDevice2 In Items
                Dim partition As New CombinedPartition(item, currentPosition)
                partition.DisplayPartitionName = NameBox.Text
                item.Partitions.Add(partition)
            Next
            DialogResult = True
        End Sub

        Private Sub OnRemoveClicked(sender As Object, e As System.Windows.RoutedEventArgs)
            DialogResult = False
        End Sub

    End Class
End Namespace
