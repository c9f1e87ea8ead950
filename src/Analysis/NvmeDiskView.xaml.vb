' Shows one NVMe disk. The constructor casts its argument to CopySource, shows the disk's name and
' serial, and passes the source with its NvmeData and SmartLog to NvmeReportWriter.hjj. It then
' binds both collections to NvmeDataList and SmartLogTree. Refresh repeats the hjj call on the
' already-bound collections.
Imports System.Windows
Imports System.Windows.Controls

Namespace Analysis
Partial Public NotInheritable Class NvmeDiskView

    Sub New(ByVal source As Object)
        InitializeComponent()

        ' The cast throws InvalidCastException if source is not a CopySource, so a page is never
        ' built over any other type.
        ecv = CType(source, CopySource)

        DisplayNameBlock.Text = ecv.DisplayName
        SerialBlock.Text = ecv.Serial

        Call NvmeReportWriter.hjj(ecv, ecv.NvmeData, ecv.SmartLog)

        CType(ecw.__n61fc57ff0304454c68726f1f(), FrameworkElement).Tag = StringTable.jpu(-1552287456)

        NvmeDataList.ItemsSource = ecv.NvmeData
        GetLogTreeView().ItemsSource = ecv.SmartLog

    End Sub

    Public Overrides Sub ReleaseResources()
    End Sub

    Public Overrides Function CanClose() As Boolean
        Return True
    End Function

    Friend Overrides Sub Refresh()
        Call NvmeReportWriter.hjj(ecv, ecv.NvmeData, ecv.SmartLog)
    End Sub

    Friend Overrides Function GetDataListView() As ListView
        Return Me.NvmeDataList
    End Function

    Friend Overrides Function GetLogTreeView() As TreeView
        Return Me.SmartLogTree
    End Function

End Class

End Namespace
