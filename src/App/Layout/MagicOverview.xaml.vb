' Shows a disk snapshot's name, serial, NVMe data and SMART log. The constructor binds the lists
' and fills the details through DetailsFormatter. RefreshDetails fills them again from the same
' EditItem. The GetNvmeItems and GetSmartItems properties expose the list and tree controls to the
' base class.
Imports System.Windows
Imports System.Windows.Controls

Namespace App.Layout
Public NotInheritable Class DetailsView

	Inherits DetailsViewBase

	Public Sub New(ByVal obj As Object)

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

		Me.EditItem = obj

		NameText.Text = EditItem.DisplayName
		SerialText.Text = EditItem.Serial
		' EditItem is passed through Object before the cast to DiskSnapshot, so a wrong type fails
		' only at run time.
		DetailsFormatter.FillDetails(CType(CObj(EditItem), DiskSnapshot), EditItem.NvmeData, EditItem.SmartLog)


		CType(DetailsLayout.DeviceTabBorder, FrameworkElement).Tag = ""
		NvmeList.ItemsSource = EditItem.NvmeData
		GetSmartItems.ItemsSource = EditItem.SmartLog

	End Sub


	Public Overrides Sub InvokeInitialize()
	End Sub

	Public Overrides Function CanClose() As Boolean
		Return True
	End Function

	Friend Overrides Sub RefreshDetails()
		DetailsFormatter.FillDetails(CType(CObj(EditItem), DiskSnapshot), EditItem.NvmeData, EditItem.SmartLog)
	End Sub

	Friend Overrides ReadOnly Property GetNvmeItems As ListView
		Get
			Return NvmeList
		End Get
	End Property

	Friend Overrides ReadOnly Property GetSmartItems As TreeView
		Get
			Return SmartTree
		End Get
	End Property

End Class
End Namespace
