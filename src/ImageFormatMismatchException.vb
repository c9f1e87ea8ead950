''' <summary>
''' Check raised with ErrorCode.ImageFormatMismatch and no other data.
''' </summary>
Friend NotInheritable Class ImageFormatMismatchException
    Inherits Check
    Sub New
        MyBase.New(ErrorCode.ImageFormatMismatch)
    End Sub
End Class
