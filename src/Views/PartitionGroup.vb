Namespace Views
''' <summary>
''' A storage device made of member devices; it adds an optional display name and the member list to
''' the base header, and nested groups repeat this layout recursively.
''' </summary>
Public MustInherit Class PartitionGroup
    Inherits StorageDevice2
    Public Property Members As New List(Of StorageDevice2)
    Private recognized As Boolean = True
    Public MustOverride Property DisplayPartitionName() As String
    ''' <summary>
    ''' Writes the base header, a 4-byte name length, the UTF-8 name bytes, a 4-byte member count,
    ''' and then each member's header in list order; LoadID reads these fields back in the same
    ''' order.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        Dim partitionName As String = DisplayPartitionName
        Dim nameBytes As Byte() = Nothing
        If partitionName IsNot Nothing Then nameBytes = Text.Encoding.UTF8.GetBytes(partitionName)
        ' A length of -1 marks a Nothing name and 0 marks an empty one, so LoadID can tell the two
        ' apart; the name "ab" gives 2.
        Dim nameLength As Integer = If(nameBytes Is Nothing, -1, nameBytes.Length)
        Dim buffer As Byte() = BinaryIo.Buffer
        ' Writes the bytes low byte first, so -1 becomes FF FF FF FF and a length of 300 becomes
        ' 2C 01 00 00.
        buffer(0) = CByte(nameLength And 255)
        buffer(1) = CByte((nameLength >> 8) And 255)
        buffer(2) = CByte((nameLength >> 16) And 255)
        buffer(3) = CByte((nameLength >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        ' Name bytes are written only for a positive length, so Nothing and empty names take up
        ' just the 4-byte field.
        If nameLength > 0 Then BinaryIo.Output.Write(nameBytes, 0, nameBytes.Length)
        Dim memberCount As Integer = Members.Count
        buffer = BinaryIo.Buffer
        buffer(0) = CByte(memberCount And 255)
        buffer(1) = CByte((memberCount >> 8) And 255)
        buffer(2) = CByte((memberCount >> 16) And 255)
        buffer(3) = CByte((memberCount >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        For x1 = 0 To Members.Count - 1
            Members(x1).WriteHeader()
        Next
    End Sub
    ''' <summary>
    ''' Reads the same fields in the order WriteHeader writes them, so a group can be rebuilt from
    ''' its own output.
    ''' </summary>
    Friend Overrides Sub LoadID()
        MyBase.LoadID()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim nameLength As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        Dim nameBytes As Byte()
        ' A negative length gives a Nothing name, zero gives an empty string, and any other length
        ' reads exactly that many bytes.
        If nameLength < 0 Then
            nameBytes = Nothing
        ElseIf nameLength = 0 Then
            nameBytes = New Byte(-1) {}
        Else
            nameBytes = New Byte(nameLength - 1) {}
            BinaryIo.ReadExact(nameBytes, 0, nameLength)
        End If
        If nameBytes Is Nothing Then
            DisplayPartitionName = Nothing
        Else
            DisplayPartitionName = Text.Encoding.UTF8.GetString(nameBytes)
        End If
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim membercount As Integer = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        ' Existing members are cleared first, so reloading replaces the list instead of adding to
        ' it.
        Members.Clear()
        For i As Integer = 0 To membercount - 1
            ' Each member is read through StorageDevice2.ReadDisk in stored order, which restores
            ' nested groups as well.
            Members.Add(StorageDevice2.ReadDisk())
        Next
    End Sub
    ''' <summary>
    ''' Adds this group and, recursively, every nested member; because the target is a HashSet, a
    ''' device reached twice is kept only once.
    ''' </summary>
    Friend Overrides Sub CollectOwners(p As HashSet(Of StorageDevice2))
        p.Add(Me)
        For Each m As StorageDevice2 In Members
            m.CollectOwners(p)
        Next
    End Sub
    ''' <summary>
    ''' Gives the smallest member size, or 0 with no members; for member sizes 500, 300 and 800 it
    ''' returns 300.
    ''' </summary>
    Protected ReadOnly Property MinimumOrder As Long
        Get
            If Members.Count = 0 Then Return 0
            Dim min As Long = Members(0).GetSize()
            For i = 1 To Members.Count - 1
                min = Math.Min(min, Members(i).GetSize())
            Next
            Return min
        End Get
    End Property
    ''' <summary>
    ''' True as soon as any member reports a detected format; an empty group gives False.
    ''' </summary>
    Friend Overrides Function IsFormatDetected() As Boolean
        For Each m As StorageDevice2 In Members
            If m.IsFormatDetected() = True Then Return True
        Next
        Return False
    End Function
    Friend Overrides Function IsRecognizedFlag() As Boolean
        Return recognized
    End Function
    ''' <summary>
    ''' Damaged only when every member is damaged, so an empty group counts as damaged.
    ''' </summary>
    Friend Overrides Function IsDamaged() As Boolean
        For Each m As StorageDevice2 In Members
            If m.IsDamaged() = False Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Compares detection keys, searching nested groups depth first; members that are not groups
    ''' are never compared.
    ''' </summary>
    Friend Function ContainsPartition(partition As PartitionGroup) As Boolean
        If Me.GetDetectionKey() = partition.GetDetectionKey() Then
            Return True
        Else
            For i = 0 To Members.Count - 1
                If TypeOf Members(i) Is PartitionGroup Then
                    If CType(Members(i), PartitionGroup).ContainsPartition(partition) Then Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Visits nested groups recursively; overrides can add their own work on top of this walk.
    ''' </summary>
    Friend Overridable Sub UpdateChildren()
        For i = 0 To Members.Count - 1
            If TypeOf Members(i) Is PartitionGroup Then
                CType(Members(i), PartitionGroup).UpdateChildren()
            End If
        Next
    End Sub
End Class
End Namespace
