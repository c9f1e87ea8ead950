' A ribbon panel that drives the page's hex viewer: buttons copy the selection or all lines, three
' toggles pick the file-hex, file-decimal or sector-offset view mode, and another button opens the
' goto panel filled with the current offset. On Loaded it subscribes to the viewer's selection and
' view-mode events, and on Unloaded it removes them, so the group box and toggles follow the
' viewer's state. Each handler fetches the viewer afresh through the page.
Imports System.Windows
Imports System.Windows.Controls

Namespace Views
    Public NotInheritable Class RibbonPanel
        Public Sub New(page As MainPageView)
            ' This call is required by the designer.
            InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.
            Me.pg = page
        End Sub

        ''' <summary>
        ''' Page given at construction; every handler reaches the hex viewer through it.
        ''' </summary>
        Private ReadOnly pg As MainPageView

        Private Sub RibbonPanel_Loaded(sender As Object, e As RoutedEventArgs)

            ' These handlers are paired with the removals in RibbonPanel_Unloaded, so a panel
            ' taken out of the tree stops receiving viewer events.
            pg.GetHexViewer().AddSelectionStateChangedHandler(AddressOf HexViewer_SelectionStateChanged)
            pg.GetHexViewer().AddViewModeChangedHandler(AddressOf HexViewer_ViewModeChanged)

        End Sub

        Private Sub RibbonPanel_Unloaded(sender As Object, e As RoutedEventArgs)

            pg.GetHexViewer().RemoveSelectionStateChangedHandler(AddressOf HexViewer_SelectionStateChanged)
            pg.GetHexViewer().RemoveViewModeChangedHandler(AddressOf HexViewer_ViewModeChanged)

        End Sub

        Private Sub HexViewer_SelectionStateChanged()

            ' The group box is enabled only while the viewer reports an active selection.
            GroupBox.IsEnabled = pg.GetHexViewer().IsSelectionActive()

        End Sub

        Private Sub HexViewer_ViewModeChanged()

            ' All three toggles are cleared first so that exactly one is checked for a known mode;
            ' an unrecognised mode throws EngineException instead.
            ModeOneToggle.IsChecked = False
            ModeZeroToggle.IsChecked = False
            ModeTwoToggle.IsChecked = False

            Select Case pg.GetHexViewer().GetViewMode()

                Case HexViewer.ViewMode.FILE_DECIMAL

                    ModeOneToggle.IsChecked = True

                Case HexViewer.ViewMode.FILE_HEX

                    ModeZeroToggle.IsChecked = True

                Case HexViewer.ViewMode.SECTOR_OFFSET

                    ModeTwoToggle.IsChecked = True

                Case Else

                    Throw New Helpers.EngineException()

            End Select

        End Sub

        Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)

            pg.GetHexViewer().CopySelection()

        End Sub

        Private Sub ForwardButton_Click(sender As Object, e As RoutedEventArgs)

            pg.GetHexViewer().CopyAllLines()

        End Sub

        ''' <summary>
        ''' The click only requests the mode; if the viewer then raises its mode-changed event,
        ''' HexViewer_ViewModeChanged resets the toggles to match.
        ''' </summary>
        Private Sub ModeZeroToggle_Click(sender As Object, e As RoutedEventArgs)

            pg.GetHexViewer().SetViewMode(HexViewer.ViewMode.FILE_HEX)

        End Sub

        Private Sub ModeOneToggle_Click(sender As Object, e As RoutedEventArgs)

            pg.GetHexViewer().SetViewMode(HexViewer.ViewMode.FILE_DECIMAL)

        End Sub

        Private Sub ModeTwoToggle_Click(sender As Object, e As RoutedEventArgs)

            pg.GetHexViewer().SetViewMode(HexViewer.ViewMode.SECTOR_OFFSET)

        End Sub

        Private Sub ShowCapacityButton_Click(sender As Object, e As RoutedEventArgs)

            Dim viewer As HexViewer = pg.GetHexViewer()

            ' The flag stops a second click from refilling an already open goto panel.
            If Not viewer._isGotoOpen Then

                viewer._isGotoOpen = True

                ' Canvas and scroll bar are disabled while the goto panel is shown.
                viewer.GetCanvas().IsEnabled = False
                viewer.GetScrollBar().IsEnabled = False
                viewer.GetGotoPanel().Visibility = Visibility.Visible

                ' The one offset is shown three ways: hex text via a format string from
                ' StringResolver, decimal, and a sector index by integer division by 512, e.g.
                ' offset 1300 gives sector 2.
                viewer.GetHexInput().Text = viewer.GetBufferOffset().ToString(StringResolver.Lookup(-2108051296))
                viewer.GetDecimalInput().Text = viewer.GetBufferOffset().ToString()
                viewer.GetSectorInput().Text = (viewer.GetBufferOffset() \ 512L).ToString()

            End If

        End Sub

        Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)

            pg.GetHexViewer().ShowSearchPanel()

        End Sub

    End Class
End Namespace
