''' <summary>
''' Entry with usage counters that sorts by Priority ascending, using Sequence only to break ties;
''' ToString formats the inherited Hash and Version together with the counters.
''' </summary>
Friend NotInheritable Class RankedItem
    Inherits EntryBase
    Implements IComparable(Of RankedItem)

    Friend Hits As ULong
    Friend Sequence As ULong
    Friend Evictions As ULong
    Friend Size As ULong
    Friend Priority As ULong

    Public Sub New()

    End Sub

    Public Overrides Function ToString() As String

        Return String.Format(StringResolver.Lookup(-2108058993), Hash, Version, Size, Hits, Sequence, Evictions, Priority)

    End Function

    Public Function CompareTo(other As RankedItem) As Integer Implements IComparable(Of RankedItem).CompareTo

        Dim e As Integer = Priority.CompareTo(other.Priority)
        Dim result As Integer

        ' For example, with priorities 3 and 3, e is 0, so sequences 5 and 9 decide and the result
        ' is negative, which orders the first item earlier.
        If e <> 0 Then
            result = e
        Else
            result = Sequence.CompareTo(other.Sequence)
        End If

        Return result

    End Function

End Class
