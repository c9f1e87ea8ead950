''' <summary>
''' Bundles, as EventArgs, an ErrorKind source with state-change, transaction, command, reader and
''' critical-handle objects, a string key, an arbitrary payload and a label, storing each reference
''' as passed; none is checked, so any may be Nothing. The shorter constructor forwards to the
''' longer one with a Nothing label, so every construction takes one path that atomically increments
''' a shared counter. That counter is never decremented, so GetInstanceCount reports how many
''' instances were ever created, not how many are alive. Only the label can change after
''' construction: SetLabel overwrites it and GetLabel returns the latest value.
''' </summary>
Friend NotInheritable Class DbOperationEventArgs
    Inherits EventArgs
#Region "Field"
    Private Shared s_instanceCount As Long
    Public ReadOnly Source As ErrorKind
    Public ReadOnly StateChange As System.Data.StateChangeEventArgs
    Public ReadOnly Transaction As System.Data.IDbTransaction
    Public ReadOnly Command As System.Data.IDbCommand
    Public ReadOnly Reader As System.Data.IDataReader
    Public ReadOnly Handle As System.Runtime.InteropServices.CriticalHandle
    Public ReadOnly Key As String
    Public ReadOnly Payload As Object
    Private m_label As String

#End Region

#Region "Constructors"
    Friend Sub New(ByVal kind As ErrorKind, ByVal stateArgs As System.Data.StateChangeEventArgs, ByVal dbTransaction As System.Data.IDbTransaction, ByVal dbCommand As System.Data.IDbCommand, ByVal dataReader As System.Data.IDataReader, ByVal criticalHandle As System.Runtime.InteropServices.CriticalHandle, ByVal keyValue As String, ByVal payloadValue As Object)
        Me.New(kind, stateArgs, dbTransaction, dbCommand, dataReader, criticalHandle, keyValue, payloadValue, Nothing)
    End Sub

    Friend Sub New(ByVal kind As ErrorKind, ByVal stateArgs As System.Data.StateChangeEventArgs, ByVal dbTransaction As System.Data.IDbTransaction, ByVal dbCommand As System.Data.IDbCommand, ByVal dataReader As System.Data.IDataReader, ByVal criticalHandle As System.Runtime.InteropServices.CriticalHandle, ByVal keyValue As String, ByVal payloadValue As Object, ByVal labelText As String)
        System.Threading.Interlocked.Increment(s_instanceCount)

        Source = kind
        StateChange = stateArgs
        Transaction = dbTransaction
        Command = dbCommand
        Reader = dataReader
        Handle = criticalHandle
        Key = keyValue
        Payload = payloadValue
        SetLabel(labelText)
    End Sub
#End Region

#Region "Properties"
    Public Shared Function GetInstanceCount() As Long
        Return s_instanceCount
    End Function
#End Region

#Region "Function"
    Public Function GetLabel() As String
        Return m_label
    End Function

    Public Sub SetLabel(ByVal value As String)
        m_label = value
    End Sub
#End Region

End Class
