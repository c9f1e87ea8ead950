' Converts a bound path string to its file-name part for WPF display, and converting back passes
' the value through unchanged.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows.Data

Namespace a
<ComVisible(True)>
Public NotInheritable Class FileNameConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim fichier As String

        ' Non-string values also become Nothing here, so they show as an empty string.
        fichier = TryCast(value, String)

        If fichier Is Nothing Then
            Return String.Empty
        End If

        ' For example, "C:\docs\report.txt" yields "report.txt".
        Return IO.Path.GetFileName(fichier)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function

End Class
End Namespace
