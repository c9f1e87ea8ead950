Imports System.Runtime.InteropServices
Imports System.Text

Partial Friend NotInheritable Class TreeRecordLoader
    Inherits RecordSourceBase
    Implements IRecordLoader

#Region "Methods"

    ''' <summary>
    ''' Decodes one tree node held in Chunk.Data into the loader's shared indexes. For leaf nodes it
    ''' fills ObjectMap, Names, Tracks, Extents, extended attributes and Nodes; for internal nodes
    ''' it fills only Nodes. Every path starts from the Header field that is filled at the top, so
    ''' the later branches depend on that read happening first.
    ''' </summary>
    Private Sub ParseNode(Chunk As BlockStore.ChunkSource)
        ' Header is class-level state, so the flags, key count, table space, level and subtype
        ' read here are what every branch below tests. Nothing else in this method refreshes it.
        BinaryHelper.ReadStruct(Chunk.Data, 0L, Header)

        If (Header.Flags And NodeFlags.Leaf) <> 0 Then
            'Листовой узел: читаем оглавление
            Dim Data As Byte() = Chunk.Data
            ' Table entries start 56 bytes past TableSpace.Offset. Each index is then a fixed
            ' stride from there: 4 bytes per ShortPair when FixedKvSize is set, otherwise 8 bytes
            ' per EntryRange.
            Dim TableStart As Long = CLng(Header.TableSpace.Offset) + 56L
            Dim Entries As New List(Of EntryRange)
            Dim Entry As EntryRange
            Dim Pair As ShortPair
            ' When KeyCount is 0 the upper bound is -1, so the loop never runs and Entries stays
            ' empty.
            For Index As Integer = 0 To CInt(Header.KeyCount - 1L)
                ' In fixed-size mode only the two offsets are stored and both lengths are forced
                ' to 0. Any later check that compares a length against a nonzero value therefore
                ' fails for these entries.
                If (Header.Flags And NodeFlags.FixedKvSize) <> 0 Then
                    Pair.ReadFrom(Data, CInt(TableStart + Index * 4L))
                    Entry.Key.Offset = Pair.KeyOffset
                    Entry.Value.Offset = Pair.ValueOffset
                    Entry.Key.Length = 0
                    Entry.Value.Length = 0
                Else
                    Entry.ReadFrom(Data, CInt(TableStart + Index * 8L))
                End If
                Entries.Add(Entry)
            Next

            ' Key offsets are counted forward from the end of the table space, while value offsets
            ' are counted backward from ValueEnd. Example: TableSpace.Offset 0 and Length 64 give
            ' TableStart 56 and KeyStart 120, so a key offset of 16 becomes 136. In a non-root
            ' chunk of Size 4096, a value offset of 40 becomes 4056.
            Dim KeyStart As Integer = CInt(TableStart + Header.TableSpace.Length)
            Dim ValueEnd As Integer = CInt(Chunk.Size)
            ' For root nodes the values area ends before the footer, so ValueEnd is pulled back by
            ' PaddingCalc.FooterSize().
            If (Header.Flags And NodeFlags.Root) <> 0 Then
                ValueEnd = CInt(ValueEnd - PaddingCalc.FooterSize())
            End If
            For Index As Integer = 0 To Entries.Count - 1
                Entry = Entries(Index)
                ' An offset of 65535 is left as it is instead of being rebased, so it keeps that
                ' raw value in the sorted list.
                If Entry.Key.Offset <> 65535 Then
                    Entry.Key.Offset = CUShort(Entry.Key.Offset + KeyStart)
                End If
                If Entry.Value.Offset <> 65535 Then
                    Entry.Value.Offset = CUShort(ValueEnd - Entry.Value.Offset)
                End If
                Entries(Index) = Entry
            Next
            ' Sorting uses EntryRange's own ordering. Entries are therefore processed in that
            ' order, not in table order.
            Entries.Sort()

            If Header.ObjectInfo.Subtype = ObjectSubtype.OMap Then
                Dim MapData As Byte() = Chunk.Data
                Dim MapKey As New KeyPair()
                For Index As Integer = 0 To Entries.Count - 1
                    Dim Stream As New StreamEntry()
                    BinaryHelper.ReadStruct(MapData, Entries(Index).Key.Offset, MapKey)

                    Dim StreamOffset As Long = CLng(Entries(Index).Value.Offset)
                    ' The read of a StreamEntry is only done when all of its bytes lie inside
                    ' MapData; an entry that would run past the end is skipped.
                    If StreamOffset < 0L OrElse StreamOffset + CLng(Marshal.SizeOf(Of StreamEntry)()) > CLng(MapData.Length) Then
                        Continue For
                    End If
                    ' The array is pinned so its address stays fixed while PtrToStructure copies
                    ' the structure from the computed byte offset. The handle is freed right after
                    ' that single read.
                    Dim Handle As GCHandle = GCHandle.Alloc(MapData, GCHandleType.Pinned)
                    Dim Address As IntPtr = Handle.AddrOfPinnedObject()
                    Marshal.PtrToStructure(Of StreamEntry)(New IntPtr(Address.ToInt64() + StreamOffset), Stream)
                    Handle.Free()

                    Dim ObjectId As ULong = MapKey.GetObjectId()
                    Dim TransactionId As ULong = MapKey.GetTransactionId()
                    ' Versions of one object are kept in a SortedList keyed by transaction id.
                    ' Assigning by index means a repeated transaction id replaces the earlier
                    ' stream instead of throwing.
                    Dim StreamKey As ObjectKey = ObjectMap.Pool.Intern(Stream)
                    Dim Versions As SortedList(Of ULong, ObjectKey) = Nothing
                    If Not ObjectMap.Groups.TryGetValue(ObjectId, Versions) Then
                        Versions = New SortedList(Of ULong, ObjectKey)()
                        ObjectMap.Groups.Add(ObjectId, Versions)
                    End If
                    Versions(TransactionId) = StreamKey
                Next
            End If

            If Header.ObjectInfo.Subtype = ObjectSubtype.FsTree Then
                ' A file-system tree leaf whose chunk tag is Empty is registered as a level-0
                ' NodeGroup at its address, with no children and this node's transaction id.
                If CType(Chunk.Tag, ObjectKey) = ObjectKey.Empty Then
                    Dim Group As New NodeGroup()
                    Group.Version = Header.ObjectInfo.TransactionId
                    Group.Level = 0
                    Nodes.Add(Chunk.Address, Group)
                End If

                Dim Version As ULong = Header.ObjectInfo.TransactionId
                Dim NodeTag As ObjectKey = CType(Chunk.Tag, ObjectKey)
                Dim NodeData As Byte() = Chunk.Data
                Dim Kind As RecordKind
                Dim ObjectId As ULong = 0
                For Index As Integer = 0 To Entries.Count - 1
                    Dim KeyOffset As Integer = Entries(Index).Key.Offset
                    ' The first 8 bytes of every key are assembled little-endian into one 64-bit
                    ' value. Its top 4 bits give the record kind and the low 60 bits give the
                    ' object id. Example: &H3000000000000010 gives kind 3 and ObjectId 16.
                    Dim KeyHeader As ULong = CULng(NodeData(KeyOffset + 0)) Or CULng(NodeData(KeyOffset + 1)) << 8 Or CULng(NodeData(KeyOffset + 2)) << 16 Or CULng(NodeData(KeyOffset + 3)) << 24 Or CULng(NodeData(KeyOffset + 4)) << 32 Or CULng(NodeData(KeyOffset + 5)) << 40 Or CULng(NodeData(KeyOffset + 6)) << 48 Or CULng(NodeData(KeyOffset + 7)) << 56
                    Kind = CType(CByte(KeyHeader >> 60), RecordKind)
                    ObjectId = KeyHeader And &HFFFFFFFFFFFFFFFUL

                    Select Case Kind
                        Case RecordKind.DirRecord
                            ' The name length is the low 10 bits of the 32-bit word at key offset
                            ' 8, so it ranges from 0 to 1023.
                            Dim NameLength As UInteger = CUInt(BitConverter.ToUInt32(NodeData, Entries(Index).Key.Offset + 8) And 1023UL)
                            Dim Name As String = Nothing
                            ' The name starts at key offset 10 or 12, depending on which total key
                            ' length matches. NameLength - 1 bytes are decoded, so the last
                            ' counted byte is dropped. Example: NameLength 6 with key length 16
                            ' reads 5 bytes from offset 10. Any other key length, including 0 from
                            ' fixed-size entries, is logged and the record is skipped.
                            If Entries(Index).Key.Length = 10L + NameLength Then
                                Name = BinaryHelper.CleanName(Encoding.UTF8.GetString(NodeData, Entries(Index).Key.Offset + 10, CInt(NameLength - 1L)).Normalize(NormalizationForm.FormC))
                            ElseIf Entries(Index).Key.Length = 12L + NameLength Then
                                Name = BinaryHelper.CleanName(Encoding.UTF8.GetString(NodeData, Entries(Index).Key.Offset + 12, CInt(NameLength - 1L)).Normalize(NormalizationForm.FormC))
                            Else
                                Logger.Write(LocalizedText.Get(123620883))
                                Continue For
                            End If

                            Dim ValueOffset As Integer = Entries(Index).Value.Offset
                            ' The first 8 bytes of the value, read little-endian, become the item
                            ' key stored alongside the interned name.
                            Dim FileId As ULong = CULng(NodeData(ValueOffset + 0)) Or CULng(NodeData(ValueOffset + 1)) << 8 Or CULng(NodeData(ValueOffset + 2)) << 16 Or CULng(NodeData(ValueOffset + 3)) << 24 Or CULng(NodeData(ValueOffset + 4)) << 32 Or CULng(NodeData(ValueOffset + 5)) << 40 Or CULng(NodeData(ValueOffset + 6)) << 48 Or CULng(NodeData(ValueOffset + 7)) << 56

                            ' Names are interned in a pool, and the returned key is filed under a
                            ' three-level structure: node tag, then (chunk address, transaction
                            ' version), then a list of (FileId, name key) items. The same
                            ' structure, with different value types, is used for Tracks and
                            ' Extents below.
                            Dim NameKey As ObjectKey = Names.Pool.Intern(CType(Name, NormalizedText))
                            Dim GroupKey As New OrderedIndex(Of ULong, NormalizedText).IndexKey()
                            GroupKey.Address = Chunk.Address
                            GroupKey.Version = Version
                            Dim Groups As SortedDictionary(Of OrderedIndex(Of ULong, NormalizedText).IndexKey, List(Of OrderedIndex(Of ULong, NormalizedText).IndexValue)) = Nothing
                            If Not Names.Groups.TryGetValue(NodeTag, Groups) Then
                                Groups = New SortedDictionary(Of OrderedIndex(Of ULong, NormalizedText).IndexKey, List(Of OrderedIndex(Of ULong, NormalizedText).IndexValue))()
                                Names.Groups.Add(NodeTag, Groups)
                            End If
                            Dim Items As List(Of OrderedIndex(Of ULong, NormalizedText).IndexValue) = Nothing
                            If Not Groups.TryGetValue(GroupKey, Items) Then
                                Items = New List(Of OrderedIndex(Of ULong, NormalizedText).IndexValue)()
                                Groups.Add(GroupKey, Items)
                            End If
                            Dim Item As New OrderedIndex(Of ULong, NormalizedText).IndexValue()
                            Item.Key = FileId
                            Item.Value = NameKey
                            Items.Add(Item)

                        Case RecordKind.Inode
                            Dim Raw As New RawTrackHeader()
                            BinaryHelper.ReadStruct(NodeData, Entries(Index).Value.Offset, Raw)
                            Dim Track As New TrackInfo()
                            ' An OverflowException from the narrowing or the time arithmetic is
                            ' logged instead of thrown. Fields assigned before the failing line
                            ' keep their values and the rest stay at their defaults, yet the track
                            ' is still indexed below.
                            Try
                                Track.PrivateId = Raw.PrivateId
                                Track.ParentId = Raw.ParentId
                                Track.InternalFlags = Raw.InternalFlags
                                Track.Size = CLng(Raw.UncompressedSize)
                                Track.Mode = CType(Raw.Mode, BlockStore.EntryMode)
                                ' Raw times are divided by 100 with integer division before
                                ' TimeOffset is added, so any remainder below 100 is discarded.
                                Track.Created = TimeOffset + CLng(Raw.CreateTime) \ 100L
                                Track.Modified = TimeOffset + CLng(Raw.ModifyTime) \ 100L
                            Catch ex As OverflowException
                                Logger.Write(LocalizedText.Get(123620805))
                            End Try

                            ' Only directories and regular files are counted and indexed; other
                            ' modes are read but then dropped.
                            If Track.IsDirectory Or Track.IsFile Then
                                If Track.IsDirectory Then
                                    DirectoryCount += 1
                                Else
                                    FileCount += 1
                                End If

                                ' A value length other than 92 is treated as having extended
                                ' fields after RawTrackHeader. First comes a 16-bit field count,
                                ' and the descriptors begin 4 bytes after the header. Each
                                ' descriptor is 4 bytes: tag in byte 0, size in byte 2. Field data
                                ' begins after all the descriptors.
                                If Entries(Index).Value.Length <> 92 Then
                                    'Расширенные поля
                                    Dim FieldCount As Integer = BitConverter.ToUInt16(NodeData, Entries(Index).Value.Offset + Marshal.SizeOf(Of RawTrackHeader)())
                                    Dim FieldStart As Integer = Entries(Index).Value.Offset + Marshal.SizeOf(Of RawTrackHeader)() + 4
                                    Dim FieldData As Integer = Entries(Index).Value.Offset + Marshal.SizeOf(Of RawTrackHeader)() + 4 + 4 * FieldCount
                                    Dim Tag As EntryTag
                                    Dim FieldSize As Byte = 0
                                    Dim Extra As New ExtraRecord()
                                    For FieldIndex As Integer = 0 To FieldCount - 1
                                        Tag = CType(NodeData(FieldStart + 4 * FieldIndex + 0), EntryTag)
                                        FieldSize = NodeData(FieldStart + 4 * FieldIndex + 2)
                                        If Tag = EntryTag.DataStream Then
                                            ' Only the data-stream field sets anything on the
                                            ' track, here DataSize. A file-system UUID field is
                                            ' logged, and other tags are just skipped over.
                                            BinaryHelper.ReadStruct(NodeData, FieldData, Extra)
                                            Track.DataSize = Extra.Size
                                        ElseIf Tag = EntryTag.FsUuid Then
                                            Logger.Write(LocalizedText.Get(123620832))
                                        End If
                                        ' Each field's data is padded to a multiple of 8 bytes.
                                        ' Example: with sizes 20 and 8, the second field starts 24
                                        ' bytes after the first.
                                        FieldData = CInt(FieldData + BitOps.AlignUp(FieldSize, 8L))
                                    Next
                                End If

                                    ' Tracks are indexed by the object id taken from the key, not
                                    ' by PrivateId.
                                    Dim TrackKey As ObjectKey = Tracks.Pool.Intern(Track)
                                    Dim GroupKey As New OrderedIndex(Of ULong, TrackInfo).IndexKey()
                                    GroupKey.Address = Chunk.Address
                                    GroupKey.Version = Version
                                    Dim Groups As SortedDictionary(Of OrderedIndex(Of ULong, TrackInfo).IndexKey, List(Of OrderedIndex(Of ULong, TrackInfo).IndexValue)) = Nothing
                                    If Not Tracks.Groups.TryGetValue(NodeTag, Groups) Then
                                        Groups = New SortedDictionary(Of OrderedIndex(Of ULong, TrackInfo).IndexKey, List(Of OrderedIndex(Of ULong, TrackInfo).IndexValue))()
                                        Tracks.Groups.Add(NodeTag, Groups)
                                    End If
                                    Dim Items As List(Of OrderedIndex(Of ULong, TrackInfo).IndexValue) = Nothing
                                    If Not Groups.TryGetValue(GroupKey, Items) Then
                                        Items = New List(Of OrderedIndex(Of ULong, TrackInfo).IndexValue)()
                                        Groups.Add(GroupKey, Items)
                                    End If
                                    Dim Item As New OrderedIndex(Of ULong, TrackInfo).IndexValue()
                                    Item.Key = ObjectId
                                    Item.Value = TrackKey
                                    Items.Add(Item)
                            End If

                        Case RecordKind.FileExtent
                            Dim Lookup As New LookupKey()
                            Lookup.ObjectId = ObjectId
                            ' An extent is looked up by object id plus the signed 64-bit value
                            ' stored right after the key header.
                            Lookup.Offset = BitConverter.ToInt64(NodeData, Entries(Index).Key.Offset + 8)
                            Dim Extent As New ValueRecord()

                            Dim ExtentOffset As Long = CLng(Entries(Index).Value.Offset)
                            ' This uses the same bounds check as for map entries, so a ValueRecord
                            ' that would read past NodeData is skipped without being logged.
                            If ExtentOffset < 0L OrElse ExtentOffset + CLng(Marshal.SizeOf(Of ValueRecord)()) > CLng(NodeData.Length) Then
                                Continue For
                            End If
                            Dim Handle As GCHandle = GCHandle.Alloc(NodeData, GCHandleType.Pinned)
                            Dim Address As IntPtr = Handle.AddrOfPinnedObject()
                            Marshal.PtrToStructure(Of ValueRecord)(New IntPtr(Address.ToInt64() + ExtentOffset), Extent)
                            Handle.Free()

                            Dim ExtentKey As ObjectKey = Extents.Pool.Intern(Extent)
                            Dim GroupKey As New OrderedIndex(Of LookupKey, ValueRecord).IndexKey()
                            GroupKey.Address = Chunk.Address
                            GroupKey.Version = Version
                            Dim Groups As SortedDictionary(Of OrderedIndex(Of LookupKey, ValueRecord).IndexKey, List(Of OrderedIndex(Of LookupKey, ValueRecord).IndexValue)) = Nothing
                            If Not Extents.Groups.TryGetValue(NodeTag, Groups) Then
                                Groups = New SortedDictionary(Of OrderedIndex(Of LookupKey, ValueRecord).IndexKey, List(Of OrderedIndex(Of LookupKey, ValueRecord).IndexValue))()
                                Extents.Groups.Add(NodeTag, Groups)
                            End If
                            Dim Items As List(Of OrderedIndex(Of LookupKey, ValueRecord).IndexValue) = Nothing
                            If Not Groups.TryGetValue(GroupKey, Items) Then
                                Items = New List(Of OrderedIndex(Of LookupKey, ValueRecord).IndexValue)()
                                Groups.Add(GroupKey, Items)
                            End If
                            Dim Item As New OrderedIndex(Of LookupKey, ValueRecord).IndexValue()
                            Item.Key = Lookup
                            Item.Value = ExtentKey
                            Items.Add(Item)

                        Case RecordKind.Xattr
                            ' Extended-attribute records are handed off with the same node tag,
                            ' address and version used by the other indexes, so all record kinds
                            ' from one node share the same grouping keys.
                            ParseExtendedAttribute(NodeTag, Chunk.Address, NodeData, Entries(Index), ObjectId, Version)
                    End Select
                Next
            End If
            ' Leaf handling ends here, so the internal-node code below runs only for non-leaf
            ' nodes.
            Return
        End If

        'Внутренний узел
        Dim ChunkTag As ObjectKey = CType(Chunk.Tag, ObjectKey)
        ' Internal nodes are decoded only when the chunk tag equals Empty; a tagged internal chunk
        ' adds nothing. The log call receives the chunk's address, size and the source name.
        If Not (ChunkTag <> ObjectKey.Empty) Then
            Logger.Write(LocalizedText.Get(123621123), Chunk.Address, Chunk.Size, SourceName)
            ' This reads the same bytes into Header again, so the values match the read at the top
            ' of the method.
            BinaryHelper.ReadStruct(Chunk.Data, 0L, Header)
            If Header.ObjectInfo.Subtype = ObjectSubtype.FsTree Then
                Dim Data As Byte() = Chunk.Data
                Dim TableStart As Long = CLng(Header.TableSpace.Offset) + 56L
                Dim Entries As New List(Of EntryRange)
                Dim Entry As EntryRange
                Dim Pair As ShortPair
                ' The table is decoded and rebased exactly as in the leaf branch, including the
                ' 65535 check and the footer adjustment for root nodes.
                For Index As Integer = 0 To CInt(Header.KeyCount - 1L)
                    If (Header.Flags And NodeFlags.FixedKvSize) <> 0 Then
                        Pair.ReadFrom(Data, CInt(TableStart + Index * 4L))
                        Entry.Key.Offset = Pair.KeyOffset
                        Entry.Value.Offset = Pair.ValueOffset
                        Entry.Key.Length = 0
                        Entry.Value.Length = 0
                    Else
                        Entry.ReadFrom(Data, CInt(TableStart + Index * 8L))
                    End If
                    Entries.Add(Entry)
                Next

                Dim KeyStart As Integer = CInt(TableStart + Header.TableSpace.Length)
                Dim ValueEnd As Integer = CInt(Chunk.Size)
                If (Header.Flags And NodeFlags.Root) <> 0 Then
                    ValueEnd = CInt(ValueEnd - PaddingCalc.FooterSize())
                End If
                For Index As Integer = 0 To Entries.Count - 1
                    Entry = Entries(Index)
                    If Entry.Key.Offset <> 65535 Then
                        Entry.Key.Offset = CUShort(Entry.Key.Offset + KeyStart)
                    End If
                    If Entry.Value.Offset <> 65535 Then
                        Entry.Value.Offset = CUShort(ValueEnd - Entry.Value.Offset)
                    End If
                    Entries(Index) = Entry
                Next
                Entries.Sort()

                ' The group takes the node's own level from Header.Level, unlike the level-0 group
                ' that leaf nodes create.
                Dim Group As New NodeGroup()
                Group.Version = Header.ObjectInfo.TransactionId
                Group.Level = Header.Level
                For Index As Integer = 0 To Entries.Count - 1
                    ' Only 8-byte values are taken as child ids. Any other length, including the 0
                    ' that fixed-size entries carry, is logged and left out of Children.
                    If Entries(Index).Value.Length <> 8 Then
                        Logger.Write(LocalizedText.Get(123621157))
                    Else
                        Dim NodeData As Byte() = Chunk.Data
                        Dim ValueOffset As Integer = Entries(Index).Value.Offset
                        Dim ChildId As ULong = CULng(NodeData(ValueOffset + 0)) Or CULng(NodeData(ValueOffset + 1)) << 8 Or CULng(NodeData(ValueOffset + 2)) << 16 Or CULng(NodeData(ValueOffset + 3)) << 24 Or CULng(NodeData(ValueOffset + 4)) << 32 Or CULng(NodeData(ValueOffset + 5)) << 40 Or CULng(NodeData(ValueOffset + 6)) << 48 Or CULng(NodeData(ValueOffset + 7)) << 56
                        Group.Children.Add(ChildId)
                    End If
                Next
                ' The group is added under this chunk's address only after all children have been
                ' collected, and even when the list is empty.
                Nodes.Add(Chunk.Address, Group)
            End If
        End If
    End Sub

#End Region

End Class
