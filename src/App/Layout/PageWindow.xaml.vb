' A window hosts a hex editor over an in-memory byte buffer, and its buttons send the editor's
' current bytes to the owning HexEditor to write, verify, read or erase. LoadData is the single
' path that resets the editor and installs a fresh buffer, and the constructor, Clear and
' ReloadFromEditor all go through it.
Imports System.Windows

Namespace App.Layout
<Runtime.InteropServices.ComVisible(True)>
Public NotInheritable Class DataViewWindow : Inherits Window
    Private ReadOnly _owner As HexEditor
    Private _buffer As New IO.MemoryStream(1)
    Sub New(owner As HexEditor, Optional data As Byte() = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        _owner = owner
        LoadData(data)

    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        LoadData()
    End Sub

    Private Sub ReloadFromEditor(sender As Object, e As EventArgs)
        ' GetData is evaluated as the argument before LoadData resets the editor, so the editor's
        ' current bytes survive the reset and are loaded back.
        LoadData(_hexEditor.GetData())
    End Sub

    Private Sub WriteButton_Click(sender As Object, e As RoutedEventArgs)
        ' Each owner action exits early when the window was built with Nothing as owner, while
        ' viewing and clearing still work.
        If _owner Is Nothing Then Exit Sub
        _owner.WriteData(_hexEditor.GetData(), True)
    End Sub

    Private Sub VerifyButton_Click(sender As Object, e As RoutedEventArgs)
        If _owner Is Nothing Then Exit Sub
        _owner.VerifyData(_hexEditor.GetData(), 0, False)
    End Sub

    Private Sub ReadButton_Click(sender As Object, e As RoutedEventArgs)
        If _owner Is Nothing Then Exit Sub
        _owner.ReadData(_hexEditor.GetData(), False)
    End Sub

    Private Sub EraseButton_Click(sender As Object, e As RoutedEventArgs)
        If _owner Is Nothing Then Exit Sub
        _owner.EraseData(_hexEditor.GetData(), False)
    End Sub

    ''' <summary>
    ''' The buffer is never empty, because null or zero-length data becomes a single zero byte, so
    ''' LoadData() gives a stream of length 1.
    ''' </summary>
    Private Sub LoadData(Optional data As Byte() = Nothing)
        _hexEditor.Reset(True)

        ' A new stream starts each load at length zero, so no bytes from an earlier load remain
        ' after the copy below.
        _buffer = New IO.MemoryStream(1)
        If data Is Nothing OrElse data.Length = 0 Then
            _buffer.WriteByte(0)
        Else
            For Each B In data
                _buffer.WriteByte(B)
            Next
        End If

        _hexEditor.Stream = _buffer
    End Sub
End Class
End Namespace
