' Provides process-wide diagnostics: an optional log file, an in-memory text buffer, a system
' summary written once at startup, crash handling that ends the process, and hex and field dumps
' for byte data and objects. The module's shared constructor opens the log file only when the
' configuration holds the path key and the file can be created, then starts the report thread and
' writes the system summary. LogMessage, LogPrefixed and LogOnce each format a line through
' FormatMessage, pass the same arguments to WriteToFile and append the line to Buffer. File writes
' are serialised on WriteLock, while Buffer is locked on itself. IsLogging gates file output and
' every dump helper, so they do no work while no log file is open.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Management
Imports System.Reflection
Imports System.Globalization
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.Devices

Module TraceLog
    ''' <summary>
    ''' Set to True only after the log file and its writer are created; WriteToFile, the HexDump
    ''' overloads and DumpObjectFields all return at once while it is False.
    ''' </summary>
    Friend IsLogging As Boolean = False

    ''' <summary>
    ''' Turns Trace.Fail and failed Trace.Assert calls into an ApplicationException carrying both
    ''' messages. Write and WriteLine discard their text, so a failure is the only thing this
    ''' listener acts on.
    ''' </summary>
    Public NotInheritable Class ThrowingTraceListener
        Inherits TraceListener

        Public Overrides Sub Fail(message As String, detailMessage As String)
            Throw New ApplicationException(String.Format(StringResolver.Lookup(-2108061281), message, detailMessage))
        End Sub

        Public Overrides Sub Write(message As String)
        End Sub

        Public Overrides Sub WriteLine(message As String)
        End Sub
    End Class

    ''' <summary>
    ''' Cleared by the constructor only after LogSystemInfo has run, so the startup summary lines
    ''' still carry the elapsed-time and memory prefix even when the switch is set.
    ''' </summary>
    Private ReadOnly ShowTimestamp As Boolean = True

    ''' <summary>
    ''' Stays Nothing unless the constructor opens the file; every use of it sits behind the
    ''' IsLogging check.
    ''' </summary>
    Private ReadOnly LogWriter As StreamWriter = Nothing

    Private ReadOnly WriteLock As SizeFormatter.LockHandle = New SizeFormatter.LockHandle()
    Private ReadOnly ReportClient As NoKeepAliveWebClient = New NoKeepAliveWebClient()
    ''' <summary>
    ''' Taken when the module is first initialised; FormatMessage measures every prefix from this
    ''' moment.
    ''' </summary>
    Private ReadOnly StartTime As Date = Date.Now
    Private Uptime As New UptimeClock()
    Private SentLength As Long = 0
    Private SentCount As Long = 0
    ''' <summary>
    ''' Every formatted line from the three log methods is appended here under a lock on the builder
    ''' itself, whether or not file logging is on.
    ''' </summary>
    Private ReadOnly Buffer As StringBuilder = New StringBuilder(4 * 32768)
    Private ReadOnly ReportThread As Thread = New Thread(AddressOf ReportThreadProc)
    Private IsStopping As Boolean = False
    Private ReadOnly ReportLock As SizeFormatter.LockHandle = New SizeFormatter.LockHandle()
    Friend LogCounter As Long
    ''' <summary>
    ''' Holds the dedupe key of each message LogOnce has written. Entries are never removed, so each
    ''' distinct message stays in memory for the life of the process.
    ''' </summary>
    Private LoggedOnce As HashSet(Of String) = New HashSet(Of String)()

    ''' <summary>
    ''' Shared module constructor, run once before the first use of any module member. Order
    ''' matters: the writer must exist before LogSystemInfo writes, and the thread is started before
    ''' the summary lines are buffered.
    ''' </summary>
    Sub New()
        Dim logPath As String = String.Empty
        If Configuration2.TryGetValue(StringResolver.Lookup(-2108061579), logPath) Then
            Try
                ' FileMode.Create truncates an earlier log. FileShare.Read lets other programs
                ' read the file while it is still open. AutoFlush pushes each line to disk, so
                ' lines written before a FailFast are kept.
                Dim stream As FileStream = New FileStream(logPath, FileMode.Create, FileAccess.Write, FileShare.Read)
                LogWriter = New StreamWriter(stream) With {.AutoFlush = True}
                IsLogging = True
            Catch
            End Try
        End If

        ReportThread.Start()

        ' Any exception from the summary, including an ApplicationException raised through the
        ' throwing listener by the build-number assert, is caught here and only its message is
        ' written to the file.
        Try
            LogSystemInfo()
        Catch ex As Exception
            WriteToFile(StringResolver.Lookup(-2108061569), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try

        If Configuration2.IsSet(StringResolver.Lookup(-2108061657)) Then
            ShowTimestamp = False
        End If
    End Sub

    Friend Sub ReportListView(list As System.Windows.Forms.ListView)
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "baOreT:VTa", New Object() {list})
    End Sub

    Private Sub ReportException(ex As Exception)
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "%[rfQT:VUI", New Object() {ex})
    End Sub

    ''' <summary>
    ''' Whatever the TraceEnabled flag says, the handler ends in Environment.FailFast, so the
    ''' process stops at once and no finally blocks or later handlers run. When the flag is off, the
    ''' exception is reported first, and an out-of-memory error also shows a message box.
    ''' </summary>
    Private Sub OnThreadException(sender As Object, e As ThreadExceptionEventArgs)
        If Not Helpers.TraceEnabled Then
            ReportException(e.Exception)
            If TypeOf e.Exception Is OutOfMemoryException Then
                Dialogs.CreateMessage(StringResolver.Lookup(-2108061479), StringResolver.Lookup(-2108061515), System.Windows.MessageBoxImage.Hand)
            End If
        End If
        Environment.FailFast(StringResolver.Lookup(-2108061511), e.Exception)
    End Sub

    ''' <summary>
    ''' Same flow as OnThreadException, for exceptions raised on any thread of the domain. The
    ''' exception object is cast to Exception both for the report and for FailFast.
    ''' </summary>
    Private Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        If Not Helpers.TraceEnabled Then
            ReportException(DirectCast(e.ExceptionObject, Exception))
            If TypeOf e.ExceptionObject Is OutOfMemoryException Then
                Dialogs.CreateMessage(StringResolver.Lookup(-2108061479), StringResolver.Lookup(-2108061515), System.Windows.MessageBoxImage.Hand)
            End If
        End If
        Environment.FailFast(StringResolver.Lookup(-2108061550), DirectCast(e.ExceptionObject, Exception))
    End Sub

    ''' <summary>
    ''' With a debugger attached, nothing is installed, so unhandled exceptions and assertion
    ''' failures keep their default behaviour.
    ''' </summary>
    Friend Sub RegisterHandlers()
        If Debugger.IsAttached Then Return

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        ' Inserting at index 0 places the throwing listener ahead of any listeners already in the
        ' collection, so its exception is raised before they are asked to handle the failure.
        Trace.Listeners.Insert(0, New ThrowingTraceListener())
    End Sub

    ''' <summary>
    ''' The ten arguments go to String.Format as {0} through {9} of the heading. A formatting error
    ''' never escapes, because FormatMessage returns a fallback text; any write error is also
    ''' swallowed.
    ''' </summary>
    Friend Sub WriteToFile(heading As String, Optional messageObject As Object = Nothing, Optional arg1 As Object = Nothing, Optional arg2 As Object = Nothing, Optional arg3 As Object = Nothing, Optional arg4 As Object = Nothing, Optional arg5 As Object = Nothing, Optional arg6 As Object = Nothing, Optional arg7 As Object = Nothing, Optional arg8 As Object = Nothing, Optional arg9 As Object = Nothing)
        If Not IsLogging Then Return

        Try
            SyncLock WriteLock
                LogWriter.WriteLine(FormatMessage(heading, messageObject, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9))
            End SyncLock
        Catch
        End Try
    End Sub

    Private Sub ReportThreadProc()
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "W1'-AT:VT%", Nothing)
    End Sub

    Friend Sub ReportStop()
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "rgK7BT:VTH", Nothing)
    End Sub

    Private Sub ReportText(text As String)
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "A=ApRT:VUk", New Object() {text})
    End Sub

    ''' <summary>
    ''' Same as LogMessage, except that a fixed lookup string is put in front of the heading. The
    ''' prefix becomes part of the format string, so both the file and the buffer get the same
    ''' prefixed text.
    ''' </summary>
    Friend Sub LogPrefixed(heading As String, messageObject As Object, arg1 As Object, arg2 As Object, arg3 As Object, arg4 As Object, arg5 As Object, arg6 As Object, arg7 As Object, arg8 As Object, arg9 As Object)
        Dim line As String = FormatMessage(StringResolver.Lookup(-2108060746) + heading, messageObject, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)

        Try
            WriteToFile(StringResolver.Lookup(-2108060746) + heading, messageObject, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)
        Catch
        End Try

        SyncLock Buffer
            Buffer.AppendLine(line)
        End SyncLock
    End Sub

    ''' <summary>
    ''' FormatMessage runs twice, once here for the buffer and once inside WriteToFile, so the two
    ''' copies can differ slightly in their time and memory prefix.
    ''' </summary>
    Friend Sub LogMessage(heading As String, Optional messageObject As Object = Nothing, Optional arg1 As Object = Nothing, Optional arg2 As Object = Nothing, Optional arg3 As Object = Nothing, Optional arg4 As Object = Nothing, Optional arg5 As Object = Nothing, Optional arg6 As Object = Nothing, Optional arg7 As Object = Nothing, Optional arg8 As Object = Nothing, Optional arg9 As Object = Nothing)
        Dim line As String = FormatMessage(heading, messageObject, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)

        Try
            WriteToFile(heading, messageObject, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)
        Catch
        End Try

        SyncLock Buffer
            Buffer.AppendLine(line)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes a message only the first time its formatted text is seen. Repeats are dropped from
    ''' both the file and the buffer, even when they come much later.
    ''' </summary>
    Friend Sub LogOnce(heading As String, messageObject As Object, arg1 As Object, arg2 As Object, arg3 As Object, arg4 As Object, arg5 As Object, arg6 As Object, arg7 As Object, arg8 As Object, arg9 As Object)
        Dim line As String = FormatMessage(heading, messageObject, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)

        ' The duplicate key is the formatted message without the timestamp prefix.
        Dim key As String
        Try
            key = String.Format(heading, messageObject, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)
        Catch
            ' If the heading cannot be formatted, the fallback line is used as the key. That line
            ' already holds the error text, so the key stays the same for each later call with the
            ' same bad heading.
            key = line
        End Try

        Dim isNew As Boolean
        ' HashSet.Add returns False for a key that is already present. Checking and inserting
        ' inside one lock means two threads cannot both log the same message.
        SyncLock LoggedOnce
            isNew = LoggedOnce.Add(key)
        End SyncLock

        If isNew Then

            Try
                WriteToFile(heading, messageObject, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)
            Catch
            End Try

            SyncLock Buffer
                Buffer.AppendLine(line)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Never throws; any failure returns a text built from the exception message, the raw heading
    ''' and the stack trace. Example: an elapsed time of 90,061,001 ms splits into 1 day, 1 hour, 1
    ''' minute, 1 second and 1 ms. GC.GetTotalMemory(False) reads the managed heap size without
    ''' forcing a collection.
    ''' </summary>
    Private Function FormatMessage(heading As String, messageObject As Object, arg1 As Object, arg2 As Object, arg3 As Object, arg4 As Object, arg5 As Object, arg6 As Object, arg7 As Object, arg8 As Object, arg9 As Object) As String

        Try
            Dim now As Date = Date.Now
            Dim elapsed As TimeSpan = now.Subtract(StartTime)
            Dim prefix As String = String.Empty

            If ShowTimestamp Then
                prefix = String.Format(StringResolver.Lookup(-2108060795), elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds, elapsed.Milliseconds, SizeFormatter.FormatSize(GC.GetTotalMemory(False)))
            End If

            ' A placeholder above {9}, or a malformed brace in the heading, throws a
            ' FormatException here and leads to the fallback text.
            Dim text As String = String.Format(heading, messageObject, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, arg9)
            Return prefix + text
        Catch ex As Exception
            Return String.Format(StringResolver.Lookup(-2108061066), ex.Message, heading, ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Each value is gathered in its own Try, so one failure leaves that ByRef argument at the
    ''' default the caller set, while the other values are still filled in.
    ''' </summary>
    Private Sub GetSystemInfo(ByRef cpuName As String, ByRef processorCount As String, ByRef osName As String, ByRef locale As String, ByRef gpuName As String)
        Try
            cpuName = CStr(Registry.GetValue(StringResolver.Lookup(-2108061102), StringResolver.Lookup(-2108061158), StringResolver.Lookup(-2108060932)))
        Catch
            cpuName = StringResolver.Lookup(-2108060978)
        End Try
        cpuName = cpuName.Trim()
        ' The vendor check upper-cases the name with the invariant culture, so it ignores case and
        ' does not depend on the current culture.
        CpuFeatures.VendorMatches = cpuName.ToUpperInvariant().Contains(StringResolver.Lookup(-2108061011))

        Try
            osName = New Computer().Info.OSFullName
        Catch
        End Try

        Try
            ' Runs even when OSFullName failed, so the service pack can end up after the caller's
            ' default text.
            osName = osName & StringResolver.Lookup(-2108083508) & Environment.OSVersion.ServicePack
        Catch
        End Try

        Try
            processorCount = Environment.ProcessorCount.ToString()
        Catch
        End Try

        Try
            Dim cultures As String = CultureInfo.CurrentCulture.ThreeLetterWindowsLanguageName & StringResolver.Lookup(-2108067547) & CultureInfo.CurrentUICulture.ThreeLetterWindowsLanguageName & StringResolver.Lookup(-2108067547) & CultureInfo.InstalledUICulture.ThreeLetterWindowsLanguageName & StringResolver.Lookup(-2108067547) & TimeZoneInfo.Local.StandardName
            Dim languages As String = StringResolver.Lookup(-2108083508)
            ' Each installed input language adds a separator and its three-letter name; Trim then
            ' removes the surrounding whitespace before the text goes into the locale format.
            For Each language As System.Windows.Forms.InputLanguage In System.Windows.Forms.InputLanguage.InstalledInputLanguages
                languages = languages & StringResolver.Lookup(-2108083508) & language.Culture.ThreeLetterWindowsLanguageName
            Next

            locale = String.Format(StringResolver.Lookup(-2108050004), cultures, languages.Trim())
        Catch
        End Try

        Try
            ' Both the searcher and the result collection are disposed by the Using blocks. A
            ' failure of the query itself is written only to the log file.
            Using searcher As New ManagementObjectSearcher(StringResolver.Lookup(-2108061001))
                Using results As ManagementObjectCollection = searcher.Get()
                    For Each item As ManagementBaseObject In results
                        ' Each item has its own Try, so a missing or null property skips that item
                        ' only. The loop keeps going after a match, so the last matching item sets
                        ' gpuName.
                        Try
                            Dim name As String = item.Item(StringResolver.Lookup(-2108061032)).ToString()
                            Dim version As String = item.Item(StringResolver.Lookup(-2108060309)).ToString()
                            Dim combined As String = (name & StringResolver.Lookup(-2108083508) & version).ToUpperInvariant()
                            If combined.Contains(StringResolver.Lookup(-2108060289)) Or combined.Contains(StringResolver.Lookup(-2108060340)) Or combined.Contains(StringResolver.Lookup(-2108060334)) Then
                                gpuName = name & StringResolver.Lookup(-2108060379) & version
                            End If
                        Catch
                        End Try
                    Next
                End Using
            End Using
        Catch ex As Exception
            WriteToFile(StringResolver.Lookup(-2108060369), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the startup block: a header from the product name and build number, the architecture,
    ''' and the collected hardware, OS and locale values. Commas in the free-text values become
    ''' underscores. The block is logged between two identical marker lines, with the configuration
    ''' dump in the middle.
    ''' </summary>
    Private Sub LogSystemInfo()
        Dim header As String = AppInfo.GetProductName() & StringResolver.Lookup(-2108060413) & CStr(AppInfo.GetBuildNumber()) & StringResolver.Lookup(-2108060396)
        Dim arch As String = StringResolver.Lookup(-2108088397)

        Try
            If Environment.Is64BitOperatingSystem Then
                arch = StringResolver.Lookup(-2108060386)
            Else
                arch = StringResolver.Lookup(-2108060192)
            End If
        Catch ex As NotImplementedException
            LogMessage(StringResolver.Lookup(-2108060182), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try

        Dim osName As String = StringResolver.Lookup(-2108060166)
        Dim locale As String = StringResolver.Lookup(-2108088397)
        Dim cpuName As String = String.Empty
        Dim gpuName As String = String.Empty
        Dim processorCount As String = StringResolver.Lookup(-2108089227)
        GetSystemInfo(cpuName, processorCount, osName, locale, gpuName)

        Try
            ' The finished summary is later passed to LogMessage as a format string, so any brace
            ' it contains goes through String.Format and would produce FormatMessage's fallback
            ' text.
            Dim summary As String = header + String.Format(StringResolver.Lookup(-2108060200), arch, cpuName.Replace(","c, "_"c), processorCount, SizeFormatter.FormatSize(CLng(SystemInformation.GetComputer().Info.TotalPhysicalMemory)), osName.Trim().Replace(","c, "_"c), locale.Replace(","c, "_"c))

            LogMessage(StringResolver.Lookup(-2108060273), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            LogMessage(summary, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Configuration2.LogSettings()

            If IsLogging Then LogMessage(StringResolver.Lookup(-2108060603), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            If Not String.IsNullOrEmpty(gpuName) Then LogMessage(StringResolver.Lookup(-2108060636), gpuName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            LogMessage(StringResolver.Lookup(-2108060630), Environment.Version.ToString().Replace(","c, "_"c), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            LogMessage(StringResolver.Lookup(-2108060662), CpuFeatures.Summary, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            LogMessage(StringResolver.Lookup(-2108060273), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Catch
            LogMessage(StringResolver.Lookup(-2108060437), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Try

        ' When the throwing listener is installed, a build number of zero or less raises an
        ' ApplicationException here, which the constructor's Catch then writes to the file.
        Trace.Assert(AppInfo.GetBuildNumber() > 0, StringResolver.Lookup(-2108060422))
    End Sub

    Friend Function HexDump(data As Byte()) As String
        If Not IsLogging Then Return String.Empty

        ' Dumps the whole array from offset 0, with no marked rows.
        Return HexDump(data, 0, data.Length, Nothing)
    End Function

    Friend Function HexDump(data As Byte(), count As Integer) As String
        If Not IsLogging Then Return String.Empty

        Return HexDump(data, 0, count, Nothing)
    End Function

    ''' <summary>
    ''' Dumps each block with the same offset, count and marks, splits each dump into lines, and
    ''' lays them out side by side. A block that runs out of lines gets 10 spaces per row, and each
    ''' cell is followed by the column separator.
    ''' </summary>
    Friend Function HexDump(blocks As List(Of Byte()), offset As Integer, count As Integer, marks As Integer()) As String
        If Not IsLogging Then Return String.Empty

        If blocks.Count = 0 Then Return String.Empty

        Dim columns(blocks.Count - 1)() As String
        Dim maxLines As Integer = 0

        For i As Integer = 0 To blocks.Count - 1
            columns(i) = Split(HexDump(blocks(i), offset, count, marks), StringResolver.Lookup(-2108082850))
            maxLines = Math.Max(maxLines, columns(i).Length)
        Next

        Dim result As String = String.Empty

        For line As Integer = 0 To maxLines - 1
            For column As Integer = 0 To blocks.Count - 1
                If line < columns(column).Length Then
                    result &= columns(column)(line)
                Else
                    result &= StrDup(10, " "c)
                End If

                result &= StringResolver.Lookup(-2108060477)
            Next

            result &= Environment.NewLine
        Next

        Return result
    End Function

    ''' <summary>
    ''' Rows are 16 bytes wide and start at a multiple of 16 at or below offset. Example: with
    ''' offset 5, count 20 and an aligned start of 0, count becomes 25, padded rounds up to 32, and
    ''' two rows are printed. Hex cells below index 5 or from index 25 onward get the filler text.
    ''' </summary>
    Friend Function HexDump(data As Byte(), offset As Integer, count As Integer, marks As Integer()) As String
        If Not IsLogging Then Return String.Empty

        Dim sb As New StringBuilder(6 * count)
        sb.Append(Environment.NewLine + Environment.NewLine)

        ' Clamps count so it never reads past the array. When nothing is left to dump, an empty
        ' string is returned and the two newlines already appended are dropped.
        count = Math.Min(count, data.Length - offset)

        If count <= 0 Then Return String.Empty

        Dim start As Integer = offset
        Dim aligned As Integer = CInt(SizeFormatter.AlignDown(offset, 16L))
        count += offset - aligned
        offset = aligned

        Dim padded As Integer = count
        If padded Mod 16 <> 0 Then padded = (padded \ 16 + 1) * 16
        count = offset + count

        For row As Integer = 0 To (padded \ 16) - 1
            Dim rowStart As Integer = offset + row * 16
            ' Mark values are compared against row * 16, which is relative to the aligned start
            ' rather than to the array. A match adds a labelled line before that row.
            If marks IsNot Nothing Then
                If marks.Contains(row * 16) Then
                    sb.Append(rowStart.ToString(StringResolver.Lookup(-2108079866)))
                    sb.Append(StringResolver.Lookup(-2108060458))
                    sb.Append(Environment.NewLine)
                End If
            End If

            sb.Append(rowStart.ToString(StringResolver.Lookup(-2108079866)))
            sb.Append(StringResolver.Lookup(-2108060532))

            For c1 As Integer = 0 To 7
                Dim index As Integer = rowStart + c1
                If index >= count Or index < start Then
                    sb.Append(StringResolver.Lookup(-2108060522))
                Else
                    sb.Append(data(index).ToString(StringResolver.Lookup(-2108052461)) + StringResolver.Lookup(-2108083508))
                End If
            Next

            sb.Append(StringResolver.Lookup(-2108060520))

            For c1 As Integer = 8 To 15
                Dim index As Integer = rowStart + c1
                If index >= count Or index < start Then
                    sb.Append(StringResolver.Lookup(-2108060522))
                Else
                    sb.Append(data(index).ToString(StringResolver.Lookup(-2108052461)) + StringResolver.Lookup(-2108083508))
                End If
            Next

            sb.Append(StringResolver.Lookup(-2108060520))

            ' The text column shows codes 32 through 127 as characters and everything else as a
            ' dot. Positions at or beyond the end keep a value of 0, so they also show as dots.
            For j As Integer = 0 To 15
                Dim index As Integer = rowStart + j
                Dim value As Byte = 0
                If index < count Then value = data(rowStart + j)

                If value > 31 And value < 128 Then
                    sb.Append(Char.ConvertFromUtf32(CInt(value)))
                Else
                    sb.Append("."c)
                End If
            Next

            sb.Append(Environment.NewLine)
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Writes a banner line and then one line per instance field, public or not, of the target's
    ''' runtime type.
    ''' </summary>
    Friend Sub DumpObjectFields(title As String, target As Object)
        If Not IsLogging Then Return
        Dim width As Integer = 40
        ' Centres the title within 40 columns. Example: a 39-character title gives (40 - 39 - 2) \
        ' 2 = 0, which is then raised to 1. StrDup repeats only the first character of the fill
        ' string.
        Dim padding As Integer = (width - title.Length - 2) \ 2
        If padding < 1 Then padding = 1

        Dim banner As String = StrDup(padding, StringResolver.Lookup(-2108059807)) & StringResolver.Lookup(-2108083508) & title & StringResolver.Lookup(-2108083508) & StrDup(padding, StringResolver.Lookup(-2108059807))
        ' Pads the banner on the right with the fill character when rounding or the separators
        ' leave it shorter than 40 characters.
        If banner.Length < width Then
            banner &= StrDup(width - banner.Length, StringResolver.Lookup(-2108059807))
        End If

        Dim sb As New StringBuilder()
        sb.AppendLine()
        sb.AppendLine(banner)

        Dim fields As FieldInfo() = target.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.GetProperty)
        For Each field As Object In fields
            ' The field's value and its label both come from late-bound CallByName reads on the
            ' FieldInfo. Only the value read passes the target.
            Dim value As Object = CallByName(field, StringResolver.Lookup(-2108059799), CallType.Get, target)
            If value Is Nothing Then
                sb.AppendFormat(StringResolver.Lookup(-2108059672), CallByName(field, StringResolver.Lookup(-2108059823), CallType.Get), value)
            ElseIf value.GetType() Is GetType(Byte) Then
                sb.AppendFormat(StringResolver.Lookup(-2108059784), CallByName(field, StringResolver.Lookup(-2108059823), CallType.Get), value, value)
            ElseIf value.GetType() Is GetType(Short) Or value.GetType() Is GetType(UShort) Then
                sb.AppendFormat(StringResolver.Lookup(-2108059868), CallByName(field, StringResolver.Lookup(-2108059823), CallType.Get), value, value)
            ElseIf value.GetType() Is GetType(Integer) Or value.GetType() Is GetType(UInteger) Then
                sb.AppendFormat(StringResolver.Lookup(-2108059843), CallByName(field, StringResolver.Lookup(-2108059823), CallType.Get), value, value)
            ElseIf value.GetType() Is GetType(Long) Or value.GetType() Is GetType(ULong) Then
                sb.AppendFormat(StringResolver.Lookup(-2108059882), CallByName(field, StringResolver.Lookup(-2108059823), CallType.Get), value, value)
            ElseIf value.GetType() Is GetType(Byte()) Then
                sb.AppendFormat(StringResolver.Lookup(-2108059672), CallByName(field, StringResolver.Lookup(-2108059823), CallType.Get), BitConverter.ToString(DirectCast(value, Byte())))
            Else
                sb.AppendFormat(StringResolver.Lookup(-2108059672), CallByName(field, StringResolver.Lookup(-2108059823), CallType.Get), value)
            End If
            sb.AppendLine()
        Next

        WriteToFile(StringResolver.Lookup(-2108083500), sb.ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub
End Module
