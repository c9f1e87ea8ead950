Imports System.Collections.ObjectModel
Imports System.Windows.Data

''' <summary>
''' The program's device lists: PendingPages holds the disks found on this machine, OpenedPages
''' the devices opened for work (images, RAID sets, restored sessions), shown grouped by ViewGroup.
''' </summary>
Friend NotInheritable Class PageGroups
    Friend Shared ReadOnly PendingPages As New ObservableCollection(Of StorageDevice2)()
    Friend Shared ReadOnly OpenedPages As New ObservableCollection(Of StorageDevice2)()

    ''' <summary>
    ''' Opens device under the group name; False when it is already open.
    ''' </summary>
    Friend Shared Function TryAddPage(device As StorageDevice2, group As String) As Boolean
        If OpenedPages.Contains(device) Then Return False
        device.ViewGroup = group
        OpenedPages.Add(device)
        Return True
    End Function

    ''' <summary>
    ''' Every frame in the session stream starts with this value and a running frame number;
    ''' ReadFrameHeader throws when either one differs.
    ''' </summary>
    Private Const FrameMagic As UInteger = &HABCDEF00UI

    ''' <summary>
    ''' The hub's open-files path: opens each file as an image and lists it in PendingPages.
    ''' Files that FillPattern.OpenImage cannot open are skipped without a message; files for
    ''' which CanAddFile returns True are put in refused and not added. Returns the added devices.
    ''' </summary>
    Friend Shared Function AddImageFiles(fileNames As String(), refused As List(Of String)) As List(Of StorageDevice2)
        Dim added As New List(Of StorageDevice2)
        Dim source As StorageDevice2
        For i As Integer = 0 To fileNames.Length - 1
            source = FillPattern.OpenImage(fileNames(i))
            If source IsNot Nothing Then
                If CanAddFile(source) Then
                    refused.Add(fileNames(i))
                Else
                    Tracer.WriteEvent(source)
                    ' The view must exist before the hub attaches its Filter handler to it.
                    source.PartitionsView = New CollectionViewSource() With {.Source = source.Partitions}
                    PendingPages.Add(source)
                    TraceLog.LogMessage(StringResolver.Lookup(-2108154613), source.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    For j As Integer = 0 To source.Partitions.Count - 1
                        TraceLog.LogMessage(StringResolver.Lookup(-2108154389), source.Partitions(j).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Next
                    added.Add(source)
                End If
            End If
        Next
        Return added
    End Function

    ''' <summary>
    ''' Only ByteMaskFilter sources up to 512 MiB (536,870,912 bytes) are inspected. Larger ones and
    ''' other types return False without any read.
    ''' </summary>
    Friend Shared Function CanAddFile(ByVal source As StorageDevice2) As Boolean
        Dim result As Boolean
        If Not TypeOf source Is ByteMaskFilter Then
            result = False
        ElseIf source.GetSize() > 536870912L Then
            result = False
        Else
            ' New Byte(10) gives 11 elements, because the bound is the upper index. The result of
            ' TryReadCached is not checked. The array starts zeroed, so a byte that stays unread
            ' counts as 0 and fails the first test.
            Dim header As Byte() = New Byte(10) {}
            source.TryReadCached(0L, header, header.Length, 0, 0)
            ' True only if the first three bytes are 255, 216 and 255, in that order.
            If header(0) <> 255 Then
                result = False
            ElseIf header(1) <> 216 Then
                result = False
            ElseIf header(2) <> 255 Then
                result = False
            Else
                result = True
            End If
        End If
        Return result
    End Function

    Friend Shared Sub SaveItems()
        Dim count As Integer
        Dim e As Integer
        Dim buffer As Byte()
        Dim offset As Integer
        count = PageGroups.OpenedPages.Count
        buffer = BinaryIo.Buffer
        offset = 0
        ' The count is stored low byte first in four bytes, which is the layout
        ' BitConverter.ToInt32 reads back in RestoreItems on little-endian Windows. For example,
        ' 300 becomes 44, 1, 0, 0.
        buffer(offset + 0) = CByte(count And 255)
        buffer(offset + 1) = CByte((count >> 8) And 255)
        buffer(offset + 2) = CByte((count >> 16) And 255)
        buffer(offset + 3) = CByte((count >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        ' Device headers follow the count in list order. RestoreItems reads exactly that many
        ' disks back, so both loops must stay in step.
        For e = 0 To PageGroups.OpenedPages.Count - 1

            PageGroups.OpenedPages(e).WriteHeader()

        Next
    End Sub

    Friend Shared Sub RestoreItems()
        Dim count As Integer
        Dim e As Integer
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        count = BitConverter.ToInt32(BinaryIo.Buffer, 0)

        ' A zero or negative count restores nothing.
        For e = 0 To count - 1
            Dim device As StorageDevice2 = StorageDevice2.ReadDisk()
            PageGroups.TryAddPage(device, device.ViewGroup)
        Next
    End Sub

    ''' <summary>
    ''' Writes a frame holding the count, then one frame per device: index, signature, a format flag
    ''' and, only when the flag is True, the device id. LoadDiskList must read the same fields in
    ''' the same order.
    ''' </summary>
    Friend Shared Sub SaveDiskList()
        Dim indices As List(Of Integer) = BinaryIo.GetDeviceIndices()

        For i As Integer = 0 To indices.Count - 1
            TraceLog.WriteToFile(StringResolver.Lookup(-2108139737), i, indices(i), PageGroups.PendingPages(indices(i)).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        WriteFrameHeader()
        WriteInt32(indices.Count)

        For i As Integer = 0 To indices.Count - 1

            WriteFrameHeader()

            Dim device As StorageDevice2 = PageGroups.PendingPages(indices(i))
            TraceLog.WriteToFile(StringResolver.Lookup(-2108139767), indices(i), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            WriteInt32(indices(i))

            WriteByteArray(device.Signature)

            WriteBoolean(device.IsFormatDetected())

            ' The path is written only when the flag is True, so the reader checks the flag before
            ' it reads a string.
            If device.IsFormatDetected() Then
                WriteString(device._deviceId)
            End If
            TraceLog.WriteToFile(StringResolver.Lookup(-2108139577), indices(i), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

    End Sub

    ''' <summary>
    ''' Maps saved indices to list positions in three passes: match a signature already listed, then
    ''' open the saved path for those still unmapped, then log what stays unmapped.
    ''' </summary>
    Friend Shared Sub LoadDiskList()
        ReadFrameHeader()

        Dim count As Integer = ReadInt32()

        Dim indices As New List(Of Integer)
        Dim signatures As New List(Of Byte())
        Dim paths As New List(Of String)

        For i As Integer = 0 To count - 1

            ReadFrameHeader()

            indices.Add(ReadInt32())
            signatures.Add(ReadByteArray())

            If ReadBoolean() Then
                paths.Add(ReadString())
            Else
                paths.Add(String.Empty)
            End If
        Next

        For i As Integer = 0 To count - 1
            For t As Integer = 0 To PageGroups.PendingPages.Count - 1
                ' Every listed drive is compared, so if several share a signature, the last match
                ' wins the mapping.
                If SizeFormatter.ByteArraysEqual(signatures(i), PageGroups.PendingPages(t).Signature) Then
                    BinaryIo.DeviceMap(indices(i)) = t
                    TraceLog.LogMessage(StringResolver.Lookup(-2108139588), indices(i), t, PageGroups.PendingPages(t).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            Next
        Next
        For i As Integer = 0 To count - 1
            ' An empty path means no id was saved for that entry, so there is nothing to open.
            If Not BinaryIo.DeviceMap.ContainsKey(indices(i)) AndAlso paths(i) <> String.Empty Then
                Dim drive As StorageDevice2 = FillPattern.OpenDevice(paths(i))
                If SizeFormatter.ByteArraysEqual(signatures(i), drive.Signature) Then
                    ' Read before Add, so it is the position the new drive takes at the end of the
                    ' list.
                    Dim newIndex As Integer = PageGroups.PendingPages.Count
                    PageGroups.PendingPages.Add(drive)
                    TraceLog.LogMessage(StringResolver.Lookup(-2108139925), indices(i), newIndex, PageGroups.PendingPages(newIndex).DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    BinaryIo.DeviceMap(indices(i)) = newIndex
                End If
            End If
        Next
        For i As Integer = 0 To count - 1
            If Not BinaryIo.DeviceMap.ContainsKey(indices(i)) Then
                TraceLog.LogMessage(StringResolver.Lookup(-2108139974), indices(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Next
    End Sub

    Private Shared Sub WriteUInt32(value As UInteger)
        Dim buffer As Byte() = BinaryIo.Buffer
        ' Bytes are written least significant first: 0x01020304 becomes 04 03 02 01. ReadInt32
        ' decodes with BitConverter, and the two agree on little-endian machines.
        buffer(0) = CByte(value And 255UI)
        buffer(1) = CByte((value >> 8) And 255UI)
        buffer(2) = CByte((value >> 16) And 255UI)
        buffer(3) = CByte((value >> 24) And 255UI)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
    End Sub

    Friend Shared Sub WriteInt32(value As Integer)
        Dim buffer As Byte() = BinaryIo.Buffer
        buffer(0) = CByte(value And 255)
        buffer(1) = CByte((value >> 8) And 255)
        buffer(2) = CByte((value >> 16) And 255)
        buffer(3) = CByte((value >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
    End Sub

    Private Shared Sub WriteFrameHeader()
        WriteUInt32(FrameMagic)
        WriteInt32(BinaryIo.Sequence)
        ' Wraps at 65536. Reader and writer each advance their own counter, so both must start
        ' from the same value.
        BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
    End Sub

    Private Shared Sub WriteByteArray(bytes As Byte())
        ' A length of -1 marks Nothing and 0 marks an empty array. ReadByteArray keeps the two
        ' apart.
        If bytes Is Nothing Then
            WriteInt32(-1)
        ElseIf bytes.Length = 0 Then
            WriteInt32(0)
        Else
            WriteInt32(bytes.Length)
            BinaryIo.Output.Write(bytes, 0, bytes.Length)
        End If
    End Sub

    Private Shared Sub WriteBoolean(value As Boolean)
        ' Only 0 or 1 is ever written, so ReadBoolean can treat any other byte as a misaligned or
        ' damaged stream.
        If value Then
            BinaryIo.Buffer(0) = 1
        Else
            BinaryIo.Buffer(0) = 0
        End If
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 1)
    End Sub

    Friend Shared Sub WriteString(text As String)
        If text Is Nothing Then
            WriteByteArray(Nothing)
        Else
            WriteByteArray(System.Text.Encoding.UTF8.GetBytes(text))
        End If
    End Sub

    Friend Shared Function ReadInt32() As Integer
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Return BitConverter.ToInt32(BinaryIo.Buffer, 0)
    End Function

    Private Shared Sub ReadFrameHeader()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        Dim magic As UInteger = BitConverter.ToUInt32(BinaryIo.Buffer, 0)
        Dim frame As Integer = ReadInt32()
        ' Or evaluates both sides, but the frame number has already been consumed either way, so
        ' the stream position is the same whichever check fails.
        If magic <> FrameMagic Or frame <> BinaryIo.Sequence Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108130956))
        End If
        BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535
    End Sub

    Private Shared Function ReadByteArray() As Byte()
        Dim length As Integer = ReadInt32()
        ' Any negative length reads back as Nothing, not only -1.
        If length < 0 Then
            Return Nothing
        ElseIf length = 0 Then
            Return New Byte() {}
        Else
            Dim bytes As Byte() = New Byte(length - 1) {}
            BinaryIo.ReadExact(bytes, 0, length)
            Return bytes
        End If
    End Function

    Private Shared Function ReadBoolean() As Boolean
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 1)
        If BinaryIo.Buffer(0) = 0 Then
            Return False
        ElseIf BinaryIo.Buffer(0) = 1 Then
            Return True
        Else
            Throw New InvalidOperationException(StringResolver.Lookup(-2108160375))
        End If
    End Function

    Friend Shared Function ReadString() As String
        Dim bytes As Byte() = ReadByteArray()
        If bytes Is Nothing Then
            Return Nothing
        Else
            Return System.Text.Encoding.UTF8.GetString(bytes)
        End If
    End Function

End Class
