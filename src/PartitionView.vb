''' <summary>
''' Presents a single storage device as a simple partition. The constructor adds that device as the
''' only member. Size, window size, detection key, display name and both read paths all defer to
''' Members(0), while the other display texts are fixed lookups. Most setters and AttachChild throw,
''' and Initialize and Refresh do nothing.
''' </summary>
Friend NotInheritable Class PartitionView
    Inherits Views.PartitionGroup

    Public Sub New(ByVal p As StorageDevice2)
        ' p becomes Members(0), which the delegating members below rely on, so it must not be
        ' Nothing.
        Me.DisplayPartitionName = StringResolver.Lookup(-2108073870)
        Me.Members.Add(p)
    End Sub

    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
    End Sub

    Friend Overrides Sub LoadID()
        MyBase.LoadID()
    End Sub

#Region "Feed properties"
    ''' <summary>
    ''' Backs the only display property here whose setter stores a value instead of throwing.
    ''' </summary>
    Private _displayPartitionName As String
#End Region

#Region "TagItemGroup properties overrides"
    Public Overrides Property DisplayPartitionName As String
        Get
            Return _displayPartitionName
        End Get
        Set(ByVal value As String)
            _displayPartitionName = value
        End Set
    End Property

    Public Overrides Property DisplayName As String
        Get
            ' The member's name is inserted into a looked-up pattern on every read, so the text
            ' follows the member when it is renamed.
            Return String.Format(StringResolver.Lookup(-2108073908), Me.Members(0).DisplayName)
        End Get
        Set(ByVal value As String)
            Throw New InvalidOperationException
        End Set
    End Property

    Public Overrides Property DisplayModel As String
        Get
            Return StringResolver.Lookup(-2108073870)
        End Get
        Set(ByVal value As String)
            Throw New InvalidOperationException
        End Set
    End Property

    Public Property DisplayStartOffset As String
        Get
            Return StringResolver.Lookup(-2108067374)
        End Get
        Set(ByVal value As String)
            Throw New InvalidOperationException
        End Set
    End Property

    Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
        Return StringResolver.Lookup(-2108073870)
    End Function

    Friend Overrides Function GetDetectionKey() As String
        Return String.Format(StringResolver.Lookup(-2108073894), Me.Members(0).GetDetectionKey())
    End Function

    Friend Overrides Function GetSize() As Long
        Return Me.Members(0).GetSize()
    End Function

    Friend Overrides Function GetWindowSize() As Long
        Return Me.Members(0).GetWindowSize()
    End Function

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        ' Always SimplePartition, whatever kind the member reports.
        Return StorageDevice2.DiskKind.SimplePartition
    End Function

    Friend Overrides Sub AttachChild(ByVal name As String, ByVal mode As StorageDevice2.AccessMode, _
                                     ByVal mode2 As StorageDevice2.AccessMode2, ByVal size As Long, ByVal parent As StorageDevice2)
        Throw New InvalidOperationException
    End Sub

    Friend Overrides Sub Initialize()
    End Sub

    Friend Overrides Sub Refresh()
    End Sub

    Protected Overrides Function TryReadAt(ByVal aOffset As Long, ByVal aBuffer() As Byte, ByVal aStartWriteFromBuffer As Long, ByVal aToWriteCount As Integer, ByVal aBufferSize As Integer) As Boolean
        ' Offsets pass to the member unchanged, so offset 0 here reads the member's offset 0; this
        ' path uses the member's cached read, while TryReadRaw uses its raw read.
        Return Me.Members(0).TryReadCached(aOffset, aBuffer, aStartWriteFromBuffer, aToWriteCount, aBufferSize)
    End Function

    Friend Overrides Function TryReadRaw(ByVal aOffset As Long, ByVal aBuffer() As Byte, ByVal aStartWriteFromBuffer As Long, ByVal aToWriteCount As Integer, ByVal aBufferSize As Integer) As Boolean
        Return Me.Members(0).TryReadRaw(aOffset, aBuffer, aStartWriteFromBuffer, aToWriteCount, aBufferSize)
    End Function

    Friend Overrides Function IsReady() As Boolean
        ' Reports ready without asking the member.
        Return True
    End Function
#End Region

End Class
