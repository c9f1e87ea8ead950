' A numeric box that keeps a non-negative Long in the LongValue dependency property, capped by
' MaximumValue, and shows it as text in ValueTextBox. Each assignment to LongValue passes through
' the coerce callback, which clamps it to 0..MaximumValue. It then passes through the changed
' callback, which rewrites the text, caret and tooltip and raises ValueChanged. Typing goes the
' other way: TextChanged parses the text back into LongValue, while arrow keys and the two buttons
' step the value by one. Lowering MaximumValue below the current value pulls the value down to the
' new maximum.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports WpfHexaEditor.Core

Namespace App
<System.Runtime.InteropServices.ComVisible(True)>
Partial Public NotInheritable Class NumericValueBox

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Events"
    ''' <summary>
    ''' Appear when value changed
    ''' </summary>
    Public Event ValueChanged As EventHandler

    Public Overloads Function GetFormattedValue() As String
        ' Uses the same formatting call and dynamic width as the changed callback, but without its
        ' padding removal or upper-casing.
        Return NumericParser.gay(Me.LongValue, OffSetPanelFixedWidth.Dynamic)
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Defaults to Long.MaxValue, so until a maximum is set only the lower bound of 0 takes effect
    ''' during coercion.
    ''' </summary>
    Public Shared ReadOnly MaximumValueProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(MaximumValue), GetType(Long), GetType(NumericValueBox),
            New FrameworkPropertyMetadata(Long.MaxValue, AddressOf OnMaximumValueChanged))
    ''' <summary>
    ''' Gets or sets the MaximumValue Dependency Property.
    ''' </summary>
    Public Property MaximumValue() As Long
        Get
            Return GetValue(MaximumValueProperty)
        End Get
        Set(ByVal value As Long)
            SetValue(MaximumValueProperty, value)
        End Set
    End Property

    Private Shared Sub OnMaximumValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim myNumericUpDown As NumericValueBox = TryCast(d, NumericValueBox)
        If myNumericUpDown Is Nothing OrElse e.NewValue Is e.OldValue Then Return
        Dim newMaximum As Long = CLng(e.NewValue)
        Dim myLongValue As Long = myNumericUpDown.LongValue
        ' Only a maximum below the current value forces a change: with value 500, a new maximum of
        ' 300 sets LongValue to 300, while a new maximum of 800 leaves 500 alone.
        If myLongValue > newMaximum Then
            myNumericUpDown.InitValue(newMaximum)
        End If
    End Sub

    ''' <summary>
    ''' Defaults to 0; every assignment is first coerced by LongValueCoerceCallback, and
    ''' LongValuePropertyChangedCallback then reacts to the coerced result.
    ''' </summary>
    Public Shared ReadOnly LongValueProperty As DependencyProperty = DependencyProperty.Register(NameOf(LongValue), GetType(Long), GetType(NumericValueBox),
        New FrameworkPropertyMetadata(CLng(0), AddressOf LongValuePropertyChangedCallback, AddressOf LongValueCoerceCallback))

    Public Property LongValue() As Long
        Get
            Return GetValue(LongValueProperty)
        End Get
        Set(ByVal value As Long)
            SetValue(LongValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Clamps the upper bound first, then the lower one: with maximum 100, 150 becomes 100 and -5
    ''' becomes 0.
    ''' </summary>
    Private Shared Function LongValueCoerceCallback(ByVal d As DependencyObject, ByVal baseValue As Object) As Object
        Dim myNumericUpDown As NumericValueBox = TryCast(d, NumericValueBox)
        Dim value As Long = CLng(baseValue)
        If value > myNumericUpDown.MaximumValue Then
            value = myNumericUpDown.MaximumValue
        End If
        If value < 0 Then
            value = 0
        End If
        Return value
    End Function

    Private Shared Sub LongValuePropertyChangedCallback(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim myLongUpDown As NumericValueBox = TryCast(d, NumericValueBox)

        If myLongUpDown Is Nothing OrElse e.NewValue Is e.OldValue Then Return
        Dim value As String = NumericParser.gay(CLng(e.NewValue), OffSetPanelFixedWidth.Dynamic)

        ' Remove padding
        If value = "00000000" Then
            value = "00"
        ElseIf value.Length >= 3 Then
            value = value.TrimStart("0"c)
        End If

        ' Setting Text re-enters TextBox_TextChanged; the caret is moved to the end so typing
        ' continues after the last character.
        myLongUpDown.ValueTextBox.Text = value.ToUpperInvariant
        myLongUpDown.ValueTextBox.CaretIndex = myLongUpDown.ValueTextBox.Text.Length

        ' The tooltip carries the raw number, while the box carries the formatted text.
        myLongUpDown.ToolTip = e.NewValue

        ' Raised only after the text has been rewritten, so handlers see the box and LongValue in
        ' agreement.
        myLongUpDown.ValueChangedEvent?.Invoke(myLongUpDown, New EventArgs)
    End Sub

#End Region

#Region "Call Event"

    Private Sub Decrement()
        ' No lower guard is needed: 0 - 1 gives -1, which coercion turns back into 0.
        LongValue -= 1
    End Sub

    Private Sub Increment()
        ' Without this guard, Long.MaxValue + 1 would overflow in VB's checked arithmetic before
        ' coercion could clamp it.
        If LongValue = Long.MaxValue Then Return
        LongValue += 1
    End Sub

    Private Sub InitValue(ByVal value As Long)
        LongValue = value
    End Sub

    ''' <summary>
    ''' NumericParser.gbi returns a success flag and a number; on a failed parse LongValue becomes
    ''' 0.
    ''' </summary>
    Private Sub InitValue(ByVal value As String)
        Dim longData = NumericParser.gbi(value)
        LongValue = If(longData.Item1, longData.Item2, 0)
    End Sub

#End Region

#Region "Keyboard and mouse"

    Private Sub TextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' The key is marked handled, and so kept from the text box, unless one of the six
        ' KeyClassifier checks accepts it.
        e.Handled = Not (KeyClassifier.brw(e.Key) OrElse
            KeyClassifier.bsa(e.Key) OrElse
            KeyClassifier.bsc(e.Key) OrElse
            KeyClassifier.brz(e.Key) OrElse
            KeyClassifier.bsn(e.Key) OrElse
            KeyClassifier.bsm(e.Key))
    End Sub

    Private Sub TextBox_KeyDown(sender As Object, e As KeyEventArgs)
        ' Focus returns to the text box after any key, not only after Up or Down.
        If e.Key = Key.Up Then Increment()
        If e.Key = Key.Down Then Decrement()
        ValueTextBox.Focus()
    End Sub

    Private Sub UpButton_Click(sender As Object, e As RoutedEventArgs)
        Increment()
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Decrement()
    End Sub

    Private Sub TextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' If coercion changed the typed number, the callback is run by hand with the stored
        ' LongValue as its new value, so the box is rewritten. For example, with maximum 255,
        ' typing 300 stores 255 and the text is replaced with the formatted 255.
        InitValue(ValueTextBox.Text)

        Dim typed = NumericParser.gbi(ValueTextBox.Text)
        If typed.Item1 AndAlso typed.Item2 <> LongValue Then
            LongValuePropertyChangedCallback(Me, New DependencyPropertyChangedEventArgs(LongValueProperty, typed.Item2, LongValue))
        End If
    End Sub

    Private Sub MenuItemCopyValueHex_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the text exactly as displayed, whereas MenuItemCopyValue_Click copies the plain
        ' decimal number.
        Clipboard.SetText("" & ValueTextBox.Text)
    End Sub

    Private Sub MenuItemCopyValue_Click(sender As Object, e As RoutedEventArgs)
        Clipboard.SetText(LongValue.ToString())
    End Sub

#End Region

End Class
End Namespace
