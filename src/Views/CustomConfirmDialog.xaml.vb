' Shows the caller-supplied Text in a modal dialog and reports the user's choice through
' DialogResult: true from one button, false from the other. The Closing handler cancels every
' close not started by those buttons, so the window cannot be dismissed any other way.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Fluent

Namespace Views
    Public NotInheritable Class TextInputDialog
        Inherits RibbonWindow
        Friend Property Text As String = String.Empty
        ''' <summary>
        ''' Lets the Closing handler tell button closes apart from title-bar or keyboard closes.
        ''' </summary>
        Private IsClosedByFunc As Boolean = False

        Sub New()
            InitializeComponent()
        End Sub

        Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
            ' Set first, because assigning DialogResult on a modal window already starts closing.
            IsClosedByFunc = True
            DialogResult = True
            Close()
        End Sub

        Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
            IsClosedByFunc = True
            DialogResult = False
            Close()
        End Sub

        ''' <summary>
        ''' Text is copied only once here, so it must be set before the window loads.
        ''' </summary>
        Private Sub ConfirmDialog_Loaded(sender As Object, e As RoutedEventArgs)
            PreviewBlock.Text = Text
            OkButton.Focus()
            Keyboard.Focus(OkButton)
        End Sub

        Private Sub ConfirmDialog_Closing(sender As Object, e As CancelEventArgs)
            If Not IsClosedByFunc Then
                e.Cancel = True
            End If
        End Sub

    End Class
End Namespace
