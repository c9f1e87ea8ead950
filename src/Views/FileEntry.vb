' Holds one file's size, creation time, modification time, check state and media validation result
' as a grid row, and turns them into display text and a brush for binding. Check changes flow
' upward: setting IsChecked stores the new value, passes the old and new values to the owning
' ArchiveFolder while ViewItemBase.Counter is 0, and raises a change notice only when the item is
' marked modified. Serialize and Deserialize add the same 25 bytes in the same order after the
' base record, so the two must change together. Both reuse the shared BinaryIo.Buffer.
Imports System.Diagnostics

Namespace Views
''' <summary>
''' File record with basic image validation
''' </summary>
Friend Class FileEntry
  Inherits ViewItemBase

  ''' <summary>
  ''' We need a connection to our Parent in-order to show selection state
  ''' </summary>
  Friend _group As ArchiveFolder
  Dim _size As Long
  ''' <summary>
  ''' Both times are treated as .NET ticks, because the display properties pass them straight to New
  ''' Date(Long).
  ''' </summary>
  Dim _createTime As Long
  Dim _modifyTime As Long
  ''' <summary>
  ''' Nullable so it can hold the parent's value, which is copied in at construction; ResetChecked
  ''' forces it to False.
  ''' </summary>
  Protected _checkedState As Boolean?
  Dim _validationState As MediaFileChecker.CheckResult
  ''' <summary>
  ''' The version's unreadable and readable runs that the preview's map shows (see PixelGridView.BitSymbol); Nothing when none were recorded.
  ''' </summary>
  Friend BadBlocks As Long()

  ''' <summary>
  ''' A new entry starts as NotTested and takes its first check state from the parent folder,
  ''' without notifying that folder.
  ''' </summary>
  Sub New(parent As ArchiveFolder)
    SetValidationState(MediaFileChecker.CheckResult.NotTested)
    _group = parent
    _checkedState = parent.IsChecked
  End Sub

  Friend Function GetSize() As Long
    Return _size
  End Function
  Friend Sub SetSize(value As Long)
    _size = value
  End Sub

  Friend Function GetCreateTime() As Long
    Return _createTime
  End Function
  Friend Sub SetCreateTime(value As Long)
    _createTime = value
  End Sub

  Friend Function GetModifyTime() As Long
    Return _modifyTime
  End Function
  Friend Sub SetModifyTime(value As Long)
    _modifyTime = value
  End Sub
  Property DisplaySize As String
    Get
      Return SizeFormatter.FormatSize(GetSize())
    End Get
    Set(value As String)
      ' The setter exists only so the property is writable in form; any binding that writes back
      ' gets an InvalidOperationException.
      Throw New InvalidOperationException
    End Set
  End Property
  Property DisplayCTime As String
    Get
      ' Fixed 24-hour format; a create time of 0 ticks shows as 0001-01-01 00:00:00.
      Return New Date(GetCreateTime()).ToString("yyyy-MM-dd HH:mm:ss")
    End Get
    Set(value As String)
      Throw New InvalidOperationException
    End Set
  End Property
  Property DisplayMTime As String
    Get
      Return New Date(GetModifyTime()).ToString("yyyy-MM-dd HH:mm:ss")
    End Get
    Set(value As String)
      Throw New InvalidOperationException
    End Set
  End Property

  ''' <summary>
  ''' Changes the stored value directly, so the parent is not told and no property change is raised.
  ''' </summary>
  Friend Sub ResetChecked()
    _checkedState = New Boolean?(False)
  End Sub

  Overrides Property IsChecked As Boolean?
    Get
      Return _checkedState
    End Get
    Set(value As Boolean?)
      SetCheckedState(value)
    End Set
  End Property

  Friend Overrides Sub SetCheckedState(value As Boolean?)
    ' A null check state is rejected by the assertion; only True or False may be set through here.
    Trace.Assert(value.HasValue)
    ' Nullable Equals compares both HasValue and the value, so setting the current state again
    ' does nothing at all.
    If Not value.Equals(_checkedState) Then
      Dim oldValue As Boolean? = _checkedState
      _checkedState = value
      ' The parent folder is told about the change only while ViewItemBase.Counter is 0; otherwise
      ' only this entry's state changes.
      If ViewItemBase.Counter = 0 Then
        _group.ChangeCheckedState(oldValue, value)
      End If
      'kick our containing grid
      If IsModified() Then
        ' The grid is refreshed only for items flagged by SetModified, for example through
        ' UpdateChecked.
        RaisePropertyChanged("IsChecked")
      End If
    End If
  End Sub
  ''' <summary>
  ''' Left empty because an entry has no children; notices go up to _group from SetCheckedState
  ''' instead.
  ''' </summary>
  Friend Overrides Sub ChangeCheckedState(oldValue As Boolean?, value As Boolean?)
    'Called On Parent Collection via property change
  End Sub

  ''' <summary>
  ''' Sets only the modified flag, which decides whether later check changes raise IsChecked.
  ''' </summary>
  Friend Sub UpdateChecked(modified As Boolean)
    SetModified(modified)
  End Sub

  Friend Function GetValidationState() As MediaFileChecker.CheckResult
    Return _validationState
  End Function
  Friend Sub SetValidationState(value As MediaFileChecker.CheckResult)
    _validationState = value
  End Sub
  Overridable Property ValidationText As String
    Get
      Dim state As MediaFileChecker.CheckResult = GetValidationState()

      ' Each of the five known results has its own label.
      Select Case state
        Case MediaFileChecker.CheckResult.Bad
          Return "Bad"
        Case MediaFileChecker.CheckResult.Good
          Return "Good"
        Case MediaFileChecker.CheckResult.NotTested
          Return "----"
        Case MediaFileChecker.CheckResult.UnknownExtension
          Return "Extension"
        Case MediaFileChecker.CheckResult.MissingBtrfsChunk
          Return "Chunk"
      End Select
      ' Any other value, such as an out-of-range byte read by Deserialize, ends here and throws.
      Throw New Helpers.EngineException

    End Get
    Set(value As String)
      Throw New InvalidOperationException
    End Set
  End Property

  Property ValidationColorBrush As System.Windows.Media.Brush
    Get
      Dim state As MediaFileChecker.CheckResult = GetValidationState()

      ' When there is no current application, DirectCast of Nothing gives Nothing and the themed
      ' lookup is skipped.
      Dim app As ShellApp = DirectCast(System.Windows.Application.Current, ShellApp)
      If app IsNot Nothing Then
        ' The brush resource is looked up by the label that MediaFileChecker.TypeLabels gives for
        ' the state.
        Dim resource As Object = app.TryFindResource(MediaFileChecker.TypeLabels(state))
        If TypeOf resource Is System.Windows.Media.Brush Then Return DirectCast(resource, System.Windows.Media.Brush)
      End If

      ' Used when there is no application or the resource is not a Brush; a new brush is built on
      ' every read.
      Return New System.Windows.Media.SolidColorBrush(MediaFileChecker.HighlightColors(state))
    End Get
    Set(value As System.Windows.Media.Brush)
      Throw New InvalidOperationException
    End Set
  End Property

  ''' <summary>
  ''' Adds 25 bytes after the base record: three 8-byte values, low byte first, then one state byte.
  ''' The shared BinaryIo.Buffer buffer is refilled for each field before it is written.
  ''' </summary>
  Friend Overrides Sub Serialize()
    ' The base record is written first, so Deserialize must read the base before these fields.
    MyBase.Serialize()
    Dim stateByte As Byte
    Dim value As Long = GetSize()
    Dim buffer As Byte() = Nothing
    Dim offset As Integer = 0
    Dim bits As Long = 0
    Dim sizeBuffer As Byte() = BinaryIo.Buffer
    Dim sizeOffset As Integer = 0
    bits = value
    offset = sizeOffset
    buffer = sizeBuffer
    ' Low byte first: a size of 300 (0x12C) is written as 2C 01 00 00 00 00 00 00.
    buffer(offset + 0) = CByte(bits And &HFF)
    buffer(offset + 1) = CByte((bits >> 8) And &HFF)
    buffer(offset + 2) = CByte((bits >> 16) And &HFF)
    buffer(offset + 3) = CByte((bits >> 24) And &HFF)
    buffer(offset + 4) = CByte((bits >> 32) And &HFF)
    buffer(offset + 5) = CByte((bits >> 40) And &HFF)
    buffer(offset + 6) = CByte((bits >> 48) And &HFF)
    buffer(offset + 7) = CByte((bits >> 56) And &HFF)
    ' Only the first 8 bytes of the shared buffer are written, which are exactly the bytes just
    ' filled.
    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
    value = GetCreateTime()
    buffer = Nothing
    offset = 0
    bits = 0
    Dim createBuffer As Byte() = BinaryIo.Buffer
    Dim createOffset As Integer = 0
    bits = value
    offset = createOffset
    buffer = createBuffer
    buffer(offset + 0) = CByte(bits And &HFF)
    buffer(offset + 1) = CByte((bits >> 8) And &HFF)
    buffer(offset + 2) = CByte((bits >> 16) And &HFF)
    buffer(offset + 3) = CByte((bits >> 24) And &HFF)
    buffer(offset + 4) = CByte((bits >> 32) And &HFF)
    buffer(offset + 5) = CByte((bits >> 40) And &HFF)
    buffer(offset + 6) = CByte((bits >> 48) And &HFF)
    buffer(offset + 7) = CByte((bits >> 56) And &HFF)
    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
    value = GetModifyTime()
    buffer = Nothing
    offset = 0
    bits = 0
    Dim modifyBuffer As Byte() = BinaryIo.Buffer
    Dim modifyOffset As Integer = 0
    bits = value
    offset = modifyOffset
    buffer = modifyBuffer
    buffer(offset + 0) = CByte(bits And &HFF)
    buffer(offset + 1) = CByte((bits >> 8) And &HFF)
    buffer(offset + 2) = CByte((bits >> 16) And &HFF)
    buffer(offset + 3) = CByte((bits >> 24) And &HFF)
    buffer(offset + 4) = CByte((bits >> 32) And &HFF)
    buffer(offset + 5) = CByte((bits >> 40) And &HFF)
    buffer(offset + 6) = CByte((bits >> 48) And &HFF)
    buffer(offset + 7) = CByte((bits >> 56) And &HFF)
    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
    ' The validation result goes out as a single byte, so its numeric value must fit 0 to 255.
    stateByte = CByte(GetValidationState())
    BinaryIo.Buffer(0) = stateByte
    BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
  End Sub
  Friend Overrides Sub Deserialize(scanner As IScanner)
    MyBase.Deserialize(scanner)
    Dim buffer As Byte() = Nothing
    Dim offset As Integer = 0
    ' BitConverter reads in machine byte order, which matches the low-byte-first writer on
    ' little-endian machines.
    BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
    Dim sizeBuffer As Byte() = BinaryIo.Buffer
    offset = 0
    buffer = sizeBuffer
    SetSize(BitConverter.ToInt64(buffer, offset))
    buffer = Nothing
    offset = 0
    BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
    Dim createBuffer As Byte() = BinaryIo.Buffer
    offset = 0
    buffer = createBuffer
    SetCreateTime(BitConverter.ToInt64(buffer, offset))
    buffer = Nothing
    offset = 0
    BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
    Dim modifyBuffer As Byte() = BinaryIo.Buffer
    offset = 0
    buffer = modifyBuffer
    SetModifyTime(BitConverter.ToInt64(buffer, offset))
    ' The byte is converted to CheckResult with no range check; an unknown value is stored and
    ' only fails later in ValidationText.
    BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1) : SetValidationState(BinaryIo.Buffer(0))
  End Sub

End Class
End Namespace
