' Ties a local DbTransaction2 on a Connection2 to an ambient System.Transactions transaction
' through a volatile enlistment. The constructor picks an isolation level, begins the local
' transaction and enlists itself. The transaction manager then calls Prepare to vote on the
' outcome, and calls Commit or Rollback to finish the local transaction under the connection's
' EnlistmentLock. Commit and Rollback drop the Session and AmbientTransaction references once they
' finish, and Dispose disposes the Session if it is still held.
Imports System.Globalization
Imports System.Transactions

Friend NotInheritable Class VolatileEnlistment
    Implements IDisposable
    Implements IEnlistmentNotification

    ''' <summary>
    ''' Set from connection.BeginTransaction in the constructor, then cleared by DisposeTransaction
    ''' or Dispose.
    ''' </summary>
    Friend Session As DbTransaction2

    Friend AmbientTransaction As Transaction

    ''' <summary>
    ''' DisposeTransaction disposes the connection only when this flag is True.
    ''' </summary>
    Friend OwnsConnection As Boolean

    Private _disposed As Boolean

    Friend Sub New(ByVal connection As Connection2, ByVal systemTransaction As Transaction, ByVal defaultIsolationLevel As System.Data.IsolationLevel, ByVal forceIsolationLevel As Boolean, ByVal throwOnNotSupportedIsolationLevel As Boolean)
        ' The isolation level is computed before AmbientTransaction is assigned, which is why
        ' systemTransaction is passed in explicitly.
        Me.Session = connection.BeginTransaction(Me.DetermineIsolationLevel(connection, systemTransaction, defaultIsolationLevel, forceIsolationLevel, throwOnNotSupportedIsolationLevel))

        ' enlist in the transaction
        Me.AmbientTransaction = systemTransaction
        Me.AmbientTransaction.EnlistVolatile(Me, EnlistmentOptions.None)
    End Sub

    Private Function DetermineIsolationLevel(ByVal connection As Connection2, ByVal systemTransaction As Transaction, ByVal defaultIsolationLevel As System.Data.IsolationLevel, ByVal forceIsolationLevel As Boolean, ByVal throwOnNotSupportedIsolationLevel As Boolean) As System.Data.IsolationLevel
        ' Without an ambient transaction, the connection's own default wins. Only when there is no
        ' connection does forceIsolationLevel decide between throwing and returning
        ' defaultIsolationLevel.
        If systemTransaction = Nothing Then
            If connection IsNot Nothing Then
                Return connection.GetDefaultIsolationLevel()
            ElseIf forceIsolationLevel Then
                Throw New InvalidOperationException(StringResolver.Lookup(-2107943479))
            End If
            Return defaultIsolationLevel
        End If

        ' Select the isolation level based on the level in the ambient transaction
        Dim level As System.Transactions.IsolationLevel = systemTransaction.IsolationLevel
        ' Each System.Transactions level maps to the System.Data level of the same name.
        Select Case level
            Case System.Transactions.IsolationLevel.Unspecified
                Return System.Data.IsolationLevel.Unspecified
            Case System.Transactions.IsolationLevel.Chaos
                Return System.Data.IsolationLevel.Chaos
            Case System.Transactions.IsolationLevel.ReadUncommitted
                Return System.Data.IsolationLevel.ReadUncommitted
            Case System.Transactions.IsolationLevel.ReadCommitted
                Return System.Data.IsolationLevel.ReadCommitted
            Case System.Transactions.IsolationLevel.RepeatableRead
                Return System.Data.IsolationLevel.RepeatableRead
            Case System.Transactions.IsolationLevel.Serializable
                Return System.Data.IsolationLevel.Serializable
            Case System.Transactions.IsolationLevel.Snapshot
                Return System.Data.IsolationLevel.Snapshot
            ' An unrecognized level either throws, with the level formatted into the message, or
            ' falls back to defaultIsolationLevel.
            Case Else
                If throwOnNotSupportedIsolationLevel Then
                    Throw New InvalidOperationException(DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture, StringResolver.Lookup(-2107943498), New Object() {level}))
                End If
                Return defaultIsolationLevel
        End Select
    End Function

    Private Sub DisposeTransaction(ByVal connection As Connection2)
        If Me.OwnsConnection AndAlso connection IsNot Nothing Then
            connection.Dispose()
        End If
        Me.Session = Nothing
        Me.AmbientTransaction = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub ThrowIfDisposed()
        If Me._disposed Then
            Throw New ObjectDisposedException(GetType(VolatileEnlistment).Name)
        End If
    End Sub

    ''' <summary>
    ''' The Session is disposed only on an explicit Dispose. The finalizer path just marks the
    ''' object disposed.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                If Me.Session IsNot Nothing Then
                    Me.Session.Dispose()
                    Me.Session = Nothing
                End If
                If Me.AmbientTransaction <> Nothing Then
                    Me.AmbientTransaction = Nothing
                End If
            End If
            Me._disposed = True
        End If
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Me.Dispose(False)
        Finally
            MyBase.Finalize()
        End Try
    End Sub

#Region "IEnlistmentNotification Members"
    Public Sub Commit(ByVal currentEnlistment As Enlistment) Implements IEnlistmentNotification.Commit
        Me.ThrowIfDisposed()
        Dim connection As Connection2 = Nothing
        Try
            Do
                ' Re-reads the session's connection on each pass, because it can change between
                ' this read and acquiring its lock.
                connection = Me.Session.GetConnection()
                If connection Is Nothing Then
                    Exit Do
                End If
                ' locks access to connection
                SyncLock connection.EnlistmentLock
                    ' If the connection changed while waiting for the lock, Continue Do leaves the
                    ' SyncLock, which releases it, and retries with the new connection.
                    If connection IsNot Me.Session.GetConnection() Then
                        Continue Do
                    End If
                    connection.ActiveEnlistment = Nothing
                    Me.Session.ValidateConnection(True)
                    ' The transaction level is forced to 1 just before committing.
                    connection.TransactionLevel = 1
                    Me.Session.Commit()
                    Exit Do
                End SyncLock
            Loop
            ' Done is reached only if the commit did not throw. The Finally block still drops the
            ' references either way.
            currentEnlistment.Done()
        Finally
            Me.DisposeTransaction(connection)
        End Try
    End Sub

    Public Sub InDoubt(ByVal currentEnlistment As Enlistment) Implements IEnlistmentNotification.InDoubt
        Me.ThrowIfDisposed()
        currentEnlistment.Done()
    End Sub

    Public Sub Prepare(ByVal preparing As PreparingEnlistment) Implements IEnlistmentNotification.Prepare
        Me.ThrowIfDisposed()
        ' A failed connection check votes to roll back the whole transaction instead of reporting
        ' Prepared.
        If Not Me.Session.ValidateConnection(False) Then
            preparing.ForceRollback()
        Else
            preparing.Prepared()
        End If
    End Sub

    Public Sub Rollback(ByVal currentEnlistment As Enlistment) Implements IEnlistmentNotification.Rollback
        Me.ThrowIfDisposed()
        Dim connection As Connection2 = Nothing
        Try
            Do
                connection = Me.Session.GetConnection()
                If connection Is Nothing Then
                    Exit Do
                End If
                ' locks access to connection
                SyncLock connection.EnlistmentLock
                    ' This is the same re-check as in Commit, so the rollback always runs against
                    ' the session's current connection.
                    If connection IsNot Me.Session.GetConnection() Then
                        Continue Do
                    End If
                    connection.ActiveEnlistment = Nothing
                    Me.Session.Rollback()
                    Exit Do
                End SyncLock
            Loop
            currentEnlistment.Done()
        Finally
            Me.DisposeTransaction(connection)
        End Try
    End Sub

#End Region
End Class
