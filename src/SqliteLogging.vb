' Routes log messages, from a native callback and from the Log overloads, to a chain of boo
' handlers; a default handler writes them to the diagnostics trace. Initialize lets only the
' caller that raises initializeLevel to 1 run InitializeCore, while other callers wait on a shared
' ManualResetEvent. InitializeCore registers the native callback through connection, hooks
' AppDomain unload and attaches the default handler. Shutdown, also run on domain unload, undoes
' this and resets the level. Shared state is guarded by syncRoot, and the handler chain is swapped
' with Interlocked.
Imports System.Globalization
Imports System.Threading

Friend NotInheritable Class SqliteLogging
    Private Sub New()
        MyBase.New()
    End Sub

#Region "Private Static Data"
    ''' <summary>
    ''' Created lazily by GetWaitHandle, set when the first initialization attempt ends, and reset
    ''' by Shutdown.
    ''' </summary>
    Private Shared waitHandle As EventWaitHandle
    Private Shared unloadHandler As EventHandler
    Private Shared callbacks As boo
    Private Shared defaultHandler As boo
    Private Shared nativeCallback As abd
    Private Shared connection As NativeMethods
    Private Shared initializeCallCount As Integer
    Private Shared shutdownCallCount As Integer
    Private Shared initializeLevel As Integer
    ''' <summary>
    ''' Counts passes through the gate in InitializeCore made while the mhu lookup there returns
    ''' Nothing. After the first such pass it stays at 1, and later passes return False.
    ''' </summary>
    Private Shared firstInitializeCount As Integer
    Private Shared enabled As Boolean
    Private Shared syncRoot As Object = New Object()
#End Region

#Region "Private Static Methods"
    ''' <summary>
    ''' Retries until no other thread replaced callbacks between the read and the swap. Combining
    ''' with a Nothing chain yields the handler alone.
    ''' </summary>
    Private Shared Sub AddCallback(ByVal handler As boo)
        Dim current As boo = callbacks
        Dim previous As boo

        Do
            previous = current
            Dim combined As boo = DirectCast(System.Delegate.Combine(previous, handler), boo)
            current = Interlocked.CompareExchange(Of boo)(callbacks, combined, previous)
        Loop While current IsNot previous
    End Sub

    Private Shared Sub RemoveCallback(ByVal handler As boo)
        Dim current As boo = callbacks
        Dim previous As boo

        Do
            previous = current
            ' Removing a handler that is absent leaves the chain as it was, and removing the only
            ' handler leaves Nothing.
            Dim remaining As boo = DirectCast(System.Delegate.Remove(previous, handler), boo)
            current = Interlocked.CompareExchange(Of boo)(callbacks, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Private Shared Function GetWaitHandle() As EventWaitHandle
        Dim created As Boolean = False
        Dim newHandle As EventWaitHandle = Nothing

        Try
            ' CompareExchange with Nothing for both values only reads the field atomically.
            Dim current As EventWaitHandle = Interlocked.CompareExchange(Of EventWaitHandle)(waitHandle, Nothing, Nothing)

            If current Is Nothing Then
                newHandle = New ManualResetEvent(False)
                ' The new handle is stored only if the field is still Nothing. If another thread
                ' won, that thread's handle is returned and this one is closed in the Finally
                ' block.
                current = Interlocked.CompareExchange(Of EventWaitHandle)(waitHandle, newHandle, Nothing)
            End If

            If current Is Nothing Then
                current = newHandle
                created = True
            End If

            Return current
        Finally
            If Not created AndAlso newHandle IsNot Nothing Then
                newHandle.Close()
                newHandle = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Any exception from the version query counts as unsupported; otherwise the reported value
    ''' must be at least 3042000.
    ''' </summary>
    Private Shared Function IsVersionSupported() As Boolean
        Try
            If NativeMethods2.mjy() >= 3042000 Then
                Return True
            End If
        Catch
        End Try

        Return False
    End Function
#End Region

#Region "Public Static Methods"
    Public Shared Sub Initialize()
        Initialize(CType(Nothing, String))
    End Sub

    Friend Shared Sub Initialize(ByVal name As String)
        ' If the mhu lookup for this resolved name returns anything, nothing is initialized and
        ' nothing waits.
        If NativeMethods2.mhu(StringResolver.Lookup(-2107945288), Nothing) IsNot Nothing Then
            Return
        End If

        Dim handle As EventWaitHandle = GetWaitHandle()

        ' Example: two concurrent callers get 1 and 2. The second decrements back to 1, skips
        ' InitializeCore and only waits on the handle.
        If Interlocked.Increment(initializeLevel) = 1 Then
            Dim initialized As Boolean = False

            Try
                initialized = InitializeCore(name)
            Finally
                ' The handle is set even when InitializeCore throws, so waiters are released. On
                ' failure the level drops back, so a later call can try again.
                If handle IsNot Nothing Then
                    handle.Set()
                End If

                If Not initialized Then
                    Interlocked.Decrement(initializeLevel)
                End If
            End Try
        Else
            Interlocked.Decrement(initializeLevel)
        End If

        ' A wait longer than 1000 ms only writes a trace message, and the call still returns
        ' normally.
        If handle IsNot Nothing AndAlso Not handle.WaitOne(1000, False) Then
            DiagnosticsHelper.WriteTrace(DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107945333), New Object() {1000}), System.Data.SQLite.TraceCategory.Log)
        End If
    End Sub

    Private Shared Function InitializeCore(ByVal name As String) As Boolean
        Interlocked.Increment(initializeCallCount)

        If NativeMethods2.mhu(StringResolver.Lookup(-2107948729), Nothing) Is Nothing AndAlso Interlocked.Increment(firstInitializeCount) > 1 Then
            Interlocked.Decrement(firstInitializeCount)
            Return False
        End If

        If Not IsVersionSupported() AndAlso SessionHandle.rgk() Then
            Return False
        End If

        ' Outside the default AppDomain, initialization goes on only when the mhu lookup for this
        ' name returns something.
        If Not AppDomain.CurrentDomain.IsDefaultAppDomain() AndAlso NativeMethods2.mhu(StringResolver.Lookup(-2107948710), Nothing) Is Nothing Then
            Return False
        End If

        SyncLock syncRoot
            If Not IsVersionSupported() AndAlso SessionHandle.rgk() Then
                Return False
            End If

            ' The unload handler, the connection and the native callback are each created only
            ' when absent, so a later successful pass reuses them.
            If unloadHandler Is Nothing Then
                unloadHandler = New EventHandler(AddressOf OnDomainUnload)
                AddHandler AppDomain.CurrentDomain.DomainUnload, unloadHandler
            End If

            If connection Is Nothing Then
                connection = New SessionHandle(System.Data.SQLite.SQLiteDateFormats.ISO8601, DateTimeKind.Unspecified, Nothing, IntPtr.Zero, Nothing, False)
            End If

            If nativeCallback Is Nothing Then
                ' The delegate is kept in a shared field, so it stays reachable for as long as it
                ' is registered.
                nativeCallback = New abd(AddressOf NativeLogCallback)
                Dim result As ResultCode = connection.__n8b2763ce1c82116c20d8dcc5(nativeCallback)

                ' A non-zero result clears the field and throws. The unload handler and connection
                ' stay set and are reused on the next attempt.
                If CInt(result) <> 0 Then
                    nativeCallback = Nothing
                    Throw New SqliteException(result, StringResolver.Lookup(-2107948752))
                End If
            End If

            ' Logging is switched on only when this lookup returns Nothing; otherwise enabled
            ' keeps its current value.
            If NativeMethods2.mhu(StringResolver.Lookup(-2107948564), Nothing) Is Nothing Then
                enabled = True
            End If

            Attach()
        End SyncLock

        Return True
    End Function

    Public Shared Sub Shutdown()
        Shutdown(Nothing, False)
    End Sub

    ''' <summary>
    ''' The steps run in order under syncRoot: detach and disable, call the extra connection method
    ''' when unloading, register Nothing as the callback, then drop references, reset the handle and
    ''' zero initializeLevel. A non-zero result throws partway and leaves the later steps undone.
    ''' </summary>
    Friend Shared Sub Shutdown(ByVal name As String, ByVal isUnloading As Boolean)
        Interlocked.Increment(shutdownCallCount)

        SyncLock syncRoot
            Detach()
            enabled = False

            Dim result As ResultCode

            If connection IsNot Nothing Then
                If isUnloading Then
                    result = connection.__nc20d856b4ed2790a44b31fe3()

                    If CInt(result) <> 0 Then
                        Throw New SqliteException(result, StringResolver.Lookup(-2107948604))
                    End If
                End If

                result = connection.__n8b2763ce1c82116c20d8dcc5(Nothing)

                If CInt(result) <> 0 Then
                    Throw New SqliteException(result, StringResolver.Lookup(-2107948640))
                End If
            End If

            If nativeCallback IsNot Nothing Then
                nativeCallback = Nothing
            End If

            If unloadHandler IsNot Nothing Then
                RemoveHandler AppDomain.CurrentDomain.DomainUnload, unloadHandler
                unloadHandler = Nothing
            End If

            ' GetWaitHandle creates a handle here if none existed yet, so the reset acts on the
            ' shared handle.
            Dim handle As EventWaitHandle = GetWaitHandle()

            If handle IsNot Nothing Then
                handle.Reset()
            End If

            ' With the level at 0, the next Initialize caller again becomes the one that runs
            ' InitializeCore.
            Interlocked.Exchange(initializeLevel, 0)
        End SyncLock
    End Sub

    Private Shared Sub OnDomainUnload(ByVal sender As Object, ByVal e As EventArgs)
        Shutdown(Nothing, True)
    End Sub

    Public Shared Sub Subscribe(ByVal handler As boo)
        SyncLock syncRoot
            ' Removing first keeps a handler in the chain at most once and moves a re-subscribed
            ' handler to the end of the invocation order.
            RemoveCallback(handler)
            AddCallback(handler)
        End SyncLock
    End Sub

    Public Shared Sub Unsubscribe(ByVal handler As boo)
        SyncLock syncRoot
            RemoveCallback(handler)
        End SyncLock
    End Sub

    Public Shared Function IsLogEnabled() As Boolean
        SyncLock syncRoot
            Return ReadLogEnabled()
        End SyncLock
    End Function

    Public Shared Sub SetLogEnabled(ByVal value As Boolean)
        SyncLock syncRoot
            WriteLogEnabled(value)
        End SyncLock
    End Sub

    ''' <summary>
    ''' These accessors take no lock; IsLogEnabled and SetLogEnabled wrap them in syncRoot.
    ''' </summary>
    Friend Shared Function ReadLogEnabled() As Boolean
        Return enabled
    End Function

    Friend Shared Sub WriteLogEnabled(ByVal value As Boolean)
        enabled = value
    End Sub

    Public Shared Sub Log(ByVal message As String)
        Log(CObj(Nothing), message)
    End Sub

    Public Shared Sub Log(ByVal code As ResultCode, ByVal message As String)
        Log(CObj(code), message)
    End Sub

    Public Shared Sub Log(ByVal code As Integer, ByVal message As String)
        Log(CObj(code), message)
    End Sub

    ''' <summary>
    ''' The chain is copied under syncRoot and invoked outside it, so no handler runs while the lock
    ''' is held. The value is Nothing for the message-only overload.
    ''' </summary>
    Private Shared Sub Log(ByVal value As Object, ByVal message As String)
        Dim shouldInvoke As Boolean
        Dim handlers As boo

        SyncLock syncRoot
            If enabled AndAlso callbacks IsNot Nothing Then
                shouldInvoke = True
                handlers = TryCast(callbacks.Clone(), boo)
            Else
                shouldInvoke = False
                handlers = Nothing
            End If
        End SyncLock

        If shouldInvoke AndAlso handlers IsNot Nothing Then
            handlers.Invoke(Nothing, New aqq(IntPtr.Zero, value, message, Nothing))
        End If
    End Sub

    Private Shared Sub EnsureDefaultHandler()
        SyncLock syncRoot
            If defaultHandler Is Nothing Then
                defaultHandler = New boo(AddressOf DefaultLogHandler)
            End If
        End SyncLock
    End Sub

    Public Shared Sub Attach()
        SyncLock syncRoot
            EnsureDefaultHandler()
            Subscribe(defaultHandler)
        End SyncLock
    End Sub

    Public Shared Sub Detach()
        SyncLock syncRoot
            EnsureDefaultHandler()
            Unsubscribe(defaultHandler)
        End SyncLock
    End Sub
#End Region

#Region "Private Callback Methods"
    Private Shared Sub NativeLogCallback(ByVal pUserData As IntPtr, ByVal errorCode As Integer, ByVal pMessage As IntPtr)
        Dim shouldInvoke As Boolean
        Dim handlers As boo

        SyncLock syncRoot
            If enabled AndAlso callbacks IsNot Nothing Then
                shouldInvoke = True
                handlers = TryCast(callbacks.Clone(), boo)
            Else
                shouldInvoke = False
                handlers = Nothing
            End If
        End SyncLock

        If shouldInvoke AndAlso handlers IsNot Nothing Then
            handlers.Invoke(Nothing, New aqq(pUserData, CObj(errorCode), BoolParser.qni(pMessage, -1), Nothing))
        End If
    End Sub

    Private Shared Sub DefaultLogHandler(ByVal sender As Object, ByVal e As aqq)
        If e Is Nothing Then
            Return
        End If

        Dim message As String = e.ndh

        ' A Nothing message and a message that trims to empty each get their own looked-up
        ' placeholder text.
        If message Is Nothing Then
            message = StringResolver.Lookup(-2108111192)
        Else
            message = message.Trim()

            If message.Length = 0 Then
                message = StringResolver.Lookup(-2107942979)
            End If
        End If

        Dim value As Object = e.ndg
        Dim kind As String = StringResolver.Lookup(-2107946571)

        If TypeOf value Is ResultCode OrElse TypeOf value Is Integer Then
            Dim code As ResultCode = CType(CInt(value), ResultCode)
            ' Masking keeps only the primary result code, so an extended code is classified by its
            ' primary code. Codes outside the listed cases keep the default kind.
            code = code And ResultCode.NonExtendedMask

            If CInt(code) = 0 Then
                kind = StringResolver.Lookup(-2107948670)
            ElseIf code = ResultCode.Notice Then
                kind = StringResolver.Lookup(-2107948656)
            ElseIf code = ResultCode.Warning Then
                kind = StringResolver.Lookup(-2107948955)
            ElseIf code = ResultCode.Row OrElse code = ResultCode.Done Then
                kind = StringResolver.Lookup(-2108081845)
            End If
        ElseIf value Is Nothing Then
            ' A message logged without a code gets its own kind.
            kind = StringResolver.Lookup(-2107948949)
        End If

        ' When a value is present, the format includes kind, value and message; otherwise it
        ' includes only kind and message.
        If value IsNot Nothing AndAlso value IsNot String.Empty Then
            DiagnosticsHelper.WriteTrace(DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107948929), New Object() {kind, value, message}), System.Data.SQLite.TraceCategory.Log)
            Return
        End If

        DiagnosticsHelper.WriteTrace(DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107948973), New Object() {kind, message}), System.Data.SQLite.TraceCategory.Log)
    End Sub
#End Region
End Class
