Imports System.Windows

Namespace Views
Partial Public NotInheritable Class ConfigRibbonTab
    Inherits RibbonPartitionTab

    Private _owner As ConfigPage

    Sub New(owner As ConfigPage)

        ' This call is required by the designer.
        Me.InitializeComponent()

        Me._owner = owner

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub _Button_GetDiffLogs_Click(sender As Object, e As RoutedEventArgs)

        ' The click is passed to the owning page, so owner must not be Nothing.
        Me._owner.vkc()

    End Sub

End Class
End Namespace
