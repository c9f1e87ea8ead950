''' <summary>
''' Represents a map failure by passing ErrorCode.MapFailure to the Check base constructor.
''' </summary>
Friend NotInheritable Class MapFailureException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.MapFailure)
    End Sub

End Class
