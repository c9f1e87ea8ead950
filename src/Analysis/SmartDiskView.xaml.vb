' Shows one disk's SMART data. The constructor casts its argument to CopySource, shows the disk's
' name and serial, and passes the source with its SmartData and SmartLog to SmartReportWriter.kct.
' It then binds both collections to SmartDataList and SmartLogTree. Refresh repeats kct on the
' same bound collections, and GetHost returns ecw.
Imports System.Windows
Imports System.Windows.Controls

Namespace Analysis
Partial Public NotInheritable Class SmartDiskView

    Sub New(ByVal source As Object)
        InitializeComponent()
        ecv = CType(source, CopySource)
        DisplayNameBlock.Text = ecv.DisplayName
        SerialBlock.Text = ecv.Serial

        ' This call runs before the ItemsSource assignments, so the views are bound only after kct
        ' has seen both collections.
        Call SmartReportWriter.kct(ecv, ecv.SmartData, ecv.SmartLog)

        CType(ecw.__n61fc57ff0304454c68726f1f(), FrameworkElement).Tag = StringTable.jpu(-1552287872)

        SmartDataList.ItemsSource = ecv.SmartData
        GetLogTreeView().ItemsSource = ecv.SmartLog

    End Sub

    Public Overrides Function GetHost() As DiskPageHost
        Return ecw
    End Function

    Public Overrides Sub ReleaseResources()
    End Sub
    Public Overrides Function CanClose() As Boolean
        Return True
    End Function
    Friend Overrides Sub Refresh()
        SmartReportWriter.kct(ecv, ecv.SmartData, ecv.SmartLog)
    End Sub

    Friend Overrides Function GetDataListView() As ListView
        Return Me.SmartDataList
    End Function
    Friend Overrides Function GetLogTreeView() As TreeView
        Return Me.SmartLogTree
    End Function

End Class

End Namespace
