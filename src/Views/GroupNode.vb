Namespace Views
''' <summary>
''' Base of the found-file tree: a folder (FolderNode) or a found file with its versions
''' (ArchiveFolder). It keeps the name, the parent folder, the stage that found it (the tag) and,
''' for the three-state check box, how many direct children are checked, unchecked or partly
''' checked.
''' </summary>
Public MustInherit Class GroupNode
    Inherits ViewItemBase

    Private ReadOnly _tag As Object
    Private _parent As FolderNode
    Private _label As String = String.Empty
    Friend CheckedCount As Integer
    Friend UncheckedCount As Integer
    Friend PartialCount As Integer
    Friend CheckState As Boolean? = False
    Friend CheckedFlag As Boolean

    Public Sub New(ByVal tag As Object)
        _tag = tag
    End Sub

    ''' <summary>
    ''' The stage (StorageDevice) that found this node; its reads go through it.
    ''' </summary>
    Friend Function GetTag() As Object
        Return _tag
    End Function

    Friend Function GetParent() As FolderNode
        Return _parent
    End Function

    Friend Sub SetParent(ByVal value As FolderNode)
        _parent = value
    End Sub

    Friend Overridable Property Label As String
        Get
            Return _label
        End Get
        Set(value As String)
            _label = value
        End Set
    End Property

    Friend Function GetName() As String
        Return Label
    End Function

    Friend Sub SetName(ByVal value As String)
        Label = value
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return GetName()
        End Get
    End Property

    Friend MustOverride Sub SetChecked(ByVal value As Boolean?)

    Friend Overrides Sub SetCheckedState(ByVal value As Boolean?)
        SetChecked(value)
    End Sub

    ''' <summary>
    ''' A child moved from oldValue to newValue: the counts follow, and when this node's own state
    ''' changes its parent is told in turn.
    ''' </summary>
    Friend Overrides Sub ChangeCheckedState(ByVal oldValue As Boolean?, ByVal newValue As Boolean?)
        SyncLock Me
            AddCount(oldValue, -1)
            AddCount(newValue, 1)
            Dim previous As Boolean? = CheckState
            If PartialCount = 0 AndAlso UncheckedCount = 0 Then
                CheckState = True
            ElseIf PartialCount = 0 AndAlso CheckedCount = 0 Then
                CheckState = False
            Else
                CheckState = Nothing
            End If
            CheckedFlag = CheckState.GetValueOrDefault()
            If previous.Equals(CheckState) Then Return
            If GetParent() IsNot Nothing Then GetParent().ChangeCheckedState(previous, CheckState)
            If IsModified() Then RaisePropertyChanged("IsChecked")
        End SyncLock
    End Sub

    Private Sub AddCount(ByVal value As Boolean?, ByVal delta As Integer)
        If Not value.HasValue Then
            PartialCount += delta
        ElseIf value.Value Then
            CheckedCount += delta
        Else
            UncheckedCount += delta
        End If
    End Sub

    ''' <summary>
    ''' The name as a length-prefixed UTF-8 string after the base record; -1 stands for Nothing.
    ''' </summary>
    Friend Overrides Sub Serialize()
        MyBase.Serialize()
        Dim data As Byte() = If(_label Is Nothing, Nothing, Text.Encoding.UTF8.GetBytes(_label))
        Dim length As Integer = If(data Is Nothing, -1, data.Length)
        BinaryIo.Buffer(0) = CByte(length And 255)
        BinaryIo.Buffer(1) = CByte((length >> 8) And 255)
        BinaryIo.Buffer(2) = CByte((length >> 16) And 255)
        BinaryIo.Buffer(3) = CByte((length >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        If length > 0 Then BinaryIo.Output.Write(data, 0, length)
    End Sub

    Friend Overrides Sub Deserialize(ByVal scanner As IScanner)
        MyBase.Deserialize(scanner)
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim length As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        If length < 0 Then
            _label = Nothing
        Else
            Dim data As Byte() = New Byte(length - 1) {}
            BinaryIo.ReadExact(data, 0, length)
            _label = Text.Encoding.UTF8.GetString(data)
        End If
    End Sub

End Class
End Namespace
