''' <summary>
''' A Check whose error code is always ErrorCode.InvalidProgram.
''' </summary>
Friend NotInheritable Class InvalidProgramFailure : Inherits Check
    Public Sub New()
        MyBase.New(ErrorCode.InvalidProgram)
    End Sub
End Class
