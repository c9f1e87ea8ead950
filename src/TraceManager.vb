' Routes state and trace calls to one shared listener. Each forwarding method reads the listener
' under a lock and returns quietly when there is none, and the handle-related calls go only to a
' listener that also implements IResourceHost. Install publishes a new LocalSink or ForwardingSink
' after handing it the caller's state. Uninstall hands the state to the old listener before
' clearing it, while SetListener replaces the listener with no hand-off.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Runtime.InteropServices

Friend Module TraceManager
    ''' <summary>
    ''' The lock guards only reading and writing the listener field; calls on the listener run
    ''' outside it, on the instance read at that moment.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()
    Private _listener As IStateBridge = Nothing

    ''' <summary>
    ''' With no listener, the ByRef arguments come back unchanged.
    ''' </summary>
    Public Sub ReportStatistics(fileName As String, ByRef counts As Dictionary(Of String, Integer), ByRef openCount As Integer, ByRef closeCount As Integer, ByRef totalCount As Integer)
        Dim bridge As IStateBridge = GetListener()
        If bridge Is Nothing Then
            Return
        End If
        bridge.ForwardLoadState(fileName, counts, openCount, closeCount, totalCount)
    End Sub

    Public Sub TraceSql(fileName As String)
        Dim bridge As IStateBridge = GetListener()
        If bridge Is Nothing Then
            Return
        End If
        bridge.ForwardRemove(fileName)
    End Sub

    Public Sub Flush()
        Dim bridge As IStateBridge = GetListener()
        If bridge Is Nothing Then
            Return
        End If
        bridge.ForwardReset()
    End Sub

    Public Sub TraceConnection(fileName As String, handle As ManagedHandle, version As Integer)
        Dim bridge As IStateBridge = GetListener()
        If bridge Is Nothing Then
            Return
        End If
        bridge.ForwardStore(fileName, handle, version)
    End Sub

    ''' <summary>
    ''' With no listener, count is 0 and the result is Nothing. A fetched object that is not a
    ''' ManagedHandle also yields Nothing, with count as the bridge set it.
    ''' </summary>
    Public Function ResolveConnection(fileName As String, maxCount As Integer, <Out> ByRef count As Integer) As ManagedHandle
        Dim bridge As IStateBridge = GetListener()
        If bridge Is Nothing Then
            count = 0
            Return Nothing
        End If
        Return TryCast(bridge.ForwardFetch(fileName, maxCount, count), ManagedHandle)
    End Function

    Public Sub TraceObject(state As Object)
        Dim host As IResourceHost = TryCast(GetListener(), IResourceHost)
        If host Is Nothing Then
            Return
        End If
        host.ReleaseHandle(state)
    End Sub

    Public Sub TraceFinish(state As Object)
        Dim host As IResourceHost = TryCast(GetListener(), IResourceHost)
        If host Is Nothing Then
            Return
        End If
        host.ObserveHandle(state)
    End Sub

    Public Sub ReportStatistics(ByRef openCount As Integer, ByRef closeCount As Integer)
        Dim host As IResourceHost = TryCast(GetListener(), IResourceHost)
        If host Is Nothing Then
            Return
        End If
        host.ForwardCounters(openCount, closeCount)
    End Sub

    Public Sub Clear()
        Dim host As IResourceHost = TryCast(GetListener(), IResourceHost)
        If host Is Nothing Then
            Return
        End If
        host.ForwardFlush()
    End Sub

    Public Sub Install(state As Object, useLocal As Boolean, force As Boolean)
        SyncLock _syncRoot
            ' Without force an installed listener is kept; with force it is replaced even if one
            ' exists, and the old one gets no Uninstall hand-off.
            If force OrElse _listener Is Nothing Then
                Dim bridge As IStateBridge
                If useLocal Then
                    bridge = New LocalSink()
                Else
                    bridge = New ForwardingSink()
                End If
                ' The state goes to the new bridge before it is published, so no other thread
                ' reaches the bridge before ReleaseHandle.
                Dim host As IResourceHost = TryCast(bridge, IResourceHost)
                If host IsNot Nothing Then
                    host.ReleaseHandle(state)
                End If
                DiagnosticsHelper.WriteTrace(DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107940821), New Object() {bridge}), TraceCategory.Connection)
                _listener = bridge
            End If
        End SyncLock
    End Sub

    Public Sub Uninstall(state As Object)
        SyncLock _syncRoot
            If _listener IsNot Nothing Then
                Dim host As IResourceHost = TryCast(_listener, IResourceHost)
                If host IsNot Nothing Then
                    host.ObserveHandle(state)
                End If
                ' The trace is written before the field is cleared, so the message can name the
                ' listener being removed.
                DiagnosticsHelper.WriteTrace(DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107940847), New Object() {_listener}), TraceCategory.Connection)
                _listener = Nothing
            End If
        End SyncLock
    End Sub

    Public Function GetListener() As IStateBridge
        SyncLock _syncRoot
            Return _listener
        End SyncLock
    End Function

    ''' <summary>
    ''' Replaces the listener directly, with no state hand-off and no trace message.
    ''' </summary>
    Public Sub SetListener(bridge As IStateBridge)
        SyncLock _syncRoot
            _listener = bridge
        End SyncLock
    End Sub
End Module
