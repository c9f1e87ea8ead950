''' <summary>
''' Event data with one public Boolean field, IsFinal, and an internal constructor.
''' </summary>
Friend NotInheritable Class FlagEventArgs
    Inherits EventArgs

    Public IsFinal As Boolean

    Friend Sub New()
    End Sub

End Class
