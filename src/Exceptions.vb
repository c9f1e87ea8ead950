''' <summary>
''' Defines sealed exception types that each pass one fixed ErrorCode to the Check base constructor.
''' The error kind therefore follows from the type thrown, and throwers supply no code.
''' </summary>
Friend NotInheritable Class InvalidContextException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.InvalidContext)
    End Sub
End Class

Friend NotInheritable Class DeviceNotAvailableException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.DeviceNotAvailable)
    End Sub
End Class

Friend NotInheritable Class InvalidOffsetException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.InvalidGlobalOffset)
    End Sub
End Class

Friend NotInheritable Class DeviceNotFoundException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.DeviceNotFound)
    End Sub
End Class

Friend NotInheritable Class UnsupportedFormatException : Inherits Check
    Public Sub New()
        MyBase.New(ErrorCode.ImageFormatNotSupported)
    End Sub
End Class
