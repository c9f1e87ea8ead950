Namespace Views
''' <summary>
''' Represents a hard disk
''' </summary>
Public NotInheritable Class DiskDetailsView
  Inherits DetailPageBase

  Dim _title As String = "Disk"

  Sub New(device As Object)

    ' This call is required by the designer.
    InitializeComponent()

    ' Kept in _device so Reload can rebuild from the same device.
    _device = device

    ' Add any initialization after the InitializeComponent() call.
    NameBlock.Text = _device.DisplayName
    SerialBlock.Text = _device.Serial

    ' Built before NvmeList and the tree are bound to these collections.
    DetailsBuilder.ReadNvmeLog(_device, _device.NvmeData, _device.SmartLog)
    NvmeList.ItemsSource = _device.NvmeData

    GetTreeView.ItemsSource = _device.SmartLog

    DisplayHelpers.ResetColumnWidths(NvmeList)

  End Sub
  Friend Overrides Function GetLabel() As String
    Return _title
  End Function

  Public Overrides Sub Reset()
  End Sub
  Public Overrides Function TryStart() As Boolean
    Return True
  End Function
  Public Overrides Function TryGetKey(ByRef message As String) As Boolean
    Return True
  End Function
  ''' <summary>
  ''' Rebuilds into the same collections. The ItemsSource bindings are not reassigned here.
  ''' </summary>
  Friend Overrides Sub Reload()
    DetailsBuilder.ReadNvmeLog(_device, _device.NvmeData, _device.SmartLog)
    DisplayHelpers.ResetColumnWidths(NvmeList)
  End Sub
  Friend Overrides ReadOnly Property GetItemsList() As System.Windows.Controls.ListView
    Get
      Return NvmeList
    End Get
  End Property
  Friend Overrides ReadOnly Property GetTreeView() As System.Windows.Controls.TreeView
    Get
      Return SmartTree
    End Get
  End Property

End Class
End Namespace
