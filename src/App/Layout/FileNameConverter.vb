' Binding converter that shows only the file-name part of a path string, returns an empty string
' for null or non-string values, and passes values back unchanged.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Data

Namespace App.Layout
<Runtime.InteropServices.ComVisible(True)> _
Public NotInheritable Class FileNameConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim text As String = TryCast(value, String)
        If text Is Nothing Then
            Return String.Empty
        End If
        ' A path ending in a directory separator yields an empty string.
        Return Path.GetFileName(text)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
End Namespace
