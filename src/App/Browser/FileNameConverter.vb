' A WPF value converter that displays only the file-name part of a path string. Null or non-string
' values become an empty string, and ConvertBack returns its input unchanged.
Imports System.Globalization
Imports System.Windows.Data
Imports System.IO

Namespace App.Browser
<System.Runtime.InteropServices.ComVisible(True)>
Public NotInheritable Class FileNameConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim text As String = TryCast(value, String)
        If text Is Nothing Then
            Return String.Empty
        End If
        ' For example, "C:\data\report.txt" gives "report.txt".
        Return Path.GetFileName(text)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
End Namespace
