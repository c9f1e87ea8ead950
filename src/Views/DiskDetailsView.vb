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

    ' Kept in icc so Reload can rebuild from the same device.
    icc = device

    ' Add any initialization after the InitializeComponent() call.
    NameBlock.Text = icc.DisplayName
    SerialBlock.Text = icc.Serial

    ' Built before NvmeList and the tree are bound to these collections.
    DetailsBuilder.ese(icc, icc.NvmeData, icc.SmartLog)
    NvmeList.ItemsSource = icc.NvmeData

    GetTreeView.ItemsSource = icc.SmartLog

    DisplayHelpers.ResetColumnWidths(NvmeList)

  End Sub
  Friend Overrides ReadOnly Property GetTitle As String
    Get
      Return _title
    End Get
  End Property

  Overrides Sub OnReset()
  End Sub
  Overrides Function CanSelect() As Boolean
    Return True
  End Function
  Overrides Function TryValidate(ByRef message As String) As Boolean
    Return True
  End Function
  ''' <summary>
  ''' Rebuilds into the same collections. The ItemsSource bindings are not reassigned here.
  ''' </summary>
  Friend Overrides Sub Reload()
    DetailsBuilder.ese(icc, icc.NvmeData, icc.SmartLog)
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
