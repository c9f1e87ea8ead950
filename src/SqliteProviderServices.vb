' Supplies Entity Framework provider services for SQLite. A command tree becomes a command by
' generating SQL and then adding one typed parameter per tree parameter through CreateParameter
' and GetDbType, which map EDM type facets to a DbType, a size and nullability. The manifest token
' is the connection string itself, and the manifest built from it decides whether Guids are sent
' as strings. InitializeDatabase copies the connection's own schema collections into tables once,
' then runs two further commands.
Imports System.Data.Common
Imports System.Data.Common.CommandTrees
Imports System.Data.Metadata.Edm
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text

Friend NotInheritable Class SqliteProviderServices
    Inherits DbProviderServices
    Implements IDatabaseInitializer

    Public Sub New()
    End Sub

    ''' <summary>
    ''' One shared instance; the public constructor holds no state, so extra instances behave the
    ''' same.
    ''' </summary>
    Friend Shared ReadOnly Instance As New SqliteProviderServices()

    Protected Overrides Function CreateDbCommandDefinition(providerManifest As DbProviderManifest, commandTree As DbCommandTree) As DbCommandDefinition
        Dim command As DbCommand = BuildCommand(providerManifest, commandTree)
        Return CreateCommandDefinition(command)
    End Function

    Private Function BuildCommand(manifest As DbProviderManifest, commandTree As DbCommandTree) As DbCommand
        If manifest Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107954542))
        End If
        If commandTree Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107953819))
        End If
        Dim command As New SqliteCommand()
        Dim targetFunction As EdmFunction
        Dim parameters As List(Of DbParameter) = Nothing
        Dim matchedParameter As FunctionParameter = Nothing
        Dim parameter As SqliteParameter
        Dim result As DbCommand
        Try
            Dim commandKind As CommandType
            ' GenerateSql also returns the command type and any parameters it created while
            ' writing the SQL. The DirectCast needs a SqliteProviderManifest and otherwise throws
            ' into the Catch below.
            command.CommandText = SqlContext.GenerateSql(DirectCast(manifest, SqliteProviderManifest), commandTree, parameters, commandKind)
            command.CommandType = commandKind
            targetFunction = Nothing
            ' For a function tree, parameter types and modes come from the function's declared
            ' parameters, so output modes are kept.
            If TypeOf commandTree Is DbFunctionCommandTree Then
                targetFunction = DirectCast(commandTree, DbFunctionCommandTree).EdmFunction
            End If
            For Each pair As KeyValuePair(Of String, TypeUsage) In commandTree.Parameters
                ' The match uses ignoreCase False, so a tree parameter whose name differs only in
                ' case falls through to the input-only branch.
                If targetFunction IsNot Nothing AndAlso targetFunction.Parameters.TryGetValue(pair.Key, False, matchedParameter) Then
                    parameter = CreateParameter(DirectCast(manifest, SqliteProviderManifest), matchedParameter.Name, matchedParameter.TypeUsage, matchedParameter.Mode, DBNull.Value)
                Else
                    parameter = CreateParameter(DirectCast(manifest, SqliteProviderManifest), pair.Key, pair.Value, ParameterMode.In, DBNull.Value)
                End If
                command.ParameterCollection.AddParameter(parameter)
            Next
            ' Parameters produced during SQL generation are accepted only for insert, update and
            ' delete trees; any other tree that produced some throws.
            If parameters IsNot Nothing AndAlso 0 < parameters.Count Then
                If Not (TypeOf commandTree Is DbInsertCommandTree) AndAlso Not (TypeOf commandTree Is DbUpdateCommandTree) AndAlso Not (TypeOf commandTree Is DbDeleteCommandTree) Then
                    Throw New InvalidOperationException(StringResolver.Lookup(-2107950576))
                End If
                For Each extraParameter As DbParameter In parameters
                    command.ParameterCollection.Add(CObj(extraParameter))
                Next
            End If
            result = command
        Catch
            command.Dispose()
            Throw
        End Try
        Return result
    End Function

    Protected Overrides Function GetDbProviderManifestToken(connection As DbConnection) As String
        If connection Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107953816))
        End If
        If String.IsNullOrEmpty(connection.ConnectionString) Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107950394))
        End If
        ' The whole connection string serves as the token that GetDbProviderManifest later turns
        ' into a manifest.
        Return connection.ConnectionString
    End Function

    Protected Overrides Function GetDbProviderManifest(manifestToken As String) As DbProviderManifest
        Return New SqliteProviderManifest(manifestToken)
    End Function

    Friend Shared Function CreateParameter(manifest As SqliteProviderManifest, name As String, usage As TypeUsage, mode As ParameterMode, value As Object) As SqliteParameter
        ' Without BinaryGuid on the manifest, a Guid parameter is retyped as a string usage built
        ' with isUnicode False and isFixedLength True, which GetStringDbType turns into
        ' AnsiStringFixedLength. With a Nothing manifest the Guid type stays.
        If manifest IsNot Nothing AndAlso Not manifest.BinaryGuid AndAlso EdmTypeHelpers.GetPrimitiveKind(usage) = PrimitiveTypeKind.Guid Then
            usage = TypeUsage.CreateStringTypeUsage(PrimitiveType.GetEdmPrimitiveType(PrimitiveTypeKind.String), False, True)
        End If
        Dim parameter As New SqliteParameter(name, value)
        Dim isOutParam As Boolean
        Dim direction As ParameterDirection = EdmTypeHelpers.ToParameterDirection(mode)
        ' Direction is set only when it differs from the new parameter's default.
        If parameter.Direction <> direction Then
            parameter.Direction = direction
        End If
        isOutParam = mode <> ParameterMode.In
        Dim parameterType As DbType
        Dim isNullable As Boolean
        Dim size As Integer?
        parameterType = GetDbType(usage, isOutParam, size)
        If parameter.DbType <> parameterType Then
            parameter.DbType = parameterType
        End If
        If size.HasValue Then
            ' Output parameters always get the size assigned, and inputs only when it differs from
            ' the current size; a size of Nothing leaves the default untouched.
            If isOutParam OrElse parameter.Size <> size.Value Then
                parameter.Size = size.Value
            End If
        End If
        isNullable = EdmTypeHelpers.IsFlagFacetSet(usage)
        ' Nullability comes from the usage's flag facet. It is always set on output parameters and
        ' otherwise assigned only when it differs.
        If isOutParam OrElse isNullable <> parameter.IsNullable Then
            parameter.IsNullable = isNullable
        End If
        Return parameter
    End Function

    ''' <summary>
    ''' Size is filled only for the Binary and String kinds; every other kind leaves it Nothing, and
    ''' kinds without a case map to DbType.Object.
    ''' </summary>
    Private Shared Function GetDbType(usage As TypeUsage, isOutParam As Boolean, <Out> ByRef size As Integer?) As DbType
        Dim kind As PrimitiveTypeKind = EdmTypeHelpers.GetPrimitiveKind(usage)
        size = Nothing
        Select Case kind
            Case PrimitiveTypeKind.Binary
                size = GetParameterSize(usage, isOutParam)
                Return GetBinaryDbType(usage)
            Case PrimitiveTypeKind.Boolean
                Return DbType.Boolean
            Case PrimitiveTypeKind.Byte
                Return DbType.Byte
            Case PrimitiveTypeKind.Time
                Return DbType.Time
            Case PrimitiveTypeKind.DateTimeOffset
                Return DbType.DateTimeOffset
            Case PrimitiveTypeKind.DateTime
                Return DbType.DateTime
            Case PrimitiveTypeKind.Decimal
                Return DbType.Decimal
            Case PrimitiveTypeKind.Double
                Return DbType.Double
            Case PrimitiveTypeKind.Guid
                Return DbType.Guid
            Case PrimitiveTypeKind.Int16
                Return DbType.Int16
            Case PrimitiveTypeKind.Int32
                Return DbType.Int32
            Case PrimitiveTypeKind.Int64
                Return DbType.Int64
            Case PrimitiveTypeKind.SByte
                Return DbType.SByte
            Case PrimitiveTypeKind.Single
                Return DbType.Single
            Case PrimitiveTypeKind.String
                size = GetParameterSize(usage, isOutParam)
                Return GetStringDbType(usage)
            Case Else
                Return DbType.Object
        End Select
    End Function

    ''' <summary>
    ''' A MaxLength facet wins, so MaxLength 50 gives 50 in any mode. Without one, output parameters
    ''' get Integer.MaxValue and inputs get no size.
    ''' </summary>
    Private Shared Function GetParameterSize(usage As TypeUsage, isOutParam As Boolean) As Integer?
        Dim maxLength As Integer
        If EdmTypeHelpers.TryGetMaxLength(usage, maxLength) Then
            Return New Integer?(maxLength)
        End If
        If isOutParam Then
            Return New Integer?(Integer.MaxValue)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Missing facets default to variable length and Unicode: a fixed-length non-Unicode usage
    ''' gives AnsiStringFixedLength, and a usage with neither facet gives String.
    ''' </summary>
    Private Shared Function GetStringDbType(usage As TypeUsage) As DbType
        Dim fixedLength As Boolean
        If Not EdmTypeHelpers.TryGetFixedLength(usage, fixedLength) Then
            fixedLength = False
        End If
        Dim unicode As Boolean
        If Not EdmTypeHelpers.TryGetUnicode(usage, unicode) Then
            unicode = True
        End If
        Dim result As DbType
        If fixedLength Then
            result = If(unicode, DbType.StringFixedLength, DbType.AnsiStringFixedLength)
        Else
            result = If(unicode, DbType.String, DbType.AnsiString)
        End If
        Return result
    End Function

    Private Shared Function GetBinaryDbType(usage As TypeUsage) As DbType
        Dim fixedLength As Boolean
        If Not EdmTypeHelpers.TryGetFixedLength(usage, fixedLength) Then
            fixedLength = False
        End If
        ' Binary parameters map to DbType.Binary in every case.
        Return DbType.Binary
    End Function

    ''' <summary>
    ''' Runs only when the first listed table is absent: the schema query filters on its formatted
    ''' name, and any returned row ends the method. Otherwise each of the eight collections is read
    ''' with GetSchema and copied into a table with the formatted name. Then the secondary and
    ''' primary command texts run, in that order, on one command.
    ''' </summary>
    Private Sub InitializeDatabase(connection As Connection2) Implements IDatabaseInitializer.InitializeDatabase
        Dim command As SqliteCommand
        Dim index As Integer
        Dim tables As String() = New String() {StringResolver.Lookup(-2107950371), StringResolver.Lookup(-2107950430), StringResolver.Lookup(-2107950416), StringResolver.Lookup(-2107950460), StringResolver.Lookup(-2107950442), StringResolver.Lookup(-2107949724), StringResolver.Lookup(-2107949705), StringResolver.Lookup(-2107949759)}
        Using schema As DataTable = connection.GetSchema(StringResolver.Lookup(-2107949744), New String() {StringResolver.Lookup(-2107949787), Nothing, String.Format(StringResolver.Lookup(-2107949784), tables(0))})
            If schema.Rows.Count > 0 Then
                Return
            End If
        End Using
        For index = 0 To tables.Length - 1
            Using table As DataTable = connection.GetSchema(tables(index))
                CopyTable(connection, table, String.Format(StringResolver.Lookup(-2107949784), tables(index)))
            End Using
        Next
        command = connection.CreateSqliteCommand()
        Try
            command.CommandText = LocalizedStrings.GetSecondaryText()
            command.ExecuteNonQuery()
            command.CommandText = LocalizedStrings.GetPrimaryText()
            command.ExecuteNonQuery()
        Finally
            ' Disposed in Finally, so a failing statement still releases the command.
            If command IsNot Nothing Then
                DirectCast(command, IDisposable).Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Creates the target table from the DataTable's columns, then inserts every row through an
    ''' adapter whose insert command comes from the command builder.
    ''' </summary>
    Private Sub CopyTable(connection As Connection2, table As DataTable, tableName As String)
        Dim command As SqliteCommand
        Dim sql As New StringBuilder()
        Dim builder As New SqliteCommandBuilder()
        command = connection.CreateSqliteCommand()
        Try
            Dim source As New DataTable()
            Try
                sql.AppendFormat(CultureInfo.InvariantCulture, StringResolver.Lookup(-2107949768), builder.QuoteIdentifier(tableName))
                Dim adapter As SqliteDataAdapter
                ' The separator argument is empty for the first column and a looked-up string for
                ' every later one.
                Dim separator As String = String.Empty
                Dim flags As SQLiteConnectionFlags = connection.GetConnectionFlags()
                For Each column As DataColumn In table.Columns
                    ' Each column's CLR type is mapped to a DbType, and then to a type name chosen
                    ' for this connection and its flags.
                    Dim columnType As DbType = BoolParser.TypeToDbType(column.DataType)
                    Dim typeName As String = BoolParser.DbTypeToTypeName(connection, columnType, flags)
                    sql.AppendFormat(CultureInfo.InvariantCulture, StringResolver.Lookup(-2107949794), builder.QuoteIdentifier(column.ColumnName), typeName, separator)
                    separator = StringResolver.Lookup(-2108081314)
                Next
                sql.Append(")"c)
                command.CommandText = sql.ToString()
                command.ExecuteNonQuery()
                ' The same command object is reused, and its new text becomes the adapter's select
                ' command.
                command.CommandText = String.Format(StringResolver.Lookup(-2107949570), builder.QuoteIdentifier(tableName))
                adapter = New SqliteDataAdapter(command)
                Try
                    ' Attaching the builder lets Update generate the insert command from the
                    ' select.
                    builder.SetDataAdapter(adapter)
                    ' Filling from the newly created, empty table gives source the table's column
                    ' layout and no rows.
                    adapter.Fill(source)
                    For Each item As Object In table.Rows
                        Dim values As Object() = DirectCast(item, DataRow).ItemArray
                        ' Rows added this way are in the Added state, so Update sends one insert
                        ' per row.
                        source.Rows.Add(values)
                    Next
                    adapter.Update(source)
                    ' Returning here still runs the three Finally blocks, which dispose the
                    ' adapter, the source table and the command, in that order.
                    Return
                Finally
                    DirectCast(adapter, IDisposable).Dispose()
                End Try
            Finally
                DirectCast(source, IDisposable).Dispose()
            End Try
        Finally
            If command IsNot Nothing Then
                DirectCast(command, IDisposable).Dispose()
            End If
        End Try
    End Sub
End Class
