' Opens the browser at a string-table target when the hyperlink navigates, and holds the file name
' CopyFile is writing.
Imports System.Windows.Navigation

Namespace Analysis
Partial Public NotInheritable Class ExportPage
	Inherits ITabContent

#Region "Init"

	Friend _currentFileName As String = String.Empty

	Private Sub Hyperlink_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
		GcStats.OpenBrowser(StringTable.GetString(-1552300670), Nothing)
	End Sub

#End Region

End Class
End Namespace
