' Stores one entry per key. The first entry lives in plain fields, and any further keys go into
' two parallel lists kept sorted by ComparerCache.BimComparer, so a table with one version
' allocates no lists. Position 0 is the base slot and positions 1 to n map to list items 0 to n-1.
' Add decides which key takes the base slot, and RemoveAt promotes the first list item when the
' base is removed.
Imports Views

''' <summary>
'''   Maintains an ordered list of versions of an entry, indexed by key.
'''   Also supports a fast single-case lookup.
''' </summary>
Friend NotInheritable Class VersionTable

    Private _baseKey As CacheKey

    Private _baseEntry As FileEntry = Nothing

    ''' <summary>
    ''' This list is created and cleared together with _extraVersions, so if either is Nothing both
    ''' are, and index i in one matches index i in the other.
    ''' </summary>
    Private _extraKeys As List(Of CacheKey) = Nothing

    Private _extraVersions As List(Of FileEntry) = Nothing

    ''' <summary>
    ''' Returns the internal list itself, which is Nothing while at most one entry is held; any
    ''' assignment throws.
    ''' </summary>
    Public Property ExtraVersions As List(Of FileEntry)
        Get
            Return _extraVersions
        End Get
        Set(ByVal value As List(Of FileEntry))
            Throw New InvalidOperationException()
        End Set
    End Property

    Friend Function GetByKey(ByVal key As CacheKey) As FileEntry

        If (_baseKey = key) Then
            Return _baseEntry
        Else
            If (_extraKeys Is Nothing) Then
                Throw New KeyNotFoundException
            End If

            ' BinarySearch gives correct results only because Add inserts at the position it
            ' reports, which keeps the list sorted by this same comparer.
            Dim localIndex = _extraKeys.BinarySearch(key, ComparerCache.BimComparer)
            If (localIndex < 0) Then
                Throw New KeyNotFoundException
            Else
                Return _extraVersions.Item(localIndex)
            End If
        End If
    End Function

    Friend Function GetByIndex(ByVal index As Integer) As FileEntry
        If (index < 0) Then
            Throw New IndexOutOfRangeException
        End If

        If (index = 0) Then
            Return _baseEntry
        End If

        If (_extraVersions Is Nothing) Then
            Throw New IndexOutOfRangeException
        Else
            ' For example, position 2 maps to list index 1, the second extra version.
            Return _extraVersions(index - 1)
        End If
    End Function

    Friend Function GetCount() As Integer
        If (_baseEntry Is Nothing) Then
            Return 0
        End If

        If (_extraKeys Is Nothing) Then
            Return 1
        End If

        Return (_extraKeys.Count + 1)
    End Function

    Friend Function ContainsKey(ByVal key As CacheKey) As Boolean
        ' This check comes first so that an empty table reports no key even when key equals the
        ' unset base key.
        If (_baseEntry Is Nothing) Then Return False
        If (key = _baseKey) Then Return True

        If (_extraKeys Is Nothing) Then
            Return False
        End If

        Return (_extraKeys.BinarySearch(key, ComparerCache.BimComparer)) >= 0
    End Function

    Friend Sub Add(ByVal key As CacheKey, ByVal entry As FileEntry)

        If (_baseEntry Is Nothing) Then
            _baseKey = key
            _baseEntry = entry
            Return
        End If

        If (_baseKey = key) Then
            Throw New ArgumentException(StringResolver.Lookup(-2108078420))
        End If

        'Only at this point do additional fields need to be initialized.
        If (_extraKeys Is Nothing) Then
            _extraKeys = New List(Of CacheKey)
            _extraVersions = New List(Of FileEntry)
        End If

        ' When the new key compares greater than the base key, the two swap: the new entry takes
        ' the base slot and the old base is filed into the sorted lists.
        If (key.CompareTo(_baseKey) > 0) Then
            Dim tempKey As CacheKey = key
            key = _baseKey
            _baseKey = tempKey

            Dim tempEntry As FileEntry = entry
            entry = _baseEntry
            _baseEntry = tempEntry
        End If

        Dim localIndex = _extraKeys.BinarySearch(key, ComparerCache.BimComparer)
        If (localIndex >= 0) Then Throw New ArgumentException(StringResolver.Lookup(-2108078420))

        ' When the key is missing, BinarySearch returns the complement of the insertion point, so
        ' -3 becomes 2, and inserting there keeps the list in order.
        localIndex = Not localIndex
        _extraKeys.Insert(localIndex, key)
        _extraVersions.Insert(localIndex, entry)
    End Sub

    Friend Function IndexOf(ByVal entry As FileEntry) As Integer
        ' The base slot is matched by reference identity, but the list lookup uses Equals; list
        ' results are shifted up by one to make room for the base slot.
        If (_baseEntry Is entry) Then Return 0

        If (_extraVersions Is Nothing) Then Return -1

        Dim localIndex = _extraVersions.IndexOf(entry)
        If (localIndex < 0) Then Return -1

        Return (localIndex + 1)
    End Function

    Friend Function GetKeyAt(ByVal index As Integer) As CacheKey
        If (index < 0) Then Throw New IndexOutOfRangeException

        If (index = 0) Then Return _baseKey
        If (_extraVersions Is Nothing) Then Throw New IndexOutOfRangeException
        Return _extraKeys(index - 1)
    End Function

    Friend Sub RemoveAt(ByVal index As Integer)
        If (index < 0) Then Throw New IndexOutOfRangeException
        If (_baseEntry Is Nothing) Then Throw New IndexOutOfRangeException

        If (index = 0) Then
            If (_extraVersions IsNot Nothing) Then
                _baseKey = _extraKeys(0)
                ' The first extra version is promoted so position 0 stays filled while any entry
                ' remains.
                _baseEntry = _extraVersions(0)

                _extraKeys.RemoveAt(0)
                _extraVersions.RemoveAt(0)
            Else
                _baseKey = Nothing
                _baseEntry = Nothing
            End If
        Else
            _extraKeys.RemoveAt(index - 1)
            _extraVersions.RemoveAt(index - 1)
        End If

        ' Dropping the emptied lists restores the single-entry state that GetCount and the Nothing
        ' checks expect.
        If ((_extraVersions IsNot Nothing) AndAlso (_extraVersions.Count = 0)) Then
            'Free some extra memory.
            _extraVersions = Nothing
            _extraKeys = Nothing
        End If
    End Sub

End Class
