''' <summary>
''' A Check that is always built with ErrorCode.InvalidOperation.
''' </summary>
Friend NotInheritable Class InvalidOperationFailure
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.InvalidOperation)
    End Sub
End Class
