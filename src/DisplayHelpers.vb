Imports System.Windows.Controls

Friend Module DisplayHelpers
    Friend _currentDevice As Views.MainWindow2
    ''' <summary>
    ''' These brushes are shared module-wide. Error and Critical use the same colour.
    ''' </summary>
    Friend ErrorBrush As Windows.Media.Brush = Windows.Media.Brushes.DarkRed
    Friend CriticalBrush As Windows.Media.Brush = Windows.Media.Brushes.DarkRed
    Friend SuccessBrush As Windows.Media.Brush = Windows.Media.Brushes.Green
    Friend DefaultBrush As Windows.Media.Brush = Windows.Media.Brushes.Black

    ''' <summary>
    ''' This can be called from any thread; off the UI thread it re-runs itself through a blocking
    ''' Dispatcher.Invoke. A Nothing list or a non-GridView view is ignored.
    ''' </summary>
    Friend Sub ResetColumnWidths(listview As ListView)
        If listview Is Nothing Then
            Return
        End If
        If Not listview.Dispatcher.CheckAccess Then
            listview.Dispatcher.Invoke(Sub() ResetColumnWidths(listview))
            Return
        End If
        Dim gridView = TryCast(listview.View, GridView)
        If gridView IsNot Nothing Then
            ' Tweak all the column widths to 'fill' the view.
            For Each column As GridViewColumn In gridView.Columns
                ' Only auto-sized (NaN) columns are touched; fixed widths stay as set.
                If Double.IsNaN(column.Width) Then
                    'It is - to tell WPF to resize the column, we first
                    '(a) specifically assign the column's width to the Actual width
                    column.Width = column.ActualWidth
                    '(b) Now we can clear the Width value to return it to 'Auto' state
                    column.Width = Double.NaN
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the selected combo box item based on the tag property
    ''' </summary>
    ''' <param name="combo">The combo box element</param>
    ''' <param name="tagValue">The tag value to look for</param>
    Friend Sub SelectItemByTag(combo As ComboBox, tagValue As Long)
        ' Every item must be a ComboBoxItem whose Tag parses as Long, or the cast or parse throws.
        ' The first match wins, and no match leaves the selection unchanged.
        For index As Integer = 0 To combo.Items.Count - 1
            If Long.Parse(DirectCast(combo.Items(index), ComboBoxItem).Tag.ToString()) = tagValue Then
                combo.SelectedIndex = index
                Return
            End If
        Next
    End Sub
End Module
