' Classifies one archived file as Good, Bad, UnknownExtension or MissingBtrfsChunk, reusing a
' status the folder already holds and otherwise reading the file's bytes. CheckItem is the entry
' point. It filters on the name's extension and tries a stored-CRC check first. It then hands the
' file to the extension registry or to one of the nested RIFF, JPEG, GIF, MP3 or PNG checkers. The
' nested checkers read through folder.ReadData into pooled buffers released in Finally blocks, or
' through a StripeReader disposed the same way. Per-extension good/bad tallies and counts of
' unrecognised extensions are shared across calls, and all of CheckItem runs under one shared
' lock.
Imports System.IO
Imports System.Text
Imports System.Windows.Media
Imports Views

Friend NotInheritable Class MediaFileChecker

    ''' <summary>
    ''' The numeric values double as indexes into TypeLabels and HighlightColors, so reordering
    ''' members would mislabel and miscolour results.
    ''' </summary>
    Friend Enum CheckResult As Byte
        NotTested = 0
        UnknownExtension
        Good
        Bad
        MissingBtrfsChunk
        ''' <summary>
        ''' Length is 5, the number of members before it and the size of both lookup arrays below.
        ''' </summary>
        Length
    End Enum

    ''' <summary>
    ''' Indexed by CheckResult, so entry 2 is the label for Good and entry 4 for MissingBtrfsChunk.
    ''' </summary>
    Friend Shared TypeLabels() As String = {"NotTested", "UnknownExtension", "Good", "Bad", "MissingBtrfsChunk"}
    Friend Shared HighlightColors() As Color = {Colors.Gray, Colors.Black, Colors.DarkGreen, Colors.DarkRed, Colors.DarkMagenta}

    ''' <summary>
    ''' Counts how often each unhandled extension was seen; updated only in CheckItem's fallback
    ''' case.
    ''' </summary>
    Private Shared UnknownExtensionCounts As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
    ''' <summary>
    ''' One FileTally per checked extension, created on that extension's first Good or Bad outcome
    ''' and then reused.
    ''' </summary>
    Private Shared TalliesByExtension As Dictionary(Of String, FileTally) = New Dictionary(Of String, FileTally)
    ''' <summary>
    ''' Object that CheckItem holds for its whole body, so two checks never run at the same time and
    ''' the shared dictionaries are only changed by one thread.
    ''' </summary>
    Private Shared SyncHandle As SizeFormatter.LockHandle = New SizeFormatter.LockHandle()

    ''' <summary>
    ''' Running good/bad counts for one extension, comparable by total.
    ''' </summary>
    Private NotInheritable Class FileTally
        Implements IComparable(Of FileTally)

        Friend Extension As String
        Friend GoodCount As Long
        Friend BadCount As Long

        Friend Function Total() As Long
            Return GoodCount + BadCount
        End Function

        ''' <summary>
        ''' Negated so that sorting puts the largest totals first: totals 5 and 3 give -(1) = -1, so
        ''' the tally with 5 sorts ahead.
        ''' </summary>
        Public Function CompareTo(other As FileTally) As Integer Implements IComparable(Of FileTally).CompareTo
            Return -Total().CompareTo(other.Total())
        End Function
    End Class

    ''' <summary>
    ''' Returns the folder's recorded status when it has one; otherwise it decides from the name
    ''' whether the file is checkable and picks a validator from folder.GetExtension(). Every format
    ''' path except GIF first accepts a file whose stored CRC matches. Only validator outcomes of
    ''' Good or Bad are added to the per-extension tallies. Early returns (recorded status, CRC
    ''' match, GIF, unknown type) leave the tallies untouched.
    ''' </summary>
    Friend Shared Function CheckItem(folder As ArchiveFolder, device As StorageDevice, index As Integer) As CheckResult
        Dim extension As String
        SyncLock SyncHandle
            ' A recorded Good, Bad or MissingBtrfsChunk status ends the check without reading any
            ' data; any other status falls through to a real check.
            Select Case folder.GetCheckStatus(device, index)
                Case StorageDevice.ItemStatus.Good : Return CheckResult.Good
                Case StorageDevice.ItemStatus.Bad : Return CheckResult.Bad
                Case StorageDevice.ItemStatus.MissingBtrfsChunk : Return CheckResult.MissingBtrfsChunk
            End Select

            ' ForceCheck overrides the name test. A name starting with "?" is treated as unknown.
            ' Otherwise the upper-cased extension without its dot must be in SupportedExtensions.
            Dim isKnown As Boolean = False
            Dim fileExtension As String = Nothing
            Try
                If folder.ForceCheck() Then
                    isKnown = True
                ElseIf folder.GetName().Substring(0, 1) = "?" Then
                    isKnown = False
                Else
                    fileExtension = Path.GetExtension(folder.GetName()).TrimStart("."c).ToUpperInvariant()
                    isKnown = SupportedExtensions.Contains(fileExtension)
                End If
            Catch ex As ArgumentException
                isKnown = False
            End Try

            If Not isKnown Then Return CheckResult.UnknownExtension

            ' The validator is chosen from folder.GetExtension(), not from the name-derived
            ' extension tested above; both are upper-cased so the case labels match.
            extension = folder.GetExtension().ToUpperInvariant()
            Dim result As CheckResult = CheckResult.UnknownExtension
            ' Registered extensions take precedence over the built-in cases below, even for an
            ' extension such as PNG that also has a built-in checker.
            If ExtensionRegistry.Extensions.Contains(extension) Then
                If HashChecker.ValidateHashedFile(folder, device, index) = CheckResult.Good Then
                    Return CheckResult.Good
                End If

                result = ExtensionRegistry.CheckFile(folder, device, index, Nothing, True)
            Else
                Select Case extension
                    Case "AVI", "WAV"
                        If HashChecker.ValidateHashedFile(folder, device, index) = CheckResult.Good Then
                            Return CheckResult.Good
                        End If

                        result = RiffChecker.ValidateRiff(folder, device, index)

                    Case "JPG", "JPEG", "JPE"
                        If HashChecker.ValidateHashedFile(folder, device, index) = CheckResult.Good Then
                            Return CheckResult.Good
                        End If

                        result = JpegChecker.CheckJpeg(folder, device, index)

                    Case "GIF"
                        If HashChecker.ValidateHashedFile(folder, device, index) = CheckResult.Good Then
                            Return CheckResult.Good
                        End If

                        ' A GIF is Good only if the scanned end of its data lands exactly on the
                        ' entry's size; it returns directly, so GIF outcomes are never tallied.
                        If GifScanner.FindGifEnd(folder, device, index, Nothing, 0, 0) = folder.GetEntry(index).GetSize() Then
                            Return CheckResult.Good
                        End If

                        Return CheckResult.Bad

                    Case "MP3"
                        If HashChecker.ValidateHashedFile(folder, device, index) = CheckResult.Good Then
                            Return CheckResult.Good
                        End If

                        result = Mp3Scanner.ScanFrames(folder, device, index)

                    Case "PNG"
                        If HashChecker.ValidateHashedFile(folder, device, index) = CheckResult.Good Then
                            Return CheckResult.Good
                        End If

                        result = PngChecker.ValidatePng(folder, device, index)

                    ' Extensions with no checker are counted here, after trimming, unless blank or
                    ' listed in IgnoredExtensions.
                    Case Else
                        Dim key As String = extension
                        key = key.Trim()
                        If Not String.IsNullOrEmpty(key) AndAlso Not IgnoredExtensions.Contains(key) Then
                            SyncLock UnknownExtensionCounts
                                Dim count As Integer = 0
                                If Not UnknownExtensionCounts.TryGetValue(key, count) Then count = 0
                                count += 1
                                UnknownExtensionCounts(key) = count
                            End SyncLock
                        End If

                        Return CheckResult.UnknownExtension
                End Select
            End If

            Dim tallyKey As String = extension
            Dim outcome As CheckResult = result
            Dim tally As FileTally = Nothing

            ' At this point result comes from a validator. Only Good and Bad reach the tally;
            ' anything else, such as UnknownExtension from the registry, is returned uncounted.
            If outcome = CheckResult.Good OrElse outcome = CheckResult.Bad Then
                If Not TalliesByExtension.TryGetValue(tallyKey, tally) Then
                    tally = New FileTally() : tally.Extension = tallyKey : TalliesByExtension.Add(tallyKey, tally)
                End If

                Select Case outcome
                    Case CheckResult.Good : tally.GoodCount += 1
                    Case CheckResult.Bad : tally.BadCount += 1
                    Case CheckResult.MissingBtrfsChunk : tally.BadCount += 1
                    Case Else : Throw New Helpers.EngineException()
                End Select
            End If

            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' Starts with the built-in extensions; the shared constructor adds every registered extension,
    ''' so the name test in CheckItem accepts them too.
    ''' </summary>
    Friend Shared SupportedExtensions As HashSet(Of String) = New HashSet(Of String) From {"AVI", "WAV", "JPG", "JPEG", "JPE", "GIF", "MP3", "PNG"}

    ''' <summary>
    ''' Asks the script host's dispatcher to run the named script "ObtainFileSystemSettings" from
    ''' the host's resource stream, with no argument.
    ''' </summary>
    Friend Shared Sub LogStatusOne()
        ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "ObtainFileSystemSettings", Nothing)
    End Sub

    ''' <summary>
    ''' Extensions that CheckItem leaves out of UnknownExtensionCounts.
    ''' </summary>
    Private Shared IgnoredExtensions() As String = {"0", "1"}

    ''' <summary>
    ''' Runs after the shared field initialisers, so SupportedExtensions already holds the built-in
    ''' entries when registered ones are merged in; HashSet.Add ignores duplicates.
    ''' </summary>
    Shared Sub New()
        For Each registered As String In ExtensionRegistry.Extensions
            SupportedExtensions.Add(registered)
        Next
    End Sub

    ''' <summary>
    ''' Walks an MP3 file frame by frame, accepting leading or trailing tag blocks, and requires the
    ''' last frame to end exactly at the file's end.
    ''' </summary>
    Private NotInheritable Class Mp3Scanner
        ''' <summary>
        ''' Bitrates in kbit/s. The row is the header's 4-bit bitrate index, and the column is
        ''' picked in GetFrameSize from version and layer. Rows 0 and 15 are zero, and those indexes
        ''' are rejected before lookup.
        ''' </summary>
        Private Shared BitrateTable(,) As Long =
        {
            {0, 0, 0, 0, 0},
            {32, 32, 32, 32, 8},
            {64, 48, 40, 48, 16},
            {96, 56, 48, 56, 24},
            {128, 64, 56, 64, 32},
            {160, 80, 64, 80, 40},
            {192, 96, 80, 96, 48},
            {224, 112, 96, 112, 56},
            {256, 128, 112, 128, 64},
            {288, 160, 128, 144, 80},
            {320, 192, 160, 160, 96},
            {352, 224, 192, 176, 112},
            {384, 256, 224, 192, 128},
            {416, 320, 256, 224, 144},
            {448, 384, 320, 256, 160},
            {0, 0, 0, 0, 0}
        }

        ''' <summary>
        ''' Decodes a 4-byte big-endian MPEG audio frame header at offset and returns the frame
        ''' length in bytes, or 0 for any invalid or reserved field. ScanFrames treats 0 as a bad
        ''' file.
        ''' </summary>
        Private Shared Function GetFrameSize(buffer As Byte(), offset As Integer) As Long
            Dim header As UInteger = CUInt(buffer(offset)) << 24 Or CUInt(buffer(offset + 1)) << 16 Or CUInt(buffer(offset + 2)) << 8 Or CUInt(buffer(offset + 3))
            Dim padding As UInteger = (header And (1UI << 9)) >> 9
            Dim sampleRateIndex As UInteger = (header And (3UI << 10)) >> 10
            Dim bitrateIndex As UInteger = (header And (&HFUI << 12)) >> 12
            Dim layerBits As UInteger = (header And (3UI << 17)) >> 17
            Dim versionBits As UInteger = (header And (3UI << 19)) >> 19
            ' The top 11 bits are the frame sync and must all be set.
            If ((header And (&H7FFUI << 21)) >> 21) <> &H7FFUI Then Return 0

            Dim version As MpegVersionGroup
            ' Version bits 3 are version 1; bits 2 and 0 share the second bitrate group and differ
            ' only in sample rate below; bits 1 are reserved.
            Select Case versionBits
                Case 0UI, 2UI : version = MpegVersionGroup.Mpeg2
                Case 3UI : version = MpegVersionGroup.Mpeg1
                Case Else : Return 0
            End Select

            Dim layer As Mp3Layer
            ' The layer field counts down: bits 1 mean layer III and bits 3 mean layer I; bits 0
            ' are reserved.
            Select Case layerBits
                Case 1UI : layer = Mp3Layer.Layer3
                Case 2UI : layer = Mp3Layer.Layer2
                Case 3UI : layer = Mp3Layer.Layer1
                Case Else : Return 0
            End Select

            ' Index 0 (free format) and 15 are rejected because no frame size can be computed from
            ' them.
            If bitrateIndex = &HFUI OrElse bitrateIndex = 0UI Then Return 0
            If sampleRateIndex = 3UI Then Return 0
            Dim column As Integer = -1
            If version = MpegVersionGroup.Mpeg1 Then
                Select Case layer
                    Case Mp3Layer.Layer1 : column = 0
                    Case Mp3Layer.Layer2 : column = 1
                    Case Mp3Layer.Layer3 : column = 2
                End Select
            ElseIf version = MpegVersionGroup.Mpeg2 Then
                Select Case layer
                    Case Mp3Layer.Layer1 : column = 3
                    Case Mp3Layer.Layer2, Mp3Layer.Layer3 : column = 4
                End Select
            Else
                Return 0
            End If

            If column < 0 Then Return 0
            Dim bitrate As Long = BitrateTable(CInt(bitrateIndex), column)
            If bitrate = 0 Then Return 0
            bitrate = bitrate * 1000
            Dim sampleRate As Long
            ' Version bits 0 give half the rates of version bits 2, which give half those of
            ' version 1; for example index 1 gives 48000, 24000 or 12000 Hz.
            Select Case sampleRateIndex
                Case 0UI
                    Select Case versionBits
                        Case 3UI : sampleRate = 44100
                        Case 2UI : sampleRate = 22050
                        Case 0UI : sampleRate = 11025
                        Case Else : Return 0
                    End Select
                Case 1UI
                    Select Case versionBits
                        Case 3UI : sampleRate = 48000
                        Case 2UI : sampleRate = 24000
                        Case 0UI : sampleRate = 12000
                        Case Else : Return 0
                    End Select
                Case 2UI
                    Select Case versionBits
                        Case 3UI : sampleRate = 32000
                        Case 2UI : sampleRate = 16000
                        Case 0UI : sampleRate = 8000
                        Case Else : Return 0
                    End Select
                Case Else : Return 0
            End Select

            Dim samplesPerFrame As Long = 0
            Select Case versionBits
                Case 3UI
                    Select Case layer
                        Case Mp3Layer.Layer1 : samplesPerFrame = 384
                        Case Mp3Layer.Layer2, Mp3Layer.Layer3 : samplesPerFrame = 1152
                    End Select
                Case 0UI, 2UI
                    Select Case layer
                        Case Mp3Layer.Layer1 : samplesPerFrame = 384
                        Case Mp3Layer.Layer2 : samplesPerFrame = 1152
                        Case Mp3Layer.Layer3 : samplesPerFrame = 576
                    End Select
            End Select

            If samplesPerFrame = 0 Then Return 0
            Dim paddingSize As Long = 0
            ' A set padding bit adds one slot: 4 bytes for layer I, 1 byte for the other layers.
            If padding > 0 Then
                If layer = Mp3Layer.Layer1 Then
                    paddingSize = 4
                Else
                    paddingSize = 1
                End If
            End If

            ' Example: version 1, layer III, 128 kbit/s at 44100 Hz gives 128000 / 8 * 1152 /
            ' 44100 = 417.96, which is cut to 417 bytes, or 418 with padding.
            Return CLng(Math.Floor(bitrate / 8 * samplesPerFrame / sampleRate)) + paddingSize
        End Function

        ''' <summary>
        ''' Files under 32 bytes are Bad. The scan is Good only when the frame walk lands exactly on
        ''' the file size; overshooting it, a short tail or an unparseable header makes the file
        ''' Bad.
        ''' </summary>
        Friend Shared Function ScanFrames(folder As ArchiveFolder, device As StorageDevice, index As Integer) As CheckResult
            Dim entry As FileEntry = folder.GetEntry(index)
            If entry.GetSize() < 32 Then Return CheckResult.Bad
            ' Rents a 128 KiB window; position is relative to blockStart, the file offset of the
            ' bytes currently in buffer.
            Dim buffer As Byte() = BufferPool.RentBuffer(131072)
            Dim blockStart As Long
            Dim position As Long
            Dim blockLength As Long
            Try
                blockStart = 0
                position = 0
                blockLength = 0

                While True
                    ' The window is refilled when fewer than 16 bytes remain, or when a frame
                    ' jumped past it. The refill moves blockStart forward by position, so frames
                    ' spanning the window need no special handling.
                    If (position + 16) > blockLength Then
                        blockStart += position
                        position = 0
                        ' Example: a 1000-byte file whose walk reaches 1000 gives length 0 and
                        ' Good; reaching 1002 gives -2 and Bad; reaching 990 reloads the last 10
                        ' bytes and goes on.
                        blockLength = Math.Min(131072L, entry.GetSize() - blockStart)
                        If blockLength < 0 Then Return CheckResult.Bad
                        If blockLength = 0 Then Return CheckResult.Good
                        If blockLength < 3 Then Return CheckResult.Bad
                        folder.ReadData(device, blockStart, blockLength, buffer, 0, index)
                    End If

                    Dim first As Byte = buffer(CInt(position + 0))
                    Dim second As Byte = buffer(CInt(position + 1))
                    Dim third As Byte = buffer(CInt(position + 2))
                    Dim frameSize As Long

                    ' A three-byte signature starts a tag whose 10-byte header ends in four bytes
                    ' that each contribute 7 bits of size. Bytes 0, 0, 2, 1 give 10 + 2 * 128 + 1
                    ' = 267 bytes to skip.
                    If first = 73 AndAlso second = 68 AndAlso third = 51 Then
                        frameSize = 10

                        Dim size0 As Long = buffer(CInt(position + 6))
                        Dim size1 As Long = buffer(CInt(position + 7))
                        Dim size2 As Long = buffer(CInt(position + 8))
                        Dim size3 As Long = buffer(CInt(position + 9))

                        frameSize += size0 * 2 ^ 21
                        frameSize += size1 * 2 ^ 14
                        frameSize += size2 * 2 ^ 7
                        frameSize += CDbl(size3)
                    ElseIf first = 84 AndAlso second = 65 AndAlso third = 71 Then
                        frameSize = 128
                    Else
                        frameSize = GetFrameSize(buffer, CInt(position))
                    End If

                    ' This also catches GetFrameSize returning 0, so the scan never stalls.
                    If frameSize <= 4 Then Return CheckResult.Bad
                    position += frameSize
                End While
            Finally
                BufferPool.ReturnBuffer(buffer)
            End Try
        End Function

        Private Enum Mp3Layer
            Layer1 = 0
            Layer2 = 1
            Layer3 = 2
        End Enum

        Private Enum MpegVersionGroup
            Mpeg1 = 0
            Mpeg2 = 1
        End Enum
    End Class

    ''' <summary>
    ''' Validates a PNG by its 8-byte signature and a chain of chunks, each with a correct CRC. The
    ''' file must end exactly after a zero-length chunk of one particular type.
    ''' </summary>
    Private NotInheritable Class PngChecker
        Private Shared CrcTable() As UInteger

        ''' <summary>
        ''' Builds the 256-entry lookup table for the reflected CRC-32 used by PNG chunk checksums,
        ''' once per process.
        ''' </summary>
        Shared Sub New()
            CrcTable = New UInteger(255) {}
            For n As UInteger = 0UI To 255UI
                Dim c As UInteger = n
                For k As Integer = 0 To 7
                    If (c And 1UL) <> 0UL Then
                        c = &HEDB88320UI Xor c >> 1
                    Else
                        c >>= 1
                    End If
                Next
                CrcTable(CInt(n)) = c
            Next
        End Sub

        ''' <summary>
        ''' Files under 32 bytes are Bad. After the signature, position always points at the next
        ''' chunk's length field. Any wrong signature byte, a first chunk of the wrong type, more
        ''' than 1000 chunks, a length over 16 MiB or a CRC mismatch makes the file Bad.
        ''' </summary>
        Friend Shared Function ValidatePng(folder As ArchiveFolder, device As StorageDevice, index As Integer) As CheckResult
            Dim chunkLength As Long = 0
            Dim reader As StripeReader
            Dim position As ULong = 8UL
            Dim chunkCount As Integer = 0
            Dim chunkType As UInteger = 0UI

            ' The StripeReader serves single bytes and 32-bit reads at file offsets through an 8
            ' KiB buffer.
            reader = New StripeReader("png", device, folder, index, 8192)

            Try
                Dim entry As FileEntry = folder.GetEntry(index)
                If entry.GetSize() < 32 Then
                    Return CheckResult.Bad
                End If

                ' The eight signature bytes are checked one by one; the first mismatch ends the
                ' check.
                If reader(0) <> 137 Then
                    Return CheckResult.Bad
                End If

                If reader(1) <> 80 Then
                    Return CheckResult.Bad
                End If

                If reader(2) <> 78 Then
                    Return CheckResult.Bad
                End If

                If reader(3) <> 71 Then
                    Return CheckResult.Bad
                End If

                If reader(4) <> 13 Then
                    Return CheckResult.Bad
                End If

                If reader(5) <> 10 Then
                    Return CheckResult.Bad
                End If

                If reader(6) <> 26 Then
                    Return CheckResult.Bad
                End If

                If reader(7) <> 10 Then
                    Return CheckResult.Bad
                End If

                While True
                    ' Uses the previous chunk's type and length: the file is Good only if that
                    ' chunk was the expected zero-length final type and it ended exactly at the
                    ' file's end. chunkType starts at 0, so the first pass cannot succeed.
                    If position = entry.GetSize() AndAlso chunkType = 1145980233UI AndAlso chunkLength = 0 Then
                        ' The PNG file is squeaky clean
                        Return CheckResult.Good
                    End If

                    If position + 8 > entry.GetSize() Then
                        Return CheckResult.Bad
                    End If

                    ' The length is big-endian as stored, while the type is read little-endian, so
                    ' the type constants compared below are the four type bytes in little-endian
                    ' order.
                    chunkLength = reader.ReadUInt32BigEndian(CLng(position + 0))
                    chunkType = reader.ReadUInt32LittleEndian(CLng(position + 4))
                    ' Only the first chunk's type is constrained.
                    If chunkCount = 0 AndAlso chunkType <> 1380206665UI Then
                        Return CheckResult.Bad
                    End If

                    chunkCount += 1
                    If chunkCount > 1000 Then
                        Return CheckResult.Bad
                    End If

                    If chunkLength > 16777216 Then
                        Return CheckResult.Bad
                    End If

                    ' The CRC covers the 4 type bytes plus the data, and the stored CRC follows
                    ' the data. For a 13-byte chunk at 8 the CRC covers 12..28, the stored value
                    ' is at 29..32, and the next chunk starts at 33.
                    Dim crcLength As Long = chunkLength + 4
                    Dim storedCrc As UInteger = reader.ReadUInt32BigEndian(CLng(position + 8 + chunkLength))
                    If ComputeCrc(reader, CLng(position + 4), CInt(crcLength)) <> storedCrc Then
                        Return CheckResult.Bad
                    End If

                    position = CULng(position + 12 + chunkLength)
                End While
            Finally
                CType(reader, IDisposable).Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Table-driven CRC-32 over length bytes from start: starts from all ones, feeds one byte
        ''' per table lookup and inverts the result.
        ''' </summary>
        Private Shared Function ComputeCrc(reader As StripeReader, start As Long, length As Integer) As UInteger
            Dim crc As UInteger = UInteger.MaxValue
            For i As Integer = 0 To length - 1
                Dim tableIndex As Integer = CInt((crc Xor reader(start + i)) And 255UL)
                crc = CrcTable(tableIndex) Xor (crc >> 8)
            Next
            Return crc Xor UInteger.MaxValue
        End Function
    End Class

    Private NotInheritable Class JpegChecker
        ''' <summary>
        ''' The marker bytes that may follow a 255 byte as a segment marker; any other value fails
        ''' the structural check.
        ''' </summary>
        Private Shared ValidMarkers As HashSet(Of Byte) = New HashSet(Of Byte)(New Byte() {0, 1, 81, 82, 83, 85, 87, 88, 92, 93, 94, 95, 96, 97, 99, 100, 101, 102, 103, 104, 105, 144, 145, 146, 147, 148, 194, 195, 196, 197, 198, 199, 200, 201, 202, 203, 204, 205, 206, 207, 208, 209, 210, 211, 212, 213, 214, 215, 216, 217, 218, 219, 220, 221, 222, 223, 224, 225, 226, 227, 228, 229, 230, 231, 232, 233, 234, 235, 236, 237, 238, 239, 240, 241, 242, 243, 244, 245, 246, 247, 248, 249, 250, 251, 252, 253, 254})

        ''' <summary>
        ''' Structural JPEG walk over data(0 until length): start marker, then marker segments, then
        ''' scan data, then an end marker that must sit exactly at length - 2. Any out-of-range read
        ''' throws and is caught, so a truncated buffer simply returns False.
        ''' </summary>
        Friend Shared Function IsValidJpeg(data As Byte(), length As Long) As Boolean
            Dim position As Integer
            Try
                position = 2
                Dim marker As Byte
                Dim segmentCount As Integer = 0
                ' The file must open with 255, 216; the walk then starts at offset 2.
                If data(0) <> 255 OrElse data(1) <> 216 Then
                    Return False
                End If

                Dim progressive As Boolean = False
                While True
                    If position >= length Then
                        Return False
                    End If

                    If segmentCount > 1000 Then
                        Return False
                    End If

                    If data(position) <> 255 Then
                        Return False
                    End If

                    marker = data(position + 1)
                    ' A 255 after 255 is fill; the walk advances one byte and reads the marker
                    ' again.
                    If marker = 255 Then
                        position += 1
                    Else
                        If Not ValidMarkers.Contains(marker) Then
                            Return False
                        End If

                        If marker = 194 Then
                            progressive = True
                        End If

                        ' The segment length is big-endian. The value read in machine order has
                        ' its two bytes swapped to rebuild it. Read as Int16, lengths of 32768 and
                        ' above turn negative and fail the check below.
                        Dim raw As Short = BitConverter.ToInt16(data, position + 2)
                        Dim rawBytes As Byte() = BitConverter.GetBytes(raw)
                        Dim segmentLength As Integer = BitConverter.ToInt16(New Byte() {rawBytes(1), rawBytes(0)}, 0)
                        If segmentLength < 2 Then
                            Return False
                        End If

                        ' The length counts its own two bytes but not the marker, hence + 2: at p,
                        ' bytes 255, 224, 0, 16 move the walk to p + 18.
                        position += segmentLength + 2
                        segmentCount += 1
                        ' After a 218 segment the scan data is skipped. Other bytes, 255 followed
                        ' by 0 or 255, and 255 followed by 208 to 215 are passed over. The first
                        ' other 255-prefixed marker stops the skip.
                        If marker = 218 Then
                            While position < length
                                If data(position) <> 255 Then
                                    position += 1
                                ElseIf data(position + 1) = 255 OrElse data(position + 1) = 0 Then
                                    position += 2
                                Else
                                    If data(position + 1) < 208 OrElse data(position + 1) > 215 Then
                                        Exit While
                                    End If

                                    position += 2
                                End If
                            End While

                            ' A baseline image ends its walk at the first marker after scan data.
                            ' A progressive one goes back to segment parsing only if that marker
                            ' is 196 or 218, so further scans are checked too.
                            If Not progressive OrElse data(position + 0) <> 255 Then
                                Exit While
                            End If

                            Dim nextMarker As Byte = data(position + 1)
                            If nextMarker <> 196 AndAlso nextMarker <> 218 Then
                                Exit While
                            End If
                        End If
                    End If
                End While

                ' The walk must stop on 255, 217; otherwise the marker found there is logged.
                If data(position + 0) <> 255 OrElse data(position + 1) <> 217 Then
                    Dim foundMarker As UShort = (CUShort(data(position)) << 8) Or CUShort(data(position + 1))
                    TraceLog.WriteToFile("JPEG end marker missing at {0}: {1} (progressive: {2})", position, foundMarker, progressive, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return False
                End If

                ' Trailing bytes after the end marker also make the file invalid.
                If position + 2 <> length Then
                    TraceLog.WriteToFile("JPEG data ends early at {0}", position, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return False
                End If

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Files under 32 bytes are Bad. Otherwise the file is Good if either the JPEG codec can
        ''' decode it in validate mode or the structural walk in IsValidJpeg accepts it.
        ''' </summary>
        Friend Shared Function CheckJpeg(folder As ArchiveFolder, device As StorageDevice, index As Integer) As CheckResult
            Dim entry As FileEntry = folder.GetEntry(index)
            If entry.GetSize() < 32 Then
                Return CheckResult.Bad
            End If

            ' At most 128 MiB is loaded; both checks see only those bytes and that length.
            Dim length As Long = Math.Min(entry.GetSize(), 134217728L)
            Dim buffer As Byte() = BufferPool.RentBuffer(CInt(length))
            Try
                folder.ReadData(device, 0, length, buffer, 0, index)

                Dim codec As CodecBase = CodecBase.Create(Codecs.CodecKind.Jpeg)
                codec.Decode(buffer, 0, Nothing, length, False, CodecBase.DecodeFlags.Validate)
                If codec.IsDecodable() Then
                    Return CheckResult.Good
                End If

                If IsValidJpeg(buffer, length) Then
                    Return CheckResult.Good
                End If

                Return CheckResult.Bad
            Finally
                BufferPool.ReturnBuffer(buffer)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Walks a RIFF file's chunk list through a 512 KiB window. It checks the container size, that
    ''' chunk sizes are nonzero and that chunk ids use only letters, digits, underscore and space.
    ''' </summary>
    Private NotInheritable Class RiffChecker
        ''' <summary>
        ''' LIST chunks of these types are skipped whole instead of being entered.
        ''' </summary>
        Private Shared SkippedListTypes As String() = {"INFO"}

        ''' <summary>
        ''' Files under 32 bytes are Bad. The walk starts at 12, after the four-byte tag, the 32-bit
        ''' size and the form type. The result is Good when the walk ends at the file size, at the
        ''' declared container end, or where the last chunk's unpadded data ends.
        ''' </summary>
        Friend Shared Function ValidateRiff(folder As ArchiveFolder, device As StorageDevice, index As Integer) As CheckResult
            Dim acceptAll As Boolean = False
            Dim position As Long
            Dim buffer As Byte()
            Dim blockStart As Long
            Dim chunkSize As Long

            Dim entry As FileEntry = folder.GetEntry(index)
            If entry.GetSize() < 32 Then
                Return CheckResult.Bad
            End If

            buffer = BufferPool.RentBuffer(524288)
            blockStart = 0
            Dim i As Integer
            Dim riffEnd As Long
            Dim fourCC As String
            ' blockEnd is the file offset just past the bytes held in buffer.
            Dim blockEnd As Long = blockStart + 524288
            Try
                position = 12
                folder.ReadData(device, blockStart, 524288, buffer, 0, index)
                ' The four header tag bytes are checked one at a time.
                If buffer(0) <> 82 Then
                    Return CheckResult.Bad
                End If

                If buffer(1) <> 73 Then
                    Return CheckResult.Bad
                End If

                If buffer(2) <> 70 Then
                    Return CheckResult.Bad
                End If

                If buffer(3) <> 70 Then
                    Return CheckResult.Bad
                End If

                ' The little-endian size excludes the tag and the size field, hence + 8; a
                ' container claiming more bytes than the file holds is Bad.
                riffEnd = BitConverter.ToUInt32(buffer, 4) + 8L
                If riffEnd > entry.GetSize() Then
                    Return CheckResult.Bad
                End If

                Dim chunkEnd As Long = 12
                While position < entry.GetSize() AndAlso position < riffEnd
                    ' Refills when a 12-byte chunk header might cross the window. A negative
                    ' difference, after a chunk was skipped past the window, also triggers the
                    ' refill, which starts the window at position.
                    If (blockEnd - position) < 12 Then
                        blockStart = position
                        blockEnd = blockStart + 524288
                        folder.ReadData(device, blockStart, 524288, buffer, 0, index)
                    End If

                    fourCC = Encoding.ASCII.GetString(buffer, CInt(position - blockStart + 0), 4)
                    chunkSize = BitConverter.ToUInt32(buffer, CInt(position - blockStart + 4))
                    ' A zero size would leave position stuck on the same chunk header, so it fails
                    ' the file at once.
                    If chunkSize = 0 Then
                        Return CheckResult.Bad
                    End If

                    ' chunkEnd keeps the end before alignment; the aligned size is what moves
                    ' position.
                    chunkEnd = position + 8 + chunkSize
                    chunkSize = SizeFormatter.AlignUp(chunkSize, 2)

                    For i = 0 To 3
                        If Not (acceptAll Or Char.IsLetterOrDigit(fourCC(i)) Or fourCC(i) = "_" Or fourCC(i) = " ") Then
                            Return CheckResult.Bad
                        End If
                    Next

                    ' Entering a LIST steps 12 bytes (header plus list type) so its subchunks are
                    ' walked as if top-level.
                    If fourCC = "LIST" Then
                        Dim listType As String = Encoding.ASCII.GetString(buffer, CInt(position - blockStart + 8), 4)

                        If SkippedListTypes.Contains(listType) Then
                            position += 8 + chunkSize
                        Else
                            position += 12
                        End If
                    Else
                        position += 8 + chunkSize
                    End If
                End While

                ' Example: a 1001-byte file whose last chunk has odd data ending at 1001 ends the
                ' walk at 1002, but chunkEnd equals the size, so the file is still Good.
                If position <> entry.GetSize() AndAlso chunkEnd <> entry.GetSize() AndAlso position <> riffEnd Then
                    Return CheckResult.Bad
                End If

                Return CheckResult.Good
            Finally
                BufferPool.ReturnBuffer(buffer)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Accepts a file that carries its own CRC-32 in its first four bytes, followed by a fixed
    ''' 4-byte marker value.
    ''' </summary>
    Private NotInheritable Class HashChecker
        ''' <summary>
        ''' Files under 9 bytes are Bad. A missing marker or a CRC mismatch also returns Bad, and
        ''' CheckItem then falls through to the format checker.
        ''' </summary>
        Friend Shared Function ValidateHashedFile(folder As ArchiveFolder, device As StorageDevice, index As Integer) As CheckResult
            Dim buffer As Byte()
            Dim remaining As Long
            Dim chunkLength As Long
            Dim crc As Helpers.Crc32Algorithm
            Dim offset As Long

            Dim entry As FileEntry = folder.GetEntry(index)
            If entry.GetSize() < 9 Then Return CheckResult.Bad

            buffer = BufferPool.RentBuffer(131072)
            Array.Clear(buffer, 0, 131072)
            Try
                ' The stored CRC is the little-endian value of bytes 0..3, and the marker is the
                ' value of bytes 4..7.
                folder.ReadData(device, 0, 8, buffer, 0, index)

                Dim storedCrc As UInteger = BitConverter.ToUInt32(buffer, 0)
                If BitConverter.ToUInt32(buffer, 4) <> 808665424UI Then
                    Return CheckResult.Bad
                End If

                crc = New Helpers.Crc32Algorithm()
                ' The checksum covers everything from offset 4 to the end, marker included, read
                ' in 128 KiB pieces.
                offset = 4
                remaining = entry.GetSize() - 4

                While remaining > 0
                    chunkLength = Math.Min(131072L, remaining)
                    folder.ReadData(device, offset, chunkLength, buffer, 0, index)
                    crc.TransformBlock(buffer, 0, CInt(chunkLength), Nothing, 0)
                    offset += chunkLength
                    remaining -= chunkLength
                End While

                crc.TransformFinalBlock(buffer, 0, 0)

                ' The computed hash bytes are read as a little-endian value and compared to the
                ' stored one.
                If storedCrc = BitConverter.ToUInt32(crc.Hash, 0) Then
                    Return CheckResult.Good
                End If

                Return CheckResult.Bad
            Finally
                BufferPool.ReturnBuffer(buffer)
            End Try
        End Function
    End Class

End Class
