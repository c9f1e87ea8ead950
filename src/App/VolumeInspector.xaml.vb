' Detail view for a single disk device. The constructor shows the device's name and serial, passes
' its NvmeData and SmartLog collections to DiskReportBuilder.fcr, and binds them to the NVMe list
' and the SMART tree. RefreshData repeats that call on the same collections.
Imports System.Windows
Imports System.Windows.Controls

Namespace App
''' <summary>
''' Logique d'interaction pour VolumeInspector.xaml
''' </summary>
Partial Public NotInheritable Class DiskDetailView
    Inherits DetailViewBase

    Public Sub New(ByVal VolumeItem As Object)
        Me.InitializeComponent()
        ' The argument must be a Device that also implements IDiskDevice, because of the cast
        ' below; otherwise CType throws InvalidCastException.
        Me.ShellItem = CType(VolumeItem, Device)
        Me.NameTextBlock.Text = Me.ShellItem.DisplayName
        Me.SerialTextBlock.Text = Me.ShellItem.Serial
        DiskReportBuilder.fcr(CType(Me.ShellItem, IDiskDevice), Me.ShellItem.NvmeData, Me.ShellItem.SmartLog)

        CType(Me.DataGridVolumeInfo.ContentItem, FrameworkElement).Tag = "NVME"
        Me.NvmeListView.ItemsSource = Me.ShellItem.NvmeData
        Me.GetSmartTreeView.ItemsSource = Me.ShellItem.SmartLog

    End Sub

    Public Overrides Sub ResetDisplay()
    End Sub

    Friend Overrides Sub RefreshData()

        ' The views stay bound because the same collection instances remain their ItemsSource.
        DiskReportBuilder.fcr(CType(Me.ShellItem, IDiskDevice), Me.ShellItem.NvmeData, Me.ShellItem.SmartLog)

    End Sub

    Friend Overrides ReadOnly Property GetNvmeListView As ListView
        Get
            Return Me.NvmeListView
        End Get
    End Property

    Friend Overrides ReadOnly Property GetSmartTreeView As TreeView
        Get
            Return Me.SmartTreeView
        End Get
    End Property

#Region "Handlers - event raiser"

    Public Overrides Function IsValid() As Boolean
        Return True
    End Function

#End Region

End Class
End Namespace
