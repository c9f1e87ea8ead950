''' <summary>
''' Stores a string as the integer id returned by StringInterner, and resolves it back when needed.
''' The implicit conversions intern on the way in and resolve on the way out, so strings and
''' InternedString can be used in place of each other. The hash code is the id itself, and ToString
''' resolves the id back to text.
''' </summary>
Friend NotInheritable Class InternedString
    Inherits CacheEntryBase

    Private _id As Integer

    Public Sub New()
    End Sub

    Friend Function GetValue() As Integer
        Return _id
    End Function

    ''' <summary>
    ''' Each conversion creates a new instance holding the interned id.
    ''' </summary>
    Public Shared Widening Operator CType(value As String) As InternedString
        Return New InternedString() With {._id = StringInterner.Intern(value)}
    End Operator

    Public Shared Widening Operator CType(value As InternedString) As String
        Return StringInterner.Resolve(value.GetValue())
    End Operator

    Public Function ToUnsignedHandle() As CacheKey
        Dim key As CacheKey
        ' Negative ids all map to CacheKey.Invalid, and other ids widen unchanged, so id 5 becomes key
        ' 5.
        If GetValue() < 0 Then
            key = CacheKey.Invalid
        Else
            key = CType(CULng(GetValue()), CacheKey)
        End If
        Return key
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return GetValue()
    End Function

    Public Overrides Function ToString() As String
        Return StringInterner.Resolve(GetValue())
    End Function

End Class
