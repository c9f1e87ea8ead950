''' <summary>
''' Raised when entered values are refused; the message says why.
''' </summary>
Friend NotInheritable Class ValidationException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
