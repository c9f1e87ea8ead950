' Parses a bound value's text into a Long for WPF bindings, giving an empty string for Nothing or
' unparseable input, and passes values back unchanged.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows.Data

Namespace App
<ComVisible(True)> Public NotInheritable Class StringToLongConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return String.Empty

        ' Item1 is the success flag and Item2 the number; the culture argument is not passed to
        ' the parser.
        Dim result As (Boolean, Long) = NumericParser.TryParseLong(value.ToString())
        Dim success As Boolean = result.Item1
        Dim parsed As Long = result.Item2

        If Not success Then Return String.Empty

        Return parsed
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' No parsing happens on the way back.
        Return value
    End Function

End Class
End Namespace
