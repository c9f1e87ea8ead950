' Forwards a chart host's operations to Messenger.Current() with Messenger.Token() and a string.
' FindSeries, CanCopyNode and ShouldCopyNode call Invoke and cast the object it returns, while
' UpdateNode, RefreshChart and ApplySeries call Run and return nothing. Each instance method puts
' the control itself first in the argument array, then its own parameters in declaration order;
' the shared FindSeries passes only the key. The two series getters read their fields directly and
' do not go through Messenger.
Namespace App.Analysis
Partial Public NotInheritable Class ChartHostControl

	Friend _hostPanel As TransferWindow
	Private _primarySeries As ChartHostControl.ChartSeries
	Private _secondarySeries As ChartHostControl.ChartSeries
	Private _chartData As ChartData = Nothing

	''' <summary>
	''' Thirteen keys, each resolved through StringTable.Lookup once, when the shared initializer
	''' runs on first use of the class.
	''' </summary>
	Private Shared _seriesKeys() As String = {StringTable.Lookup(-423670945), StringTable.Lookup(-423670871), StringTable.Lookup(-423670857), StringTable.Lookup(-423670903), StringTable.Lookup(-423670894), StringTable.Lookup(-423670881), StringTable.Lookup(-423670804), StringTable.Lookup(-423670791), StringTable.Lookup(-423670845), StringTable.Lookup(-423670836), StringTable.Lookup(-423670826), StringTable.Lookup(-423671773), StringTable.Lookup(-423671764)}

	Public Sub New()
		Me.InitializeComponent()
	End Sub

	Public Shared Function FindSeries(ByVal key As String) As ChartHostControl.ChartSeries
		Dim args(0) As Object
		args(0) = key
		' CType passes a Nothing result through as Nothing and throws InvalidCastException for an
		' object of any other type.
		Return CType(Messenger.Current().Invoke(Messenger.Token(), "?t3YU[:Nt$", args), ChartHostControl.ChartSeries)
	End Function

	Public Function GetPrimarySeries() As ChartHostControl.ChartSeries
		Return _primarySeries
	End Function

	Public Function GetSecondarySeries() As ChartHostControl.ChartSeries
		Return _secondarySeries
	End Function

	Public Sub UpdateNode(ByVal node As RecoveryNode, ByVal depth As Integer)
		Dim args(2) As Object
		args(0) = Me
		args(1) = node
		args(2) = depth
		Messenger.Current().Run(Messenger.Token(), "", args)
	End Sub

	Private Function CanCopyNode(ByVal target As CopyTarget, ByVal node As RecoveryNode, ByVal depth As Integer) As Boolean
		Dim args(3) As Object
		args(0) = Me
		args(1) = target
		args(2) = node
		args(3) = depth
		' DirectCast requires the returned object to be a boxed Boolean.
		Return DirectCast(Messenger.Current().Invoke(Messenger.Token(), "?t3YU7qH:f", args), Boolean)
	End Function

	Private Function ShouldCopyNode(ByVal target As CopyTarget, ByVal node As RecoveryNode, ByVal depth As Integer) As Boolean
		Dim args(3) As Object
		args(0) = Me
		args(1) = target
		args(2) = node
		args(3) = depth
		Return DirectCast(Messenger.Current().Invoke(Messenger.Token(), "?t*ST#\@U0", args), Boolean)
	End Function

	Public Sub RefreshChart()
		Dim args(0) As Object
		args(0) = Me
		Messenger.Current().Run(Messenger.Token(), "", args)
	End Sub

	Public Sub ApplySeries(ByVal series As ChartHostControl.ChartSeries)
		Dim args(1) As Object
		args(0) = Me
		args(1) = series
		Messenger.Current().Run(Messenger.Token(), "", args)
	End Sub

End Class
End Namespace
