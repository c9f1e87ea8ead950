''' <summary>
''' Fixes the error code passed to Check.
''' </summary>
Friend NotInheritable Class InvalidContextException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.InvalidContext)
    End Sub
End Class

''' <summary>
''' Fixes the error code passed to Check.
''' </summary>
Friend NotInheritable Class DeviceNotAvailableException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.DeviceNotAvailable)
    End Sub
End Class
