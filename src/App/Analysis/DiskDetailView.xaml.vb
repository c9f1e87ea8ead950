' Shows one Channel: the constructor fills its SmartData and SmartLog through
' SmartDataLoader.Load, then binds the list to SmartData and the tree to SmartLog, and Reload
' repeats only the load. PrimaryList and PrimaryTree expose DataGrid and LogTree to code that
' works through the base type.
Imports System.Windows
Imports System.Windows.Controls
Namespace App.Analysis
Partial Public NotInheritable Class DiskDetailView
	Public Sub New(ByVal item As Object)
		Me.InitializeComponent()
		' DirectCast throws InvalidCastException unless item is a Channel.
		CurrentChannel = DirectCast(item, Channel)
		NameLabel.Text = CurrentChannel.DisplayName
		SerialLabel.Text = CurrentChannel.Serial
		Call SmartDataLoader.Load(CurrentChannel, CurrentChannel.SmartData, CurrentChannel.SmartLog)
		RibbonPage.ActionButton.Tag = StringTable.Lookup(-423692232)
		DataGrid.ItemsSource = CurrentChannel.SmartData
		' PrimaryTree resolves through the override below, so this binds LogTree.
		PrimaryTree.ItemsSource = CurrentChannel.SmartLog
	End Sub

	Public Overrides ReadOnly Property Ribbon As ElementNode
		Get
			Return RibbonPage
		End Get
	End Property

	Public Overrides Sub OnLoaded()
	End Sub

	Public Overrides Function CanExport() As Boolean
		Return True
	End Function

	Friend Overrides Sub Reload()
		Call SmartDataLoader.Load(CurrentChannel, CurrentChannel.SmartData, CurrentChannel.SmartLog)
	End Sub

	Friend Overrides ReadOnly Property PrimaryList As ListView
		Get
			Return DataGrid
		End Get
	End Property

	Friend Overrides ReadOnly Property PrimaryTree As TreeView
		Get
			Return LogTree
		End Get
	End Property

End Class
End Namespace
