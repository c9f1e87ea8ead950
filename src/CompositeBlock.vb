''' <summary>
''' Presents several member devices as one mirrored disk of kind Raid1. A read is served by the
''' first member in turn that succeeds, a range counts as unreadable only when every member reports
''' it so, and the size is MinimumOrder. Reads rotate through Members starting from currentIndex,
''' which stays on the last member that succeeded, so later reads try that member first. The
''' detection key joins a looked-up prefix with each member's own key, and each key is followed by
''' the same looked-up separator.
''' </summary>
Friend NotInheritable Class CompositeBlock
    Inherits RaidArray

    Private currentIndex As Integer
    Private modelText As String
    Private kind As StorageDevice2.DiskKind

    Public Sub New()
        currentIndex = 0
        DisplayModel = StringResolver.Lookup(-2108147176)
        kind = StorageDevice2.DiskKind.Raid1
    End Sub

    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
    End Sub

    Friend Overrides Sub Initialize()
        MyBase.Initialize()
    End Sub

    Public Overrides Property DisplayModel As String
        Get
            Return modelText
        End Get
        Set(ByVal value As String)
            modelText = value
        End Set
    End Property

    Friend Overrides Function GetDetectionKey() As String
        Dim prefix As String = StringResolver.Lookup(-2108146964)
        Dim memberKeys As String = StringResolver.Lookup(-2108082850)

        For index As Integer = 0 To Members.Count - 1
            memberKeys = memberKeys & Members(index).GetDetectionKey() & StringResolver.Lookup(-2108082850)
        Next

        Return prefix & memberKeys
    End Function

    Friend Overrides Function GetSize() As Long
        Return MinimumOrder
    End Function

    Friend Overrides Function GetDiskKind() As StorageDevice2.DiskKind
        Return kind
    End Function

    Friend Overrides Function IsRangeUnreadable(ByVal position As Long, ByVal length As Long) As Boolean
        For index As Integer = 0 To Members.Count - 1
            If Not Members(index).IsRangeUnreadable(position, length) Then
                Return False
            End If
        Next

        Return True
    End Function

    Protected Overrides Function TryReadAt(ByVal position As Long, ByVal buffer As Byte(), ByVal length As Long, ByVal bufferOffset As Integer, ByVal flags As Integer) As Boolean
        Dim patternIndex As Integer = 0

        ' The buffer is first filled with zeros or with the repeating FillPattern, so it holds a
        ' known fill when no member reads. Example: pattern A,B,C with length 5 gives A,B,C,A,B.
        If FillPattern.Pattern.Length = 0 Then
            NativeCrypto.Zerofill(buffer, bufferOffset, CInt(length))
        Else
            patternIndex = 0
            Dim lastIndex As Long = bufferOffset + length - 1L

            For index As Long = bufferOffset To lastIndex
                buffer(CInt(index)) = FillPattern.Pattern(patternIndex)
                patternIndex = (patternIndex + 1) Mod FillPattern.Pattern.Length
            Next
        End If

        ' Example: with three members and currentIndex 1, the loop tries members 1, 2 and 0. A
        ' full failed round leaves currentIndex back at 1.
        Dim startIndex As Integer = currentIndex

        Do
            If Members(currentIndex).TryReadCached(position, buffer, length, bufferOffset, flags) Then
                Return True
            End If

            currentIndex = (currentIndex + 1) Mod Members.Count
        Loop While currentIndex <> startIndex

        Return False
    End Function
End Class
