Imports System.Windows

Public NotInheritable Class TabEntry

    Private _isVisible As Boolean
    Private _isClosed As Boolean

    Public Sub New(headerText As String, tabContent As System.Windows.Controls.UserControl, isVisible As Boolean)
        Header = headerText
        Content = tabContent
        _isVisible = isVisible
    End Sub

#Region "Properties"
    Public Property Header As String
    Public Property Content As System.Windows.Controls.UserControl

    ''' <summary>
    ''' Visibility comes from the flag given at construction, giving only Visible or Collapsed;
    ''' unlike Hidden, Collapsed also frees the tab's layout space.
    ''' </summary>
    Public Property ContentVisibility As Visibility
        Get
            Dim result As Visibility
            If _isVisible Then
                result = Visibility.Visible
            Else
                result = Visibility.Collapsed
            End If
            Return result
        End Get
        Set(value As Visibility)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Closing a tab flushes its page's state into the session stream, where one is open; the tab
    ''' counts as closed once that has returned.
    ''' </summary>
    Friend Sub BeginClose()
        If BinaryIo.Output IsNot Nothing Then DirectCast(Content, RemoteControlBase).FlushState()
        _isClosed = True
    End Sub

    Friend Function IsClosed() As Boolean
        Return _isClosed
    End Function

End Class
