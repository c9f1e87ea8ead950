' Shows a non-negative integer binding value as prefixed uppercase hexadecimal text, and anything
' else as DisplayFormats.NotAvailable.
Imports System.Globalization
Imports System.Windows.Data

Namespace App.Layout
    <System.Runtime.InteropServices.ComVisible(True)>
    Public NotInheritable Class HexValueConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Nothing, non-integer text and negative numbers all yield DisplayFormats.NotAvailable.
            If value Is Nothing Then Return DisplayFormats.NotAvailable
            Dim number As Long
            ' Parsing value.ToString lets both boxed integers and numeric strings through, while
            ' fractional or out-of-range text fails.
            If Not Long.TryParse(value.ToString, number) Then Return DisplayFormats.NotAvailable
            If number <= -1 Then Return DisplayFormats.NotAvailable

            Return Strings.ahm(1821389909) + number.ToString(DisplayFormats.HexFormat, CultureInfo.InvariantCulture).ToUpperInvariant
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Returns the value unchanged, so the hex text is never parsed back into a number.
            Return value
        End Function

    End Class
End Namespace
