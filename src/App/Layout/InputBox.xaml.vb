Imports System.Windows

Namespace App.Layout
Public NotInheritable Partial Class CodeEntryDialog
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        CodeTextBox.Text = sy.gjb
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Trimmed, upper-cased, Strings.ahm text removed; the dialog stays open unless sy.gix
        ' returns True.
        If sy.gix(CodeTextBox.Text.Trim().ToUpperInvariant().Replace(Strings.ahm(1821459382), String.Empty)) Then Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
End Namespace
