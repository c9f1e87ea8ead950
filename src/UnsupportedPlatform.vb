''' <summary>
''' Check raised when the current platform is not supported.
''' </summary>
Friend NotInheritable Class UnsupportedPlatform
    Inherits Check

    ''' <summary>
    ''' Always reports ErrorCode.InvalidPlatform and takes no details.
    ''' </summary>
    Public Sub New()
        MyBase.New(ErrorCode.InvalidPlatform)
    End Sub
End Class
