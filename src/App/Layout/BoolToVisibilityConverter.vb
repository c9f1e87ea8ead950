' Turns a Boolean binding value into a WPF Visibility, flipping it first when InvertValue is set;
' false normally maps to Collapsed, and only one-way binding is supported.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace App.Layout
    <System.Runtime.InteropServices.ComVisible(True)>
    Public NotInheritable Class BoolToVisibilityConverter
        Implements IValueConverter

        Public Property InvertValue() As Boolean

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim visible As Boolean = DirectCast(value, Boolean)
            If InvertValue = True Then visible = Not visible
            ' When the converter parameter equals this particular string, false becomes Hidden,
            ' which keeps the element's layout space, instead of Collapsed.
            If DirectCast(parameter, String) = Strings.ahm(1821390174) Then Return If(visible, Visibility.Visible, Visibility.Hidden)
            Return If(visible, Visibility.Visible, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class
End Namespace
