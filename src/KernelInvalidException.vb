''' <summary>
''' Raises a Check failure carrying ErrorCode.InvalidKernel.
''' </summary>
Friend NotInheritable Class KernelInvalidException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.InvalidKernel)
    End Sub
End Class
