' Provides a WPF binding converter that turns an integer-like value into an uppercase hexadecimal
' string with a prefix from the resource strings. Anything it can't use, such as Nothing,
' non-numeric text or a negative number, falls back to FormatConstants.UnknownValue. ConvertBack
' returns the value unchanged.
Imports System.Globalization
Imports System.Windows.Data

Namespace App.Ribbon
''' <summary>
''' Converts a non-negative offset to a hexadecimal string.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public NotInheritable Class HexValueConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, _
                            ByVal targetType As System.Type, _
                            ByVal parameter As Object, _
                            ByVal culture As System.Globalization.CultureInfo) _
                            As Object Implements IValueConverter.Convert

        If (value Is Nothing) Then
            Return FormatConstants.UnknownValue
        End If
        Dim offset As Long
        ' Parses the value's text form, so both a boxed number and a numeric string are accepted.
        If (Not Long.TryParse(value.ToString(), offset)) Then
            Return FormatConstants.UnknownValue
        End If
        ' A negative offset such as -1 is shown as the unknown marker rather than as a hex string.
        If (offset <= -1) Then
            Return FormatConstants.UnknownValue
        End If
        ' Formats the digits with the offset format specifier and invariant culture, uppercases
        ' them and then puts the prefix string in front.
        Return ResourceStrings.GetString(36894062) + offset.ToString(FormatConstants.NumberFormatSpecifierOffset, CultureInfo.InvariantCulture).ToUpperInvariant()

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return value
    End Function

End Class
End Namespace
