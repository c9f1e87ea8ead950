Imports System.Windows

Namespace App
Partial Public NotInheritable Class LicenseCodeWindow
    Inherits Window

#Region "Constructors"
    ''' <summary>
    ''' Konstruktor.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        Me.InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.GetAnswerBox.Text = AnswerChecker.gwi
    End Sub
#End Region

#Region "Validate code"
    ''' <summary>
    ''' Wenn der Lizenzcode bestätigt wird.
    ''' </summary>
    Private Sub OnSubmitClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Lizenzcode überprüfen.
        Dim licenseCode As String = Me.GetAnswerBox.Text.Trim.ToUpperInvariant.Replace(StringTable.bia(-1211223905), String.Empty)

        ' The code is trimmed, upper-cased independent of culture and stripped of one string-table
        ' entry. The window closes only when gwe accepts it and otherwise stays open.
        If AnswerChecker.gwe(licenseCode) Then Me.Close()
    End Sub
#End Region

End Class
End Namespace
