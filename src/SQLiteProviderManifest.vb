' Supplies an Entity Framework provider manifest for SQLite, built on DbXmlEnabledProviderManifest
' from an XML resource embedded in this assembly. The constructor appends configured options to
' the connection options and parses the result into a sorted key list. From that list it reads the
' date format, the date kind, an extra option string and a boolean flag. GetEdmType maps a store
' type name to a conceptual type, and GetStoreType maps a conceptual primitive kind back to a
' store type. Both carry length, Unicode, fixed-length, precision and scale facets, read through
' the nested FacetReaders helpers. GetDbInformation answers schema requests with further embedded
' XML resources.
Imports System.Data.Entity.Core
Imports System.Data.Entity.Core.Common
Imports System.Data.Entity.Core.Metadata.Edm
Imports System.Data.SQLite

''' <summary>
''' The settings fields are filled by ApplySettings, which resets them first, so calling it again
''' replaces earlier values rather than merging with them.
''' </summary>
Friend NotInheritable Class SQLiteProviderManifest
    Inherits DbXmlEnabledProviderManifest

    ''' <summary>
    ''' Defaults to ISO8601 and is overridden first by any format name present as a key, then by the
    ''' dedicated format setting.
    ''' </summary>
    Friend DateFormat As SQLiteDateFormats
    Friend DateKind As DateTimeKind
    Friend ExtraOptions As String
    ''' <summary>
    ''' Stays False unless its setting is present, in which case the text is interpreted by
    ''' BoolParser.qny.
    ''' </summary>
    Friend _enableFlag As Boolean

    ''' <summary>
    ''' The base manifest is loaded from XML before the options are read, so the settings fields
    ''' still hold their defaults while the base constructor runs.
    ''' </summary>
    Public Sub New(ByVal connectionOptions As String)
        MyBase.New(GetProviderManifest())

        ApplySettings(ParseOptions(AppendConfiguredOptions(connectionOptions)))
    End Sub

    ''' <summary>
    ''' Must be Shared because it runs inside the MyBase.New argument, before instance members can
    ''' be used.
    ''' </summary>
    Private Shared Function GetProviderManifest() As Xml.XmlReader
        Return OpenManifestResource(StringResolver.Lookup(-2107950735))
    End Function

    ''' <summary>
    ''' Returns the connection options unchanged when nothing is configured; otherwise the
    ''' configured text is appended directly after them with no separator inserted, and a Nothing
    ''' connection string adds nothing to the builder.
    ''' </summary>
    Private Shared Function AppendConfiguredOptions(ByVal connectionOptions As String) As String
        Dim configured As String = NativeMethods2.mhu(StringResolver.Lookup(-2107950786), Nothing)
        If String.IsNullOrEmpty(configured) Then Return connectionOptions
        ' Capacity is sized to the combined length so the builder does not need to grow while
        ' appending.
        Dim capacity As Integer = configured.Length
        If connectionOptions IsNot Nothing Then capacity += connectionOptions.Length
        Dim builder As New Text.StringBuilder(capacity)
        builder.Append(connectionOptions)
        builder.Append(configured)
        Return builder.ToString()
    End Function

    Private Shared Function ParseOptions(ByVal connectionOptions As String) As SortedList(Of String, String)
        Return Connection2.tjk(connectionOptions, False, True, False)
    End Function

    ''' <summary>
    ''' Resets every field to its default before reading, and a Nothing list leaves those defaults
    ''' in place.
    ''' </summary>
    Friend Sub ApplySettings(ByVal settings As SortedList(Of String, String))
        DateFormat = SQLiteDateFormats.ISO8601
        DateKind = DateTimeKind.Unspecified
        ExtraOptions = Nothing
        _enableFlag = False

        If settings Is Nothing Then Return
        Dim parsedValue As Object
        Dim settingValue As String

        ' Any enum member name that appears as a key selects that format; when several appear, the
        ' one latest in GetNames order wins.
        For Each formatName As String In [Enum].GetNames(GetType(SQLiteDateFormats))
            If String.IsNullOrEmpty(formatName) Then Continue For
            If Connection2.tkc(settings, formatName, Nothing) Is Nothing Then Continue For
            DateFormat = DirectCast([Enum].Parse(GetType(SQLiteDateFormats), formatName, True), SQLiteDateFormats)
        Next
        ' A result from tkc and tkd on the dedicated key replaces the format chosen by the name
        ' scan only if the TypeOf check below sees a SQLiteDateFormats value; anything else leaves
        ' the earlier choice.
        parsedValue = Connection2.tkd(GetType(SQLiteDateFormats), Connection2.tkc(settings, StringResolver.Lookup(-2107950609), Nothing), True)

        If TypeOf parsedValue Is SQLiteDateFormats Then DateFormat = DirectCast(parsedValue, SQLiteDateFormats)
        ' Same pattern for the date kind: only a result that is a DateTimeKind replaces
        ' Unspecified.
        parsedValue = Connection2.tkd(GetType(DateTimeKind), Connection2.tkc(settings, StringResolver.Lookup(-2107950652), Nothing), True)

        If TypeOf parsedValue Is DateTimeKind Then DateKind = DirectCast(parsedValue, DateTimeKind)
        settingValue = Connection2.tkc(settings, StringResolver.Lookup(-2107950633), Nothing)

        ' Only a present key replaces the Nothing default; an empty value string still counts as
        ' present.
        If settingValue IsNot Nothing Then ExtraOptions = settingValue
        settingValue = Connection2.tkc(settings, StringResolver.Lookup(-2107950678), Nothing)

        If settingValue IsNot Nothing Then _enableFlag = BoolParser.qny(settingValue)
    End Sub

    ''' <summary>
    ''' Recognises three information type names: two return the schema mapping and description
    ''' readers, the third returns Nothing, and any other name throws ProviderIncompatibleException
    ''' naming the requested type.
    ''' </summary>
    Protected Overrides Function GetDbInformation(ByVal informationType As String) As Xml.XmlReader
        If informationType = StringResolver.Lookup(-2107950661) Then
            Return GetStoreSchemaMapping()
        ElseIf informationType = StringResolver.Lookup(-2107950689) Then
            Return GetStoreSchemaDescription()
        ElseIf informationType = StringResolver.Lookup(-2107950992) Then
            Return Nothing
        Else
            Throw New ProviderIncompatibleException(String.Format(StringResolver.Lookup(-2107951023), informationType))
        End If
    End Function

    ''' <summary>
    ''' Lowercases the store type name, so both the dictionary lookup and the Select Case compare
    ''' lowercase text; an unknown name throws ArgumentException before any facet is read.
    ''' </summary>
    Public Overrides Function GetEdmType(ByVal edmType As TypeUsage) As TypeUsage
        If DirectCast(edmType, Object) Is Nothing Then Throw New ArgumentNullException(StringResolver.Lookup(-2107951084))
        Dim storeTypeName As String = edmType.EdmType.Name.ToLowerInvariant()
        Dim edmPrimitiveType As PrimitiveType

        If Not StoreTypeNameToEdmPrimitiveType.TryGetValue(storeTypeName, edmPrimitiveType) Then Throw New ArgumentException(String.Format(StringResolver.Lookup(-2107951073), storeTypeName))
        Dim typeKind As PrimitiveTypeKind
        Dim maxLength As Integer = 0
        Dim isUnicode As Boolean = True
        Dim isFixedLength As Boolean = False
        Dim isUnbounded As Boolean = True
        Select Case storeTypeName
            ' These eight store types map straight to a default usage of their conceptual type,
            ' with no facets copied.
            Case StringResolver.Lookup(-2107950899), StringResolver.Lookup(-2107950893), StringResolver.Lookup(-2107950942), StringResolver.Lookup(-2107950928), StringResolver.Lookup(-2107950918), StringResolver.Lookup(-2107950959), StringResolver.Lookup(-2107950949), StringResolver.Lookup(-2107950225)
                Return TypeUsage.CreateDefaultTypeUsage(edmPrimitiveType)
            ' The string and binary cases only record kind, Unicode, fixed length and length here;
            ' the usage itself is built by the second Select Case below.
            Case StringResolver.Lookup(-2107950222)
                typeKind = PrimitiveTypeKind.String
                ' A missing, unbounded or null MaxLength facet makes the type unbounded, which
                ' later selects the overload without a length.
                isUnbounded = Not FacetReaders.TryGetMaxLength(edmType, maxLength)
                isUnicode = False
                isFixedLength = False
            Case StringResolver.Lookup(-2107950272)
                typeKind = PrimitiveTypeKind.String
                isUnbounded = Not FacetReaders.TryGetMaxLength(edmType, maxLength)
                isUnicode = False
                isFixedLength = True
            Case StringResolver.Lookup(-2107950261)
                typeKind = PrimitiveTypeKind.String
                isUnbounded = Not FacetReaders.TryGetMaxLength(edmType, maxLength)
                isUnicode = True
                isFixedLength = False
            Case StringResolver.Lookup(-2107950246)
                typeKind = PrimitiveTypeKind.String
                isUnbounded = Not FacetReaders.TryGetMaxLength(edmType, maxLength)
                isUnicode = True
                isFixedLength = True
            Case StringResolver.Lookup(-2108080497)
                typeKind = PrimitiveTypeKind.Binary
                isUnbounded = Not FacetReaders.TryGetMaxLength(edmType, maxLength)
                isFixedLength = False
            Case StringResolver.Lookup(-2107950290)
                Dim precision As Byte
                Dim scale As Byte

                ' Precision and scale are kept only as a pair; if either is missing, the default
                ' decimal usage is returned.
                If FacetReaders.TryGetPrecision(edmType, precision) AndAlso FacetReaders.TryGetScale(edmType, scale) Then
                    Return TypeUsage.CreateDecimalTypeUsage(edmPrimitiveType, precision, scale)
                Else
                    Return TypeUsage.CreateDecimalTypeUsage(edmPrimitiveType)
                End If

            Case StringResolver.Lookup(-2107950276)
                ' Passing Nothing as the precision creates a DateTime usage with no precision
                ' value.
                Return TypeUsage.CreateDateTimeTypeUsage(edmPrimitiveType, Nothing)
            Case Else
                Throw New NotSupportedException(String.Format(StringResolver.Lookup(-2107951073), storeTypeName))
        End Select

        ' Every case above that does not return sets typeKind to String or Binary, so one of these
        ' branches receives it.
        Select Case typeKind
            Case PrimitiveTypeKind.Binary
                If Not isUnbounded Then
                    Return TypeUsage.CreateBinaryTypeUsage(edmPrimitiveType, isFixedLength, maxLength)
                End If
                Return TypeUsage.CreateBinaryTypeUsage(edmPrimitiveType, isFixedLength)
            Case PrimitiveTypeKind.String
                ' Example: a bounded store string with MaxLength 50 becomes a string usage of
                ' length 50, while an unbounded one omits the length argument.
                If Not isUnbounded Then
                    Return TypeUsage.CreateStringTypeUsage(edmPrimitiveType, isUnicode, isFixedLength, maxLength)
                End If
                Return TypeUsage.CreateStringTypeUsage(edmPrimitiveType, isUnicode, isFixedLength)
        End Select
        Throw New NotSupportedException(String.Format(StringResolver.Lookup(-2107951073), storeTypeName))
    End Function

    ''' <summary>
    ''' Dispatches on the conceptual primitive kind rather than on a type name; a usage whose
    ''' EdmType is not a PrimitiveType throws ArgumentException.
    ''' </summary>
    Public Overrides Function GetStoreType(ByVal edmType As TypeUsage) As TypeUsage
        If DirectCast(edmType, Object) Is Nothing Then Throw New ArgumentNullException(StringResolver.Lookup(-2107950333))
        Dim edmPrimitiveType As PrimitiveType = TryCast(edmType.EdmType, PrimitiveType)
        If DirectCast(edmPrimitiveType, Object) Is Nothing Then Throw New ArgumentException(String.Format(StringResolver.Lookup(-2107951073), edmType))
        Dim facets As ReadOnlyMetadataCollection(Of Facet) = edmType.Facets
        Dim binaryLengthFacet As Facet
        Dim stringLengthFacet As Facet
        Dim stringMaxLength As Integer
        Dim stringUnbounded As Boolean
        Dim binaryUnbounded As Boolean
        Dim binaryMaxLength As Integer
        Dim isUnicode As Boolean
        Dim isFixedLength As Boolean
        Select Case edmPrimitiveType.PrimitiveTypeKind
            Case PrimitiveTypeKind.Boolean
                Return TypeUsage.CreateDefaultTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950928)))
            Case PrimitiveTypeKind.Byte
                Return TypeUsage.CreateDefaultTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950899)))
            Case PrimitiveTypeKind.Int16
                Return TypeUsage.CreateDefaultTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950893)))
            Case PrimitiveTypeKind.Int32
                Return TypeUsage.CreateDefaultTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950959)))
            Case PrimitiveTypeKind.Int64
                Return TypeUsage.CreateDefaultTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950942)))
            Case PrimitiveTypeKind.Guid
                Return TypeUsage.CreateDefaultTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950918)))
            Case PrimitiveTypeKind.Double
                Return TypeUsage.CreateDefaultTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950949)))
            Case PrimitiveTypeKind.Single
                Return TypeUsage.CreateDefaultTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950225)))
            Case PrimitiveTypeKind.Decimal
                Dim precision As Byte
                ' Missing facets fall back to precision 18 and scale 0, so a bare Decimal becomes
                ' a decimal(18, 0) store usage.
                If Not FacetReaders.TryGetPrecision(edmType, precision) Then precision = 18
                Dim scale As Byte
                If Not FacetReaders.TryGetScale(edmType, scale) Then scale = 0
                Return TypeUsage.CreateDecimalTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950290)), precision, scale)
            Case PrimitiveTypeKind.Binary
                ' A FixedLength facet with a null value counts as not fixed.
                Dim binaryFixed As Boolean = facets(StringResolver.Lookup(-2108110876)).Value IsNot Nothing AndAlso DirectCast(facets(StringResolver.Lookup(-2108110876)).Value, Boolean)
                binaryLengthFacet = facets(StringResolver.Lookup(-2108111098))
                ' An unbounded or null MaxLength facet marks the column unbounded, which selects
                ' the overload without a length below unless the type is fixed.
                binaryUnbounded = binaryLengthFacet.IsUnbounded OrElse binaryLengthFacet.Value Is Nothing OrElse DirectCast(binaryLengthFacet.Value, Integer) > Integer.MaxValue
                binaryMaxLength = If(Not binaryUnbounded, DirectCast(binaryLengthFacet.Value, Integer), Integer.MinValue)
                ' Fixed length is checked before boundedness, so a fixed binary always uses the
                ' overload with a length.
                If binaryFixed Then
                    Return TypeUsage.CreateBinaryTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2108080497)), True, binaryMaxLength)
                ElseIf binaryUnbounded Then
                    Return TypeUsage.CreateBinaryTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2108080497)), False)
                Else
                    Return TypeUsage.CreateBinaryTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2108080497)), False, binaryMaxLength)
                End If
            Case PrimitiveTypeKind.String
                ' A Unicode facet with a null value is treated as Unicode, while a null
                ' FixedLength value is treated as variable length.
                isUnicode = facets(StringResolver.Lookup(-2108111082)).Value Is Nothing OrElse DirectCast(facets(StringResolver.Lookup(-2108111082)).Value, Boolean)
                isFixedLength = facets(StringResolver.Lookup(-2108110876)).Value IsNot Nothing AndAlso DirectCast(facets(StringResolver.Lookup(-2108110876)).Value, Boolean)
                stringLengthFacet = facets(StringResolver.Lookup(-2108111098))
                stringUnbounded = stringLengthFacet.IsUnbounded OrElse stringLengthFacet.Value Is Nothing OrElse DirectCast(stringLengthFacet.Value, Integer) > If(isUnicode, Integer.MaxValue, Integer.MaxValue)
                stringMaxLength = If(Not stringUnbounded, DirectCast(stringLengthFacet.Value, Integer), Integer.MinValue)
                ' Unicode and fixed length together pick one of four store types; for the
                ' variable-length ones, boundedness only decides whether a length is passed.
                If isUnicode Then
                    If isFixedLength Then
                        Return TypeUsage.CreateStringTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950246)), True, True, stringMaxLength)
                    ElseIf stringUnbounded Then
                        Return TypeUsage.CreateStringTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950261)), True, False)
                    Else
                        Return TypeUsage.CreateStringTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950261)), True, False, stringMaxLength)
                    End If
                ElseIf isFixedLength Then
                    Return TypeUsage.CreateStringTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950272)), False, True, stringMaxLength)
                ElseIf stringUnbounded Then
                    Return TypeUsage.CreateStringTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950222)), False, False)
                Else
                    Return TypeUsage.CreateStringTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950222)), False, False, stringMaxLength)
                End If
            Case PrimitiveTypeKind.DateTime
                Return TypeUsage.CreateDefaultTypeUsage(StoreTypeNameToStorePrimitiveType(StringResolver.Lookup(-2107950276)))
            Case Else
                ' Kinds not listed above, such as Time or DateTimeOffset, throw
                ' NotSupportedException naming both the usage and its kind.
                Throw New NotSupportedException(String.Format(StringResolver.Lookup(-2107950314), edmType, edmPrimitiveType.PrimitiveTypeKind))
        End Select
    End Function

    Private Function GetStoreSchemaDescription() As Xml.XmlReader
        Return OpenManifestResource(StringResolver.Lookup(-2107950168))
    End Function

    Private Function GetStoreSchemaMapping() As Xml.XmlReader
        Return OpenManifestResource(StringResolver.Lookup(-2107950473))
    End Function

    ''' <summary>
    ''' Reads an embedded resource from this assembly; GetManifestResourceStream returns Nothing for
    ''' an unknown name, and XmlReader.Create then throws ArgumentNullException.
    ''' </summary>
    Friend Shared Function OpenManifestResource(ByVal resourceName As String) As Xml.XmlReader
        Return Xml.XmlReader.Create(Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName))
    End Function

    ''' <summary>
    ''' Reads optional facets by exact, case-sensitive name. Each method zeroes its output first and
    ''' returns False when the facet is missing, unbounded or null, so callers treat False as no
    ''' usable value.
    ''' </summary>
    Private NotInheritable Class FacetReaders

        Public Shared Function TryGetPrecision(ByVal edmType As TypeUsage, ByRef precision As Byte) As Boolean
            precision = 0
            Dim precisionFacet As Facet
            If edmType.Facets.TryGetValue(StringResolver.Lookup(-2108110900), False, precisionFacet) AndAlso Not precisionFacet.IsUnbounded AndAlso precisionFacet.Value IsNot Nothing Then
                ' DirectCast requires the facet value to be boxed as a Byte; any other numeric
                ' type throws InvalidCastException, and the same holds for Integer in
                ' TryGetMaxLength.
                precision = DirectCast(precisionFacet.Value, Byte)
                Return True
            End If
            Return False
        End Function

        Public Shared Function TryGetMaxLength(ByVal edmType As TypeUsage, ByRef length As Integer) As Boolean
            length = 0
            Dim lengthFacet As Facet
            If edmType.Facets.TryGetValue(StringResolver.Lookup(-2108111098), False, lengthFacet) AndAlso Not lengthFacet.IsUnbounded AndAlso lengthFacet.Value IsNot Nothing Then
                length = DirectCast(lengthFacet.Value, Integer)
                Return True
            End If
            Return False
        End Function

        Public Shared Function TryGetScale(ByVal edmType As TypeUsage, ByRef scale As Byte) As Boolean
            scale = 0
            Dim scaleFacet As Facet
            If edmType.Facets.TryGetValue(StringResolver.Lookup(-2108110884), False, scaleFacet) AndAlso Not scaleFacet.IsUnbounded AndAlso scaleFacet.Value IsNot Nothing Then
                scale = DirectCast(scaleFacet.Value, Byte)
                Return True
            End If
            Return False
        End Function

    End Class

End Class
