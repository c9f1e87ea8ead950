''' <summary>
''' Two Check subclasses, each taking no arguments and passing its own fixed ErrorCode to the base
''' constructor.
''' </summary>
Friend NotInheritable Class WorkDimensionException
    Inherits Check

    Public Sub New()

        MyBase.New(ErrorCode.InvalidWorkDimension)

    End Sub

End Class

Friend NotInheritable Class ImageSizeException
    Inherits Check

    Public Sub New()

        MyBase.New(ErrorCode.InvalidImageSize)

    End Sub

End Class
