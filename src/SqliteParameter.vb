' Describes one command parameter for a DbParameter-based provider: name, type, size, source
' column and version, null mapping, value, and an optional owner command. Every constructor
' funnels into the five-argument one, which sets the defaults. DbType and Value cooperate through
' a -1 sentinel in type: while no type is set, the type is inferred from the value via
' BoolParser.qoa. Only the Input direction is supported.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Globalization

''' <summary>
''' Represents a parameter to a command, and optionally its mapping to DataSet columns.
''' </summary>
Friend NotInheritable Class SqliteParameter
	Inherits DbParameter
	Implements System.ICloneable

	''' <summary>
	''' Reference to the owner command type.
	''' </summary>
	Private _command As System.Data.IDbCommand

	''' <summary>
	''' Holds CType(-1, DbType) while no type has been chosen. DbType, Value and ResetDbType all
	''' test this sentinel.
	''' </summary>
	Friend type As DbType
	Private _sourceVersion As DataRowVersion
	Private _value As Object

	Private _sourceColumn As String
	Private _parameterName As String
	Private _size As Integer
	Private _isNullable As Boolean
	Private _sourceColumnNullMapping As Boolean

	''' <summary>
	''' Records the owning command after the default constructor has set the other fields. The
	''' public constructors leave it Nothing.
	''' </summary>
	Friend Sub New(ByVal command As System.Data.IDbCommand)
		Me.New()
		Me._command = command
	End Sub

	Public Sub New()
		Me.New(Nothing, CType(-1, DbType), 0, Nothing, DataRowVersion.Current)
	End Sub

	Public Sub New(ByVal parameterName As String)
		Me.New(parameterName, CType(-1, DbType), 0, Nothing, DataRowVersion.Current)
	End Sub

	''' <summary>
	''' Value is assigned after the chained constructor stored the -1 sentinel, so its setter infers
	''' the type from value. An Integer value, for instance, fixes type to BoolParser.qoa of
	''' Integer.
	''' </summary>
	Public Sub New(ByVal parameterName As String, ByVal value As Object)
		Me.New(parameterName, CType(-1, DbType), 0, Nothing, DataRowVersion.Current)
		Me.Value = value
	End Sub

	Public Sub New(ByVal parameterName As String, ByVal dbType As DbType)
		Me.New(parameterName, dbType, 0, Nothing, DataRowVersion.Current)
	End Sub

	Public Sub New(ByVal parameterName As String, ByVal dbType As DbType, ByVal sourceColumn As String)
		Me.New(parameterName, dbType, 0, sourceColumn, DataRowVersion.Current)
	End Sub

	Public Sub New(ByVal parameterName As String, ByVal dbType As DbType, ByVal sourceColumn As String, ByVal sourceVersion As DataRowVersion)
		Me.New(parameterName, dbType, 0, sourceColumn, sourceVersion)
	End Sub

	Public Sub New(ByVal dbType As DbType)
		Me.New(Nothing, dbType, 0, Nothing, DataRowVersion.Current)
	End Sub

	Public Sub New(ByVal dbType As DbType, ByVal value As Object)
		Me.New(Nothing, dbType, 0, Nothing, DataRowVersion.Current)
		Me.Value = value
	End Sub

	Public Sub New(ByVal dbType As DbType, ByVal sourceColumn As String)
		Me.New(Nothing, dbType, 0, sourceColumn, DataRowVersion.Current)
	End Sub

	Public Sub New(ByVal dbType As DbType, ByVal sourceColumn As String, ByVal sourceVersion As DataRowVersion)
		Me.New(Nothing, dbType, 0, sourceColumn, sourceVersion)
	End Sub

	Public Sub New(ByVal parameterName As String, ByVal dbType As DbType, ByVal size As Integer)
		Me.New(parameterName, dbType, size, Nothing, DataRowVersion.Current)
	End Sub

	Public Sub New(ByVal parameterName As String, ByVal dbType As DbType, ByVal size As Integer, ByVal sourceColumn As String)
		Me.New(parameterName, dbType, size, sourceColumn, DataRowVersion.Current)
	End Sub

	''' <summary>
	''' Every other constructor ends here. IsNullable starts True and Direction is never stored, so
	''' a new parameter is a nullable Input, with size 0 unless one is given.
	''' </summary>
	Public Sub New(ByVal parameterName As String, ByVal dbType As DbType, ByVal size As Integer, ByVal sourceColumn As String, ByVal sourceVersion As DataRowVersion)
		Me._parameterName = parameterName
		Me.type = dbType
		Me._sourceColumn = sourceColumn
		Me._sourceVersion = sourceVersion
		Me._size = size
		Me._isNullable = True
	End Sub

	''' <summary>
	''' Copies name, type, size, nullability, source column, version, value and null mapping into a
	''' new instance.
	''' </summary>
	Private Sub New(ByVal source As SqliteParameter)
		' Clone all the properties of source to the new instance.
		Me.New(source.ParameterName, source.type, source._size, source.Direction, source.IsNullable, CByte(0), CByte(0),
			   source.SourceColumn, source.SourceVersion, source.Value)
		' The ten-argument overload used above has no null-mapping argument, so this flag is
		' copied separately. The owner command is not copied, which leaves the clone with no
		' command.
		Me._sourceColumnNullMapping = source._sourceColumnNullMapping
	End Sub

	<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
	Public Sub New(ByVal parameterName As String, ByVal dbType As DbType, ByVal size As Integer,
	 ByVal direction As System.Data.ParameterDirection, ByVal isNullable As Boolean, ByVal precision As Byte,
	 ByVal scale As Byte, ByVal sourceColumn As String, ByVal sourceVersion As DataRowVersion, ByVal value As Object)
		Me.New(parameterName, dbType, size, sourceColumn, sourceVersion)
		' The Direction setter throws NotSupportedException for anything but Input, so this
		' constructor fails for other directions before IsNullable and Value are set.
		Me.Direction = direction
		Me.IsNullable = isNullable
		Me.Value = value
	End Sub

	<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
	Public Sub New(ByVal parameterName As String, ByVal dbType As DbType, ByVal size As Integer,
	  ByVal direction As ParameterDirection, ByVal precision As Byte,
	  ByVal scale As Byte, ByVal sourceColumn As String, ByVal sourceVersion As DataRowVersion, ByVal sourceColumnNullMapping As Boolean, ByVal value As Object)
		Me.New(parameterName, dbType, size, sourceColumn, sourceVersion)
		Me.Direction = direction
		' This overload takes no nullability, so IsNullable keeps the True set by the
		' five-argument constructor.
		Me.SourceColumnNullMapping = sourceColumnNullMapping
		Me.Value = value
	End Sub

	Public Sub New(ByVal dbType As DbType, ByVal size As Integer)
		Me.New(Nothing, dbType, size, Nothing, DataRowVersion.Current)
	End Sub

	Public Sub New(ByVal dbType As DbType, ByVal size As Integer, ByVal sourceColumn As String)
		Me.New(Nothing, dbType, size, sourceColumn, DataRowVersion.Current)
	End Sub

	Public Sub New(ByVal dbType As DbType, ByVal size As Integer, ByVal sourceColumn As String, ByVal sourceVersion As DataRowVersion)
		Me.New(Nothing, dbType, size, sourceColumn, sourceVersion)
	End Sub

	Public Function GetCommand() As System.Data.IDbCommand
		Return Me._command
	End Function

	Public Sub SetCommand(ByVal command As System.Data.IDbCommand)
		Me._command = command
	End Sub

	Public Overrides Property IsNullable As Boolean
		Get
			Return _isNullable
		End Get
		Set(ByVal value As Boolean)
			_isNullable = value
		End Set
	End Property

	<DbProviderSpecificTypeProperty(True)>
	<RefreshProperties(RefreshProperties.All)>
	Public Overrides Property DbType As DbType
		Get
			' An unset type is inferred on each read. A non-null value yields BoolParser.qoa of
			' its runtime type, while Nothing or DBNull yields String. A set type is returned as
			' is.
			If type = CType(-1, DbType) Then
				If _value IsNot Nothing AndAlso _value IsNot System.DBNull.Value Then
					Return BoolParser.qoa(_value.[GetType]())
				Else
					Return DbType.[String]
				End If
			Else
				Return type
			End If
		End Get
		Set(ByVal value As DbType)
			type = value
		End Set
	End Property

	Public Overrides Property Direction As System.Data.ParameterDirection
		Get
			' Always Input, matching the setter, which rejects every other direction.
			Return System.Data.ParameterDirection.Input
		End Get
		Set(ByVal value As System.Data.ParameterDirection)
			If value <> System.Data.ParameterDirection.Input Then Throw New NotSupportedException()
		End Set
	End Property

	Public Overrides Property ParameterName As String
		Get
			Return _parameterName
		End Get
		Set(ByVal value As String)
			_parameterName = value
		End Set
	End Property

	Public Overrides Sub ResetDbType()
		' Restoring the sentinel makes the DbType getter infer from the current value again, and
		' lets the next Value assignment set the type.
		type = CType(-1, DbType)
	End Sub

	<DefaultValue(0)>
	Public Overrides Property Size As Integer
		Get
			Return _size
		End Get
		Set(ByVal value As Integer)
			_size = value
		End Set
	End Property

	Public Overrides Property SourceColumn As String
		Get
			Return _sourceColumn
		End Get
		Set(ByVal value As String)
			_sourceColumn = value
		End Set
	End Property

	Public Overrides Property SourceColumnNullMapping As Boolean
		Get
			Return _sourceColumnNullMapping
		End Get
		Set(ByVal value As Boolean)
			_sourceColumnNullMapping = value
		End Set
	End Property

	Public Overrides Property SourceVersion As System.Data.DataRowVersion
		Get
			Return _sourceVersion
		End Get
		Set(ByVal value As System.Data.DataRowVersion)
			_sourceVersion = value
		End Set
	End Property

	<TypeConverter(GetType(StringConverter))>
	<RefreshProperties(RefreshProperties.All)>
	Public Overrides Property Value As Object
		Get
			Return _value
		End Get
		Set(ByVal value As Object)
			Me._value = value
			' Only an unset type is filled in, and Nothing or DBNull leave it unset. Once set, the
			' type stays: Value = 5 followed by Value = "x" keeps the type inferred from Integer
			' until ResetDbType is called.
			If type = CType(-1, DbType) Then
				If value IsNot Nothing AndAlso value IsNot System.DBNull.Value Then
					type = BoolParser.qoa(value.[GetType]())
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Kept apart from ParameterName. GetName and SetName touch only this field.
	''' </summary>
	Private string_name As String
	Public Function GetName() As String
		Return Me.string_name
	End Function

	Public Sub SetName(ByVal value As String)
		Me.string_name = value
	End Sub

	Public Function Clone() As Object Implements System.ICloneable.Clone
		Return New SqliteParameter(Me)
	End Function

	Friend Shared Function GetParameterName(ByVal count As Integer, ByVal useNamedPrefix As Boolean) As String
		' The number in the name is one-based, so count 0 produces a name formatted with 1. Which
		' format string is used depends on useNamedPrefix.
		Return DiagnosticsHelper.FormatMessage(CultureInfo.InvariantCulture, If(useNamedPrefix, StringResolver.Lookup(-2107947175), StringResolver.Lookup(-2107947178)), New Object() {count + 1})
	End Function

	Friend Shared Function ParseParameterName(ByVal value As String, ByRef index As Integer) As Boolean
		' Set first so that the early False returns below leave -1 in index.
		index = -1
		If String.IsNullOrEmpty(value) Then Return False

		' Only names starting with ';' are parsed, and the rest must be plain digits because
		' NumberStyles.None allows no sign, spaces or separators. ";3" gives 3 and True; ";-3"
		' gives False, with index set to 0 by TryParse.
		If value(0) <> ";"c Then Return False

		Return Integer.TryParse(value.Substring(1), System.Globalization.NumberStyles.None, Nothing, index)
	End Function
End Class
