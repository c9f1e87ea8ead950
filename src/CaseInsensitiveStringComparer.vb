''' <summary>
''' Compares strings by ordinal code values with case ignored, for both equality and sort order, so
''' a key found equal also sorts at the same position. Equals accepts Nothing on either side and is
''' true for two Nothing values only; GetHashCode throws ArgumentNullException for Nothing. For
''' example, "abc" and "ABC" are equal, hash alike and compare as 0.
''' </summary>
Friend NotInheritable Class CaseInsensitiveStringComparer
    Implements IEqualityComparer(Of String),
               IComparer(Of String)

    Public Overloads Function Equals(ByVal x As String,
                                     ByVal y As String) As Boolean Implements IEqualityComparer(Of String).Equals
        Return String.Equals(x, y, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Overloads Function GetHashCode(ByVal obj As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
        If obj Is Nothing Then Throw New ArgumentNullException(StringResolver.Lookup(-2107916958))
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(obj)
    End Function

    ''' <summary>
    ''' Nothing sorts before any string. Non-null strings are ordered with OrdinalIgnoreCase, which
    ''' matches Equals.
    ''' </summary>
    Public Function Compare(ByVal x As String,
                            ByVal y As String) As Integer Implements IComparer(Of String).Compare
        If x Is Nothing AndAlso
           y Is Nothing Then Return 0
        If x Is Nothing Then Return -1
        If y Is Nothing Then Return 1
        Return String.Compare(x, y, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
