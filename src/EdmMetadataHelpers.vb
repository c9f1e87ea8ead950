' Helpers that read Entity Framework EDM metadata. They classify a TypeUsage or EdmType by its
' BuiltInTypeKind, read primitive kinds, facets and metadata properties, and map primitive kinds
' and parameter modes onto ADO.NET DbType and ParameterDirection values. Each TypeUsage overload
' forwards to its EdmType overload. The facet readers treat a missing facet, a null value and an
' unbounded value alike, as absent. The facet-name fields are resolved once through StringResolver
' and then serve as lookup keys for the Try* facet readers.
Imports System.Data.Entity.Core.Metadata.Edm

Friend Module EdmMetadataHelpers

    ''' <summary>
    ''' All three limits are Integer.MaxValue, so any Integer count, size or depth falls within
    ''' them.
    ''' </summary>
    Friend ReadOnly MaxCountLimit As Integer = Integer.MaxValue
    Friend ReadOnly MaxSizeLimit As Integer = Integer.MaxValue
    Friend ReadOnly MaxDepthLimit As Integer = Integer.MaxValue
    ''' <summary>
    ''' These names are resolved when the module is initialized and reused as keys into
    ''' TypeUsage.Facets, for example by TryGetMaxLength, TryGetFixedLength and TryGetUnicode.
    ''' </summary>
    Public ReadOnly MaxLengthFacet As String = StringResolver.Lookup(-2108111098)
    Public ReadOnly UnicodeFacet As String = StringResolver.Lookup(-2108111082)
    Public ReadOnly FixedLengthFacet As String = StringResolver.Lookup(-2108110876)
    Public ReadOnly PrecisionFacet As String = StringResolver.Lookup(-2108110858)
    Public ReadOnly ScaleFacet As String = StringResolver.Lookup(-2108110900)
    Public ReadOnly NullableFacet As String = StringResolver.Lookup(-2108110884)
    Public ReadOnly DefaultValueFacet As String = StringResolver.Lookup(-2108110944)

    ''' <summary>
    ''' DirectCast throws InvalidCastException when the usage's EdmType is not a TEdmType, and there
    ''' is no null check on usage.
    ''' </summary>
    Friend Function GetEdmType(Of TEdmType As EdmType)(ByVal usage As TypeUsage) As TEdmType
        Return DirectCast(usage.EdmType, TEdmType)
    End Function

    ''' <summary>
    ''' Callers must check for Nothing, which comes back for any usage that is not a collection.
    ''' </summary>
    Friend Function GetCollectionElementType(ByVal usage As TypeUsage) As TypeUsage
        If IsCollectionType(usage) Then
            Return CType(usage.EdmType, CollectionType).TypeUsage
        Else
            Return Nothing
        End If
    End Function

    Friend Function GetStructuralProperties(ByVal usage As TypeUsage) As IList(Of EdmProperty)
        Return GetStructuralProperties(usage.EdmType)
    End Function

    ''' <summary>
    ''' Complex, entity and row types return their own property collections. Any other kind, such as
    ''' a primitive or a collection, gets a fresh empty list, so callers can iterate without a null
    ''' check.
    ''' </summary>
    Friend Function GetStructuralProperties(ByVal itemType As EdmType) As IList(Of EdmProperty)
        Select Case itemType.BuiltInTypeKind
            Case BuiltInTypeKind.ComplexType
                Return CType(itemType, ComplexType).Properties
            Case BuiltInTypeKind.EntityType
                Return CType(itemType, EntityType).Properties
            Case BuiltInTypeKind.RowType
                Return CType(itemType, RowType).Properties
        End Select
        Return New List(Of EdmProperty)()
    End Function

    ''' <summary>
    ''' Like the other Is*Type usage overloads, this dereferences usage.EdmType without a null
    ''' check, unlike TryGetPrimitiveKind.
    ''' </summary>
    Friend Function IsCollectionType(ByVal usage As TypeUsage) As Boolean
        Return IsCollectionType(usage.EdmType)
    End Function

    Friend Function IsCollectionType(ByVal itemType As EdmType) As Boolean
        Return BuiltInTypeKind.CollectionType = itemType.BuiltInTypeKind
    End Function

    Friend Function IsPrimitiveType(ByVal usage As TypeUsage) As Boolean
        Return IsPrimitiveType(usage.EdmType)
    End Function

    Friend Function IsPrimitiveType(ByVal itemType As EdmType) As Boolean
        Return BuiltInTypeKind.PrimitiveType = itemType.BuiltInTypeKind
    End Function

    Friend Function IsRowType(ByVal usage As TypeUsage) As Boolean
        Return IsRowType(usage.EdmType)
    End Function

    Friend Function IsRowType(ByVal itemType As EdmType) As Boolean
        Return BuiltInTypeKind.RowType = itemType.BuiltInTypeKind
    End Function

    ''' <summary>
    ''' Tolerates a Nothing usage or a Nothing EdmType and returns False.
    ''' </summary>
    Friend Function TryGetPrimitiveKind(ByVal usage As TypeUsage, ByRef kind As PrimitiveTypeKind) As Boolean
        If (usage IsNot Nothing _
                    AndAlso usage.EdmType IsNot Nothing _
                    AndAlso usage.EdmType.BuiltInTypeKind = BuiltInTypeKind.PrimitiveType) Then

            kind = CType(usage.EdmType, PrimitiveType).PrimitiveTypeKind
            Return True
        End If
        ' Binary only gives the ByRef output a defined value. Binary is also a real kind, so
        ' callers must test the return value rather than kind.
        kind = PrimitiveTypeKind.Binary
        Return False

    End Function

    ''' <summary>
    ''' Throws NotSupportedException for a Nothing or non-primitive usage, so use
    ''' TryGetPrimitiveKind when such input is expected.
    ''' </summary>
    Friend Function GetPrimitiveKind(ByVal usage As TypeUsage) As PrimitiveTypeKind
        Dim kind As PrimitiveTypeKind
        If Not TryGetPrimitiveKind(usage, kind) Then
            Throw (New NotSupportedException(StringResolver.Lookup(-2108110925)))
        End If
        Return kind
    End Function

    ''' <summary>
    ''' The True argument makes the lookup ignore case. An absent property yields Nothing, which is
    ''' 0 or False for value types, and DirectCast throws if the stored value is some other type.
    ''' </summary>
    Friend Function GetMetadataProperty(Of T)(ByVal item As MetadataItem, ByVal propertyName As String) As T
        Dim prop As MetadataProperty = Nothing
        If item.MetadataProperties.TryGetValue(propertyName, True, prop) Then
            Return DirectCast(prop.Value, T)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False rather than throwing for usages that are missing or not primitive.
    ''' </summary>
    Friend Function IsPrimitiveOfKind(ByVal usage As TypeUsage, ByVal kind As PrimitiveTypeKind) As Boolean
        Dim result As PrimitiveTypeKind
        Return (TryGetPrimitiveKind(usage, result) _
                    AndAlso result = kind)
    End Function

    ''' <summary>
    ''' Kinds not listed, such as DateTimeOffset or Time, fall to Case Else and throw
    ''' InvalidOperationException with the kind formatted into the message.
    ''' </summary>
    Friend Function ToDbType(ByVal kind As PrimitiveTypeKind) As DbType
        Select Case kind

            Case PrimitiveTypeKind.Binary
                Return DbType.Binary
            Case PrimitiveTypeKind.Boolean
                Return DbType.Boolean
            Case PrimitiveTypeKind.Byte
                Return DbType.Byte

            Case PrimitiveTypeKind.DateTime
                Return DbType.DateTime

            Case PrimitiveTypeKind.Decimal : Return DbType.Decimal
            Case PrimitiveTypeKind.Double : Return DbType.[Double]

            Case PrimitiveTypeKind.Single : Return DbType.[Single]
            Case PrimitiveTypeKind.Guid : Return DbType.Guid

            Case PrimitiveTypeKind.Int16 : Return DbType.Int16
            Case PrimitiveTypeKind.Int32 : Return DbType.Int32
            Case PrimitiveTypeKind.Int64 : Return DbType.Int64
            Case PrimitiveTypeKind.SByte : Return DbType.SByte

            Case PrimitiveTypeKind.[String] : Return DbType.[String]
            Case Else
                Throw New InvalidOperationException(String.Format(StringResolver.Lookup(-2108111249), kind))
        End Select
    End Function

    ''' <summary>
    ''' The False argument makes the facet lookup case-sensitive. A facet that is present but
    ''' unbounded, or that holds Nothing, still returns defaultValue; for example, an unbounded max
    ''' length gives back whatever default the caller passed.
    ''' </summary>
    Friend Function GetFacetValue(Of T)(ByVal usage As TypeUsage, ByVal facetName As String, ByVal defaultValue As T) As T
        Dim found As Facet = Nothing
        If usage.Facets.TryGetValue(facetName, False, found) AndAlso found.Value IsNot Nothing AndAlso Not found.IsUnbounded Then
            Return DirectCast(found.Value, T)
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Requires usage.EdmType to be a PrimitiveType and facetName to match one of its descriptions
    ''' exactly and case-sensitively, as FindFacetDescription compares with =.
    ''' </summary>
    Friend Function IsFacetConstant(ByVal usage As TypeUsage, ByVal facetName As String) As Boolean
        Return FindFacetDescription(CType(usage.EdmType, PrimitiveType).FacetDescriptions, facetName).IsConstant
    End Function

    Private Function FindFacetDescription(ByVal facets As IEnumerable(Of FacetDescription), ByVal facetName As String) As FacetDescription
        For Each f As FacetDescription In facets
            If f.FacetName = facetName Then
                Return f
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike FindFacetDescription, this ignores case and accepts any EdmType. Non-primitive types
    ''' return False with description left as Nothing.
    ''' </summary>
    Friend Function TryGetFacetDescription(ByVal itemType As EdmType, ByVal facetName As String, ByRef description As FacetDescription) As Boolean
        description = Nothing
        If IsPrimitiveType(itemType) Then
            For Each currentFacet As FacetDescription In CType(itemType, PrimitiveType).FacetDescriptions
                If facetName.Equals(currentFacet.FacetName, StringComparison.OrdinalIgnoreCase) Then
                    description = currentFacet
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' True only when the facet exists and holds True. A Nothing value passed through DirectCast to
    ''' Boolean becomes False.
    ''' </summary>
    Friend Function IsFacetEnabled(ByVal usage As TypeUsage) As Boolean
        Dim found As Facet = Nothing
        Return usage.Facets.TryGetValue(StringResolver.Lookup(-2108111285), False, found) AndAlso DirectCast(found.Value, Boolean)
    End Function

    ''' <summary>
    ''' Only string and binary usages are asked for a length. For example, an Int32 usage yields
    ''' False with maxLength 0 without touching its facets.
    ''' </summary>
    Friend Function TryGetMaxLength(ByVal usage As TypeUsage, ByRef maxLength As Integer) As Boolean
        If Not IsPrimitiveOfKind(usage, PrimitiveTypeKind.[String]) _
                    AndAlso Not IsPrimitiveOfKind(usage, PrimitiveTypeKind.Binary) Then

            maxLength = 0
            Return False
        End If
        Return TryGetIntFacet(usage, MaxLengthFacet, maxLength)
    End Function

    ''' <summary>
    ''' Both an unbounded facet and a null value give False with 0, so a 0 output alone does not
    ''' mean the facet was absent.
    ''' </summary>
    Friend Function TryGetIntFacet(ByVal usage As TypeUsage, ByVal facetName As String, ByRef facetValue As Integer) As Boolean
        facetValue = 0
        Dim found As Facet = Nothing
        If usage.Facets.TryGetValue(facetName, False, found) AndAlso found.Value IsNot Nothing AndAlso Not found.IsUnbounded Then
            facetValue = DirectCast(found.Value, Integer)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Uses the same string-or-binary gate as TryGetMaxLength.
    ''' </summary>
    Friend Function TryGetFixedLength(ByVal usage As TypeUsage, ByRef isFixedLength As Boolean) As Boolean
        If Not IsPrimitiveOfKind(usage, PrimitiveTypeKind.[String]) _
            AndAlso Not IsPrimitiveOfKind(usage, PrimitiveTypeKind.Binary) Then

            isFixedLength = False
            Return False
        End If
        Return TryGetBoolFacet(usage, FixedLengthFacet, isFixedLength)
    End Function

    ''' <summary>
    ''' Unlike TryGetIntFacet, there is no IsUnbounded check here, since only the value being
    ''' non-null is tested.
    ''' </summary>
    Friend Function TryGetBoolFacet(ByVal usage As TypeUsage, ByVal facetName As String, ByRef facetValue As Boolean) As Boolean
        facetValue = False
        Dim found As Facet = Nothing
        If usage.Facets.TryGetValue(facetName, False, found) AndAlso found.Value IsNot Nothing Then
            facetValue = DirectCast(found.Value, Boolean)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only string usages carry this flag; binary and every other kind return False.
    ''' </summary>
    Friend Function TryGetUnicode(ByVal usage As TypeUsage, ByRef isUnicode As Boolean) As Boolean
        If Not IsPrimitiveOfKind(usage, PrimitiveTypeKind.[String]) Then
            isUnicode = False
            Return False
        End If
        Return TryGetBoolFacet(usage, UnicodeFacet, isUnicode)
    End Function

    ''' <summary>
    ''' Compares the namespace against a single resolved name. IsModelFunction is its exact
    ''' complement, so every function is classified as one or the other.
    ''' </summary>
    Friend Function IsStoreFunction(ByVal functionDefinition As EdmFunction) As Boolean
        Return functionDefinition.NamespaceName = StringResolver.Lookup(-2108111270)
    End Function

    Friend Function IsModelFunction(ByVal functionDefinition As EdmFunction) As Boolean
        Return Not IsStoreFunction(functionDefinition)
    End Function

    ''' <summary>
    ''' Any other mode falls back to 0, which is not a named ParameterDirection member because Input
    ''' is 1.
    ''' </summary>
    Friend Function ToParameterDirection(ByVal mode As ParameterMode) As ParameterDirection
        Select Case mode
            Case ParameterMode.[In]
                Return ParameterDirection.Input
            Case ParameterMode.InOut
                Return ParameterDirection.InputOutput
            Case ParameterMode.Out
                Return ParameterDirection.Output
            Case ParameterMode.ReturnValue
                Return ParameterDirection.ReturnValue
            Case Else
                Return CType(0, ParameterDirection)
        End Select
    End Function

End Module
