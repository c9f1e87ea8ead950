''' <summary>
''' Serves Entity Framework as a SQLite provider: it turns command trees into SqliteCommand objects,
''' maps EDM parameter types to DbType values and uses the connection string itself as the manifest
''' token. CreateDbCommandDefinition goes through CreateCommand. That method takes its SQL text from
''' CommandTextBuilder and adds one parameter per tree parameter through CreateParameter.
''' CreateParameter picks the type through GetsqlDbType and its size and string helpers. As a
''' database initializer it copies a fixed set of schema collections into new tables once and then
''' runs two scripts.
''' </summary>
Friend NotInheritable Class EntityProvider
    Inherits System.Data.Entity.Core.Common.DbProviderServices
    Implements IDatabaseInitializer

    Public Sub New()
    End Sub

    Friend Shared ReadOnly Instance As EntityProvider = New EntityProvider()

    Protected Overrides Function CreateDbCommandDefinition(providerManifest As System.Data.Entity.Core.Common.DbProviderManifest, commandTree As System.Data.Entity.Core.Common.CommandTrees.DbCommandTree) As System.Data.Entity.Core.Common.DbCommandDefinition
        ' The command built here goes to the base CreateCommandDefinition, which uses it as the
        ' prototype for the definition.
        Dim command As System.Data.Common.DbCommand = CreateCommand(providerManifest, commandTree)
        Return Me.CreateCommandDefinition(command)
    End Function

    Private Function CreateCommand(providerManifest As System.Data.Entity.Core.Common.DbProviderManifest, commandTree As System.Data.Entity.Core.Common.CommandTrees.DbCommandTree) As System.Data.Common.DbCommand
        If providerManifest Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107950534))
        End If
        If commandTree Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107950579))
        End If
        Dim command As SqliteCommand = New SqliteCommand()
        Dim edmFunction As System.Data.Entity.Core.Metadata.Edm.EdmFunction
        Dim parameters As List(Of System.Data.Common.DbParameter) = Nothing
        Dim functionParameter As System.Data.Entity.Core.Metadata.Edm.FunctionParameter = Nothing
        Dim p4 As SqliteParameter

        Try
            Dim cmdType As System.Data.CommandType
            ' CommandTextBuilder fills parameters ByRef with any parameters it generated while
            ' writing the SQL, and it reports the CommandType. The manifest must be a
            ' SQLiteProviderManifest; otherwise the cast throws, and the Catch below disposes the
            ' command.
            command.CommandText = CommandTextBuilder.ToCommandString(DirectCast(providerManifest, SQLiteProviderManifest), commandTree, parameters, cmdType)
            command.CommandType = cmdType

            edmFunction = Nothing
            ' Only function command trees carry an EdmFunction, whose declared parameters supply
            ' the real name, type and direction of each argument.
            If TypeOf commandTree Is System.Data.Entity.Core.Common.CommandTrees.DbFunctionCommandTree Then
                edmFunction = DirectCast(commandTree, System.Data.Entity.Core.Common.CommandTrees.DbFunctionCommandTree).EdmFunction
            End If

            For Each Parametter As KeyValuePair(Of String, System.Data.Entity.Core.Metadata.Edm.TypeUsage) In commandTree.Parameters
                ' The lookup is case-sensitive (ignoreCase False). A key with no matching function
                ' parameter falls back to an input parameter typed from the tree. Every parameter
                ' is created with DBNull as its value.
                If edmFunction IsNot Nothing AndAlso edmFunction.Parameters.TryGetValue(Parametter.Key, False, functionParameter) Then
                    p4 = CreateParameter(DirectCast(providerManifest, SQLiteProviderManifest), functionParameter.Name, functionParameter.TypeUsage, functionParameter.Mode, System.DBNull.Value)
                Else
                    p4 = CreateParameter(DirectCast(providerManifest, SQLiteProviderManifest), Parametter.Key, Parametter.Value, System.Data.Entity.Core.Metadata.Edm.ParameterMode.In, System.DBNull.Value)
                End If

                command.DbParameterList.AddParameter(p4)
            Next

            ' Generated parameters are accepted only for insert, update and delete trees; any
            ' other tree that produced them is rejected with InvalidOperationException.
            If parameters IsNot Nothing AndAlso 0 < parameters.Count Then
                If (Not TypeOf commandTree Is System.Data.Entity.Core.Common.CommandTrees.DbInsertCommandTree) AndAlso Not TypeOf commandTree Is System.Data.Entity.Core.Common.CommandTrees.DbUpdateCommandTree AndAlso Not TypeOf commandTree Is System.Data.Entity.Core.Common.CommandTrees.DbDeleteCommandTree Then
                    Throw New InvalidOperationException(StringResolver.Lookup(-2107950576))
                End If
                For Each p1 As System.Data.Common.DbParameter In parameters
                    command.DbParameterList.Add(p1)
                Next
            End If

            Return command
        Catch
            command.Dispose()

            Throw
        End Try
    End Function

    ''' <summary>
    ''' The token is the whole connection string; a null connection, or a null or empty connection
    ''' string, throws ArgumentNullException.
    ''' </summary>
    Protected Overrides Function GetDbProviderManifestToken(connection As System.Data.Common.DbConnection) As String
        If connection Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107950349))
        End If
        If String.IsNullOrEmpty(connection.ConnectionString) Then
            Throw New ArgumentNullException(StringResolver.Lookup(-2107950394))
        End If

        Return connection.ConnectionString
    End Function

    Protected Overrides Function GetDbProviderManifest(versionHint As String) As System.Data.Entity.Core.Common.DbProviderManifest
        ' The hint, such as the token above, goes straight to the SQLiteProviderManifest
        ' constructor.
        Return New SQLiteProviderManifest(versionHint)
    End Function

    ''' <summary>
    ''' Builds a SqliteParameter and then sets direction, DbType, size and nullability. Each is
    ''' assigned only when it differs from what the new parameter already holds, except that size
    ''' and nullability are always written for output parameters.
    ''' </summary>
    Friend Shared Function CreateParameter(providerManifest As SQLiteProviderManifest, name As String, usage As System.Data.Entity.Core.Metadata.Edm.TypeUsage, direction As System.Data.Entity.Core.Metadata.Edm.ParameterMode, value As Object) As SqliteParameter
        ' When a manifest is given and its _enableFlag is off, a Guid parameter is redescribed as
        ' a non-Unicode, fixed-length string type usage before its DbType is chosen.
        If providerManifest IsNot Nothing AndAlso Not providerManifest._enableFlag AndAlso EdmMetadataHelpers.GetPrimitiveKind(usage) = System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.Guid Then
            usage = System.Data.Entity.Core.Metadata.Edm.TypeUsage.CreateStringTypeUsage(System.Data.Entity.Core.Metadata.Edm.PrimitiveType.GetEdmPrimitiveType(System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.String), False, True)
        End If

        Dim parameter As SqliteParameter = New SqliteParameter(name, value)
        Dim isOutParam As Boolean
        Dim parameterDirection As System.Data.ParameterDirection = EdmMetadataHelpers.ToParameterDirection(direction)
        If parameter.Direction <> parameterDirection Then
            parameter.Direction = parameterDirection
        End If

        ' Out, InOut and ReturnValue all count as output here, since only In is excluded.
        isOutParam = direction <> System.Data.Entity.Core.Metadata.Edm.ParameterMode.In

        Dim parameterType As System.Data.DbType
        Dim isNullable As Boolean
        Dim size As Nullable(Of Integer)

        parameterType = GetsqlDbType(usage, isOutParam, size)

        If parameter.DbType <> parameterType Then
            parameter.DbType = parameterType
        End If
        ' A size is applied only when GetsqlDbType produced one, which happens only for binary and
        ' string kinds.
        If size.HasValue Then
            If isOutParam OrElse parameter.Size <> size.Value Then
                parameter.Size = size.Value
            End If
        End If

        isNullable = EdmMetadataHelpers.IsFacetEnabled(usage)
        If isOutParam OrElse isNullable <> parameter.IsNullable Then
            parameter.IsNullable = isNullable
        End If
        Return parameter
    End Function

    ''' <summary>
    ''' size is reset to no value first, so every kind except Binary and String returns without a
    ''' size. Kinds with no case here map to DbType.Object.
    ''' </summary>
    Private Shared Function GetsqlDbType(usage As System.Data.Entity.Core.Metadata.Edm.TypeUsage, isOutParam As Boolean, ByRef size As Nullable(Of Integer)) As System.Data.DbType
        Dim pk As System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind = EdmMetadataHelpers.GetPrimitiveKind(usage)
        size = New Nullable(Of Integer)()
        Select Case pk
            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.Binary
                size = GetsqlDbTypeRhsSize(usage, isOutParam)
                Return GetsqlDbTypeType(usage)

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.Boolean
                Return System.Data.DbType.[Boolean]

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.[Byte]
                Return System.Data.DbType.[Byte]

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.Time
                Return System.Data.DbType.Time

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.DateTimeOffset
                Return System.Data.DbType.DateTimeOffset

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.DateTime
                Return System.Data.DbType.DateTime

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.Decimal
                Return System.Data.DbType.Decimal

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.[Double]
                Return System.Data.DbType.[Double]

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.Guid
                Return System.Data.DbType.Guid

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.Int16
                Return System.Data.DbType.Int16

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.Int32
                Return System.Data.DbType.Int32

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.Int64
                Return System.Data.DbType.Int64

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.[SByte]
                Return System.Data.DbType.[SByte]

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.[Single]
                Return System.Data.DbType.[Single]

            Case System.Data.Entity.Core.Metadata.Edm.PrimitiveTypeKind.[String]
                size = GetsqlDbTypeRhsSize(usage, isOutParam)
                Return GetStringDbType(usage)

            Case Else
                Return System.Data.DbType.[Object]
        End Select
    End Function

    ''' <summary>
    ''' Prefers the MaxLength facet. Without one, output parameters get Integer.MaxValue and input
    ''' parameters get no size. For example, a max length of 50 gives 50 either way, while an output
    ''' usage with no max length gives 2147483647.
    ''' </summary>
    Private Shared Function GetsqlDbTypeRhsSize(usage As System.Data.Entity.Core.Metadata.Edm.TypeUsage, isOutParam As Boolean) As Nullable(Of Integer)
        Dim maxLength As Integer
        If EdmMetadataHelpers.TryGetMaxLength(usage, maxLength) Then
            Return New Nullable(Of Integer)(maxLength)
        End If
        If isOutParam Then
            Return New Nullable(Of Integer)(Integer.MaxValue)
        End If
        Return New Nullable(Of Integer)()
    End Function

    ''' <summary>
    ''' A missing FixedLength facet counts as variable length and a missing Unicode facet counts as
    ''' Unicode, so a string with neither facet maps to DbType.String. A fixed-length, non-Unicode
    ''' string gives AnsiStringFixedLength.
    ''' </summary>
    Private Shared Function GetStringDbType(usage As System.Data.Entity.Core.Metadata.Edm.TypeUsage) As System.Data.DbType
        Dim isFixedLength As Boolean
        If Not EdmMetadataHelpers.TryGetFixedLength(usage, isFixedLength) Then
            isFixedLength = False
        End If

        Dim isUnicode As Boolean
        If Not EdmMetadataHelpers.TryGetUnicode(usage, isUnicode) Then
            isUnicode = True
        End If

        If isFixedLength Then
            Return If(isUnicode, System.Data.DbType.StringFixedLength, System.Data.DbType.AnsiStringFixedLength)
        Else
            Return If(isUnicode, System.Data.DbType.[String], System.Data.DbType.AnsiString)
        End If
    End Function

    ''' <summary>
    ''' Every binary usage maps to DbType.Binary, whatever its facets say.
    ''' </summary>
    Private Shared Function GetsqlDbTypeType(usage As System.Data.Entity.Core.Metadata.Edm.TypeUsage) As System.Data.DbType
        Dim isFixedLength As Boolean
        If Not EdmMetadataHelpers.TryGetFixedLength(usage, isFixedLength) Then
            isFixedLength = False
        End If

        Return System.Data.DbType.[Binary]
    End Function

    ''' <summary>
    ''' Runs once per database: if the probe below finds any row for the first collection's table,
    ''' all work is skipped. Otherwise each collection gets its own table, and the two resource
    ''' scripts run after all tables are created.
    ''' </summary>
    Private Sub Initialize(conn As Connection2) Implements IDatabaseInitializer.Initialize
        Dim command As SqliteCommand
        Dim i As Integer
        Dim collectionNames As String() = New String() {StringResolver.Lookup(-2107950371), StringResolver.Lookup(-2107950430), StringResolver.Lookup(-2107950416), StringResolver.Lookup(-2107950460), StringResolver.Lookup(-2107950442), StringResolver.Lookup(-2107949724), StringResolver.Lookup(-2107949705), StringResolver.Lookup(-2107949759)}

        ' The schema query is restricted to a name formatted from the first collection, so that
        ' one table marks that initialization has already run.
        Using schema As System.Data.DataTable = conn.GetSchema(StringResolver.Lookup(-2107949744), New String() {StringResolver.Lookup(-2107949787), Nothing, String.Format(StringResolver.Lookup(-2107949784), collectionNames(0))})
            If schema.Rows.Count > 0 Then
                Return
            End If
        End Using

        For i = 0 To collectionNames.Length - 1
            Using table As System.Data.DataTable = conn.GetSchema(collectionNames(i))
                ' Each collection's schema table supplies both the column list and the data rows
                ' of a new table, whose name is formatted from the collection name.
                CreateTable(conn, table, String.Format(StringResolver.Lookup(-2107949784), collectionNames(i)))
            End Using
        Next
        command = conn.CreateSqliteCommand()

        Try
            command.CommandText = ResourceStrings2.GetSummaryText()
            command.ExecuteNonQuery()
            command.CommandText = ResourceStrings2.GetLabelText()
            command.ExecuteNonQuery()
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Creates a table whose columns follow tableSchema's columns in order, each given the SQLite
    ''' type name BoolParser derives from the column's .NET type. It then copies every row of
    ''' tableSchema into that table.
    ''' </summary>
    Private Sub CreateTable(conn As Connection2, tableSchema As System.Data.DataTable, description As String)
        Dim builder As System.Text.StringBuilder = New System.Text.StringBuilder()
        Dim quotingSchema As SqliteCommandBuilder = New SqliteCommandBuilder()

        Using command As SqliteCommand = conn.CreateSqliteCommand()
            Using schema As System.Data.DataTable = New System.Data.DataTable()
                builder.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, StringResolver.Lookup(-2107949768), quotingSchema.QuoteIdentifier(description))
                Dim seperator As String = String.Empty
                Dim sqliteFormat As System.Data.SQLite.SQLiteConnectionFlags = conn.GetConnectionFlags()
                For Each column As System.Data.DataColumn In tableSchema.Columns
                    Dim columnType As System.Data.DbType = BoolParser.MinimumRequiredSQLiteDbType(column.DataType)
                    Dim name As String = BoolParser.TypeName(conn, columnType, sqliteFormat)
                    ' The separator argument is empty for the first column and a looked-up string
                    ' for every later one.
                    builder.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, StringResolver.Lookup(-2107949794), quotingSchema.QuoteIdentifier(column.ColumnName), name, seperator)
                    seperator = StringResolver.Lookup(-2108081314)
                Next
                builder.Append(")"c)

                command.CommandText = builder.ToString()
                command.ExecuteNonQuery()
                ' The same command is reused with new text formatted from the quoted table name,
                ' and the adapter below runs it.
                command.CommandText = String.Format(StringResolver.Lookup(-2107949570), quotingSchema.QuoteIdentifier(description))

                Using adapter As SqliteDataAdapter = New SqliteDataAdapter(command)
                    quotingSchema.SetDataAdapter(adapter)
                    ' Fill gives the empty local table the columns of the query result, and each
                    ' copied ItemArray lines up with them by position. This depends on the new
                    ' table having tableSchema's columns in the same order.
                    adapter.Fill(schema)

                    For Each row As System.Data.DataRow In tableSchema.Rows
                        Dim items As Object() = row.ItemArray
                        ' Rows.Add marks each copied row as Added, which is the state that Update
                        ' writes to the database.
                        schema.Rows.Add(items)
                    Next row

                    adapter.Update(schema)
                End Using
            End Using
        End Using
    End Sub

End Class
