' Presents several member devices as one read-only device whose every byte is the XOR of the
' members' bytes at the same position, which is how RAID-5 parity rebuilds one missing disk from
' the others. A read takes a lock, fills one scratch buffer per member in parallel and then folds
' them together byte by byte. Size, kind and descriptive fields are fixed at construction, and the
' metadata hooks do nothing.
Imports System.Collections.Generic
Imports System.Threading

Friend NotInheritable Class ParityStripeSet
    Inherits StorageDevice2

    Public Sub New(devices As List(Of StorageDevice2), size As Long)
        ViewGroup = StringResolver.Lookup(-2108047162)
        Setup(devices, size)
    End Sub

    ''' <summary>
    ''' The size is the smallest member size, so members of 500, 480 and 500 bytes give a 480-byte
    ''' device and no read runs past the shortest member.
    ''' </summary>
    Public Sub New(devices As List(Of StorageDevice2))
        ViewGroup = StringResolver.Lookup(-2108047162)
        Dim size As Long = Long.MaxValue
        For i As Integer = 0 To devices.Count - 1
            size = Math.Min(size, devices(i).GetSize())
        Next
        Setup(devices, size)
    End Sub

#Region "Reconstruct Section"
    Private _size As Long
    Private _members As New List(Of StorageDevice2)
    ''' <summary>
    ''' One scratch buffer per member, index-matched to _members; Setup sizes the array and
    ''' PrepareBuffers fills it.
    ''' </summary>
    Private _buffers As Byte()() = New Byte(-1)() {}
    ''' <summary>
    ''' Held for a whole read, because the scratch buffers and the _read fields below are shared by
    ''' every call.
    ''' </summary>
    Private _lock As New SizeFormatter.LockHandle()
    ''' <summary>
    ''' Copies of the current read's arguments, written under the lock before the parallel member
    ''' reads use them.
    ''' </summary>
    Private _readPosition As Long
    Private _readLength As Long
    Private _readFlags As Integer
    Private Sub Setup(devices As List(Of StorageDevice2), size As Long)
        _members.AddRange(devices)
        _size = size
        ReDim _buffers(devices.Count - 1)
    End Sub
    Private Sub PrepareBuffers(length As Long)
        ' Every buffer is replaced together, so checking the first one shows whether all of them
        ' are too small for this read.
        If _buffers(0) Is Nothing OrElse _buffers(0).Length < length Then
            For i As Integer = 0 To _buffers.Length - 1
                Dim buffer(SizeFormatter.AlignUp(length, &H100000) - 1) As Byte
                _buffers(i) = buffer
            Next
        End If
    End Sub

#End Region

#Region "Space Information Section"
    ''' <summary>
    ''' Adds this device and then every member's own owners, so the set covers the whole device
    ''' tree; the HashSet drops devices reached twice.
    ''' </summary>
    Friend Overrides Sub CollectOwners(owners As HashSet(Of StorageDevice2))
        owners.Add(Me)
        For Each member As StorageDevice2 In _members
            member.CollectOwners(owners)
        Next
    End Sub
#End Region

#Region "Readonly Media Attributes Section"
    Private _description As String = "RAID-5 Reconstruction"
    Private _formatDetected As Boolean = False
    Private _windowSize As Long = 0
    Private _diskKind As StorageDevice2.DiskKind = StorageDevice2.DiskKind.ReconstructedDisk
    Private _damaged As Boolean = False

    ''' <summary>
    ''' One line for the size followed by one line per member key in member order, so the same
    ''' members in another order give a different key.
    ''' </summary>
    Friend Overrides Function GetDetectionKey() As String
        Dim key As String = $"Reconstructed Disk {GetSize()}" & vbNewLine
        For i As Integer = 0 To _members.Count - 1
            key &= _members(i).GetDetectionKey() & vbNewLine
        Next
        Return key
    End Function
    Public Overrides Property DisplayModel As String
        Get
            Return "Reconstructed Disk"
        End Get
        Set(value As String)
            Throw New NotSupportedException
        End Set
    End Property
    Public Overrides Property DisplayName As String
        Get
            Return $"Reconstructed Disk {_members.Count}"
        End Get
        Set(value As String)
            Throw New InvalidOperationException
        End Set
    End Property
    Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
        Return _description
    End Function
    Friend Overrides Function IsFormatDetected() As Boolean
        Return _formatDetected
    End Function
    Friend Overrides Function GetSize() As Long
        Return _size
    End Function
    Friend Overrides Function GetWindowSize() As Long
        Return _windowSize
    End Function
    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return _diskKind
    End Function
    Friend Overrides Function IsDamaged() As Boolean
        Return _damaged
    End Function
#End Region

#Region "Auto Correct Media Meta Data Function Section"
    ''' <summary>
    ''' These hooks do nothing, because every value this device reports is fixed at construction.
    ''' </summary>
    Friend Overrides Sub AttachChild(name As String, mode As StorageDevice2.AccessMode, secondaryMode As StorageDevice2.AccessMode2, offset As Long, parent As StorageDevice2)
    End Sub
    Friend Overrides Sub Initialize()

    End Sub
    Friend Overrides Sub Refresh()

    End Sub
#End Region

#Region "Read Media Data Section"
    ''' <summary>
    ''' Step one reads the same range from every member into its own buffer at offset 0, and any
    ''' failed member makes the whole read return False. Step two sets each output byte to the XOR
    ''' of the members' bytes at that offset; for member bytes &amp;H5A, &amp;H3C and &amp;H0F this
    ''' gives &amp;H5A Xor &amp;H3C = &amp;H66, then &amp;H66 Xor &amp;H0F = &amp;H69.
    ''' </summary>
    Protected Overrides Function TryReadAt(position As Long, buffer() As Byte, length As Long, bufferOffset As Integer, readFlags As Integer) As Boolean
        SyncLock _lock
            PrepareBuffers(length)
            _readPosition = position
            _readLength = length
            _readFlags = readFlags
            ' Kept as an Integer so worker threads can set it through Interlocked.Exchange; any
            ' nonzero value means a member read failed.
            Dim failed As Integer = 0

            Parallel.For(0, _members.Count,
                Sub(index As Integer, state As ParallelLoopState)
                    ' Skips members not yet started once another member has failed, because the
                    ' result will be False anyway.
                    If failed <> 0 Then
                        state.Stop()
                        Return
                    End If
                    If Not _members(index).TryReadCached(_readPosition, _buffers(index), _readLength, 0, _readFlags) Then
                        Interlocked.Exchange(failed, 1)
                        state.Stop()
                    End If
                End Sub)

            If failed <> 0 Then Return False

            ' Each output byte depends only on the buffers at its own offset, so the bytes can be
            ' computed in any order on any thread. The byte is zeroed before the loop because it
            ' may hold stale data.
            Parallel.For(0L, length,
                Sub(offset As Long)
                    buffer(bufferOffset + offset) = 0
                    For i As Integer = 0 To _members.Count - 1
                        buffer(bufferOffset + offset) = buffer(bufferOffset + offset) Xor _buffers(i)(offset)
                    Next
                End Sub)
            Return True
        End SyncLock
    End Function
    ''' <summary>
    ''' This device has no raw sectors of its own; its data comes only from TryReadAt over the
    ''' members.
    ''' </summary>
    Friend Overrides Function TryReadRaw(position As Long, buffer() As Byte, length As Long, bufferOffset As Integer, readFlags As Integer) As Boolean
        Throw New InvalidOperationException
    End Function
    ''' <summary>
    ''' Reports ready at all times, leaving failures to surface as member read failures in
    ''' TryReadAt.
    ''' </summary>
    Friend Overrides Function IsReady() As Boolean
        Return True
    End Function
#End Region

#Region "View Section"
    Private _viewGroup As String
    Public Overrides Property ViewGroup As String
        Get
            Return _viewGroup
        End Get
        Set(value As String)
            _viewGroup = value
        End Set
    End Property
#End Region

End Class
