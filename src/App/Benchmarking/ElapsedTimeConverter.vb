' Turns a bound value into display text: its string form is parsed as a Long, and a value of zero
' or more is formatted under the invariant culture, uppercased and given a fixed prefix. Null,
' unparsable or negative input gets a shared fallback instead.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows.Data

Namespace App.Benchmarking
<ComVisibleAttribute(True)> _
Public NotInheritable Class ElapsedTimeConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return DisplayDefaults.fqh
        End If

        Dim number As Long
        If Not Long.TryParse(value.ToString(), number) Then
            Return DisplayDefaults.fqh
        End If

        ' Zero passes because only values below zero are caught, so "0" is formatted while "-3"
        ' returns the fallback.
        If number <= -1 Then
            Return DisplayDefaults.fqh
        End If

        Dim formatted As String = number.ToString(DisplayDefaults.fqe, CultureInfo.InvariantCulture).ToUpperInvariant()

        Return Strings.bko(1622517918) & formatted
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
End Namespace
