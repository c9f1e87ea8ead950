''' <summary>
''' Counts votes per key. First is the key with the most votes and Last the one with the fewest;
''' on a tie the key added first wins. An empty table gives the default key and a count of 0.
''' </summary>
Friend NotInheritable Class FrequencyTable(Of T)
    Private ReadOnly _counts As New Dictionary(Of T, Long)()

    Friend Sub Add(key As T, Optional count As Long = 1L)
        Dim current As Long
        _counts.TryGetValue(key, current)
        _counts(key) = current + count
    End Sub

    Friend Sub AddAll(other As FrequencyTable(Of T))
        For Each pair In other._counts
            Add(pair.Key, pair.Value)
        Next
    End Sub

    Friend Function FirstKey() As T
        Return Pick(True).Key
    End Function

    Friend Function FirstCount() As Long
        Return Pick(True).Value
    End Function

    Friend Function LastKey() As T
        Return Pick(False).Key
    End Function

    Friend Function LastCount() As Long
        Return Pick(False).Value
    End Function

    Private Function Pick(most As Boolean) As KeyValuePair(Of T, Long)
        Dim best As KeyValuePair(Of T, Long)
        Dim found As Boolean = False
        For Each pair In _counts
            If Not found OrElse (most AndAlso pair.Value > best.Value) OrElse (Not most AndAlso pair.Value < best.Value) Then
                best = pair
                found = True
            End If
        Next
        Return best
    End Function
End Class
