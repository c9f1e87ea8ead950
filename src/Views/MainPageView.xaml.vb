' A view tied to one StorageDevice2 that, when built, loads a DocumentCommand made from that
' device into the viewer returned by GetRecoveryController. GetCommand, GetLabel and GetRibbonTab
' return fixed values. Reset and FlushState do nothing, and TryStart and TryGetKey always return
' True.
Namespace Views
Partial Public NotInheritable Class MainPageView
    Inherits RemoteControlBase

    ''' <summary>
    ''' Created during field initialization, so the panel receives this view before
    ''' InitializeComponent has run.
    ''' </summary>
    Friend _pageBindings As RibbonPanel = New RibbonPanel(Me)

    Private _command As Command = Command.DIAGNOSTICS

    Private _label As String = StringResolver.Lookup(-2108140416)

    Private _device As StorageDevice2

    Sub New(device As StorageDevice2)

        ' This call is required by the designer.
        Me.InitializeComponent()

        Me._device = device

        ' Uses the constructor argument, which has just been stored in _device for CollectItems.
        Me.GetRecoveryController.LoadStream(New DocumentCommand(device))

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Friend Function GetHexViewer() As HexViewer

        Return Me.GetRecoveryController

    End Function

    Friend Overrides Function GetCommand() As Command

        Return Me._command

    End Function

    Friend Overrides Function GetLabel() As String

        Return Me._label

    End Function

    Public Overrides Function GetRibbonTab() As RibbonPartitionTab

        Return Me._pageBindings

    End Function

    Public Overrides Sub Reset()

    End Sub

    Public Overrides Function TryStart() As Boolean

        Return True

    End Function

    Public Overrides Sub CollectItems(items As HashSet(Of StorageDevice2))

        Me._device.CollectOwners(items)

    End Sub

    ''' <summary>
    ''' Key is never assigned, so the caller's value comes back unchanged.
    ''' </summary>
    Public Overrides Function TryGetKey(ByRef key As String) As Boolean

        Return True

    End Function

    Friend Overrides Sub FlushState()

    End Sub

End Class
End Namespace
