' Scans raw device data for record signatures and turns the queued reads into parsed state. Submit
' walks a filled buffer in 512-byte steps, registers ranges for one signature in recordCache and
' queues I/O for the other two when their size fields pass and they lie outside those ranges.
' Reset later drains this depth's next queue, storing parsed file records and grouping index
' blocks by parent, then sets ReadyEvent.
Partial Class BlockTreeReader

    Friend Overrides Sub Submit(block As TimeConversion.PinnedScanBuffer)
        ' Requires the host's current queue in slot 2 for this depth to be empty before a new
        ' block is scanned.
        Trace.Assert(Me.GetHost()._currentQueues(2)(Me.GetDepth()).Count = 0, StringResolver.Lookup(-2108037916))
        Dim i As Long
        Dim buffer() As Byte = block.Buffer
        Dim buffer_i0 As Byte
        Dim kind As TimeConversion.SignatureKind
        Dim buffer_i1 As Byte
        Dim buffer_i2 As Byte
        Dim buffer_i3 As Byte
        Dim recordShift2 As Long
        Dim recordStart As Long
        Dim signatureOrd As Long

        ' Candidates are checked only at 512-byte boundaries of the block; block.LastOffset + i
        ' gives each candidate's absolute offset.
        For i = 0 To block.BytesWritten - 1 Step 512

            kind = TimeConversion.SignatureKind.None

            buffer_i0 = buffer(CInt(i + 0))
            ' The first byte is a cheap filter; only positions starting with one of the three
            ' leading bytes have their next three bytes read.
            If buffer_i0 = 73 OrElse buffer_i0 = 70 OrElse buffer_i0 = 82 Then

                buffer_i1 = buffer(CInt(i + 1))
                buffer_i2 = buffer(CInt(i + 2))
                buffer_i3 = buffer(CInt(i + 3))

                If buffer_i0 = 73 And buffer_i1 = 78 And buffer_i2 = 68 And buffer_i3 = 88 Then
                    kind = TimeConversion.SignatureKind.NtfsIndx
                ElseIf buffer_i0 = 70 And buffer_i1 = 73 And buffer_i2 = 76 And buffer_i3 = 69 Then
                    kind = TimeConversion.SignatureKind.NtfsFile
                Else
                    If Not (buffer_i0 = 82 And buffer_i1 = 67 And buffer_i2 = 82 And buffer_i3 = 68) Then
                        Continue For
                    End If

                    ' For this signature the 16-bit field at offset 4 must be at most 256, and the
                    ' field at offset 6 minus one must be a power of two; a field of 9 gives 8 and
                    ' a range of 4096 bytes.
                    If BitConverter.ToUInt16(buffer, CInt(i + 4)) > 256L Then
                        Continue For
                    End If
                    signatureOrd = BitConverter.ToUInt16(buffer, CInt(i + 6)) - 1L
                    ' A field of 0 gives -1, and -1 And -2 is not zero, so it fails here.
                    If (signatureOrd And (signatureOrd - 1L)) <> 0L Then
                        Continue For
                    End If
                    recordShift2 = signatureOrd * 512L
                    ' A field of 1 gives size 0 and is rejected, as is anything above 262144
                    ' bytes, so accepted ranges run from 512 bytes to 256 KiB.
                    If recordShift2 <= 0L Or recordShift2 > 262144L Then
                        Continue For
                    End If
                    ' The range is remembered, not queued; only hits checked after this call are
                    ' excluded by it, so a hit scanned earlier stays queued.
                    Me.recordCache.AddRange(block.LastOffset + i, recordShift2)
                    Continue For
                End If

                If Me.recordCache.Contains(block.LastOffset + i) Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108037909), kind, block.LastOffset + i, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    If BitConverter.ToUInt16(buffer, CInt(i + 4)) <= 256L Then
                        Dim elementLength As Long = 512
                        ' The size is 512 times the field at offset 6 minus one, e.g. a field of 3
                        ' gives 1024; sizes of zero or below, or above 131072 bytes, are not
                        ' queued, a tighter upper bound than for registered ranges.
                        recordStart = elementLength * (BitConverter.ToUInt16(buffer, CInt(i + 6)) - 1L)

                        If Not (recordStart <= 0L Or recordStart > 131072L) Then
                            Me.QueueIo(block, kind, i, recordStart, Nothing)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Consumes every scan result in slot 2 of the host's next queues for this depth. An
    ''' ArgumentOutOfRangeException ends only the current item; any other exception, including the
    ''' one thrown for an unknown kind, leaves the loop.
    ''' </summary>
    Friend Overrides Sub Reset()
        For i As Integer = 0 To Me.GetHost()._nextQueues(2)(Me.GetDepth()).Count - 1
            Try
                Dim mro As TimeConversion.ScanBuffer = Me.GetHost()._nextQueues(2)(Me.GetDepth())(i)

                Select Case mro.Kind
                    Case TimeConversion.SignatureKind.NtfsFile
                        Dim record As BlockHeader = Nothing
                        Dim offset As Long = 0
                        Dim checksum As ULong = 0
                        Dim data() As Byte = Nothing
                        Dim length As Long = 0
                        Dim consumed As Long = 0
                        data = mro.Data
                        length = mro.Length
                        offset = mro.Offset
                        consumed = 0
                        record = Me.ParseRecord(data, length, offset, consumed)
                        If record IsNot Nothing Then
                            ' The checksum is computed by the record over the raw data and links
                            ' the record in both maps.
                            checksum = record.ComputeChecksum(mro.Data)
                            ' Only records with RecordNumber above 3 are indexed by checksum, while
                            ' offsetMap gets every parsed record.
                            If record.RecordNumber > 3L Then
                                Me.sizeMap.Add(checksum, offset)
                            End If
                            Me.offsetMap.Add(offset, checksum)
                            Me.recordStore.Add3(offset, record)

                            ' A record is blank only if it has no data, attribute list, folder or
                            ' times flag, no DataSize and no name.
                            Dim isBlank As Boolean
                            Dim header As BlockHeader = record
                            isBlank = False
                            If header.HasData() Then
                                isBlank = False
                            ElseIf header.HasAttributeList() Then
                                isBlank = False
                            ElseIf header.IsFolder() Then
                                isBlank = False
                            ElseIf header.DataSize > 0L Then
                                isBlank = False
                            ElseIf header.HasTimes() Then
                                isBlank = False
                            ElseIf Not String.IsNullOrEmpty(header.GetName()) Then
                                isBlank = False
                            Else
                                isBlank = True
                            End If

                            ' Counted only when the record is not blank and BaseRecord equals
                            ' RecordNumber. Folder takes precedence, so a record that is
                            ' a folder and has a DataSize raises only the ref count.
                            If Not isBlank And record.BaseRecord = record.RecordNumber Then
                                If record.IsFolder() Then
                                    Me.SetRefCount(Me.GetRefCount() + 1)
                                ElseIf record.DataSize > 0L Then
                                    Me.SetBusyCount(Me.GetBusyCount() + 1)
                                End If
                            End If

                            ' The offset is kept only for record 0 whose base record is also 0 and
                            ' whose name matches the looked-up string; several such records add
                            ' several offsets.
                            If record.GetName() = StringResolver.Lookup(-2108041105) AndAlso record.RecordNumber = 0UL AndAlso record.BaseRecord = 0UL Then
                                Me.offsets.Add(offset)
                            End If
                        End If

                    Case TimeConversion.SignatureKind.NtfsIndx
                        Dim indexOffset As Long = mro.Offset
                        ' The 64-bit value at byte 16 of the block is taken as the parent id; 0
                        ' means the block is not grouped.
                        Dim parentId As Long = BitConverter.ToInt64(mro.Data, 16)
                        If parentId <> 0L Then
                            Dim children As List(Of Long) = Nothing
                            If Not Me.parentChildren.TryGetValue(parentId, children) Then
                                children = New List(Of Long)
                                Me.parentChildren.Add(parentId, children)
                            End If
                            children.Add(indexOffset)
                        End If

                    Case Else
                        Throw New Helpers.EngineException
                End Select
            Catch aorx As ArgumentOutOfRangeException
            End Try
        Next
        ' Signalled only after the whole queue has been processed.
        Me.ReadyEvent.Set()
    End Sub

    Friend Overrides Sub ReportStatus(status As TimeConversion.ScanStatus)
        ' Any status simply marks the scanner idle.
        Me.SetIdle(True)
    End Sub

End Class
