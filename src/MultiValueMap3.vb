Imports System.Collections.ObjectModel
Imports System.Text

Friend NotInheritable Class MultiValueMap3(Of T0, T1)
    Inherits Formattable

    ''' <summary>
    ''' Each key maps to the list of values added under it, kept in insertion order and with
    ''' duplicates kept; a key exists only after at least one value has been added, so AddRange with
    ''' an empty sequence leaves the map unchanged.
    ''' </summary>
    Private items As Dictionary(Of T0, List(Of T1))

    ''' <summary>
    ''' The comparer decides key equality for every lookup, add and remove on the dictionary.
    ''' </summary>
    Friend Sub New(comparer As IEqualityComparer(Of T0))
        items = New Dictionary(Of T0, List(Of T1))(comparer)
    End Sub

    Friend Sub Add(key As T0, value As T1)
        Dim values As List(Of T1) = Nothing
        ' The list is created and stored on the first value for a key, so later calls append to
        ' that same list.
        If Not items.TryGetValue(key, values) Then
            values = New List(Of T1)()
            items(key) = values
        End If

        values.Add(value)
    End Sub

    Friend Sub AddRange(key As T0, values As IEnumerable(Of T1))
        For Each item As T1 In values
            Add(key, item)
        Next
    End Sub

    Friend Function ContainsKey(key As T0) As Boolean
        Return items.ContainsKey(key)
    End Function

    ''' <summary>
    ''' An unknown key yields an empty sequence instead of throwing; as an iterator, the lookup runs
    ''' only when the caller starts enumerating.
    ''' </summary>
    Friend Iterator Function GetValues(key As T0) As IEnumerable(Of T1)
        Dim values As List(Of T1) = Nothing
        If items.TryGetValue(key, values) Then
            For Each value As T1 In values
                Yield value
            Next
        End If
    End Function

    ''' <summary>
    ''' The Dictionary indexer throws KeyNotFoundException for a missing key; the wrapper is a live
    ''' read-only view, so later adds to the key show through it.
    ''' </summary>
    Friend Function GetReadOnlyValues(key As T0) As ReadOnlyCollection(Of T1)
        Return New ReadOnlyCollection(Of T1)(items(key))
    End Function

    Friend Function Remove(key As T0) As Boolean
        Return items.Remove(key)
    End Function

    ''' <summary>
    ''' Keys come from GetKeys, so GetReadOnlyValues cannot miss; each key gets its formatted key, a
    ''' separator, its prefixed values and a closing piece.
    ''' </summary>
    Friend Overrides Sub AppendTo(builder As StringBuilder)
        For Each key As T0 In GetKeys()
            StringHelpers.AppendFormatInvariant(builder, StringResolver.Lookup(-2108083500), New Object() {key})
            builder.Append(StringResolver.Lookup(-2108111062))

            Dim values As IEnumerable(Of T1) = GetReadOnlyValues(key)

            StringHelpers.AppendWithPrefix(builder, values, StringResolver.Lookup(-2108072402), StringResolver.Lookup(-2108111053))
            builder.Append(StringResolver.Lookup(-2108069572))
        Next
    End Sub

    ''' <summary>
    ''' This is the non-throwing counterpart of GetReadOnlyValues: a missing key leaves result as
    ''' Nothing and returns False.
    ''' </summary>
    Friend Function TryGetReadOnlyValues(key As T0, ByRef result As ReadOnlyCollection(Of T1)) As Boolean
        result = Nothing

        Dim values As List(Of T1) = Nothing
        If items.TryGetValue(key, values) Then
            result = New ReadOnlyCollection(Of T1)(values)
            Return True
        End If

        Return False
    End Function

    Friend Iterator Function GetAllValues() As IEnumerable(Of T1)
        For Each key As T0 In GetKeys()
            For Each value As T1 In GetReadOnlyValues(key)
                Yield value
            Next
        Next
    End Function

    Friend Function GetKeys() As IEnumerable(Of T0)
        Return items.Keys
    End Function

    <Runtime.TargetedPatchingOptOut("Performance critical to inline this type of method across NGen image boundaries")>
    Friend Function GetEntries() As IEnumerable(Of KeyValuePair(Of T0, List(Of T1)))
        Return items
    End Function

End Class
