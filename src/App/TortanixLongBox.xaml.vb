' Hexadecimal number entry box backed by a Long dependency property. The property is coerced into
' the range 0 to MaximumValue. Each change rewrites the text box as uppercase hex without leading
' zeros, sets the tooltip to the number and raises a private ValueChanged event that callers
' subscribe to through the add and remove methods. Up and Down keys and the two buttons step the
' value by one. Typed text is parsed back, and a text that is clamped or unparseable is replaced
' with the coerced value.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports WpfHexaEditor.Core

Namespace App
''' <summary>
''' Interaction logic for TortanixLongBox.xaml
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public NotInheritable Class LongValueBox
#Region "Events/Constructor"

    ''' <summary>
    ''' Private, so outside code can only attach and detach handlers through AddValueChanged and
    ''' RemoveValueChanged.
    ''' </summary>
    Private Event ValueChanged As EventHandler

    ''' <summary>
    ''' Custom event for long value changed
    ''' </summary>
    Public Sub AddValueChanged(ByVal value As EventHandler)
        AddHandler Me.ValueChanged, value
    End Sub

    Public Sub RemoveValueChanged(ByVal value As EventHandler)
        RemoveHandler Me.ValueChanged, value
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region " .ToString() let me to have offset in textblock"

    Public Function ToHexString() As String
        Return HexConverter.LongToHex(LongValue, OffSetPanelFixedWidth.Dynamic)
    End Function

#End Region

#Region "Max/Min/Current LongValue"

    ''' <summary>
    ''' The maximum value
    ''' </summary>
    Public Shared ReadOnly MaximumValueProperty As DependencyProperty =
        DependencyProperty.Register(StringTable.GetString(-162071770), GetType(Long), GetType(LongValueBox),
            New FrameworkPropertyMetadata(Long.MaxValue, New PropertyChangedCallback(AddressOf OnMaximumValueChanged)))

    Public Property MaximumValue() As Long
        Get
            Return CLng(GetValue(MaximumValueProperty))
        End Get
        Set(ByVal value As Long)
            SetValue(MaximumValueProperty, value)
        End Set
    End Property

    Private Shared Sub OnMaximumValueChanged(ByVal d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control As LongValueBox = TryCast(d, LongValueBox)

        If control Is Nothing Then Return
        If e.NewValue Is e.OldValue Then Return
        ' Lowering the maximum below the current value pulls the value down. For example, value
        ' 500 with a new maximum of 300 becomes 300, while a value already in range is left alone.
        If control.LongValue <= CLng(e.NewValue) Then Return

        control.SetLongValue(CLng(e.NewValue))
    End Sub

    ''' <summary>
    ''' Get/Set current value of control
    ''' </summary>
    Public Shared ReadOnly LongValueProperty As DependencyProperty =
        DependencyProperty.Register(StringTable.GetString(-162071749), GetType(Long), GetType(LongValueBox),
            New FrameworkPropertyMetadata(0L, New PropertyChangedCallback(AddressOf OnLongValueChanged), New CoerceValueCallback(AddressOf CoerceLongValue)))

    ''' <summary>
    ''' Get/Set value of control
    ''' </summary>
    Public Property LongValue() As Long
        Get
            Return CLng(GetValue(LongValueProperty))
        End Get
        Set(ByVal value As Long)
            SetValue(LongValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' CoerceValue controls
    ''' </summary>
    Private Shared Function CoerceLongValue(ByVal d As DependencyObject,
                                            value As [Object]) As [Object]
        Dim control As LongValueBox = TryCast(d, LongValueBox)
        Dim tmp As Long = CLng(value)

        ' Clamps into 0 to MaximumValue. For example, decrementing from 0 gives -1, which is
        ' coerced back to 0.
        If tmp > control.MaximumValue Then tmp = control.MaximumValue
        If tmp < 0 Then tmp = 0

        Return tmp
    End Function

    ''' <summary>
    ''' LongValue Changed callback
    ''' </summary>
    Private Shared Sub OnLongValueChanged(d As DependencyObject,
                                          e As DependencyPropertyChangedEventArgs)
        Dim control As LongValueBox = TryCast(d, LongValueBox)

        If control Is Nothing Then Return
        If e.NewValue Is e.OldValue Then Return

        'Get modified value
        Dim value As String = HexConverter.LongToHex(CLng(e.NewValue), OffSetPanelFixedWidth.Dynamic)

        ' One particular formatted result is swapped for another table string. Otherwise strings
        ' of three or more characters lose their leading zeros, so "0001A" becomes "1A".
        If value = StringTable.GetString(-162071733) Then
            value = StringTable.GetString(-162024588)
        ElseIf value.Length >= 3 Then
            value = value.TrimStart("0"c)
        End If

        'Apply change
        control.ValueTextBox.Text = value.ToUpperInvariant()
        ' Moves the caret to the end so typing continues after the rewritten text.
        control.ValueTextBox.CaretIndex = control.ValueTextBox.Text.Length
        control.ToolTip = e.NewValue

        ' Raised after the text and tooltip have been updated, so handlers see the display in sync
        ' with LongValue.
        control.ValueChangedEvent?.Invoke(control, New EventArgs())
    End Sub

#End Region

#Region "LongValue methods (increment/decrement)"

    Private Sub DecrementLongValue()
        Me.LongValue -= 1
    End Sub

    Private Sub IncrementLongValue()
        ' Stops at Long.MaxValue so that adding 1 cannot overflow.
        If Me.LongValue = Long.MaxValue Then Return
        Me.LongValue += 1
    End Sub

    Private Sub SetLongValue(ByVal value As Long)
        Me.LongValue = value
    End Sub

    Private Sub SetLongValue(ByVal value As String)
        Dim tmp = HexConverter.HexToLong(value)

        ' Text that fails to parse sets the value to 0.
        Me.LongValue = If(tmp.Item1, tmp.Item2, 0)
    End Sub

#Region "Keyboard event handling"

    ''' <summary>
    ''' PreviewKeyDown raised
    ''' </summary>
    Private Sub ValueTextBox_PreviewKeyDown(ByVal sender As Object, e As KeyEventArgs)
        ' Marks every other key as handled, so only digits, hex letters, arrows, Backspace, Tab
        ' and Delete reach the text box.
        e.Handled = Not KeyValidator.IsNumericKey(e.Key) AndAlso
                    Not KeyValidator.IsHexKey(e.Key) AndAlso
                    Not KeyValidator.IsArrowKey(e.Key) AndAlso
                    Not KeyValidator.IsBackspaceKey(e.Key) AndAlso
                    Not KeyValidator.IsTabKey(e.Key) AndAlso
                    Not KeyValidator.IsDeleteKey(e.Key)
    End Sub

    ''' <summary>
    ''' KeyDown raised
    ''' </summary>
    Private Sub ValueTextBox_KeyDown(ByVal sender As Object, e As KeyEventArgs)
        If e.Key = Key.Up Then IncrementLongValue()
        If e.Key = Key.Down Then DecrementLongValue()

        ' Returns focus to the text box after a key press.
        ValueTextBox.Focus()
    End Sub

    Private Sub UpButton_Click(ByVal sender As Object, e As RoutedEventArgs)
        IncrementLongValue()
    End Sub

    Private Sub DownButton_Click(ByVal sender As Object, e As RoutedEventArgs)
        DecrementLongValue()
    End Sub

#End Region

#Region "GUI Control"

    Private Sub ValueTextBox_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)
        SetLongValue(ValueTextBox.Text)

        ' If coercion changed the typed number, the property may not change at all. For example,
        ' with a maximum of 255, typing "1FF" while the value is already 255 raises no callback.
        ' The callback is therefore invoked directly to rewrite the text as "FF".
        Dim typed = HexConverter.HexToLong(ValueTextBox.Text)
        If typed.Item1 AndAlso typed.Item2 <> LongValue Then
            OnLongValueChanged(Me, New DependencyPropertyChangedEventArgs(LongValueProperty, typed.Item2, LongValue))
        End If
    End Sub

#End Region

#End Region

#Region "User Controls event Handling"
    ''' <summary>
    ''' Raised when the copy menu is clicked
    ''' </summary>
    Private Sub CopyOffsetMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the displayed hex text after a prefix from the string table.
        Clipboard.SetText(StringTable.GetString(-162077197) & ValueTextBox.Text)
    End Sub

    Private Sub CopyLongValueMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the value in decimal rather than hex.
        Clipboard.SetText(LongValue.ToString)
    End Sub

#End Region

End Class
End Namespace
