' A detail page that shows one storage device's SMART data in a list view and its log in a tree
' view. The constructor fills the device's SmartData and SmartLog collections through SmartReader
' and binds them. Reload fills those same collections again rather than rebinding them. Reset does
' nothing, while TryStart and TryGetKey always return True.
Imports System.Windows.Controls

Namespace Views
    Partial Public NotInheritable Class DriveDetailsPage

        Inherits DetailPageBase

        Private _statusHeader As String = StringResolver.Lookup(-2108115989)

        Public Sub New(device As Object)
            Me.InitializeComponent()
            Me._device = CType(device, StorageDevice2)
            Me.txtHead.Text = Me._device.DisplayName
            Me.txtSerial.Text = Me._device.Serial
            ' Casting through Object succeeds only if the device object is also a NativeBuffer3;
            ' otherwise it throws InvalidCastException.
            SmartReader.ReadSmartData(CType(CObj(Me._device), NativeBuffer3), Me._device.SmartData, Me._device.SmartLog)

            Me.lvData.ItemsSource = Me._device.SmartData
            Me.tvView.ItemsSource = Me._device.SmartLog
            DisplayHelpers.ResetColumnWidths(Me.lvData)
        End Sub

        Friend Overrides Function GetLabel() As String
            Return _statusHeader
        End Function

        Public Overrides Sub Reset()
        End Sub

        Public Overrides Function TryStart() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Leaves report unchanged and always reports success.
        ''' </summary>
        Public Overrides Function TryGetKey(ByRef report As String) As Boolean
            Return True
        End Function

        Friend Overrides Sub Reload()
            SmartReader.ReadSmartData(CType(CObj(Me._device), NativeBuffer3), Me._device.SmartData, Me._device.SmartLog)
            DisplayHelpers.ResetColumnWidths(Me.lvData)
        End Sub

        Friend Overrides ReadOnly Property GetItemsList As ListView
            Get
                Return Me.lvData
            End Get
        End Property

        Friend Overrides ReadOnly Property GetTreeView As TreeView
            Get
                Return Me.tvView
            End Get
        End Property

    End Class
End Namespace
