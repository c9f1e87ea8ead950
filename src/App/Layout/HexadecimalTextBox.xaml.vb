' Provides a WPF control that edits a non-negative Long as hexadecimal text, with up/down buttons,
' arrow keys and copy menu items. LongValue holds the state: its coerce callback clamps it into
' 0..MaximumValue, and its changed callback rewrites the inner text box and tooltip, then raises
' the value-changed handlers. Typed text flows back through OnTextChanged, which parses it into
' LongValue, so the text and the value keep updating each other. Lowering MaximumValue below the
' current value pushes the value down through the same path.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace App.Layout
    <System.Runtime.InteropServices.ComVisible(True)>
    Public NotInheritable Class HexNumberBox
        Inherits UserControl

        ''' <summary>
        ''' Holds the combined delegate of all value-changed subscribers; it is replaced only
        ''' through Interlocked in the add and remove methods, so concurrent subscribers do not
        ''' overwrite each other.
        ''' </summary>
        Private _valueChanged As EventHandler

        Public Sub New()
            InitializeComponent()
        End Sub

        'Evenements qui sera declancher si une valeur est changer
        Public Sub AddValueChanged(ByVal handler As EventHandler)
            Dim current As EventHandler = _valueChanged
            Dim previous As EventHandler
            ' Lock-free add: combine against a snapshot, and retry when CompareExchange returns
            ' something other than that snapshot, which means another thread swapped the field in
            ' between.
            Do
                previous = current
                Dim combined As EventHandler = DirectCast([Delegate].Combine(previous, handler), EventHandler)
                current = Interlocked.CompareExchange(_valueChanged, combined, previous)
            Loop While current IsNot previous
        End Sub

        Public Sub RemoveValueChanged(ByVal handler As EventHandler)
            Dim current As EventHandler = _valueChanged
            Dim previous As EventHandler
            Do
                previous = current
                ' Delegate.Remove yields Nothing when the last handler leaves, which clears the
                ' field; removing a handler that is not in the list leaves the list unchanged.
                Dim removed As EventHandler = DirectCast([Delegate].Remove(previous, handler), EventHandler)
                current = Interlocked.CompareExchange(_valueChanged, removed, previous)
            Loop While current IsNot previous
        End Sub

        'Ca recupere la valeur de longue sous forme de chaine HEXA
        Public Function GetDisplayText() As String
            ' Formats the current value with the dynamic-width setting, without the zero trimming
            ' that the text box display applies.
            Return OffsetConverter.LongToHexa(LongValue, WpfHexaEditor.Core.OffSetPanelFixedWidth.Dynamic)
        End Function

        'Valeur maximale qui peut être atteint par la longueur dans le code sous forme hexadecimale
        Public Shared ReadOnly MaximumValueProperty As DependencyProperty =
        DependencyProperty.Register("MaximumValue", GetType(Long), GetType(HexNumberBox),
            New FrameworkPropertyMetadata(Long.MaxValue, New PropertyChangedCallback(AddressOf MaximumValue_Changed)))

        Public Property MaximumValue As Long
            Get
                Return GetValue(MaximumValueProperty)
            End Get
            Set(ByVal Value As Long)
                SetValue(MaximumValueProperty, Value)
            End Set
        End Property

        Private Shared Sub MaximumValue_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim htb = TryCast(d, HexNumberBox)

            If htb Is Nothing Then
                Return
            End If

            If e.NewValue Is e.OldValue Then
                Return
            End If

            ' A change is forced only when the new maximum is below the current value; assigning
            ' LongValue again also reruns coercion against the new maximum.
            If htb.LongValue > CType(e.NewValue, Long) Then
                htb.OnTextChanged(CType(e.NewValue, Long))
            End If
        End Sub

        'Valeur de la longueur dans le code (integrer) Long
        Public Shared ReadOnly LongValueProperty As DependencyProperty =
        DependencyProperty.Register("LongValue", GetType(Long), GetType(HexNumberBox),
            New FrameworkPropertyMetadata(0L, New PropertyChangedCallback(AddressOf LongValueProperty_Changed),
            New CoerceValueCallback(AddressOf LongValueProperty_Coerce)))

        Public Property LongValue As Long
            Get
                Return GetValue(LongValueProperty)
            End Get
            Set(ByVal Value As Long)
                SetValue(LongValueProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Clamps to MaximumValue first and then to zero, so a negative maximum still yields 0; for
        ''' example, 300 with a maximum of 255 becomes 255, and -1 from the down button at 0 becomes
        ''' 0.
        ''' </summary>
        Private Shared Function LongValueProperty_Coerce(ByVal d As DependencyObject, ByVal baseValue As Object) As Object
            Dim htb = TryCast(d, HexNumberBox)
            Dim value = CType(baseValue, Long)

            If value > htb.MaximumValue Then
                value = htb.MaximumValue
            End If

            If value < 0 Then
                value = 0
            End If

            Return value
        End Function

        Private Shared Sub LongValueProperty_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim htb = TryCast(d, HexNumberBox)

            If htb Is Nothing Then
                Return
            End If

            If e.NewValue Is e.OldValue Then
                Return
            End If

            Dim value = OffsetConverter.LongToHexa(CType(e.NewValue, Long), WpfHexaEditor.Core.OffSetPanelFixedWidth.Dynamic)

            ' The converter's overflow marker is shown as sixteen F digits; otherwise leading
            ' zeros are trimmed only from strings of three or more characters, so "00FF" shows as
            ' "FF" while "0F" stays unchanged.
            If value = "TOO LARGE" Then
                value = "FFFFFFFFFFFFFFFF"
            Else
                If value.Length >= 3 Then
                    value = value.TrimStart("0"c)
                End If
            End If

            htb.ValueTextBox.Text = value.ToUpperInvariant()
            ' The caret moves to the end so that typing continues after the rewritten text.
            htb.ValueTextBox.CaretIndex = htb.ValueTextBox.Text.Length
            htb.ToolTip = CType(e.NewValue, Long)
            ' Subscribers are notified only after the text and tooltip already show the new value.
            htb._valueChanged?.Invoke(htb, New EventArgs())
        End Sub

        'Code pour incrementer ou reduire la valeur de la longueur avec le click du boutton
        Private Sub OnDownButton_Click()
            ' At 0 this sets -1, which coercion holds at 0.
            Me.LongValue -= 1
        End Sub

        Private Sub OnUpButton_Click()
            ' Stops at Long.MaxValue, where adding 1 would throw an overflow.
            If Me.LongValue = Long.MaxValue Then Return
            Me.LongValue += 1
        End Sub

        Private Sub OnTextChanged(ByVal value As Long)
            Me.LongValue = value
        End Sub

        Private Sub OnTextChanged(ByVal value As String)
            Dim changed As (result As Boolean, value As Long) = OffsetConverter.StringToLong(value)
            ' Text that does not parse sets the value to 0.
            Me.LongValue = If(changed.result, changed.value, 0)
        End Sub

        Private Sub ValueTextBox_OnPreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            ' Marks every key other than hex digits, backspace, delete, arrows, tab and enter as
            ' handled, so the text box never receives those keys.
            e.Handled = Not KeyFilter.IsHexKey(e.Key) AndAlso
                        Not KeyFilter.IsBackspaceKey(e.Key) AndAlso
                        Not KeyFilter.IsDeleteKey(e.Key) AndAlso
                        Not KeyFilter.IsArrowKey(e.Key) AndAlso
                        Not KeyFilter.IsTabKey(e.Key) AndAlso
                        Not KeyFilter.IsEnterKey(e.Key)
        End Sub

        Private Sub ValueTextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.Key = Key.Up Then
                OnUpButton_Click()
            End If
            If e.Key = Key.Down Then
                OnDownButton_Click()
            End If
            ValueTextBox.Focus()
        End Sub

        Private Sub ButtonUp_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            OnUpButton_Click()
        End Sub

        Private Sub ButtonDown_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            OnDownButton_Click()
        End Sub

        Private Sub ValueTextBox_OnTextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
            OnTextChanged(ValueTextBox.Text)

            ' When the typed number differs from LongValue, for example because coercion clamped
            ' it, the changed callback runs with LongValue as the new value, so typing 1FF with a
            ' maximum of FF rewrites the text to FF.
            Dim typed As (result As Boolean, value As Long) = OffsetConverter.StringToLong(ValueTextBox.Text)
            If typed.result AndAlso typed.value <> LongValue Then
                LongValueProperty_Changed(Me, New DependencyPropertyChangedEventArgs(LongValueProperty, typed.value, LongValue))
            End If
        End Sub

        Private Sub MenuItem_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' Copies the displayed text with a 0x prefix; the decimal item copies LongValue in
            ' base ten instead.
            Clipboard.SetText("0x" + ValueTextBox.Text)
        End Sub

        Private Sub CopyDecimal_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Clipboard.SetText(LongValue.ToString())
        End Sub
    End Class
End Namespace
