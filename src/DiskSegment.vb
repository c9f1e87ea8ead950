''' <summary>
''' Represents a segment of a given size that has no readable data behind it. It reports its size,
''' the kind MissingDisk and a window of zero, and treats every range as unreadable. WriteHeader and
''' LoadID must stay in step: each runs the base step first and then handles exactly 8 size bytes
''' through the shared BinaryIo.Buffer. Reads never fail by exception. TryReadAt fills the caller's
''' buffer with FillPattern bytes, or with zeros when the pattern is empty, and then returns False.
''' </summary>
Friend NotInheritable Class DiskSegment
    Inherits StorageDevice2

    ''' <summary>
    ''' Byte count of the segment, set by the constructor or by LoadID. GetSize, DisplayName and
    ''' GetDetectionKey all derive from it.
    ''' </summary>
    Private segmentSize As Long

    Public Sub New(ByVal size As Long)
        Me.segmentSize = size
    End Sub

    ''' <summary>
    ''' After the base header, writes the size as 8 bytes, low byte first. For example, 4096
    ''' (&amp;H1000) is written as 00 10 00 00 00 00 00 00. BinaryIo.Buffer is the scratch buffer.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        Dim value As Long = Me.segmentSize
        Dim target As Byte() = Nothing
        Dim index As Integer = 0
        Dim number As Long = 0
        Dim source As Byte() = BinaryIo.Buffer
        Dim start As Integer = 0
        number = value
        index = start
        target = source
        ' Each byte takes the next 8 bits by an arithmetic shift and a mask, so the value is
        ' written whole, from bit 0 up to bit 63.
        target(index + 0) = CByte(number And &HFFL)
        target(index + 1) = CByte((number >> 8) And &HFFL)
        target(index + 2) = CByte((number >> 16) And &HFFL)
        target(index + 3) = CByte((number >> 24) And &HFFL)
        target(index + 4) = CByte((number >> 32) And &HFFL)
        target(index + 5) = CByte((number >> 40) And &HFFL)
        target(index + 6) = CByte((number >> 48) And &HFFL)
        target(index + 7) = CByte((number >> 56) And &HFFL)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
    End Sub

    Friend Overrides Sub LoadID()
        MyBase.LoadID()
        Dim segment As DiskSegment = Me
        Dim target As Byte() = Nothing
        Dim ofs As Integer = 0
        ' Reads the 8 size bytes that WriteHeader put right after the base header. It runs after
        ' MyBase.LoadID, so the stream is already past that header.
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        Dim source As Byte() = BinaryIo.Buffer
        ofs = 0
        target = source
        segment.segmentSize = BitConverter.ToInt64(target, ofs)
    End Sub

    Friend Overrides Sub CollectOwners(ByVal additionalItems As HashSet(Of StorageDevice2))
        additionalItems.Add(Me)
    End Sub

    Public Overrides Property DisplayName() As String
        Get
            Return String.Format(StringResolver.Lookup(-2108036736), SizeFormatter.FormatSize(GetSize()))
        End Get
        Set(ByVal value As String)
            Throw New NotImplementedException
        End Set
    End Property

    Public Overrides Property DisplayModel() As String
        Get
            Return StringResolver.Lookup(-2108036711)
        End Get
        Set(ByVal value As String)
            Throw New NotImplementedException
        End Set
    End Property

    Protected Overrides Function GetThisOrSourceDriveCompactPath() As String
        Return StringResolver.Lookup(-2108037009)
    End Function

    Friend Overrides Function GetDetectionKey() As String
        ' The key depends only on the size, so two segments of equal size give the same key.
        Return String.Format(StringResolver.Lookup(-2108036998), GetSize())
    End Function

    Friend Overrides Function IsFormatDetected() As Boolean
        Return False
    End Function

    Friend Overrides Function GetSize() As Long
        Return Me.segmentSize
    End Function

    Friend Overrides Function GetWindowSize() As Long
        Return 0
    End Function

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return StorageDevice2.DiskKind.MissingDisk
    End Function

    Friend Overrides Function IsDamaged() As Boolean
        Return False
    End Function

    Friend Overrides Sub AttachChild(ByVal action As String, ByVal change As StorageDevice2.AccessMode, ByVal status As StorageDevice2.AccessMode2, ByVal bytes As Long, ByVal nextImage As StorageDevice2)
        Throw New NotImplementedException
    End Sub

    Friend Overrides Sub Initialize()
        Throw New NotImplementedException
    End Sub

    Friend Overrides Sub Refresh()

    End Sub

    Friend Overrides Function IsRangeUnreadable(ByVal [offset] As Long, ByVal length As Long) As Boolean
        ' Every range is unreadable whatever the offset and length, which matches TryReadAt always
        ' returning False.
        Return True
    End Function

    Protected Overrides Function TryReadAt(ByVal [offset] As Long, ByVal data As Byte(), ByVal count As Long, ByVal dataOffset As Integer, ByVal options As Integer) As Boolean
        Dim source As Byte() = data
        Dim startValue As Long = dataOffset
        Dim target As Byte()
        Dim start As Long
        Dim length As Long = count
        start = startValue
        target = source
        Dim patternIndex As Integer = 0
        Dim last As Long = 0
        Dim index As Long = 0
        ' The offset is ignored. The fill covers count bytes of data starting at dataOffset, and
        ' the pattern restarts at its first byte on each call. With pattern A B C and count 5, the
        ' bytes become A B C A B; with count 0, last is start - 1 and the loop does not run.
        If FillPattern.Pattern.Length = 0 Then
            NativeCrypto.Zerofill(target, CInt(start), CInt(length))
        Else
            patternIndex = 0
            Dim first As Long = start
            last = start + length - 1
            For index = first To last
                target(CInt(index)) = FillPattern.Pattern(patternIndex)
                patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
            Next
        End If
        Return False
    End Function

    Friend Overrides Function TryReadRaw(ByVal [offset] As Long, ByVal data As Byte(), ByVal count As Long, ByVal dataOffset As Integer, ByVal options As Integer) As Boolean
        Throw New NotImplementedException
    End Function

    Friend Overrides Function IsReady() As Boolean
        Return True
    End Function

End Class
