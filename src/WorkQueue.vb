''' <summary>
''' Holds a queue of items alongside a limit and a threshold, both set by the constructor and left
''' writable.
''' </summary>
Friend NotInheritable Class WorkQueue(Of T)
    Friend Limit As Integer
    Friend Threshold As Integer
    Friend ReadOnly Items As New Queue(Of T)()

    Friend Sub New(ByVal maxCount As Integer, ByVal thresholdValue As Integer)
        Limit = maxCount
        Threshold = thresholdValue
    End Sub

End Class
