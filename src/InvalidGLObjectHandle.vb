''' <summary>
''' A Check whose only content is the error code ErrorCode.InvalidGLObject, passed to its base.
''' </summary>
Friend NotInheritable Class InvalidGLObjectHandle : Inherits Check
    Public Sub New()
        MyBase.New(ErrorCode.InvalidGLObject)
    End Sub

End Class
