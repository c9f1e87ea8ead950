' Reads a drive's SMART attribute table, thresholds and selected logs through
' NativeBuffer3.CallNative, and fills observable collections for display. ReadSmartData runs a
' fixed sequence of native calls that reuse one CommandBlock and one 131072-byte SectorBuffer: a
' capability query, a first call on the command block, a read of attribute values, a read of
' thresholds, and, when allowed, a directory read followed by one read per entry in Definitions.
' Each log read is passed to that definition's FieldDecoder, which adds child nodes to a
' SmartLogEntry. DecodeStatistics walks the Layouts table, and DecodeErrorLog relies on
' DescribeCommand and DescribeState. The shared tables are built once in the type initializer and
' are only read afterwards.
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Views

Friend NotInheritable Class SmartReader
    ''' <summary>
    ''' Signature shared by DecodeErrorLog, DecodeStatistics and DecodeSelfTestLog. The byte array
    ''' holds whole 512-byte sectors, and the decoder adds its results as children of the node it is
    ''' given.
    ''' </summary>
    Private Delegate Sub FieldDecoder(ByVal data As Byte(), ByVal node As Views.SmartLogEntry)
    ''' <summary>
    ''' Turns an attribute's 48-bit raw value into display text. One formatter is chosen per
    ''' attribute ID.
    ''' </summary>
    Private Delegate Function ValueFormatter(ByVal value As UInt64) As String
    ''' <summary>
    ''' Maps an attribute ID to the formatter for its raw value. An ID missing from this map leaves
    ''' SmartAttribute.RawText unset.
    ''' </summary>
    Private Shared Formatters As Dictionary(Of Int32, ValueFormatter)
    ''' <summary>
    ''' Logs read after the directory. Each AttributeId is used as an index into the 256-word
    ''' directory, so it must stay in the range 0 to 255.
    ''' </summary>
    Private Shared Definitions As List(Of AttributeDefinition)
    ''' <summary>
    ''' Page layouts for DecodeStatistics. Each layout names one 512-byte sector inside the
    ''' statistics buffer and the 8-byte fields read from it.
    ''' </summary>
    Private Shared Layouts As List(Of SectorLayout)

    Shared Sub New()
        ' Most listed IDs print the raw value as a plain number. 169 prints only the low byte, 9
        ' and 222 are shown as a duration in hours, and 194 goes through FormatTemperature.
        SmartReader.Formatters = New Dictionary(Of Int32, ValueFormatter) From {{4, New ValueFormatter(AddressOf FormatPlain)}, {5, New ValueFormatter(AddressOf FormatPlain)}, {10, New ValueFormatter(AddressOf FormatPlain)}, {11, New ValueFormatter(AddressOf FormatPlain)}, {12, New ValueFormatter(AddressOf FormatPlain)}, {171, New ValueFormatter(AddressOf FormatPlain)}, {172, New ValueFormatter(AddressOf FormatPlain)}, {173, New ValueFormatter(AddressOf FormatPlain)}, {174, New ValueFormatter(AddressOf FormatPlain)}, {176, New ValueFormatter(AddressOf FormatPlain)}, {178, New ValueFormatter(AddressOf FormatPlain)}, {179, New ValueFormatter(AddressOf FormatPlain)}, {180, New ValueFormatter(AddressOf FormatPlain)}, {181, New ValueFormatter(AddressOf FormatPlain)}, {182, New ValueFormatter(AddressOf FormatPlain)}, {183, New ValueFormatter(AddressOf FormatPlain)}, {184, New ValueFormatter(AddressOf FormatPlain)}, {187, New ValueFormatter(AddressOf FormatPlain)}, {188, New ValueFormatter(AddressOf FormatPlain)}, {192, New ValueFormatter(AddressOf FormatPlain)}, {193, New ValueFormatter(AddressOf FormatPlain)}, {196, New ValueFormatter(AddressOf FormatPlain)}, {197, New ValueFormatter(AddressOf FormatPlain)}, {198, New ValueFormatter(AddressOf FormatPlain)}, {199, New ValueFormatter(AddressOf FormatPlain)}, {204, New ValueFormatter(AddressOf FormatPlain)}, {223, New ValueFormatter(AddressOf FormatPlain)}, {225, New ValueFormatter(AddressOf FormatPlain)}, {228, New ValueFormatter(AddressOf FormatPlain)}, {160, New ValueFormatter(AddressOf FormatPlain)}, {161, New ValueFormatter(AddressOf FormatPlain)}, {163, New ValueFormatter(AddressOf FormatPlain)}, {164, New ValueFormatter(AddressOf FormatPlain)}, {165, New ValueFormatter(AddressOf FormatPlain)}, {166, New ValueFormatter(AddressOf FormatPlain)}, {167, New ValueFormatter(AddressOf FormatPlain)}, {168, New ValueFormatter(AddressOf FormatPlain)}, {245, New ValueFormatter(AddressOf FormatPlain)}, {169, New ValueFormatter(AddressOf FormatLowByte)}, {9, New ValueFormatter(AddressOf FormatHours)}, {222, New ValueFormatter(AddressOf FormatHours)}, {194, New ValueFormatter(AddressOf FormatTemperature)}}
        ' The arguments are ID, name, lower and upper sector-count bounds, an unused number, and
        ' the decoder. Log 4 has both bounds set to 8, so ReadSmartData reads it only when its
        ' directory count is exactly 8. Logs 1 and 6 accept counts from 1 to 1024.
        SmartReader.Definitions = New List(Of AttributeDefinition) From {New AttributeDefinition(1, StringResolver.Lookup(-2108134489), 1, 1024, 1, New FieldDecoder(AddressOf DecodeErrorLog)), New AttributeDefinition(4, StringResolver.Lookup(-2108134523), 1, 8, 8, New FieldDecoder(AddressOf DecodeStatistics)), New AttributeDefinition(6, StringResolver.Lookup(-2108134809), 1, 1024, 1, New FieldDecoder(AddressOf DecodeSelfTestLog))}
        ' Field offsets are byte positions within the sector, and the third argument is the width
        ' in bits kept from the 64-bit word. Sector numbers go up to 7, so a statistics read of 8
        ' sectors (4096 bytes) covers every layout.
        SmartReader.Layouts = New List(Of SectorLayout)()
        Dim layout1 As SectorLayout = New SectorLayout(1, StringResolver.Lookup(-2108134841))
        layout1.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108044746), 8, 32))
        layout1.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108044786), 16, 32))
        layout1.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134824), 24, 48))
        layout1.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134850), 32, 48))
        layout1.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134883), 40, 48))
        layout1.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134672), 48, 48))
        SmartReader.Layouts.Add(layout1)
        Dim layout2 As SectorLayout = New SectorLayout(2, StringResolver.Lookup(-2108134698))
        layout2.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134743), 8, 32))
        layout2.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134784), 16, 32))
        SmartReader.Layouts.Add(layout2)
        Dim layout3 As SectorLayout = New SectorLayout(3, StringResolver.Lookup(-2108134043))
        layout3.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134075), 8, 32))
        layout3.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134112), 16, 32))
        layout3.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134088), 24, 32))
        layout3.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134121), 32, 32))
        layout3.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133893), 40, 32))
        layout3.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133928), 48, 32))
        layout3.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134014), 56, 32))
        SmartReader.Layouts.Add(layout3)
        Dim layout4 As SectorLayout = New SectorLayout(7, StringResolver.Lookup(-2108134279))
        layout4.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134363), 8, 8))
        SmartReader.Layouts.Add(layout4)
        Dim layout5 As SectorLayout = New SectorLayout(5, StringResolver.Lookup(-2108134385))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134164), 8, 8))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134202), 16, 8))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134237), 24, 8))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108134257), 32, 8))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133535), 40, 8))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133510), 48, 8))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133585), 56, 8))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133613), 64, 8))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133433), 72, 8))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133462), 80, 32))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133495), 88, 8))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133761), 96, 32))
        layout5.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133793), 104, 8))
        SmartReader.Layouts.Add(layout5)
        Dim layout6 As SectorLayout = New SectorLayout(6, StringResolver.Lookup(-2108133875))
        layout6.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133664), 8, 32))
        layout6.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133696), 16, 32))
        layout6.Fields.Add(New FieldLayout(StringResolver.Lookup(-2108133669), 24, 32))
        SmartReader.Layouts.Add(layout6)
    End Sub

    Private Function CombineFields(ByVal upper As Int32, ByVal lower As Int32, ByVal bits As Int32, ByVal middle As Int32) As Int32
        Return CInt(CLng(upper * 65536.0) Or CLng(middle * 16384.0) Or CLng(lower * 4.0) Or bits)
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Sub ReadSmartData(ByVal device As NativeBuffer3, ByVal attributes As ObservableCollection(Of SmartAttribute), ByVal logs As ObservableCollection(Of Views.SmartLogEntry))
        ' Both collections are emptied before any native call. A failure at any later step
        ' therefore leaves only what that call sequence has produced so far.
        attributes.Clear()

        ' A Nothing logs collection is allowed; it disables the whole log stage further down.
        If logs IsNot Nothing Then
            logs.Clear()
        End If

        ' Receives the byte count reported by every CallNative in this method; the value is never
        ' read here.
        Dim n As UInt32 = 0UI
        Dim info = New DriveInfoBuffer()
        TraceLog.WriteToFile(StringResolver.Lookup(-2108133760), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        ' The first call has no input buffer and fills the 24-byte DriveInfoBuffer. If this call
        ' fails, the method returns without logging anything further.
        If device.CallNative(475264, IntPtr.Zero, 0, info, Marshal.SizeOf(info), n, 500) Then
            ' Bit 2 (&H4) of CapabilityFlags must be set. Without it, no command is sent and the
            ' attribute list stays empty.
            If (info.CapabilityFlags And &H4UI) = 0 Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108137116), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If

            ' This one CommandBlock and this one SectorBuffer are reused for every later call.
            ' Only the fields changed between calls differ, so the register values set here carry
            ' into the value, threshold and log reads.
            Dim command = New CommandBlock()
            Dim sector = New SectorBuffer()
            command.LbaHigh = &HB0
            command.CommandCode = &HD8
            command.SectorCount = 1
            command.SectorIndex = 1
            command.Feature = &H4F
            command.LbaLow = &HC2
            command.LbaMid = &HA0
            command.LbaHigh = &HB0
            TraceLog.WriteToFile(StringResolver.Lookup(-2108137138), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' This call uses a different native code from the read calls. If it fails, the method
            ' stops before any attributes are read.
            If Not device.CallNative(508036, command, Marshal.SizeOf(command), sector, Marshal.SizeOf(sector), n, 500) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108137181), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If

            TraceLog.WriteToFile(StringResolver.Lookup(-2108137206), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' The data area is cleared so that slots the read below does not fill come out as
            ' zero, and zero-ID slots are skipped.
            Array.Clear(sector.Data, 0, sector.Data.Length)
            ' Only CommandCode changes for the value read; all other registers keep the values set
            ' above.
            command.CommandCode = &HD0

            If Not device.CallNative(508040, command, Marshal.SizeOf(command), sector, Marshal.SizeOf(sector), n, 500) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108136982), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If

            ' Bit 0 of byte 370 in the value sector decides whether logs are read later. It is
            ' captured now because the buffer is overwritten by the threshold read.
            Dim canReadLogs = (sector.Data(370) And 1) <> 0

            ' The value sector holds 30 slots of 12 bytes starting at byte 2, covering bytes 2 to
            ' 361. For example, slot 3 starts at 2 + 3*12 = 38.
            For i = 0 To 29
                Dim entry = New AttributeEntry(sector.Data, 2 + i * 12)
                ' An ID of 0 marks an unused slot, so no attribute is created for it.
                If entry.Id = 0 Then Continue For
                Dim attribute As New SmartAttribute
                attribute.ID = entry.Id
                attribute.RawValue = entry.GetRawValue()
                ' Threshold starts at 0 and is filled by the threshold pass. If the threshold read
                ' fails, the attributes remain in the collection with 0.
                attribute.Threshold = 0
                attribute.Value = entry.CurrentValue
                attribute.Worst = entry.WorstValue
                ' Bit 0 of the little-endian flags word marks the attribute as pre-failure.
                attribute.IsPrefailure = (entry.Flags And 1US) <> 0US

                If SmartReader.Formatters.ContainsKey(attribute.ID) Then
                    attribute.RawText = SmartReader.Formatters(attribute.ID).Invoke(attribute.RawValue)
                End If

                attributes.Add(attribute)
            Next

            ' The threshold read uses the same register values with a new CommandCode. The data
            ' area is not cleared first.
            command.CommandCode = &HD1
            TraceLog.WriteToFile(StringResolver.Lookup(-2108137005), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            If Not device.CallNative(508040, command, Marshal.SizeOf(command), sector, Marshal.SizeOf(sector), n, 500) Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108137037), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If

            ' The threshold sector uses the same 30 slots of 12 bytes: byte 0 is the ID and byte 1
            ' is the threshold. Thresholds with no matching attribute are dropped.
            For i = 0 To 29
                Dim attributeId As Byte = sector.Data(2 + i * 12 + 0)
                Dim threshold As Byte = sector.Data(2 + i * 12 + 1)
                If attributeId = 0 Then Continue For

                ' Every attribute with a matching ID receives the threshold, so duplicate IDs in
                ' the value table all get the same one.
                For index = 0 To attributes.Count - 1
                    If attributes(index).ID = attributeId Then
                        attributes(index).Threshold = threshold
                    End If
                Next
            Next

            ' When CpuFeatures.VendorMatches is true, the log stage is skipped. The attributes and
            ' thresholds already collected remain.
            If CpuFeatures.VendorMatches Then
                TraceLog.WriteToFile(StringResolver.Lookup(-2108137375), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Return
            End If

            TraceLog.WriteToFile(StringResolver.Lookup(-2108137397), canReadLogs, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' Logs are read only when bit 0 of byte 370 was set and the caller supplied a
            ' collection for them.
            If canReadLogs AndAlso logs IsNot Nothing Then
                ' Index 0 with a count of 1 reads the directory sector that decides which logs are
                ' read below.
                Array.Clear(sector.Data, 0, sector.Data.Length)
                command.CommandCode = &HD5
                command.SectorIndex = 0
                command.SectorCount = 1
                TraceLog.WriteToFile(StringResolver.Lookup(-2108137410), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                If Not device.CallNative(508040, command, Marshal.SizeOf(command), sector, Marshal.SizeOf(sector), n, 500) Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108137442), device.DisplayName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If

                ' The first 512 bytes are viewed as 256 UInt16 words. BlockCopy copies raw bytes,
                ' so the words take the machine's byte order. Word n is the sector count listed
                ' for log n.
                Dim directory = New UInt16(255) {}
                Buffer.BlockCopy(sector.Data, 0, directory, 0, 512)

                ' Word 0 must be 1. Any other value ends the method without reading logs.
                If directory(0) <> 1US Then
                    TraceLog.WriteToFile(StringResolver.Lookup(-2108137249), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If

                ' Every nonzero directory word is written to the trace with its index, including
                ' logs that have no definition.
                For j = 1 To directory.Length - 1
                    If directory(j) > 0US Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108137339), j, directory(j), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    End If
                Next

                For Each definition In SmartReader.Definitions
                    ' A count of 0 means the log is not present. It is traced and skipped, and no
                    ' entry is added to logs.
                    If directory(definition.AttributeId) = 0US Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108136606), device.DisplayName, definition.AttributeId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Else
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108136668), device.DisplayName, definition.AttributeId, directory(definition.AttributeId), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                        ' Counts below the lower bound or above the upper bound are reported with
                        ' LogMessage and not read. For log 4, a count of 7 hits the first branch
                        ' and a count of 9 hits the second.
                        If directory(definition.AttributeId) < definition.WarningThreshold Then
                            TraceLog.LogMessage(StringResolver.Lookup(-2108136675), device.DisplayName, definition.AttributeId, directory(definition.AttributeId), definition.WarningThreshold, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        ElseIf directory(definition.AttributeId) > definition.CriticalThreshold Then
                            TraceLog.LogMessage(StringResolver.Lookup(-2108136528), device.DisplayName, definition.AttributeId, directory(definition.AttributeId), definition.CriticalThreshold, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        Else
                            ' The sector count read is the smallest of the directory's count, the
                            ' definition's maximum, what the buffer holds and what the one-byte
                            ' count field can carry, which is 255 sectors.
                            Dim sectors = Math.Min(definition.CriticalThreshold, CInt(directory(definition.AttributeId)))
                            ' Here sector.Data.Length \ 512 is 256, so the byte limit of 255 is
                            ' what applies. For example, a directory count of 3 for log 1 gives
                            ' Min(1024, 3) = 3, then Min(3, 255) = 3 sectors.
                            sectors = Math.Min(sectors, Math.Min(sector.Data.Length \ 512, Byte.MaxValue))
                            Array.Clear(sector.Data, 0, sector.Data.Length)
                            command.CommandCode = &HD5
                            ' SectorIndex carries the log number and SectorCount carries how many
                            ' sectors to read. The CByte conversions cannot overflow because the
                            ' ID is at most 255 and sectors was capped at 255.
                            command.SectorIndex = CByte(definition.AttributeId)
                            command.SectorCount = CByte(sectors)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108136885), device.DisplayName, definition.AttributeId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                            If device.CallNative(508040, command, Marshal.SizeOf(command), sector, Marshal.SizeOf(sector), n, 500) Then
                                ' The copy holds exactly the sectors requested. For 3 sectors that
                                ' is 3*512 = 1536 bytes taken from the start of the data area, so
                                ' decoders never see bytes past the request.
                                Dim logData = New Byte(CInt(sectors * 512L - 1L)) {}
                                Array.Copy(sector.Data, logData, logData.Length)

                                ' A decoder that throws, for example on an out-of-range index,
                                ' still produces an entry with one error child. The loop then
                                ' moves on to the remaining definitions.
                                Try
                                    ' The node is added to logs only after its decoder returns. A
                                    ' failed decode never leaves a half-filled node in the
                                    ' collection.
                                    Dim item = New Views.SmartLogEntry(definition.AttributeName, String.Empty)
                                    definition.Decoder.Invoke(logData, item)
                                    logs.Add(item)
                                Catch exception As Exception
                                    TraceLog.LogMessage(StringResolver.Lookup(-2108136906), definition.AttributeId, exception.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                    Dim errorItem = New Views.SmartLogEntry(definition.AttributeName, String.Empty)
                                    errorItem.AddChild(StringResolver.Lookup(-2108136726), String.Empty)
                                    logs.Add(errorItem)
                                End Try
                            Else
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108136738), definition.AttributeId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decimal text of the full raw value.
    ''' </summary>
    Private Shared Function FormatPlain(ByVal a As UInt64) As String
        Return a.ToString()
    End Function

    ''' <summary>
    ''' Splits a count of hours into years, months, days and hours, using 30-day months and 12-month
    ''' years, so a year is 360 days.
    ''' </summary>
    Private Shared Function FormatHours(ByVal a As UInt64) As String
        ' Zero hours has its own fixed text.
        If a < 1 Then
            Return StringResolver.Lookup(-2108136813)
        End If

        ' Worked example: a = 10000 gives days = 416 and hours = 16. Then months = 13 and days =
        ' 26. Then years = 1 and months = 1.
        Dim days As UInt64 = CULng(a \ 24)
        Dim hours As UInt64 = CULng(a Mod 24)
        Dim months As UInt64 = CULng(days \ 30)
        days = CULng(days Mod 30)
        Dim years As UInt64 = CULng(months \ 12)
        months = CULng(months Mod 12)
        Dim text = String.Empty

        ' With at least one year, only years and months are shown; days and hours are dropped. The
        ' 10000 example takes the single-year text and the single-month text. The total hours a
        ' are printed alongside.
        If years > 0 Then
            If years > 1 Then
                text = String.Format(StringResolver.Lookup(-2108136076), years)
            Else
                text = StringResolver.Lookup(-2108136123)
            End If

            If months = 1 Then
                text += StringResolver.Lookup(-2108136117)
            Else
                text += String.Format(StringResolver.Lookup(-2108136098), months)
            End If

            Return String.Format(StringResolver.Lookup(-2108136148), a, text)
        ElseIf months > 0 Then
            If months = 1 Then
                text += StringResolver.Lookup(-2108136134)
            Else
                text += String.Format(StringResolver.Lookup(-2108136184), months)
            End If

            If days = 1 Then
                text += StringResolver.Lookup(-2108136167)
            Else
                text += String.Format(StringResolver.Lookup(-2108135955), days)
            End If

            Return String.Format(StringResolver.Lookup(-2108136148), a, text)
        ElseIf days > 0 Then
            If days = 1 Then
                text += StringResolver.Lookup(-2108136167)
            Else
                text += String.Format(StringResolver.Lookup(-2108135955), days)
            End If

            Return String.Format(StringResolver.Lookup(-2108136148), a, text + String.Format(StringResolver.Lookup(-2108135940), hours))
        Else
            ' Below one day, only the hours are shown, with a separate singular text for exactly
            ' 1.
            If hours = 1 Then
                Return StringResolver.Lookup(-2108135988)
            End If

            Return String.Format(StringResolver.Lookup(-2108135983), hours)
        End If
    End Function

    ''' <summary>
    ''' Keeps only the low 8 bits of the raw value. For example, &amp;H2A001F gives &amp;H1F = 31.
    ''' The raw value is at most 48 bits, so CLng cannot overflow.
    ''' </summary>
    Private Shared Function FormatTemperature(ByVal a As UInt64) As String
        Return String.Format(StringResolver.Lookup(-2108136025), CLng(a) And 255L)
    End Function

    ''' <summary>
    ''' Same low-byte masking as FormatTemperature, with a different format text.
    ''' </summary>
    Private Shared Function FormatLowByte(ByVal a As UInt64) As String
        Return String.Format(StringResolver.Lookup(-2108146690), CLng(a) And 255L)
    End Function

    ''' <summary>
    ''' Only the low 4 bits of the state byte are used. For example, &amp;H23 maps to case 3.
    ''' </summary>
    Private Shared Function DescribeState(ByVal a As Byte) As String
        Select Case a And 15
            Case 0
                Return StringResolver.Lookup(-2108065165)
            Case 1
                Return StringResolver.Lookup(-2108136016)
            Case 2
                Return StringResolver.Lookup(-2108136060)
            Case 3
                Return StringResolver.Lookup(-2108136054)
            Case 4
                Return StringResolver.Lookup(-2108136345)
            ' Values 5 through 10 share one text, and 11 through 15 fall to Case Else.
            Case 5, 6, 7, 8, 9, 10
                Return StringResolver.Lookup(-2108136373)
            Case Else
                Return StringResolver.Lookup(-2108136358)
        End Select
    End Function

    ''' <summary>
    ''' Builds a description of a failed command from its error bits. Each command code fills
    ''' parts(bit) with the text for error bit "bit". Unknown codes, sub-code &amp;HB0 with an
    ''' unlisted feature, and &amp;HB1 with a feature other than &amp;HC0 all return String.Empty.
    ''' </summary>
    Private Shared Function DescribeCommand(ByVal command As Byte, ByVal feature As Byte, ByVal status As Byte, ByVal errorBits As Byte, ByVal sectorCount As Byte, ByVal lba As Long) As String
        ' All eight slots start empty, so a bit with no text for the command is skipped in the
        ' join loop.
        Dim parts = New String(7) {}

        For n = 0 To 7
            parts(n) = String.Empty
        Next

        ' A nonzero target adds the sector count to the output. It is set only for commands &H2A,
        ' &H2B, &H3A, &H3B, &H25, &HC8 and &H35.
        Dim target As Integer = 0
        ' Marks the commands whose description ends with the LBA.
        Dim hasLba = 0

        Select Case command
            Case &H10
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(1) = StringResolver.Lookup(-2108136389)
            Case &H20, &H21, &H24, &H29, &HC4
                parts(6) = StringResolver.Lookup(-2108136433)
                parts(5) = StringResolver.Lookup(-2108136431)
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(3) = StringResolver.Lookup(-2108136211)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(1) = StringResolver.Lookup(-2108136201)
                parts(0) = StringResolver.Lookup(-2108136200)
                hasLba = 1
            Case &H22, &H23
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(0) = StringResolver.Lookup(-2108136200)
                hasLba = 1
            Case &H2A, &H2B
                If command = &H2A Then
                    parts(7) = StringResolver.Lookup(-2108136253)
                End If

                parts(6) = StringResolver.Lookup(-2108136433)
                parts(5) = StringResolver.Lookup(-2108136431)
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(3) = StringResolver.Lookup(-2108136211)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(1) = StringResolver.Lookup(-2108136201)
                parts(0) = StringResolver.Lookup(-2108136234)
                hasLba = 1
                target = sectorCount
            Case &H3A, &H3B
                If command = &H3A Then
                    parts(7) = StringResolver.Lookup(-2108136253)
                End If

                parts(6) = StringResolver.Lookup(-2108136231)
                parts(5) = StringResolver.Lookup(-2108136431)
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(3) = StringResolver.Lookup(-2108136211)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(1) = StringResolver.Lookup(-2108136201)
                parts(0) = StringResolver.Lookup(-2108136234)
                hasLba = 1
                target = sectorCount
            Case &H25, &H26, &H60, &HC7, &HC8, &HC9
                parts(7) = StringResolver.Lookup(-2108136253)
                parts(6) = StringResolver.Lookup(-2108136433)
                parts(5) = StringResolver.Lookup(-2108136431)
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(3) = StringResolver.Lookup(-2108136211)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(1) = StringResolver.Lookup(-2108136201)
                parts(0) = StringResolver.Lookup(-2108136200)
                hasLba = 1

                If command = &H25 Or command = &HC8 Then
                    target = sectorCount
                End If
            Case &H30, &H31, &H34, &H39, &HC5, &HCE
                parts(6) = StringResolver.Lookup(-2108136231)
                parts(5) = StringResolver.Lookup(-2108136431)
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(3) = StringResolver.Lookup(-2108136211)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(1) = StringResolver.Lookup(-2108136201)
                hasLba = 1
            Case &H32, &H33
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(2) = StringResolver.Lookup(-2108136400)
                hasLba = 1
            Case &H3C
                parts(6) = StringResolver.Lookup(-2108136433)
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(0) = StringResolver.Lookup(-2108136200)
                hasLba = 1
            Case &H40, &H41, &H42
                parts(6) = StringResolver.Lookup(-2108136433)
                parts(5) = StringResolver.Lookup(-2108136431)
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(3) = StringResolver.Lookup(-2108136211)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(1) = StringResolver.Lookup(-2108136201)
                parts(0) = StringResolver.Lookup(-2108136200)
                hasLba = 1
            Case &HA0
                parts(7) = StringResolver.Lookup(-2108136286)
                parts(6) = StringResolver.Lookup(-2108136260)
                parts(5) = StringResolver.Lookup(-2108136306)
                parts(4) = StringResolver.Lookup(-2108136296)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(1) = StringResolver.Lookup(-2108135574)
                parts(0) = StringResolver.Lookup(-2108135556)
            Case &H0, &HA1, &HC6, &HEF
                parts(2) = StringResolver.Lookup(-2108136400)
            Case &H2F
                parts(6) = StringResolver.Lookup(-2108136433)
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(0) = StringResolver.Lookup(-2108135610)
            Case &H3F
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(0) = StringResolver.Lookup(-2108135610)
            Case &HB0
                ' For &HB0, the feature byte picks the set of texts, so the same command code can
                ' describe differently.
                Select Case feature
                    Case &HD0, &HD1, &HD5
                        parts(6) = StringResolver.Lookup(-2108136433)
                        parts(4) = StringResolver.Lookup(-2108136422)
                        parts(2) = StringResolver.Lookup(-2108136400)
                        parts(0) = StringResolver.Lookup(-2108135610)
                    Case &HD6
                        parts(4) = StringResolver.Lookup(-2108136422)
                        parts(2) = StringResolver.Lookup(-2108136400)
                        parts(0) = StringResolver.Lookup(-2108135610)
                    Case &HD2, &HD3, &HD8, &HD9, &HDA, &HDB
                        parts(2) = StringResolver.Lookup(-2108136400)
                    Case &HD4
                        parts(4) = StringResolver.Lookup(-2108136422)
                        parts(2) = StringResolver.Lookup(-2108136400)
                    Case Else
                        Return String.Empty
                End Select
            Case &HB1
                If feature = &HC0 Then
                    parts(2) = StringResolver.Lookup(-2108136400)
                Else
                    Return String.Empty
                End If
            Case &H35, &H36, &H3D, &H3E, &H61, &HCA, &HCB, &HCC
                parts(7) = StringResolver.Lookup(-2108136253)
                parts(6) = StringResolver.Lookup(-2108136231)
                parts(5) = StringResolver.Lookup(-2108136431)
                parts(4) = StringResolver.Lookup(-2108136422)
                parts(3) = StringResolver.Lookup(-2108136211)
                parts(2) = StringResolver.Lookup(-2108136400)
                parts(1) = StringResolver.Lookup(-2108136201)
                parts(0) = StringResolver.Lookup(-2108136200)
                hasLba = 1

                If command = &H35 Then
                    target = sectorCount
                End If
            Case &HE4, &HE8
                parts(2) = StringResolver.Lookup(-2108136400)
            Case Else
                Return String.Empty
        End Select

        Dim text = String.Empty

        ' Joins the texts from bit 7 down to bit 0 for each bit set in errorBits. For example,
        ' command &H20 with errorBits &H41 gives parts(6) then parts(0), each followed by the
        ' separator text.
        For bit = 7 To 0 Step -1
            If (errorBits And (1 << bit)) = 0 OrElse parts(bit) = String.Empty Then
                Continue For
            End If

            text = text & parts(bit) & StringResolver.Lookup(-2108083508)
        Next

        ' Trim removes the trailing separator if it is whitespace.
        text = text.Trim()

        ' If no set bit had a text, a fixed fallback text is used so the description is never
        ' blank.
        If text = String.Empty Then
            text = StringResolver.Lookup(-2108050038)
        End If

        If hasLba > 0 Then
            text += String.Format(StringResolver.Lookup(-2108135608), lba)

            ' The sector count is appended only for commands that set target, and only when the
            ' count is nonzero.
            If target > 0 Then
                text += String.Format(StringResolver.Lookup(-2108135585), target)
            End If
        End If

        Return text
    End Function

    ''' <summary>
    ''' Reads up to five 90-byte error records from a ring that starts at byte 2. Byte 1 picks the
    ''' starting slot, and the UInt16 at byte 452 is shown as the error total.
    ''' </summary>
    Private Shared Sub DecodeErrorLog(ByVal a As Byte(), ByVal e As Views.SmartLogEntry)
        ' A first byte other than 1 is only traced; decoding continues anyway.
        If a(0) <> 1 Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108135634), a(0), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If

        Dim count As Integer = a(1)
        Dim errorCount As Long = BitConverter.ToUInt16(a, 452)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108135437), count, errorCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' When byte 1 is 0, no children are added, so the caller adds an entry with only its name.
        If count = 0 Then Return
        e.AddChild(StringResolver.Lookup(-2108135518), CStr(errorCount))
        Dim entries = e.AddChild(StringResolver.Lookup(-2108135493), String.Empty)

        ' Visits slots count through count + 4, modulo 5, so all five slots are read once. For
        ' example, count = 2 reads slots 2, 3, 4, 0, 1 at offsets 182, 272, 362, 2 and 92.
        For i = count To count + 4
            Dim entryOffset = 2 + (i Mod 5) * 90
            Dim checkOffset As Long = entryOffset
            Dim checkLength As Long = 90L
            Dim isEmpty As Boolean = False
            ' The last slot ends at 362 + 90 = 452, which fits in the 512 bytes of even a
            ' one-sector read.
            Trace.Assert(checkOffset + checkLength <= a.Length)

            ' A span counts as empty when its first byte is 0 and NativeCrypto.Compare returns 0
            ' for the span against itself shifted one byte. The array is pinned so that the
            ' addresses passed stay fixed during the call, and the handle is freed right after.
            If checkLength = 0L Then
                isEmpty = True
            ElseIf a(CInt(checkOffset)) <> 0 Then
                isEmpty = False
            ElseIf checkLength = 1L Then
                isEmpty = True
            Else
                Dim handle As GCHandle = GCHandle.Alloc(a, GCHandleType.Pinned)
                Dim basePointer As IntPtr = handle.AddrOfPinnedObject()
                Dim startPointer As New IntPtr(basePointer.ToInt64() + checkOffset)
                Dim nextPointer As New IntPtr(startPointer.ToInt64() + 1L)
                Dim compareLength As New IntPtr(checkLength - 1L)
                Dim result As Integer = NativeCrypto.Compare(startPointer, nextPointer, compareLength)
                handle.Free()
                isEmpty = result = 0
            End If

            If isEmpty Then Continue For
            ' Within a 90-byte record, the command fields are read relative to byte 48 and the
            ' error fields relative to byte 60.
            Dim errorOffset = entryOffset + 60
            Dim commandOffset = entryOffset + 48
            ' The UInt16 at record byte 88 is the lifetime value used in the child label, and byte
            ' 87 goes to DescribeState.
            Dim lifetime As Long = BitConverter.ToUInt16(a, errorOffset + 28)
            Dim state As String = DescribeState(a(errorOffset + 27))
            ' Only the low 24 bits of the 4 bytes at record byte 63 are kept. For example, bytes
            ' 10 20 30 40 give &H40302010, masked to &H302010.
            Dim lba As Long = BitConverter.ToUInt32(a, errorOffset + 3) And 16777215L
            Dim command As Byte = a(commandOffset + 7)
            Dim feature As Byte = a(commandOffset + 1)
            Dim status As Byte = a(errorOffset + 7)
            Dim errorBits As Byte = a(errorOffset + 1)
            Dim sectorCount As Byte = a(errorOffset + 2)
            ' The label combines lifetime and state, and the value is DescribeCommand's text,
            ' which can be empty for codes it does not list.
            entries.AddChild(String.Format(StringResolver.Lookup(-2108135833), lifetime, state), DescribeCommand(command, feature, status, errorBits, sectorCount, lba))
        Next
    End Sub

    ''' <summary>
    ''' Decodes an 8-sector statistics buffer page by page using Layouts. Pages that fall outside
    ''' the buffer, or that are entirely zero, produce no node.
    ''' </summary>
    Private Shared Sub DecodeStatistics(ByVal a As Byte(), ByVal e As Views.SmartLogEntry)
        TraceLog.WriteToFile(StringResolver.Lookup(-2108135859), TraceLog.HexDump(a), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        For Each layout In SmartReader.Layouts
            ' A page is used only if all 512 of its bytes lie inside the buffer. Sector 7 needs at
            ' least 7*512 + 512 = 4096 bytes.
            If a.Length < layout.GetSectorOffset() + 512 Then
                Continue For
            End If

            ' Same all-zero test as in DecodeErrorLog, here over the whole 512-byte page.
            Dim checkOffset As Long = layout.GetSectorOffset()
            Dim checkLength As Long = 512L
            Dim isEmpty As Boolean = False
            Trace.Assert(checkOffset + checkLength <= a.Length)

            If checkLength = 0L Then
                isEmpty = True
            ElseIf a(CInt(checkOffset)) <> 0 Then
                isEmpty = False
            ElseIf checkLength = 1L Then
                isEmpty = True
            Else
                Dim handle As GCHandle = GCHandle.Alloc(a, GCHandleType.Pinned)
                Dim basePointer As IntPtr = handle.AddrOfPinnedObject()
                Dim startPointer As New IntPtr(basePointer.ToInt64() + checkOffset)
                Dim nextPointer As New IntPtr(startPointer.ToInt64() + 1L)
                Dim compareLength As New IntPtr(checkLength - 1L)
                Dim result As Integer = NativeCrypto.Compare(startPointer, nextPointer, compareLength)
                handle.Free()
                isEmpty = result = 0
            End If

            If isEmpty Then Continue For
            ' Each non-empty page gets one child titled with the layout's title, holding one entry
            ' per field.
            Dim pageNode = e.AddChild(layout.Title, String.Empty)

            For Each field In layout.Fields
                Dim position = layout.GetSectorOffset() + field.Offset
                ' The 8 bytes are assembled little-endian by hand, so the result does not depend
                ' on the machine's byte order.
                Dim raw = (CULng(a(position + 0)) Or (CULng(a(position + 1)) << 8) Or (CULng(a(position + 2)) << 16) Or (CULng(a(position + 3)) << 24) Or (CULng(a(position + 4)) << 32) Or (CULng(a(position + 5)) << 40) Or (CULng(a(position + 6)) << 48) Or (CULng(a(position + 7)) << 56))
                ' Bit 63 is read as supported, bit 62 as valid and bit 61 as normalized. The value
                ' keeps the low field.Length bits. For example, raw &HC000000000000064 with length
                ' 32 gives supported 1, valid 1, normalized 0 and value 100.
                Dim mask As UInt64 = (CULng(1L << 1) - 1UL) << 63
                Dim isSupported As UInt64 = (raw And mask) >> 63
                mask = (CULng(1L << 1) - 1UL) << 62
                Dim isValid As UInt64 = (raw And mask) >> 62
                mask = (CULng(1L << 1) - 1UL) << 61
                Dim isNormalized As UInt64 = (raw And mask) >> 61
                ' For lengths 8, 32 and 48, the mask is &HFF, &HFFFFFFFF or &HFFFFFFFFFFFF, so
                ' bits 61 to 63 never leak into the value.
                mask = (CULng(1L << field.Length) - 1UL) << 0
                Dim value As UInt64 = (raw And mask) >> 0
                Dim text As String = String.Empty

                ' Supported and valid shows the value, prefixed by the normalized marker when bit
                ' 61 is set.
                If (isSupported And isValid) <> 0UL Then
                    text += String.Format(StringResolver.Lookup(-2108095688), If(isNormalized <> 0UL, StringResolver.Lookup(-2108135902), String.Empty), value)
                ElseIf (isSupported And Not isValid) <> 0UL Then
                    text += StringResolver.Lookup(-2108135874)
                Else
                    text += StringResolver.Lookup(-2108135926)
                End If

                pageNode.Children.Add(New Views.SmartLogEntry(field.Label, text))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Lists up to 21 self-test records of 24 bytes each, newest first, from the ring at bytes 2 to
    ''' 505. Byte 508 gives the 1-based slot of the newest record.
    ''' </summary>
    Private Shared Sub DecodeSelfTestLog(ByVal a As Byte(), ByVal e As Views.SmartLogEntry)
        ' A leading UInt16 other than 1 returns without adding children.
        If BitConverter.ToUInt16(a, 0) <> 1US Then
            Return
        End If

        Dim index = CInt(a(508))

        ' An index of 0 adds one fixed child and stops.
        If index = 0 Then
            e.AddChild(StringResolver.Lookup(-2108135706), String.Empty)
            Return
        End If

        ' The walk starts at the newest record and steps back 24 bytes, wrapping to the last slot
        ' at 482 once it passes slot 1. For example, index 3 visits 50, 26, 2, then 482, 458 and
        ' so on, 21 slots in all.
        Dim position = 2 + 24 * (index - 1)
        Dim found = 0

        For i = 1 To 21
            If position < 2 Then
                position = 482
            End If

            Dim checkOffset As Long = position
            Dim checkLength As Long = 24L
            Dim isEmpty As Boolean = False
            Trace.Assert(checkOffset + checkLength <= a.Length)

            If checkLength = 0L Then
                isEmpty = True
            ElseIf a(CInt(checkOffset)) <> 0 Then
                isEmpty = False
            ElseIf checkLength = 1L Then
                isEmpty = True
            Else
                Dim handle As GCHandle = GCHandle.Alloc(a, GCHandleType.Pinned)
                Dim basePointer As IntPtr = handle.AddrOfPinnedObject()
                Dim startPointer As New IntPtr(basePointer.ToInt64() + checkOffset)
                Dim nextPointer As New IntPtr(startPointer.ToInt64() + 1L)
                Dim compareLength As New IntPtr(checkLength - 1L)
                Dim result As Integer = NativeCrypto.Compare(startPointer, nextPointer, compareLength)
                handle.Free()
                isEmpty = result = 0
            End If

            ' Empty slots still move the position back, so the 21 steps always cover the whole
            ' ring once.
            If isEmpty Then
                position -= 24
                Continue For
            End If

            ' Byte 1 holds a progress value in its low nibble and a status code in its high
            ' nibble. The UInt16 at byte 2 is the lifetime, and the UInt32 at byte 5 is the LBA
            ' shown for status 7.
            Dim statusByte As Byte = a(position + 1)
            Dim lifetime As Integer = BitConverter.ToUInt16(a, position + 2)
            Dim failingLba As Long = BitConverter.ToUInt32(a, position + 5)
            Dim mask As UInt64 = (CULng(1L << 4) - 1UL) << 0
            Dim progress = CInt((CULng(statusByte) And mask) >> 0)
            mask = (CULng(1L << 4) - 1UL) << 4
            Dim statusCode = CInt((CULng(statusByte) And mask) >> 4)
            Dim text As String = String.Empty

            ' Codes 0 to 8 and 15 have their own texts, and codes 9 to 14 share the fallback. For
            ' example, status byte &HF3 gives code 15 with progress 3, shown as 30.
            Select Case statusCode
                Case 0
                    text = StringResolver.Lookup(-2108135732)
                Case 1
                    text = StringResolver.Lookup(-2108135769)
                Case 2
                    text = StringResolver.Lookup(-2108135747)
                Case 3
                    text = StringResolver.Lookup(-2108135790)
                Case 4
                    text = StringResolver.Lookup(-2108139145)
                Case 5
                    text = StringResolver.Lookup(-2108139178)
                Case 6
                    text = StringResolver.Lookup(-2108139217)
                Case 7
                    text = String.Format(StringResolver.Lookup(-2108139249), failingLba)
                Case 8
                    text = StringResolver.Lookup(-2108139032)
                Case 15
                    text = String.Format(StringResolver.Lookup(-2108139056), progress * 10)
                Case Else
                    text = StringResolver.Lookup(-2108065165)
            End Select

            ' Each record becomes one child labelled with its lifetime value.
            e.AddChild(String.Format(StringResolver.Lookup(-2108139082), lifetime), text)
            found += 1
            position -= 24
        Next

        ' When every slot was empty, a single fixed child is added instead.
        If found = 0 Then
            e.AddChild(StringResolver.Lookup(-2108139126), String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Receives the result of the first CallNative. With explicit layout and Pack 1 it is 24 bytes,
    ''' and only CapabilityFlags at byte 4 is read, masked with &amp;H4.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class DriveInfoBuffer
        <FieldOffset(0)>
        Friend Header0 As Byte

        <FieldOffset(1)>
        Friend Header1 As Byte

        <FieldOffset(2)>
        Friend Header2 As Byte

        <FieldOffset(3)>
        Friend Header3 As Byte

        <FieldOffset(4)>
        Friend CapabilityFlags As UInt32

        <FieldOffset(8)>
        Private Reserved0 As UInt32

        <FieldOffset(12)>
        Private Reserved1 As UInt32

        <FieldOffset(16)>
        Private Reserved2 As UInt32

        <FieldOffset(20)>
        Private Reserved3 As UInt32
    End Class

    ''' <summary>
    ''' Output buffer for all reads: a 16-byte header followed by a data area starting at byte 16,
    ''' so Marshal.SizeOf gives 16 + 131072 = 131088 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class SectorBuffer
        <FieldOffset(0)>
        Friend Signature As UInt32

        <FieldOffset(4)>
        Friend StatusCode As Byte

        <FieldOffset(5)>
        Friend ErrorCode As Byte

        <FieldOffset(6)>
        Friend Padding As UInt16

        <FieldOffset(8)>
        Friend Timestamp As UInt64

        ''' <summary>
        ''' SizeConst fixes the marshalled data area at 131072 bytes, which is 256 sectors.
        ''' </summary>
        <FieldOffset(16), MarshalAs(UnmanagedType.ByValArray, SizeConst:=131072, ArraySubType:=UnmanagedType.U1)>
        Friend Data As Byte()

        ''' <summary>
        ''' The array is allocated at exactly SizeConst bytes, so the managed array length matches
        ''' the marshalled size that ReadSmartData's sector-count limit relies on.
        ''' </summary>
        Public Sub New()
            Data = New Byte(131071) {}
        End Sub
    End Class

    ''' <summary>
    ''' One statistics page: its sector number within the log buffer, a display title and the list
    ''' of fields read from it.
    ''' </summary>
    Private NotInheritable Class SectorLayout
        Friend ReadOnly SectorNumber As Int32
        Friend ReadOnly Title As String
        Friend ReadOnly Fields As List(Of FieldLayout)

        Public Sub New(ByVal sectorNumber As Int32, ByVal title As String)
            Me.Fields = New List(Of FieldLayout)()
            Me.SectorNumber = sectorNumber
            Me.Title = title
        End Sub

        ''' <summary>
        ''' Byte offset of the page within the decoder's buffer. For example, sector 3 starts at
        ''' 1536.
        ''' </summary>
        Friend Function GetSectorOffset() As Int32
            Return Me.SectorNumber * 512
        End Function
    End Class

    ''' <summary>
    ''' One 8-byte field in a statistics page. Offset is a byte position within the page, and Length
    ''' is the number of low bits kept as the value.
    ''' </summary>
    Private NotInheritable Class FieldLayout
        Friend ReadOnly Label As String
        Friend ReadOnly Offset As Int32
        Friend ReadOnly Length As Int32

        Public Sub New(ByVal label As String, ByVal offset As Int32, ByVal length As Int32)
            Me.Label = label
            Me.Offset = offset
            Me.Length = length
        End Sub
    End Class

    ''' <summary>
    ''' One 12-byte attribute slot: ID at byte 0, a flags word at 1, current value at 3, worst value
    ''' at 4, and a 6-byte raw value at 5.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class AttributeEntry
        <FieldOffset(0)>
        Friend Id As Byte

        <FieldOffset(1)>
        Friend Flags As UInt16

        <FieldOffset(3)>
        Friend CurrentValue As Byte

        <FieldOffset(4)>
        Friend WorstValue As Byte

        <FieldOffset(5)>
        Private RawLow As UInt32

        <FieldOffset(9)>
        Private RawHigh As UInt16

        <FieldOffset(11)>
        Private Reserved As Byte

        ''' <summary>
        ''' Fields are filled from the sector bytes with BitConverter rather than by marshalling, so
        ''' the words take the machine's byte order. The offset must leave 11 bytes after it, which
        ''' the 30 slots at 2 + i*12 do.
        ''' </summary>
        Public Sub New(ByVal data As Byte(), ByVal offset As Int32)
            Me.Id = data(offset + 0)
            Me.Flags = BitConverter.ToUInt16(data, offset + 1)
            Me.CurrentValue = data(offset + 3)
            Me.WorstValue = data(offset + 4)
            Me.RawLow = BitConverter.ToUInt32(data, offset + 5)
            Me.RawHigh = BitConverter.ToUInt16(data, offset + 9)
        End Sub

        ''' <summary>
        ''' Joins the 32-bit low part and the 16-bit high part into a 48-bit value. For example,
        ''' RawLow 5 and RawHigh 1 give 4294967301.
        ''' </summary>
        Friend Function GetRawValue() As UInt64
            Return CULng(Me.RawLow) + (CULng(Me.RawHigh) << 32)
        End Function
    End Class

    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class WordTableBuffer
        <FieldOffset(0)>
        Friend Signature As UInt32

        <FieldOffset(4)>
        Friend StatusCode As Byte

        <FieldOffset(5)>
        Friend ErrorCode As Byte

        <FieldOffset(6)>
        Friend Reserved As UInt16

        <FieldOffset(8)>
        Friend Timestamp As UInt64

        <FieldOffset(16), MarshalAs(UnmanagedType.ByValArray, SizeConst:=256, ArraySubType:=UnmanagedType.U2)>
        Friend Table As UInt16()

        Public Sub New()
            Table = New UInt16(255) {}
        End Sub
    End Class

    ''' <summary>
    ''' Input block for every command call: the register bytes sit at offsets 4 to 11, and a
    ''' 512-byte word area starts at byte 32, for a marshalled size of 544 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class CommandBlock
        <FieldOffset(0)>
        Friend Signature As UInt32

        <FieldOffset(4)>
        Friend CommandCode As Byte

        <FieldOffset(5)>
        Friend SectorCount As Byte

        <FieldOffset(6)>
        Friend SectorIndex As Byte

        <FieldOffset(7)>
        Friend Feature As Byte

        <FieldOffset(8)>
        Friend LbaLow As Byte

        <FieldOffset(9)>
        Friend LbaMid As Byte

        <FieldOffset(10)>
        Friend LbaHigh As Byte

        <FieldOffset(11)>
        Friend DeviceRegister As Byte

        <FieldOffset(12)>
        Friend Reserved0 As Byte

        <FieldOffset(13)>
        Friend Reserved1 As Byte

        <FieldOffset(14)>
        Friend Reserved2 As Byte

        <FieldOffset(15)>
        Friend Reserved3 As Byte

        <FieldOffset(16)>
        Friend Ticks As UInt64

        <FieldOffset(24)>
        Friend Extra As UInt64

        <FieldOffset(32), MarshalAs(UnmanagedType.ByValArray, SizeConst:=256, ArraySubType:=UnmanagedType.U2)>
        Friend Words As UInt16()

        ''' <summary>
        ''' The word array is allocated at exactly SizeConst elements to match the marshalled
        ''' layout.
        ''' </summary>
        Public Sub New()
            Me.Words = New UInt16(255) {}
        End Sub
    End Class

    ''' <summary>
    ''' One log that ReadSmartData reads after the directory. The two thresholds bound the accepted
    ''' sector count, and Decoder turns the read bytes into child nodes.
    ''' </summary>
    Private NotInheritable Class AttributeDefinition
        Friend ReadOnly AttributeId As Int32
        Friend ReadOnly AttributeName As String
        Friend ReadOnly WarningThreshold As Int32
        Friend ReadOnly CriticalThreshold As Int32
        Friend ReadOnly Reserved As Int32
        ''' <summary>
        ''' Called by ReadSmartData inside a Try block, so an exception it throws becomes an error
        ''' child rather than stopping the loop.
        ''' </summary>
        Friend ReadOnly Decoder As FieldDecoder

        Public Sub New(ByVal attributeId As Int32, ByVal attributeName As String, ByVal warningThreshold As Int32, ByVal criticalThreshold As Int32, ByVal reserved As Int32, ByVal decoder As FieldDecoder)
            Me.AttributeId = attributeId
            Me.AttributeName = attributeName
            Me.WarningThreshold = warningThreshold
            Me.CriticalThreshold = criticalThreshold
            Me.Reserved = reserved
            Me.Decoder = decoder
        End Sub
    End Class
End Class
