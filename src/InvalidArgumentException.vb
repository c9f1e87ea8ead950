''' <summary>
''' A Check preset to the InvalidArgumentValue error code.
''' </summary>
Friend NotInheritable Class InvalidArgumentException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.InvalidArgumentValue)
    End Sub
End Class
