' Records method calls to text files. BeginCall snapshots a call's parameter names, runtime type
' names and formatted values into a CallRecord under a fresh id. EndCall looks that id up, adds
' the result and by-reference values, removes the record and appends its report to a file. Callers
' must pair the two calls using the id BeginCall returned; an unknown id in EndCall only appends a
' short note with that id to a separate file. Pending records sit in a ConcurrentDictionary shared
' across threads, and every file write happens under one lock.
Imports System.Collections.Concurrent
Imports System.IO

Friend NotInheritable Class CallTraceLogger

    ''' <summary>
    ''' Calls that have begun but not yet ended, keyed by the id returned from BeginCall.
    ''' </summary>
    Private Shared _records As New ConcurrentDictionary(Of Long, CallRecord)
    ''' <summary>
    ''' Last issued id; it only changes through Interlocked.Increment, so the first id handed out is
    ''' 1.
    ''' </summary>
    Private Shared _lastId As Long = 0
    ''' <summary>
    ''' Used only as the SyncLock monitor around file appends.
    ''' </summary>
    Private Shared _lock As New SizeFormatter.LockHandle

    ''' <summary>
    ''' Nothing becomes String.Empty. Two type names resolved through StringResolver are formatted
    ''' directly, and a third is cast to Byte() and written as Base64. Any other runtime type throws
    ''' NotImplementedException, so callers may pass only those types or Nothing.
    ''' </summary>
    Private Shared Function FormatValue(value As Object) As String
        Dim result As String
        If value Is Nothing Then
            result = String.Empty
        Else
            Select Case value.GetType().ToString()
                Case StringResolver.Lookup(-2108065021), StringResolver.Lookup(-2108064993)
                    result = String.Format(StringResolver.Lookup(-2108083500), value)
                Case StringResolver.Lookup(-2108064790)
                    result = String.Format(StringResolver.Lookup(-2108083500), Convert.ToBase64String(CType(value, Byte())))
                Case Else
                    Throw New NotImplementedException()
            End Select
        End If
        Return result
    End Function

    Friend Shared Function BeginCall(methodName As String, paramNames() As String, values() As Object) As Long

        ' The atomic increment gives concurrent callers distinct ids, e.g. three calls get 1, 2
        ' and 3.
        Dim id = System.Threading.Interlocked.Increment(_lastId)
        ' ParamNames is stored as given, but types and values are sized from values, so paramNames
        ' must not be longer than values or AppendDetails indexes past their ends.
        Dim record As New CallRecord With {
            .MethodName = methodName,
            .ParamNames = paramNames,
            .ParamValues = New String(values.Length - 1) {},
            .ParamTypes = New String(values.Length - 1) {}
            }
        For n = 0 To values.Length - 1
            record.ParamTypes(n) = If(values(n) IsNot Nothing, values(n).GetType().ToString(), String.Empty)
            record.ParamValues(n) = FormatValue(values(n))
        Next
        _records.TryAdd(id, record)
        Return id

    End Function

    Friend Shared Sub EndCall(id As Long, result As Object, refNames() As String, refValues() As Object)

        Dim record As CallRecord = Nothing
        If _records.TryGetValue(id, record) Then
            ' A Nothing result leaves ResultType Nothing, which makes AppendDetails skip the
            ' result line.
            record.ResultType = result?.GetType().ToString()
            record.ResultValue = If(result IsNot Nothing, FormatValue(result), Nothing)
            record.RefNames = refNames
            record.RefValues = New String(refValues.Length - 1) {}
            record.RefTypes = New String(refValues.Length - 1) {}
            For n = 0 To refValues.Length - 1
                record.RefTypes(n) = If(refValues(n) IsNot Nothing, refValues(n).GetType().ToString(), String.Empty)
                record.RefValues(n) = FormatValue(refValues(n))
            Next
            ' The record is removed only after it is fully filled, then written.
            _records.TryRemove(id, record)
            ' The lock keeps appends from concurrent EndCall calls from interleaving in the file.
            SyncLock _lock
                File.AppendAllText(String.Format(StringResolver.Lookup(-2108064826), StringResolver.Lookup(-2108064809), record.MethodName), record.BuildReport(id))
            End SyncLock
        Else
            SyncLock _lock
                ' Reached when the id was never issued or has already ended.
                File.AppendAllText(String.Format(StringResolver.Lookup(-2108064864), StringResolver.Lookup(-2108064809)), String.Format(StringResolver.Lookup(-2108064836), id, Environment.NewLine))
            End SyncLock
        End If

    End Sub

    Private NotInheritable Class CallRecord
        Friend MethodName As String
        Friend ParamNames() As String
        Friend ParamTypes() As String
        Friend ParamValues() As String
        Friend ResultType As String
        Friend ResultValue As String
        Friend RefNames() As String
        Friend RefTypes() As String
        Friend RefValues() As String

        ''' <summary>
        ''' The report is a header, a line with the id, the details block and a trailing blank line.
        ''' </summary>
        Friend Function BuildReport(id As Long) As String
            Dim s As New System.Text.StringBuilder(StringResolver.Lookup(-2108065544))
            s.AppendLine()
            s.AppendLine(String.Format(StringResolver.Lookup(-2108065587), id))
            AppendDetails(s)
            s.AppendLine()
            Return s.ToString
        End Function

        Private Sub AppendDetails(a As System.Text.StringBuilder)
            a.AppendLine(StringResolver.Lookup(-2108065576))
            For n = 0 To ParamNames.Length - 1
                a.AppendLine(String.Format(StringResolver.Lookup(-2108065623), ParamNames(n), ParamTypes(n), ParamValues(n)))
            Next
            a.AppendLine(StringResolver.Lookup(-2108065640))
            If ResultType IsNot Nothing Then a.AppendLine(String.Format(StringResolver.Lookup(-2108064918), ResultType, ResultValue))
            ' When EndCall received Nothing for refNames, the by-reference block is left out
            ' entirely; otherwise refNames must not be longer than refValues.
            If RefNames IsNot Nothing Then
                a.AppendLine(StringResolver.Lookup(-2108064944))
                For n = 0 To RefNames.Length - 1
                    a.AppendLine(String.Format(StringResolver.Lookup(-2108065623), RefNames(n), RefTypes(n), RefValues(n)))
                Next
                a.AppendLine(StringResolver.Lookup(-2108064990))
            End If
            a.AppendLine(StringResolver.Lookup(-2108064963))
        End Sub

    End Class

End Class
