''' <summary>
''' Check subclass whose constructor always passes ErrorCode.InvalidWorkGroupSize to its base.
''' </summary>
Friend NotInheritable Class WorkGroupSizeException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.InvalidWorkGroupSize)
    End Sub

End Class
