' Switches the hex viewer into a go-to-offset state: it sets the editing flag, disables the data
' view and scrollbar, shows the goto panel and prefills three boxes with the current offset.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Management
Imports Fluent
Imports System.Windows.Controls
Imports System.Text
Imports System.Security.Cryptography
Imports System.Xml.Serialization

Namespace App.DiskManagement.Views
Partial Public NotInheritable Class MenuElements : Inherits RibbonMenuBase

    Private Sub LoadSingleImage(sender As Object, e As RoutedEventArgs)
        Dim myZEd As HexViewer = _RibbonWorkspace.GetHexViewer()
        ' The flag check stops repeated clicks from entering this state again.
        If Not myZEd._isEditing Then
            myZEd._isEditing = True
            myZEd.GetDataView().IsEnabled = False
            myZEd.GetPositionScrollBar().IsEnabled = False
            myZEd.GetGotoPanel().Visibility = Visibility.Visible
            myZEd.GetFormattedOffsetBox().Text = myZEd.GetBufferOffset().ToString(StringLookup.GetString(750702078))
            myZEd.GetOffsetBox().Text = myZEd.GetBufferOffset().ToString
            ' The sector number uses integer division by 512; for example, offset 1300 gives
            ' sector 2.
            myZEd.GetSectorBox().Text = (myZEd.GetBufferOffset() \ 512L).ToString
        End If
    End Sub

End Class
End Namespace
