''' <summary>
''' Three shared comparers that order Long, CacheKey and Integer values in descending order by
''' negating CompareTo; e.g. Compare(1, 2) returns 1, so 2 sorts first.
''' </summary>
Friend NotInheritable Class ComparerCache

    Public Shared ReadOnly LongComparer As New ReverseComparer(Of Long)
    Public Shared ReadOnly BimComparer As New ReverseComparer(Of CacheKey)
    Public Shared ReadOnly IntComparer As New ReverseComparer(Of Integer)

    Public NotInheritable Class ReverseComparer(Of T As IComparable(Of T))
        Implements IComparer(Of T)

        Public Function Compare(a As T, b As T) As Integer Implements IComparer(Of T).Compare
            Return -a.CompareTo(b)
        End Function
    End Class

End Class
