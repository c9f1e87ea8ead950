' Turns a bound value into a Long for display using OffsetConverter.ddv, and passes edited values
' back unchanged.
Imports System.Windows.Data
Imports System.Globalization
Namespace App.Layout
<System.Runtime.InteropServices.ComVisible(True)>
Public NotInheritable Class StringToNumberConverter
  Implements IValueConverter
  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
    ' Null and unreadable text both show as an empty string; only a successful parse yields a
    ' Long.
    If value Is Nothing Then Return String.Empty
    Dim iresult As (Boolean, Long) = OffsetConverter.ddv(value.ToString)
    Dim istr As Boolean = iresult.Item1
    Dim ilng As Long = iresult.Item2
    If Not istr Then Return String.Empty 'When the text cannot be read as a number, we show nothing
    Return ilng
  End Function
  ''' <summary>
  ''' No parsing happens here, so the target's value reaches the source as it is.
  ''' </summary>
  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Return value
  End Function
End Class
End Namespace
