''' <summary>
''' Updates WinForms and WPF display controls only when the new value differs from the current one.
''' SetProgress maps a fraction onto the bar's Minimum..Maximum range and clamps the result.
''' Example: range 0..200 at 0.25 gives 50, and 1.3 clamps to 200. SetProgress also sets the tooltip
''' to the percentage formatted with looked-up text. SetProgressRatio divides current by maximum and
''' uses 1.0 when maximum is 0, so an empty total shows a full bar. The label helpers compare the
''' existing text before assigning.
''' </summary>
Friend Module ProgressDisplay
#Region "Helper Methods (WinForms)"
  Friend Sub SetProgress(
      progressControl As System.Windows.Forms.ProgressBar,
      percentage As Double,
      toolTipDisplay As System.Windows.Forms.ToolTip
  )
    Dim scaledValue As Integer = CInt(
        (progressControl.Maximum - progressControl.Minimum) * percentage +
        progressControl.Minimum)

    If scaledValue > progressControl.Maximum Then
      scaledValue = progressControl.Maximum
    End If

    If scaledValue < progressControl.Minimum Then
      scaledValue = progressControl.Minimum
    End If

    If progressControl.Value <> scaledValue Then
      progressControl.Value = scaledValue
    End If

    If toolTipDisplay IsNot Nothing Then
      Dim percent As Double = percentage * 100.0
      Dim title As String = percent.ToString(StringResolver.Lookup(-2108067539)) &
          StringResolver.Lookup(-2108067530)

      If toolTipDisplay.GetToolTip(progressControl) <> title Then
        toolTipDisplay.SetToolTip(progressControl, title)
      End If
    End If
  End Sub

  Friend Sub SetProgressRatio(
      progressControl As System.Windows.Forms.ProgressBar,
      currentValue As Long,
      maximumValue As Long,
      toolTipDisplay As System.Windows.Forms.ToolTip
  )
    SetProgress(
        progressControl,
        If(maximumValue = 0, 1.0, CDbl(currentValue) / CDbl(maximumValue)),
        toolTipDisplay)
  End Sub

  Friend Sub SetLabelText(labelControl As System.Windows.Controls.Label, text As String)
    If labelControl.Content.ToString() <> text Then labelControl.Content = text
  End Sub

  Friend Sub SetFormattedLabelText(labelControl As System.Windows.Forms.Label, format As String,
      arg0 As Object, arg1 As Object, arg2 As Object, arg3 As Object)
    Dim formatted As String = String.Format(format, New Object() {arg0, arg1, arg2, arg3})
    If labelControl.Text <> formatted Then labelControl.Text = formatted
  End Sub
#End Region
End Module
