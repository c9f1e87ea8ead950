' Wraps one prepared native statement with its SQL text, parameter slots and counters. The
' constructor asks the engine for the statement's parameters and records their names, generating
' names for unnamed ones. Callers then attach SqliteParameter objects by index or by name, and
' BindAllParameters pushes every slot to the engine, using the connection flags to choose
' callbacks, culture and value representation. Disposal releases the native handle and drops the
' engine and parameter references, after which the Try methods return False and BindAllParameters
' does nothing.
Imports System.Globalization
Imports System.Threading
Imports SQLiteConnectionFlags = System.Data.SQLite.SQLiteConnectionFlags

Friend NotInheritable Class SqliteStatement
    Implements IDisposable

    Friend Engine As NativeMethods
    Friend Sql As String
    Friend Statement As SafeNativeHandle
    ''' <summary>
    ''' Number of generated names used so far, including those of the previous statement, so unnamed
    ''' parameters across a multi-statement command do not reuse a name.
    ''' </summary>
    Friend GeneratedNameCount As Integer
    Friend ParameterNames As String()
    Friend Parameters As SqliteParameter()
    Friend Command As SqliteCommand
    Friend StepCount As Integer
    Friend BindCount As Integer
    Friend ResetCount As Integer
    Friend ColumnCount As Integer
    Private _flags As SQLiteConnectionFlags
    Private _declaredColumns As String()
    ''' <summary>
    ''' Changed only through Interlocked, so AddReference and ReleaseReference may run on different
    ''' threads; each returns the new count.
    ''' </summary>
    Private _referenceCount As Integer
    Private _disposed As Boolean

    Friend Sub New(sqlEngine As NativeMethods, connectionFlags As SQLiteConnectionFlags, statementHandle As SafeNativeHandle, sqlText As String, previous As SqliteStatement)
        Engine = sqlEngine
        Statement = statementHandle
        Sql = sqlText
        StepCount = 0
        BindCount = 0
        ResetCount = 0
        ColumnCount = 0
        _flags = connectionFlags
        ' Generated names continue from the previous statement's count: if it generated two names,
        ' this statement's first unnamed parameter is named with index 2.
        Dim nameIndex As Integer = If(previous IsNot Nothing, previous.GeneratedNameCount, 0)
        GeneratedNameCount = nameIndex
        Dim count As Integer = Engine.GetParameterCount(Me, _flags)
        If count > 0 Then
            If previous IsNot Nothing Then
                nameIndex = previous.GeneratedNameCount
            End If
            ' Slots are zero-based here while the engine numbers parameters from 1, hence i + 1 in
            ' the name lookup and in BindAllParameters.
            ParameterNames = New String(count - 1) {}
            Parameters = New SqliteParameter(count - 1) {}
            For i As Integer = 0 To count - 1
                Dim parameterName As String = Engine.GetParameterName(Me, _flags, i + 1)
                If String.IsNullOrEmpty(parameterName) Then
                    parameterName = SqliteParameter.CreateParameterName(nameIndex, True)
                    nameIndex += 1
                    GeneratedNameCount += 1
                End If
                ParameterNames(i) = parameterName
                ' Every slot starts empty, and BindParameter throws for a slot still Nothing, so
                ' each one must be filled through TryBindIndexedParameter or TryBindNamedParameter
                ' before binding.
                Parameters(i) = Nothing
            Next
        End If
    End Sub

    Friend Function AddReference() As Integer
        Return Interlocked.Increment(_referenceCount)
    End Function

    Friend Function ReleaseReference() As Integer
        Return Interlocked.Decrement(_referenceCount)
    End Function

    ''' <summary>
    ''' Standard dispose pattern: once the handle is released here, finalization is no longer
    ''' needed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub CheckDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(GetType(SqliteStatement).Name)
        End If
    End Sub

    Private Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            ' Managed members, including the native handle wrapper, are touched only on explicit
            ' disposal; the finalizer path just marks the object disposed.
            If disposing Then
                If Statement IsNot Nothing Then
                    Statement.Dispose()
                    Statement = Nothing
                End If
                ParameterNames = Nothing
                Parameters = Nothing
                Engine = Nothing
                Sql = Nothing
            End If
            _disposed = True
        End If
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Dispose(False)
        Finally
            MyBase.Finalize()
        End Try
    End Sub

    Friend Function TryStep(ByRef changes As Integer, ByRef isReadOnly As Boolean) As Boolean
        ' Executes nothing; when the engine is present and open it reports the engine's change
        ' count and whether this statement is read-only, otherwise it returns False and leaves
        ' both ByRef values unchanged.
        If Engine IsNot Nothing AndAlso Engine.IsOpen() Then
            changes = Engine.GetChanges()
            isReadOnly = Engine.IsReadOnly(Me)
            Return True
        End If
        Return False
    End Function

    Friend Function TryBindIndexedParameter(name As String, parameter As SqliteParameter, ignoreCase As Boolean) As Boolean
        If ParameterNames Is Nothing Then
            Return False
        End If
        Dim i As Integer
        Dim comparison As StringComparison
        Dim length, count, index As Integer
        ' Only a name that parses as an index is handled here; it is rewritten into the formatted
        ' indexed form and compared with the first length characters of each stored name, and the
        ' first match takes the parameter.
        If SqliteParameter.TryParseIndex(name, index) Then
            comparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            name = String.Format(StringResolver.Lookup(-2107947178), index)
            length = name.Length
            count = ParameterNames.Length
            For i = 0 To count - 1
                If String.Compare(ParameterNames(i), 0, name, 0, length, comparison) = 0 Then
                    Parameters(i) = parameter
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    Friend Function TryBindNamedParameter(name As String, parameter As SqliteParameter, ignoreCase As Boolean) As Boolean
        If ParameterNames Is Nothing Then
            Return False
        End If
        Dim startAt As Integer = 0
        ' When the supplied name does not begin with one of the characters in the looked-up set,
        ' comparison starts at the second character of each stored name, skipping its first
        ' character.
        If name.Length > 0 AndAlso StringResolver.Lookup(-2107947322).IndexOf(name(0)) = -1 Then
            startAt = 1
        End If
        Dim comparison As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim count As Integer = ParameterNames.Length
        For i As Integer = 0 To count - 1
            ' Comparing over the longer of the two lengths means a stored name that merely starts
            ' with the supplied name does not match; the texts must be equal, ignoring case when
            ' requested.
            If String.Compare(ParameterNames(i), startAt, name, 0, Math.Max(ParameterNames(i).Length - startAt, name.Length), comparison) = 0 Then
                Parameters(i) = parameter
                Return True
            End If
        Next
        Return False
    End Function

    Friend Sub BindAllParameters()
        If ParameterNames Is Nothing Then
            Return
        End If
        Dim count As Integer = ParameterNames.Length
        ' Throws at the first slot left unfilled; the slots before it have already been bound.
        For i As Integer = 0 To count - 1
            BindParameter(i + 1, Parameters(i))
        Next
    End Sub

    Private Shared Function GetConnection(owner As SqliteStatement) As Connection2
        ' A disposed command or connection is treated like a missing one, so callback lookup falls
        ' back to normal binding.
        Try
            If owner IsNot Nothing Then
                Dim ownerCommand As SqliteCommand = owner.Command
                If ownerCommand IsNot Nothing Then
                    Dim connection As Connection2 = ownerCommand.OwnerConnection
                    If connection IsNot Nothing Then
                        Return connection
                    End If
                End If
            End If
        Catch ex As ObjectDisposedException
        End Try
        Return Nothing
    End Function

    Private Sub TryBindWithCallback(index As Integer, parameter As SqliteParameter, ByRef handled As Boolean)
        handled = False
        Dim typeName As String
        Dim connection As Connection2
        Dim typeBinding As Binding
        Dim callback As BindCallback
        Dim savedFlags As SQLiteConnectionFlags = _flags
        ' While the callback runs, this statement's own flags omit the callback flag; the Finally
        ' block sets it again. The callback itself receives the original flags through savedFlags.
        _flags = _flags And Not SQLiteConnectionFlags.UseConnectionBindValueCallbacks
        Try
            If parameter Is Nothing Then
                Return
            End If
            connection = GetConnection(Me)
            If connection Is Nothing Then
                Return
            End If
            ' Type names are tried in order: the parameter's own type name, then its
            ' ParameterName, then a name derived from its DbType, the last two only when their
            ' flags are set; with no name, normal binding proceeds.
            typeName = parameter.GetTypeName()
            If typeName Is Nothing AndAlso DiagnosticsHelper.HasFlags(_flags, SQLiteConnectionFlags.UseParameterNameForTypeName) Then
                typeName = parameter.ParameterName
            End If
            If typeName Is Nothing AndAlso DiagnosticsHelper.HasFlags(_flags, SQLiteConnectionFlags.UseParameterDbTypeForTypeName) Then
                typeName = BoolParser.DbTypeToTypeName(connection, parameter.DbType, _flags)
            End If
            If typeName Is Nothing Then
                Return
            End If
            If Not connection.TryGetTypeCallbacks(typeName, typeBinding) OrElse typeBinding Is Nothing Then
                Return
            End If
            callback = typeBinding.GetSource()
            If callback Is Nothing Then
                Return
            End If
            Dim state As Object = typeBinding.GetState()
            ' handled is ByRef, so the callback decides whether BindParameter skips its own
            ' binding.
            callback.Invoke(Engine, Command, savedFlags, parameter, typeName, index, state, handled)
        Finally
            _flags = _flags Or SQLiteConnectionFlags.UseConnectionBindValueCallbacks
        End Try
    End Sub

    Private Sub BindParameter(index As Integer, parameter As SqliteParameter)
        If parameter Is Nothing Then
            Throw New SqliteException(StringResolver.Lookup(-2107947319))
        End If
        Dim value As Object
        Dim culture, invariantCulture As CultureInfo
        Dim invariantText As Boolean
        Dim parameterType As DbType
        Dim invariantDecimal As Boolean
        Dim handle As IntPtr
        If DiagnosticsHelper.HasFlags(_flags, SQLiteConnectionFlags.UseConnectionBindValueCallbacks) Then
            Dim handled As Boolean
            TryBindWithCallback(index, parameter, handled)
            If handled Then
                Return
            End If
        End If
        value = parameter.Value
        parameterType = parameter.DbType
        ' A DbType of Object is replaced by one inferred from the value's runtime type, so the
        ' Select Case below sees a concrete type.
        If value IsNot Nothing AndAlso parameterType = DbType.Object Then
            parameterType = BoolParser.TypeToDbType(value.GetType())
        End If
        If Engine.IsBindLoggingEnabled() OrElse DiagnosticsHelper.IsLogPreBindEnabled(_flags) Then
            handle = CType(Statement, IntPtr)
            SqliteLogging.Log(DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107947385), New Object() {handle, index, parameterType, value}))
        End If
        ' Nothing and DBNull both bind as NULL, before any flag-driven conversion is attempted.
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            Engine.BindNull(Me, _flags, index)
            Return
        End If
        invariantCulture = CultureInfo.InvariantCulture
        invariantText = DiagnosticsHelper.HasFlags(_flags, SQLiteConnectionFlags.BindInvariantText)
        culture = CultureInfo.CurrentCulture
        ' ConvertInvariantText makes the culture-sensitive conversions below use the invariant
        ' culture; BindInvariantText separately forces invariant formatting wherever a value is
        ' written as text.
        If DiagnosticsHelper.HasFlags(_flags, SQLiteConnectionFlags.ConvertInvariantText) Then
            culture = invariantCulture
        End If
        ' With BindAllAsText every value goes in as text except DateTime, which still uses the
        ' engine's date-time binding.
        If DiagnosticsHelper.HasFlags(_flags, SQLiteConnectionFlags.BindAllAsText) Then
            If TypeOf value Is DateTime Then
                Engine.BindDateTime(Me, _flags, index, DirectCast(value, DateTime))
                Return
            End If
            Engine.BindText(Me, _flags, index, If(invariantText, BoolParser.ConvertToString(value, invariantCulture), BoolParser.ConvertToString(value, culture)))
            Return
        End If
        invariantDecimal = DiagnosticsHelper.HasFlags(_flags, SQLiteConnectionFlags.BindInvariantDecimal)
        ' Decimal values become text when BindDecimalAsText is set, formatted invariantly if
        ' either BindInvariantText or BindInvariantDecimal is set.
        If DiagnosticsHelper.HasFlags(_flags, SQLiteConnectionFlags.BindDecimalAsText) AndAlso TypeOf value Is Decimal Then
            Engine.BindText(Me, _flags, index, If(invariantText Or invariantDecimal, BoolParser.ConvertToString(value, invariantCulture), BoolParser.ConvertToString(value, culture)))
            Return
        End If
        Select Case parameterType
            Case DbType.Date, DbType.DateTime, DbType.Time
                ' String values are parsed by the engine's own date-time conversion; other values
                ' go through Convert with the chosen culture.
                Engine.BindDateTime(Me, _flags, index, If(TypeOf value Is String, Engine.ToDateTime(DirectCast(value, String)), Convert.ToDateTime(value, culture)))
            Case DbType.Boolean
                Engine.BindBoolean(Me, _flags, index, BoolParser.ToBoolean(value, culture, True))
            ' Smaller signed types widen to a 32-bit bind and smaller unsigned types to an
            ' unsigned 32-bit bind; for example Convert.ToInt16("42", culture) gives 42, which
            ' binds as Int32.
            Case DbType.SByte
                Engine.BindInt32(Me, _flags, index, Convert.ToSByte(value, culture))
            Case DbType.Int16
                Engine.BindInt32(Me, _flags, index, Convert.ToInt16(value, culture))
            Case DbType.Int32
                Engine.BindInt32(Me, _flags, index, Convert.ToInt32(value, culture))
            Case DbType.Int64
                Engine.BindInt64(Me, _flags, index, Convert.ToInt64(value, culture))
            Case DbType.Byte
                Engine.BindUInt32(Me, _flags, index, Convert.ToByte(value, culture))
            Case DbType.UInt16
                Engine.BindUInt32(Me, _flags, index, Convert.ToUInt16(value, culture))
            Case DbType.UInt32
                Engine.BindUInt32(Me, _flags, index, Convert.ToUInt32(value, culture))
            Case DbType.UInt64
                Engine.BindUInt64(Me, _flags, index, Convert.ToUInt64(value, culture))
            ' Currency, Double and Single all bind as a double-precision value.
            Case DbType.Currency, DbType.Double, DbType.Single
                Engine.BindDouble(Me, _flags, index, Convert.ToDouble(value, culture))
            Case DbType.Binary
                ' DirectCast requires the value to already be a Byte array; any other type throws
                ' InvalidCastException.
                Engine.BindBlob(Me, _flags, index, DirectCast(value, Byte()))
            Case DbType.Guid
                ' The connection's BinaryGuid setting chooses between the 16-byte blob from
                ' ToByteArray and a text form.
                If Command.OwnerConnection.BinaryGuid Then
                    Engine.BindBlob(Me, _flags, index, DirectCast(value, Guid).ToByteArray())
                Else
                    Engine.BindText(Me, _flags, index, If(invariantText, BoolParser.ConvertToString(value, invariantCulture), BoolParser.ConvertToString(value, culture)))
                End If
            Case DbType.Decimal
                ' Decimal is converted with the chosen culture and then bound as text rather than
                ' as a double.
                Engine.BindText(Me, _flags, index, If(invariantText Or invariantDecimal, BoolParser.ConvertToString(Convert.ToDecimal(value, culture), invariantCulture), BoolParser.ConvertToString(Convert.ToDecimal(value, culture), culture)))
            Case Else
                Engine.BindText(Me, _flags, index, If(invariantText, BoolParser.ConvertToString(value, invariantCulture), BoolParser.ConvertToString(value, culture)))
        End Select
    End Sub

    Friend Function GetDeclaredColumns() As String()
        Return _declaredColumns
    End Function

    Friend Sub ParseDeclaredColumns(sqlText As String)
        ' The keyword search ignores case; text without it throws ArgumentOutOfRangeException and
        ' leaves any earlier column list in place.
        Dim position As Integer = sqlText.IndexOf(StringResolver.Lookup(-2107917991), 0, StringComparison.OrdinalIgnoreCase)
        If position = -1 Then
            Throw New ArgumentOutOfRangeException()
        End If
        ' Skips six characters from the match, removes several looked-up tokens, then splits on
        ' commas, carriage returns, line feeds and tabs.
        Dim columns As String() = sqlText.Substring(position + 6).Replace(StringResolver.Lookup(-2108083508), String.Empty).Replace(StringResolver.Lookup(-2108087610), String.Empty).Replace(StringResolver.Lookup(-2108072355), String.Empty).Replace(StringResolver.Lookup(-2108062731), String.Empty).Replace(StringResolver.Lookup(-2108059748), String.Empty).Replace(StringResolver.Lookup(-2107918035), String.Empty).Split(New Char() {","c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab})
        For i As Integer = 0 To columns.Length - 1
            ' Empty pieces, such as those between consecutive separators, become Nothing so
            ' positions are kept; splitting "a,,b" gives a, Nothing, b.
            If String.IsNullOrEmpty(columns(i)) Then
                columns(i) = Nothing
            End If
        Next
        _declaredColumns = columns
    End Sub
End Class
