' Adapts the provider's command type to the framework's DbDataAdapter, exposing typed select,
' insert, update and delete commands that map onto the base properties. Row-updating and
' row-updated handlers are stored in the component's event list under two shared keys and raised
' by the OnRowUpdating and OnRowUpdated overrides. Disposal releases the owned commands. The
' handler methods and command properties check the disposed flag first.
Imports System.ComponentModel
Imports System.Data.Common

<DefaultEvent("RowUpdated")>
<ToolboxItem("SQLite.Designer.SQLiteDataAdapterToolboxItem, SQLite.Designer, Version=1.0.119.0, Culture=neutral, PublicKeyToken=db937bc2d44ff139")>
<Designer("Microsoft.VSDesigner.Data.VS.SqlDataAdapterDesigner, Microsoft.VSDesigner, Version=8.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
Friend NotInheritable Class SqliteDataAdapter
    Inherits DbDataAdapter

    Private _disposed As Boolean
    ''' <summary>
    ''' False when the caller supplied the select command, so Dispose leaves that command for the
    ''' caller to release.
    ''' </summary>
    Private _disposeSelect As Boolean = True

    Public Sub New()
    End Sub

    Public Sub New(command As SqliteCommand)
        SqliteSelectCommand = command
        _disposeSelect = False
    End Sub

    ''' <summary>
    ''' The adapter creates this command itself, so _disposeSelect stays True and Dispose releases
    ''' it.
    ''' </summary>
    Public Sub New(commandText As String, connection As Connection2)
        SqliteSelectCommand = New SqliteCommand(commandText, connection)
    End Sub

    Public Sub New(commandText As String, connectionString As String)
        Me.New(commandText, connectionString, False)
    End Sub

    Public Sub New(commandText As String, connectionString As String, parseViaFramework As Boolean)
        Dim connection As Connection2 = New Connection2(connectionString, parseViaFramework)
        SqliteSelectCommand = New SqliteCommand(commandText, connection)
    End Sub

    ''' <summary>
    ''' Shared keys identify the two handler chains in the Events list; each adapter has its own
    ''' list, so the keys only need to differ from each other.
    ''' </summary>
    Private Shared _rowUpdatingKey As Object = New Object()
    Private Shared _rowUpdatedKey As Object = New Object()

    Private Sub CheckDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(GetType(SqliteDataAdapter).Name)
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If Not _disposed Then
                If disposing Then
                    ' Insert, update and delete commands are disposed whoever set them; only the
                    ' select command honors _disposeSelect.
                    If _disposeSelect AndAlso SqliteSelectCommand IsNot Nothing Then
                        SqliteSelectCommand.Dispose()
                        ' The property setters call CheckDisposed, which still passes here because
                        ' _disposed is set only in the Finally block below.
                        SqliteSelectCommand = Nothing
                    End If
                    If SqliteInsertCommand IsNot Nothing Then
                        SqliteInsertCommand.Dispose()
                        SqliteInsertCommand = Nothing
                    End If
                    If SqliteUpdateCommand IsNot Nothing Then
                        SqliteUpdateCommand.Dispose()
                        SqliteUpdateCommand = Nothing
                    End If
                    If SqliteDeleteCommand IsNot Nothing Then
                        SqliteDeleteCommand.Dispose()
                        SqliteDeleteCommand = Nothing
                    End If
                End If
            End If
        Finally
            ' Runs even if a command's Dispose throws, so the base component is released and the
            ' adapter is marked disposed.
            MyBase.Dispose(disposing)
            _disposed = True
        End Try
    End Sub

    Public Sub AddRowUpdatingHandler(handler As EventHandler(Of RowUpdatingEventArgs))
        CheckDisposed()
        Dim existing As EventHandler(Of RowUpdatingEventArgs) = DirectCast(Events(_rowUpdatingKey), EventHandler(Of RowUpdatingEventArgs))
        ' Keeps only one command-builder handler in the chain: when the new handler belongs to a
        ' DbCommandBuilder, any builder handler already present is removed before the new one is
        ' added.
        If existing IsNot Nothing AndAlso TypeOf handler.Target Is DbCommandBuilder Then
            Dim builderHandler As EventHandler(Of RowUpdatingEventArgs) = DirectCast(FindCommandBuilderHandler(existing), EventHandler(Of RowUpdatingEventArgs))
            If builderHandler IsNot Nothing Then
                Events.RemoveHandler(_rowUpdatingKey, builderHandler)
            End If
        End If
        Events.AddHandler(_rowUpdatingKey, handler)
    End Sub

    Public Sub RemoveRowUpdatingHandler(handler As EventHandler(Of RowUpdatingEventArgs))
        CheckDisposed()
        Events.RemoveHandler(_rowUpdatingKey, handler)
    End Sub

    ''' <summary>
    ''' Scans the invocation list in order and returns the first delegate whose target is a
    ''' DbCommandBuilder, or Nothing when the list is Nothing or holds none.
    ''' </summary>
    Friend Shared Function FindCommandBuilderHandler(list As MulticastDelegate) As [Delegate]
        If list IsNot Nothing Then
            Dim invocationList As [Delegate]() = list.GetInvocationList()
            For i As Integer = 0 To invocationList.Length - 1
                If TypeOf invocationList(i).Target Is DbCommandBuilder Then
                    Return invocationList(i)
                End If
            Next
        End If
        Return Nothing
    End Function

    Public Sub AddRowUpdatedHandler(handler As EventHandler(Of RowUpdatedEventArgs))
        CheckDisposed()
        Events.AddHandler(_rowUpdatedKey, handler)
    End Sub

    Public Sub RemoveRowUpdatedHandler(handler As EventHandler(Of RowUpdatedEventArgs))
        CheckDisposed()
        Events.RemoveHandler(_rowUpdatedKey, handler)
    End Sub

    Protected Overrides Sub OnRowUpdating(e As RowUpdatingEventArgs)
        ' TryCast yields Nothing when no handler has been added, and the event is then skipped.
        Dim handler As EventHandler(Of RowUpdatingEventArgs) = TryCast(Events(_rowUpdatingKey), EventHandler(Of RowUpdatingEventArgs))
        If handler IsNot Nothing Then
            handler.Invoke(Me, e)
        End If
    End Sub

    Protected Overrides Sub OnRowUpdated(e As RowUpdatedEventArgs)
        Dim handler As EventHandler(Of RowUpdatedEventArgs) = TryCast(Events(_rowUpdatedKey), EventHandler(Of RowUpdatedEventArgs))
        If handler IsNot Nothing Then
            handler.Invoke(Me, e)
        End If
    End Sub

    ''' <summary>
    ''' A default of Nothing lets designers omit the property when it is unset.
    ''' </summary>
    <DefaultValue(CType(Nothing, String))>
    <Editor("Microsoft.VSDesigner.Data.Design.DBCommandEditor, Microsoft.VSDesigner, Version=8.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
    Public Property SqliteSelectCommand As SqliteCommand
        Get
            CheckDisposed()
            ' DirectCast throws InvalidCastException if the base property holds a command of
            ' another type, such as one assigned through the base class.
            Return DirectCast(SelectCommand, SqliteCommand)
        End Get
        Set(value As SqliteCommand)
            CheckDisposed()
            SelectCommand = value
        End Set
    End Property

    <DefaultValue(CType(Nothing, String))>
    <Editor("Microsoft.VSDesigner.Data.Design.DBCommandEditor, Microsoft.VSDesigner, Version=8.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
    Public Property SqliteInsertCommand As SqliteCommand
        Get
            CheckDisposed()
            Return DirectCast(InsertCommand, SqliteCommand)
        End Get
        Set(value As SqliteCommand)
            CheckDisposed()
            InsertCommand = value
        End Set
    End Property

    <DefaultValue(CType(Nothing, String))>
    <Editor("Microsoft.VSDesigner.Data.Design.DBCommandEditor, Microsoft.VSDesigner, Version=8.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
    Public Property SqliteUpdateCommand As SqliteCommand
        Get
            CheckDisposed()
            Return DirectCast(UpdateCommand, SqliteCommand)
        End Get
        Set(value As SqliteCommand)
            CheckDisposed()
            UpdateCommand = value
        End Set
    End Property

    <DefaultValue(CType(Nothing, String))>
    <Editor("Microsoft.VSDesigner.Data.Design.DBCommandEditor, Microsoft.VSDesigner, Version=8.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", "System.Drawing.Design.UITypeEditor, System.Drawing, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")>
    Public Property SqliteDeleteCommand As SqliteCommand
        Get
            CheckDisposed()
            Return DirectCast(DeleteCommand, SqliteCommand)
        End Get
        Set(value As SqliteCommand)
            CheckDisposed()
            DeleteCommand = value
        End Set
    End Property
End Class
