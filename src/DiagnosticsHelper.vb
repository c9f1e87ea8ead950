Imports System.Data.SQLite
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text

''' <summary>
''' Common diagnostic helpers: tracing, debugger support, formatting and
''' connection flag checks.
''' </summary>
Friend Module DiagnosticsHelper

#Region "Private Constants"

  ''' <summary>
  ''' The characters considered "white space" when deciding whether a value
  ''' needs to be quoted for display.
  ''' </summary>
  Private ReadOnly WhiteSpaceChars As Char() =
      {ControlChars.Tab, ControlChars.Lf, ControlChars.Cr, ControlChars.VerticalTab, ControlChars.FormFeed, " "c}

  ''' <summary>
  ''' The delimiters used when parsing a list of trace categories.
  ''' </summary>
  Private ReadOnly TraceSeparators As Char() = {ControlChars.Tab, ControlChars.Lf, " "c, ","c}

  ''' <summary>
  ''' This object is used as the lock context for all static data in this
  ''' module that requires synchronization.
  ''' </summary>
  Private ReadOnly SyncRoot As New Object

#End Region

#Region "Private Data"

  Private ReadOnly RuntimeProbeTypeName As String = StringResolver.Lookup(-2108081887)

  Private ReadOnly OtherProbeTypeName As String = StringResolver.Lookup(-2107954404)

  ''' <summary>
  ''' Nothing means not yet probed. Once set, each probe result is kept for the life of the process.
  ''' </summary>
  Private runtimeProbeResult As Nullable(Of Boolean) = Nothing

  Private otherProbeResult As Nullable(Of Boolean) = Nothing

  ''' <summary>
  ''' Stays Nothing until BreakIntoDebugger records a result; only ResetDebuggerCache clears it
  ''' again.
  ''' </summary>
  Private debuggerBreakResult As Nullable(Of Boolean) = Nothing

  '////////////////////////////////////////////////////////////////////////
  'This is the set of trace categories that are currently active.
  '////////////////////////////////////////////////////////////////////////
  Private traceCategories As TraceCategory = TraceCategory.Default

  ''' <summary>
  ''' Lets callers tell whether SetTraceCategories ever ran, since traceCategories starts at Default
  ''' either way.
  ''' </summary>
  Private traceCategoriesSet As Boolean = False

#End Region

#Region "Private Helper Functions"

  ''' <summary>
  ''' Returns the current process identifier.
  ''' </summary>
  ''' <returns>The value of the Id property for the current process.</returns>
  Private Function GetProcessId() As Integer
    Dim currentProcess As Process = Process.GetCurrentProcess

    ' Falls back to 0 when no process object is returned.
    Return If(currentProcess IsNot Nothing, currentProcess.Id, 0)
  End Function

  ''' <summary>
  ''' Determines, once, whether the probed runtime type can be loaded.
  ''' </summary>
  Private Function CheckRuntimeProbe() As Boolean
    Try
      SyncLock SyncRoot
        If Not runtimeProbeResult.HasValue Then
          ' Type.GetType returns Nothing for a missing type. If it throws instead, the result
          ' stays unset, False is returned, and the next call probes again.
          runtimeProbeResult = Type.GetType(RuntimeProbeTypeName) IsNot Nothing
        End If

        Return runtimeProbeResult.Value
      End SyncLock
    Catch
    End Try

    Return False
  End Function

  ''' <summary>
  ''' Returns non-zero if all components of the specified trace category
  ''' are enabled.
  ''' </summary>
  <MethodImpl(MethodImplOptions.AggressiveInlining)>
  Private Function IsTraceEnabled(category As TraceCategory) As Boolean
    ' Every bit of category must be on, so a combined category is traced only when all of its
    ' parts are enabled.
    Return (traceCategories And category) = category
  End Function

#End Region

#Region "Debugger Functions"

  ''' <summary>
  ''' Clears the cached result of the debugger break attempt.
  ''' </summary>
  Friend Sub ResetDebuggerCache()
    SyncLock SyncRoot
      debuggerBreakResult = Nothing
    End SyncLock
  End Sub

  ''' <summary>
  ''' Attempts, once, to break into the debugger when requested.
  ''' </summary>
  ''' <param name="debug">
  ''' Non-zero to wait for a key press and break into the debugger.
  ''' </param>
  Friend Sub BreakIntoDebugger(debug As Boolean)
    SyncLock SyncRoot
      ' Any recorded result, True or False, makes later calls do nothing until ResetDebuggerCache.
      If debuggerBreakResult.HasValue Then
        Return
      End If
    End SyncLock

    If debug Then
      Try
        ' Console failures, such as redirected input, are traced, and the break is still attempted
        ' afterwards.
        Console.WriteLine(FormatMessage(CultureInfo.CurrentCulture,
          StringResolver.Lookup(-2107954199), New Object() {GetProcessId()}))
        Console.ReadKey()
      Catch e As Exception
        Try
          WriteTrace(FormatMessage(CultureInfo.CurrentCulture,
            StringResolver.Lookup(-2107954249), New Object() {GetType(Console), e}),
            TraceCategory.Shared)
        Catch
        End Try
      End Try

      Try
        System.Diagnostics.Debugger.Break()

        SyncLock SyncRoot
          debuggerBreakResult = True
        End SyncLock
      Catch
        ' A failed break is recorded as False before rethrowing, so it is not retried.
        SyncLock SyncRoot
          debuggerBreakResult = False
        End SyncLock

        Throw
      End Try
    Else
      ' A call with debug False also records a result, which blocks a later call with True.
      SyncLock SyncRoot
        debuggerBreakResult = False
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' Returns the identifier of the current thread.
  ''' </summary>
  Friend Function GetThreadId() As Integer
    ' This is the operating-system thread id, which differs from the managed thread id.
    Return AppDomain.GetCurrentThreadId()
  End Function

  ''' <summary>
  ''' Returns non-zero when running on a Windows platform.
  ''' </summary>
  Friend Function IsWindowsPlatform() As Boolean
    Dim platform As PlatformID = Environment.OSVersion.Platform

    ' Unix, MacOSX and Xbox report False.
    If platform = PlatformID.Win32S OrElse platform = PlatformID.Win32Windows OrElse
       platform = PlatformID.Win32NT OrElse platform = PlatformID.WinCE Then
      Return True
    End If

    Return False
  End Function

#End Region

#Region "String Helper Functions"

  ''' <summary>
  ''' Creates and returns a formatted string, using the provider unless the
  ''' runtime probe succeeded.
  ''' </summary>
  ''' <param name="provider">The culture to use in the formatting operation.</param>
  ''' <param name="format">The string to be formatted.</param>
  ''' <param name="args">The parameters for the formatting operation.</param>
  ''' <returns>The newly formatted string.</returns>
  Friend Function FormatMessage(provider As IFormatProvider, format As String, args As Object()) As String
    ' When the runtime probe succeeds, provider is ignored and the current culture formats the
    ' values.
    If CheckRuntimeProbe() Then
      Return String.Format(format, args)
    End If

    Return String.Format(provider, format, args)
  End Function

  ''' <summary>
  ''' Determines, once, whether the second probed type can be loaded.
  ''' </summary>
  Friend Function CheckOtherProbe() As Boolean
    Try
      SyncLock SyncRoot
        If Not otherProbeResult.HasValue Then
          otherProbeResult = Type.GetType(OtherProbeTypeName) IsNot Nothing
        End If

        Return otherProbeResult.Value
      End SyncLock
    Catch
    End Try

    Return False
  End Function

#End Region

#Region "Trace Functions"

  ''' <summary>
  ''' Parses a list of trace categories. Each entry may be prefixed with
  ''' "+" to add, "-" to remove or "=" to replace.
  ''' </summary>
  Friend Function ParseTraceCategories(value As String) As TraceCategory?
    ' Null, empty or separator-only input returns Nothing, so callers can tell "no setting" from a
    ' parsed result.
    If String.IsNullOrEmpty(value) Then
      Return Nothing
    End If

    Dim item As String
    Dim result As TraceCategory
    Dim mode As CategoryMode
    Dim index As Integer
    Dim parts As String() = value.Split(TraceSeparators, StringSplitOptions.RemoveEmptyEntries)

    If parts Is Nothing Then
      Return Nothing
    End If

    Dim count As Integer = parts.Length

    If count = 0 Then
      Return Nothing
    End If

    ' Parsing starts from Default, not from the active categories, so the result never depends on
    ' what is currently set.
    result = TraceCategory.Default
    mode = CategoryMode.Add

    For index = 0 To count - 1
      item = parts(index)

      If String.IsNullOrEmpty(item) Then
        Continue For
      End If

      item = item.Trim()

      If String.IsNullOrEmpty(item) Then
        Continue For
      End If

      ' A prefix sets the mode for this item and every later one until another prefix appears: "-A
      ' B" removes both A and B.
      Select Case item(0)
        Case "+"c
          mode = CategoryMode.Add
          item = item.Substring(1)
        Case "-"c
          mode = CategoryMode.Remove
          item = item.Substring(1)
        Case "="c
          mode = CategoryMode.Replace
          item = item.Substring(1)
      End Select

      item = item.Trim()

      If String.IsNullOrEmpty(item) Then
        Continue For
      End If

      Dim parsed As TraceCategory? = Nothing

      ' Names match case-insensitively. An unknown name is skipped without error.
      Try
        parsed = CType([Enum].Parse(GetType(TraceCategory), item, True), TraceCategory)
      Catch ex As Exception
      End Try

      If parsed.HasValue Then
        Select Case mode
          Case CategoryMode.Add
            result = result Or parsed.Value
          Case CategoryMode.Remove
            result = result And Not parsed.Value
          Case CategoryMode.Replace
            ' Replace discards everything gathered so far, including Default.
            result = parsed.Value
        End Select
      End If
    Next

    Return result
  End Function

  ''' <summary>
  ''' Returns non-zero if the trace categories have been set.
  ''' </summary>
  Friend Function AreTraceCategoriesSet() As Boolean
    Return traceCategoriesSet
  End Function

  ''' <summary>
  ''' Sets the active trace categories.
  ''' </summary>
  ''' <param name="category">The trace categories to activate.</param>
  Friend Sub SetTraceCategories(category As TraceCategory)
    traceCategories = category
    traceCategoriesSet = True

    ' This is written after the update under Self, so it appears only if the new set enables Self.
    WriteTrace(String.Format(StringResolver.Lookup(-2107954569), category), TraceCategory.Self)
  End Sub

  ''' <summary>
  ''' Writes a trace message if its category is enabled.
  ''' </summary>
  ''' <param name="message">
  ''' The message to be written to the <see cref="T:System.Diagnostics.Trace" />
  ''' log.
  ''' </param>
  ''' <param name="category">
  ''' The trace category to associate with the message.
  ''' </param>
  <Conditional("TRACE")>
  Friend Sub WriteTrace(message As String, category As TraceCategory)
    ' Because of Conditional("TRACE"), callers built without TRACE drop the call and its argument
    ' evaluation entirely.
    If IsTraceEnabled(category) Then
      Trace.WriteLine(String.Format(StringResolver.Lookup(-2107954599),
          DateTime.Now.ToString(StringResolver.Lookup(-2107954685)), category, message))
    End If
  End Sub

#End Region

#Region "Formatting Functions"

  ''' <summary>
  ''' Provides a caller friendly string value for an object.
  ''' </summary>
  Friend Function FormatValue(value As Object) As String
    ' Null and empty values get distinct fixed texts so they can be told apart in output.
    If value Is Nothing Then
      Return StringResolver.Lookup(-2107954451)
    End If

    Dim text As String = value.ToString()

    If text.Length = 0 Then
      Return StringResolver.Lookup(-2107954440)
    End If

    ' Only text containing one of WhiteSpaceChars goes through the quoting format; other text is
    ' returned as is.
    If text.IndexOfAny(WhiteSpaceChars) < 0 Then
      Return text
    End If

    Return FormatMessage(CultureInfo.InvariantCulture, StringResolver.Lookup(-2108072375), New Object() {text})
  End Function

  ''' <summary>
  ''' Provides a caller friendly string value for arrays.
  ''' </summary>
  ''' <param name="values">The array to convert to a string.</param>
  Friend Function FormatArray(values As Array) As String
    If values Is Nothing Then
      Return StringResolver.Lookup(-2107954476)
    End If

    If values.Length = 0 Then
      Return StringResolver.Lookup(-2107954522)
    End If

    Dim stringBuilder As New StringBuilder

    For Each value As Object In values
      ' The separator goes before every element except the first.
      If stringBuilder.Length > 0 Then
        stringBuilder.Append(StringResolver.Lookup(-2108081314))
      End If

      stringBuilder.Append(FormatValue(value))
    Next

    If stringBuilder.Length > 0 Then
      stringBuilder.Insert(0, "["c)
      stringBuilder.Append("]"c)
    End If

    Return stringBuilder.ToString
  End Function

#End Region

#Region "Connection Flag Helper Functions"

  ''' <summary>
  ''' Returns non-zero if all the specified connection flags are present in
  ''' the specified value.
  ''' </summary>
  Friend Function HasFlags(value As SQLiteConnectionFlags, flags As SQLiteConnectionFlags) As Boolean
    ' A zero flags value always yields True.
    Return (value And flags) = flags
  End Function

  Friend Function IsLogPrepareEnabled(value As SQLiteConnectionFlags) As Boolean
    Return HasFlags(value, SQLiteConnectionFlags.LogPrepare)
  End Function

  Friend Function IsLogPreBindEnabled(value As SQLiteConnectionFlags) As Boolean
    Return HasFlags(value, SQLiteConnectionFlags.LogPreBind)
  End Function

  Friend Function IsLogBindEnabled(value As SQLiteConnectionFlags) As Boolean
    Return HasFlags(value, SQLiteConnectionFlags.LogBind)
  End Function

  Friend Function IsLogCallbackExceptionEnabled(value As SQLiteConnectionFlags) As Boolean
    Return HasFlags(value, SQLiteConnectionFlags.LogCallbackException)
  End Function

  Friend Function IsLogBackupEnabled(value As SQLiteConnectionFlags) As Boolean
    Return HasFlags(value, SQLiteConnectionFlags.LogBackup)
  End Function

  Friend Function IsNoLogModuleSet(value As SQLiteConnectionFlags) As Boolean
    Return HasFlags(value, SQLiteConnectionFlags.NoLogModule)
  End Function

  Friend Function IsLogModuleErrorEnabled(value As SQLiteConnectionFlags) As Boolean
    Return HasFlags(value, SQLiteConnectionFlags.LogModuleError)
  End Function

  Friend Function IsLogModuleExceptionEnabled(value As SQLiteConnectionFlags) As Boolean
    Return HasFlags(value, SQLiteConnectionFlags.LogModuleException)
  End Function

  Friend Function IsLogRetryEnabled(value As SQLiteConnectionFlags) As Boolean
    Return HasFlags(value, SQLiteConnectionFlags.LogRetry)
  End Function

#End Region
End Module
