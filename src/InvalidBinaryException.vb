''' <summary>
''' Check raised with ErrorCode.InvalidBinary; the constructor takes no arguments.
''' </summary>
Friend NotInheritable Class InvalidBinaryException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.InvalidBinary)
    End Sub
End Class
