' Models an array device built from member drives as a partition group whose total size, readiness
' and member locking come from its Members list. A power-of-two block size, kept with its matching
' shift and mask, splits reads into per-block pieces in ReadByBlock. WriteHeader saves that size
' and an optional logical name, and LoadID restores them in the same byte order. DisplayName falls
' back to a formatted model, member count and block size when no name is set. RunMembersInParallel
' queues each member's Synchronize on the thread pool and blocks until every member has signalled.
Imports System.Threading

Friend MustInherit Class RaidArray
    Inherits Views.PartitionGroup

    ''' <summary>
    ''' _blockSize, _blockShift and _blockMask describe one power of two and are kept in step by
    ''' SetBlockSize; for example, 4096 gives shift 12 and mask 4095.
    ''' </summary>
    Private _blockSize As Long
    Protected _blockShift As Integer
    Protected _blockMask As Long
    Private mstrMediaLogicalName As String
    Private m_sVolumeCaption As String
    Private _busType As NativeMethods3.BusType
    ''' <summary>
    ''' The lock serializes RunMembersInParallel, and each event in the list belongs to the member
    ''' at the same index.
    ''' </summary>
    Private _m_llCriticalSection As SizeFormatter.LockHandle
    Private _m_AEL_WorkCompleted As List(Of Threading.AutoResetEvent)

    Protected Sub New()
        _blockSize = 512
        Dim size As Long = 512
        Trace.Assert((size And (size - 1)) = 0)
        Dim shift As Integer = -1
        ' The loop finds the lowest set bit, which is 9 for 512. The throw only happens for zero,
        ' which has no set bit.
        For bit As Integer = 0 To 63
            If (size And 1) <> 0 Then
                shift = bit
                Exit For
            End If
            size >>= 1
        Next
        If shift < 0 Then Throw New ArgumentException()
        _blockShift = shift
        ' 511 is 512 - 1, the same mask that SetBlockSize would derive.
        _blockMask = 511
        mstrMediaLogicalName = Nothing
        m_sVolumeCaption = StringResolver.Lookup(-2108086944)

        SetBusType(NativeMethods3.BusType.BusTypeRAID)
        _m_llCriticalSection = New SizeFormatter.LockHandle()
        _m_AEL_WorkCompleted = New List(Of Threading.AutoResetEvent)()
    End Sub

    ''' <summary>
    ''' Layout is base fields, block size as 8 little-endian bytes, then a 32-bit name length (-1
    ''' for no name, 0 for empty) and the UTF-8 bytes. LoadID must read in this same order.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()

        ' The block size comes right after the base fields so that LoadID finds it at the same
        ' position.
        WriteInt64(GetBlockSize())

        Dim s As String = mstrMediaLogicalName
        Dim blob() As Byte
        If s Is Nothing Then
            blob = Nothing
        Else
            blob = Text.Encoding.UTF8.GetBytes(s)
        End If

        ' The three-way length lets a Nothing name and an empty name stay distinct across a save
        ' and load.
        If blob Is Nothing Then
            WriteInt32(-1)
        ElseIf blob.Length = 0 Then
            WriteInt32(0)
        Else
            WriteInt32(blob.Length)
            BinaryIo.Output.Write(blob, 0, blob.Length)
        End If

    End Sub

    Private Shared Sub WriteInt64(ByVal value As Long)
        ' Both helpers put the value into the shared BinaryIo.Buffer low byte first and then copy
        ' it out. For example, 512 is written as 00 02 00 00 00 00 00 00.
        Dim buf() As Byte = BinaryIo.Buffer
        buf(0) = CByte(value And 255L)
        buf(1) = CByte((value >> 8) And 255L)
        buf(2) = CByte((value >> 16) And 255L)
        buf(3) = CByte((value >> 24) And 255L)
        buf(4) = CByte((value >> 32) And 255L)
        buf(5) = CByte((value >> 40) And 255L)
        buf(6) = CByte((value >> 48) And 255L)
        buf(7) = CByte((value >> 56) And 255L)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
    End Sub

    Private Shared Sub WriteInt32(ByVal value As Integer)
        Dim buf() As Byte = BinaryIo.Buffer
        buf(0) = CByte(value And 255)
        buf(1) = CByte((value >> 8) And 255)
        buf(2) = CByte((value >> 16) And 255)
        buf(3) = CByte((value >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
    End Sub

    Friend Overrides Sub LoadID()

        MyBase.LoadID()

        ' Размер
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        ' SetBlockSize is used rather than a field assignment, so the shift and mask are derived
        ' again from the loaded value.
        SetBlockSize(BitConverter.ToInt64(BinaryIo.Buffer, 0))

        Dim wb() As Byte = Nothing
        Dim ww As String = Nothing
        Dim cb As Integer = 0

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        cb = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        ' A negative length restores Nothing, zero restores an empty string, and any other length
        ' reads exactly cb bytes of UTF-8.
        If cb < 0 Then
            wb = Nothing
        ElseIf cb = 0 Then
            wb = New Byte(-1) {}
        Else
            Dim wtemp As Byte() = New Byte(cb - 1) {}
            BinaryIo.ReadExact(wtemp, 0, cb)
            wb = wtemp
        End If
        ww = If(wb Is Nothing, Nothing, Text.Encoding.UTF8.GetString(wb))
        Me.mstrMediaLogicalName = ww
    End Sub

    Friend Function GetBlockSize() As Long
        Return _blockSize
    End Function

    Friend Sub SetBlockSize(ByVal value As Long)
        _blockSize = value
        ' Value - 1 only works as an in-block mask for a power of two, which the assert checks.
        ' _blockSize and _blockMask are set before validation, so they already hold the new value
        ' if the throw below happens.
        _blockMask = value - 1
        Dim size As Long = value
        Trace.Assert((size And (size - 1)) = 0)
        Dim shift As Integer = -1
        For bit As Integer = 0 To 63
            If (size And 1) <> 0 Then
                shift = bit
                Exit For
            End If
            size >>= 1
        Next
        If shift < 0 Then Throw New ArgumentException()
        _blockShift = shift
    End Sub

    Public Overrides Property DisplayName As String
        Get
            Dim s As String
            If String.IsNullOrEmpty(Me.mstrMediaLogicalName) Then
                ' With no logical name, the text is built from the format string using the model,
                ' the member count and the formatted block size.
                s = String.Format(StringResolver.Lookup(-2108089322), DisplayModel, Members.Count, SizeFormatter.FormatSize(GetBlockSize()))
            Else
                s = Me.mstrMediaLogicalName
            End If
            Return s
        End Get
        Set(value As String)
            ' Assigning an empty string or Nothing makes the getter fall back to the formatted
            ' text again.
            Me.mstrMediaLogicalName = value
        End Set
    End Property

    Public Overrides Property DisplayPartitionName As String
        Get
            Return DisplayName
        End Get
        Set(value As String)
            DisplayName = value
        End Set
    End Property

    Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
        Return m_sVolumeCaption
    End Function

    Friend Overrides Function GetBusType() As NativeMethods3.BusType
        Return _busType
    End Function

    Friend Overrides Sub SetBusType(ByVal value As NativeMethods3.BusType)
        _busType = value
    End Sub

    Private _displayModel As String

    Public Overrides Property DisplayModel As String
        Get
            Return _displayModel
        End Get
        Set(value As String)
            _displayModel = value
        End Set
    End Property

    ''' <summary>
    ''' The members' detection keys, each followed by a line break.
    ''' </summary>
    Protected Function GetMemberKeys() As String
        Dim memberKeys As String = String.Empty
        ' Keys are appended in Members index order.
        For i As Integer = 0 To Members.Count - 1
            memberKeys &= Members(i).GetDetectionKey() & vbNewLine
        Next
        Return memberKeys
    End Function

    ''' <summary>
    ''' Reads block by block. readBlock gets the block number, the offset inside the block, the
    ''' byte count and the buffer offset, and returns False when its read fails. Every block is
    ''' read even when an earlier one fails; the result is False if any failed.
    ''' </summary>
    Protected Function ReadByBlock(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, readBlock As Func(Of Long, Long, Long, Integer, Boolean)) As Boolean
        ' The whole range is checked once with TryReadFull first, and no readBlock call is made if
        ' that fails. Example with 512-byte blocks, offset 1000 and count 100: 1000 And 511 = 488,
        ' chunk = Min(100, 24) = 24, block 1000 >> 9 = 1. The next pass has offset 1024, inBlock
        ' 0, chunk 76, block 2.
        If Not TryReadFull(offset, buffer, count, bufferOffset, StorageDevice2.AccessMode.Normal) Then Return False
        Dim result As Boolean = True
        Do While count > 0
            Dim inBlock As Long = offset And _blockMask
            Dim chunk As Long = Math.Min(count, GetBlockSize() - inBlock)
            If Not readBlock(offset >> _blockShift, inBlock, chunk, bufferOffset) Then result = False
            offset += chunk
            bufferOffset = CInt(bufferOffset + chunk)
            count -= chunk
        Loop
        Return result
    End Function

    Friend Overrides Function TryReadRaw(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
        ' This method always throws on this type.
        Throw New InvalidOperationException()
    End Function

    Friend Overrides Sub AttachChild(name As String, mode As StorageDevice2.AccessMode, mode2 As StorageDevice2.AccessMode2, size As Long, parent As StorageDevice2)
        Throw New InvalidOperationException()
    End Sub

    Friend Overrides Function GetWindowSize() As Long
        ' The window covers the device's full size.
        Return GetSize()
    End Function

    Friend Overrides Function IsReady() As Boolean
        Return True
    End Function

    Friend Overrides Sub Initialize()
    End Sub

    Friend Overrides Sub Refresh()
    End Sub

    Friend Overrides Function GetTotalSize() As Long
        ' The total is the sum of all members and is zero when there are none.
        Dim total As Long
        For n As Integer = 0 To Me.Members.Count - 1
            total += Me.Members(n).GetTotalSize()
        Next
        Return total
    End Function

    Friend Overrides Sub ReleaseMembers()
        For n As Integer = 0 To Me.Members.Count - 1
            Me.Members(n).ReleaseMembers()
        Next
    End Sub

    ''' <summary>
    ''' Acquisition is all-or-nothing. On the first failure, the members already acquired are
    ''' released in reverse order, so a failure at index 2 releases 1 and then 0.
    ''' </summary>
    Friend Overrides Function TryAcquireMembers() As Boolean
        For n As Integer = 0 To Me.Members.Count - 1
            If Not Me.Members(n).TryAcquireMembers() Then
                For k As Integer = n - 1 To 0 Step -1
                    Me.Members(k).ReleaseMembers()
                Next
                Return False
            End If
        Next
        Return True
    End Function

    Protected Sub RunMembersInParallel()

        SyncLock _m_llCriticalSection

            ' The events are rebuilt only when the member count has changed, and the old ones are
            ' disposed first.
            If _m_AEL_WorkCompleted.Count <> Me.Members.Count Then
                For Each ev As Threading.AutoResetEvent In _m_AEL_WorkCompleted
                    ev.Dispose()
                Next
                _m_AEL_WorkCompleted.Clear()
                For n As Integer = 0 To Me.Members.Count - 1
                    _m_AEL_WorkCompleted.Add(New Threading.AutoResetEvent(False))
                Next
            End If

            For n As Integer = 0 To Me.Members.Count - 1
                ' The member index is passed as state so that SyncMirror signals the event at that
                ' same index.
                Threading.ThreadPool.QueueUserWorkItem(AddressOf SyncMirror, n)
            Next
            ' Waiting while still holding the lock keeps a second caller from rebuilding the event
            ' list while pool threads are still using it.
            For n As Integer = 0 To Me.Members.Count - 1
                _m_AEL_WorkCompleted(n).WaitOne()
            Next
        End SyncLock

    End Sub

    Private Sub SyncMirror(ByVal [oN] As Object)
        ' This runs on a pool thread and sets its event only after the member's Synchronize
        ' returns.
        Dim n As Integer = CInt([oN])
        With Me
            .Members(n).Synchronize()
            ._m_AEL_WorkCompleted(n).[Set]()
        End With
    End Sub

End Class
