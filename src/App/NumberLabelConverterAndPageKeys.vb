' Turns a bound value into a display label: a value whose text parses as a non-negative Long
' becomes a looked-up prefix followed by the number formatted and upper-cased, and anything else
' becomes a placeholder. Converting back hands the value over unchanged. PageKeys holds string
' constants that name pages.
Imports System.Globalization
Imports System.Windows.Data

Namespace App
    <System.Runtime.InteropServices.ComVisible(True)>
    Public NotInheritable Class NumberLabelConverter
        Implements IValueConverter

        Public Function [Convert](ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object,
                                  ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing Then
                Return DisplayFormats.NotAvailable
            End If
            Dim number As Long
            ' Parsing the value's text accepts both "42" and an Integer 42, while "4.5" or text
            ' beyond the Long range fails and gives the placeholder.
            If Not Long.TryParse(value.ToString(), number) Then
                Return DisplayFormats.NotAvailable
            End If
            ' Zero passes, and -1 or any lower value is shown as the placeholder.
            If number <= -1 Then
                Return DisplayFormats.NotAvailable
            End If
            Return StringTable.GetString(-162077197) + number.ToString(DisplayFormats.HexFormat, CultureInfo.InvariantCulture).ToUpperInvariant()
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) _
            As Object Implements IValueConverter.ConvertBack
            ' The label text is not parsed back into a number.
            Return value
        End Function
    End Class

    ''' <summary>
    ''' These are Const values, so callers get copies of them when they are compiled.
    ''' </summary>
    Public NotInheritable Class PageKeys
        Public Const SettingsPage As String = "settings"
        Public Const DiskListPage As String = "disk-list"
        Public Const DiskImagerPage As String = "disk-imager"
        Public Const RaidAnalysisPage As String = "raid-analysis"
        Public Const FilesystemPage As String = "filesystem"
        Public Const RaidManualPage As String = "raid-manual"
    End Class
End Namespace
