''' <summary>
''' Check raised with ErrorCode.InvalidEventWaitList; the constructor takes no arguments.
''' </summary>
Friend NotInheritable Class InvalidEventWaitListException
    Inherits Check

    Public Sub New()
        MyBase.New(ErrorCode.InvalidEventWaitList)
    End Sub
End Class
