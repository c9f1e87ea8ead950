' Loads bytes into an input editor, clears an output editor, and forwards each button or checkbox
' click to the shared model with the current editor contents and option states. Every model call
' goes through ?., so a window built without a model ignores those clicks, while the editor-reset
' helper still runs.
Imports System.Runtime.InteropServices
Imports System.Windows

Namespace App
<ComVisible(True)>
Partial Public NotInheritable Class EditorWindow

    Private ReadOnly model As EditorModel


    ''' <summary>
    ''' bytesArray is optional; null or empty leaves the input editor holding a single zero byte.
    ''' </summary>
    Public Sub New(sourceModel As EditorModel, Optional bytesArray As Byte() = Nothing)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        model = sourceModel

        ListView_Clear(InputEditor, bytesArray)
        ListView_Clear(OutputEditor, Nothing)
    End Sub

    Private Sub RemoveBackgroundImage(sender As Object, e As RoutedEventArgs)
        ListView_Clear(InputEditor, Nothing)
    End Sub

    Private Sub ApplyButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        model?.hzr(InputEditor.hwm(), FirstOptionItem.IsChecked)
    End Sub

    Private Sub ToggleButton_Click(sender As Object, e As RoutedEventArgs)
        model?.hzp(InputEditor.hwm(), FirstOptionItem.IsChecked)
    End Sub

    Private Sub CheckBox_Click_(sender As Object, e As RoutedEventArgs)
        model?.hzq(InputEditor.hwm(), FirstOptionItem.IsChecked)
    End Sub

    Private Sub ComputeButton_Click(sender As Object, ByVal y As RoutedEventArgs)
        ' The compute, analyze and run buttons pass input and output contents plus both options,
        ' second option before first.
        model?.hzv(InputEditor.hwm(), OutputEditor.hwm(), SecondOptionItem.IsChecked, FirstOptionItem.IsChecked)
    End Sub

    Private Sub AnalyzeButton_Click(sender As Object, ByVal y As RoutedEventArgs)
        model?.hzw(InputEditor.hwm(), OutputEditor.hwm(), SecondOptionItem.IsChecked, FirstOptionItem.IsChecked)
    End Sub

    Private Sub RunButton_Click(sender As Object, ByVal y As RoutedEventArgs)
        model?.hzu(InputEditor.hwm(), OutputEditor.hwm(), SecondOptionItem.IsChecked, FirstOptionItem.IsChecked)
    End Sub

    Private Sub ResetButton_Click(sender As Object, ByVal y As RoutedEventArgs)
        ' Passes a fixed 0 as the middle argument.
        model?.hzo(InputEditor.hwm(), 0L, FirstOptionItem.IsChecked)
    End Sub

    Private Sub ClearOutput_Click(sender As Object, ByVal y As RoutedEventArgs)
        ListView_Clear(OutputEditor, Nothing)
    End Sub

    Private Sub VerificationImage_ImageSourceChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Reloads the output editor with its own current content through ListView_Clear.
        ListView_Clear(OutputEditor, OutputEditor.hwm())
    End Sub

    Private Sub InputEditor_Changed(sender As Object, ByVal y As EventArgs)
        ListView_Clear(InputEditor, InputEditor.hwm())
    End Sub

    Private Sub MenuText_Click(sender As Object, ByVal y As RoutedEventArgs)
        OptionsPopup.IsOpen = True
    End Sub

    Private Sub MenuText_Click_1(sender As Object, ByVal y As RoutedEventArgs)
        OptionsPopup.IsOpen = False
    End Sub

    ''' <summary>
    ''' Resets the editor with hxr(True), then replaces its Stream with a new memory stream holding
    ''' a copy of byteArray; null or empty input yields a one-byte stream containing 0, so the
    ''' editor never receives an empty stream.
    ''' </summary>
    Private Sub ListView_Clear(ByVal editor As EditorModel, ByVal byteArray As Byte())
        editor.hxr(True)

        Dim stream As New System.IO.MemoryStream(1)
        If byteArray Is Nothing OrElse byteArray.Length = 0 Then
            stream.WriteByte(0)
        Else
            For Each b As Byte In byteArray
                stream.WriteByte(b)
            Next
        End If

        editor.Stream = stream
    End Sub

End Class
End Namespace
