' The parts of the ReFS stage (RefsScanner.vb) that its code uses and does not hold: the members
' that rebuild a saved scan, the row flags, the file version, the volume's write and attach
' members, and the loading of a band that no object-table row has mapped yet.

Partial Friend NotInheritable Class RefsScanner

    Friend Overrides Function GetRootContainer() As Views.FolderNode
        Return New ObjectNode(New VolumeContext(Me, VolumeVersion.V1, Long.MinValue))
    End Function

    Friend Overrides Function GetLeafItem() As Views.ArchiveFolder
        Return New ObjectBinding(Me)
    End Function

    Friend Overrides Function GetItemInfo(folder As Views.ArchiveFolder) As Views.FileEntry
        Return New ProxyWrapper(folder)
    End Function

    ''' <summary>
    ''' After the tree, each volume's key, its block-size votes and its band rows, so that the
    ''' files of a reopened scan read as before.
    ''' </summary>
    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
        BinaryIo.Output.Write(BitConverter.GetBytes(contextMap.Count), 0, 4)
        For Each pair As KeyValuePair(Of TableKey, VolumeContext) In contextMap
            BinaryIo.Output.Write(BitConverter.GetBytes(CULng(pair.Key.contextKind)), 0, 8)
            BinaryIo.Output.Write(BitConverter.GetBytes(pair.Key.offset), 0, 8)
            pair.Value.extentTable.SaveEntries()
            Dim rows As New List(Of Byte)
            pair.Value.recordMap.ForEach(Sub(band As Long, record As NodeRecord, version As ULong)
                                             rows.AddRange(BitConverter.GetBytes(band))
                                             rows.AddRange(BitConverter.GetBytes(record.extentStart))
                                             rows.AddRange(BitConverter.GetBytes(record.extentCount))
                                             rows.AddRange(BitConverter.GetBytes(version))
                                         End Sub)
            BinaryIo.Output.Write(BitConverter.GetBytes(rows.Count \ 32), 0, 4)
            BinaryIo.Output.Write(rows.ToArray(), 0, rows.Count)
        Next
    End Sub

    Friend Overrides Sub ReadHeader()
        MyBase.ReadHeader()
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        For index As Integer = 0 To BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 16)
            Dim context As VolumeContext = GetContext(CType(BitConverter.ToUInt64(BinaryIo.Buffer, 0), VolumeVersion), BitConverter.ToInt64(BinaryIo.Buffer, 8))
            context.extentTable.LoadEntries()
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            Dim rows As Byte() = New Byte(32 * BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1) {}
            BinaryIo.ReadExact(rows, 0, rows.Length)
            For row As Integer = 0 To rows.Length - 1 Step 32
                Dim record As NodeRecord
                record.objectKey = BitConverter.ToInt64(rows, row)
                record.extentStart = BitConverter.ToInt64(rows, row + 8)
                record.extentCount = BitConverter.ToInt64(rows, row + 16)
                context.recordMap.Put(record.objectKey, record, BitConverter.ToUInt64(rows, row + 24))
            Next
        Next
    End Sub

    ''' <summary>
    ''' The 16-bit flags of a node row (row bytes 8..9).
    ''' </summary>
    <Flags>
    Friend Enum RowFlags As UShort
        KeyNotPresent = 2
        EntryUnused = 4
        ContainsEmbeddedNode = 8
    End Enum

    ''' <summary>
    ''' One version of a found file: its size and times, and where its stream row lies.
    ''' </summary>
    Friend NotInheritable Class ProxyWrapper
        Inherits Views.FileEntry

        Friend Extent As ObjectBinding.ExtentInfo

        Public Sub New(group As Views.ArchiveFolder)
            MyBase.New(group)
        End Sub

        ''' <summary>
        ''' After the size and times: the volume's key, then where the stream row lies.
        ''' </summary>
        Friend Overrides Sub Serialize()
            MyBase.Serialize()
            For Each value As Long In {CLng(Extent.volume.kind), Extent.volume.baseOffset, Extent.extentNumber, Extent.startOffset, Extent.length, CLng(Extent.listKind)}
                BinaryIo.Output.Write(BitConverter.GetBytes(value), 0, 8)
            Next
        End Sub

        Friend Overrides Sub Deserialize(scanner As IScanner)
            MyBase.Deserialize(scanner)
            Dim values As Byte() = New Byte(47) {}
            BinaryIo.ReadExact(values, 0, 48)
            Dim context As VolumeContext = DirectCast(scanner, RefsScanner).GetContext(CType(BitConverter.ToInt64(values, 0), VolumeVersion), BitConverter.ToInt64(values, 8))
            Extent = New ObjectBinding.ExtentInfo(context, BitConverter.ToInt64(values, 16), BitConverter.ToInt64(values, 24), BitConverter.ToInt64(values, 32))
            Extent.listKind = CType(BitConverter.ToInt64(values, 40), ObjectBinding.ExtentInfo.ListType)
        End Sub
    End Class

    Partial Friend NotInheritable Class VolumeFile

        ''' <summary>
        ''' The volume is only read.
        ''' </summary>
        Friend Overrides Function TryReadRaw(offset As Long, buffer As Byte(), count As Long, bufferOffset As Integer, flags As Integer) As Boolean
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' The volume is made by the stage, never opened from a path.
        ''' </summary>
        Friend Overrides Sub AttachChild(path As String, mode As StorageDevice2.AccessMode, mode2 As StorageDevice2.AccessMode2, size As Long, parent As StorageDevice2)
            Throw New InvalidOperationException()
        End Sub
    End Class

    Partial Friend NotInheritable Class VolumeContext

        ''' <summary>
        ''' A band that no object-table row has mapped is taken as not moved: it maps onto the
        ''' same physical band, as bands 0 and 1 do. The row is stored at generation 0, so a row
        ''' that the scan finds later replaces it.
        ''' </summary>
        Friend Sub LoadRecord(band As Long, ByRef record As NodeRecord)
            record.objectKey = band
            record.extentStart = band * 65536 - 131072
            record.extentCount = 65536
            recordMap.Put(band, record, 0UL)
        End Sub
    End Class
End Class
