' A ribbon menu tied to one workspace's hex viewer. On Loaded it subscribes to the viewer's
' selection and display-mode events, and on Unloaded it removes the same handlers. These handlers
' keep the ribbon group's enabled state and the three mode toggles in step with the viewer, while
' the click handlers send commands back to it.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Management
Imports Fluent

Namespace App.DiskManagement.Views
Partial Public NotInheritable Class MenuElements : Inherits RibbonMenuBase

    ''' <summary>
    ''' This field is set once in the constructor, and every handler reaches the viewer through it.
    ''' </summary>
    Private ReadOnly _RibbonWorkspace As SingleItemEntry

    Public Sub New(owner As SingleItemEntry)
        InitializeComponent()
        _RibbonWorkspace = owner
    End Sub

    Private Sub Temp_Loaded(sender As Object, e As RoutedEventArgs)
        _RibbonWorkspace.GetHexViewer().AddSelectionChangedHandler(New HexViewer.SelectionChangedHandler(
                                      AddressOf LiveViewCheck))
        _RibbonWorkspace.GetHexViewer().AddDisplayModeChangedHandler(New HexViewer.DisplayModeChangedHandler(
                                      AddressOf SelectedImagesChanged))
    End Sub

    Private Sub Temp_Unloaded(sender As Object, e As RoutedEventArgs)
        ' Delegates built from the same method on the same instance compare equal, which lets a
        ' freshly constructed delegate stand in for the one added on Loaded.
        _RibbonWorkspace.GetHexViewer().RemoveSelectionChangedHandler(New HexViewer.SelectionChangedHandler(
                                      AddressOf LiveViewCheck))
        _RibbonWorkspace.GetHexViewer().RemoveDisplayModeChangedHandler(New HexViewer.DisplayModeChangedHandler(
                                      AddressOf SelectedImagesChanged))
    End Sub

    Private Sub LiveViewCheck()
        ' The group is enabled only while the viewer reports an active selection.
        RibbonGroup.IsEnabled = _RibbonWorkspace.GetHexViewer().IsSelectionActive()
    End Sub

    Private Sub SelectedImagesChanged()
        ' All three toggles are cleared first, so at most one ends up checked: Text checks the
        ' second toggle, Hex the first, Mixed the third.
        SecondModeToggle.IsChecked = False
        FirstModeToggle.IsChecked = False
        ThirdModeToggle.IsChecked = False
        Select Case _RibbonWorkspace.GetHexViewer().GetDisplayMode()
            Case HexViewer.DisplayMode.Text : SecondModeToggle.IsChecked = True
            Case HexViewer.DisplayMode.Hex : FirstModeToggle.IsChecked = True
            Case HexViewer.DisplayMode.Mixed : ThirdModeToggle.IsChecked = True
            ' Any display mode outside these three throws.
            Case Else : Throw New Common.ExportException()
        End Select
    End Sub

    ''' <summary>
    ''' Despite its name, this click handler copies the viewer's dump to the clipboard.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        _RibbonWorkspace.GetHexViewer().CopyDumpToClipboard()
    End Sub

    Private Sub ThirdModeToggle_Click(sender As Object, e As RoutedEventArgs)
        _RibbonWorkspace.GetHexViewer().SetDisplayMode(HexViewer.DisplayMode.Mixed)
    End Sub

End Class
End Namespace
