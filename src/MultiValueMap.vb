''' <summary>
''' Represents a many-to-many relationship.
''' </summary>
''' <typeparam name="T0">The type of the first element of the relationship.</typeparam>
''' <typeparam name="T1">The type of the second element of the relationship.</typeparam>
Friend NotInheritable Class MultiValueMap(Of T0, T1)

    Public Sub New()
        _singleValues = New SplitDictionary(Of T0, T1)()

        _multiValues = New SplitDictionary(Of T0, HashSet(Of T1))
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the MultiValueMap(Of T0, T1) class as a copy of another instance.
    ''' </summary>
    ''' <param name="a">The instance to copy.</param>
    Public Sub New(ByVal a As MultiValueMap(Of T0, T1))
        _singleValues = New SplitDictionary(Of T0, T1)()

        _multiValues = New SplitDictionary(Of T0, HashSet(Of T1))()

        ' Keys and single values are shared with the source, not cloned.
        For Each entry In a._singleValues
            _singleValues.Add(entry.Key, entry.Value)
        Next

        ' Each set is rebuilt, so later adds or removes on one map's sets do not affect the other.
        For Each entry In a._multiValues
            Dim values = New HashSet(Of T1)

            _multiValues.Add(entry.Key, values)

            For Each value As T1 In entry.Value
                values.Add(value)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Gets the number of related elements in the container for the specified element.
    ''' </summary>
    ''' <param name="a">The element.</param>
    Friend Function GetCount(ByVal a As T0) As Integer
        Dim values As HashSet(Of T1) = Nothing

        ' The single dictionary is checked first, so a key present in both counts as 1. An unknown
        ' key gives 0.
        If _singleValues.ContainsKey(a) Then
            Return 1
        ElseIf _multiValues.TryGetValue(a, values) Then

            Return values.Count
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Relates a to b. A second counterpart moves the element from the single dictionary to a set.
    ''' </summary>
    Friend Sub Add(ByVal a As T0, ByVal b As T1)
        Dim values As HashSet(Of T1) = Nothing
        Dim first As T1 = Nothing
        If _multiValues.TryGetValue(a, values) Then
            values.Add(b)
        ElseIf _singleValues.TryGetValue(a, first) Then
            If Not Equals(first, b) Then
                _singleValues.Remove(a)
                _multiValues.Add(a, New HashSet(Of T1) From {first, b})
            End If
        Else
            _singleValues.Add(a, b)
        End If
    End Sub

    ''' <summary>
    ''' A dictionary containing the relationships of elements that have exactly one counterpart.
    ''' </summary>
    Private _singleValues As SplitDictionary(Of T0, T1)

    ''' <summary>
    ''' A dictionary containing the relationships of elements that have more than one counterpart.
    ''' </summary>
    Private _multiValues As SplitDictionary(Of T0, HashSet(Of T1))

End Class
