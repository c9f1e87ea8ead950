Imports System.Runtime.InteropServices
Imports System.Text

Partial Friend NotInheritable Class ApfsScanner
    Inherits AnalysisBase

    Private Sub BuildIndex(ByVal buffer As TimeConversion.ScanBuffer)
        Dim data As Byte() = buffer.Data
        Dim position As Long = 0L
        Dim pin As GCHandle = Nothing
        Dim address As IntPtr = Nothing

        RequireWithinBuffer(data, position, Marshal.SizeOf(_state.Value.Header))
        pin = GCHandle.Alloc(data, GCHandleType.Pinned)
        address = pin.AddrOfPinnedObject()
        _state.Value.Header = CType(Marshal.PtrToStructure(New IntPtr(address.ToInt64() + position), GetType(TreeHeader)), TreeHeader)
        pin.Free()

        If (_state.Value.Header.Flags And HeaderFlags.Leaf) <> 0 Then
            Dim entries As New List(Of BlockOffsets)
            Dim entry As BlockOffsets = Nothing
            Dim range As EntryRange = Nothing
            Dim tocStart As Long = _state.Value.Header.TableSpace.Offset + 56L

            For index As Integer = 0 To CInt(_state.Value.Header.KeyCount - 1L)
                If (_state.Value.Header.Flags And HeaderFlags.FixedKeyValueSize) <> 0 Then
                    range.Read(data, CInt(tocStart + index * 4L))
                    entry.Key.Offset = range.KeyOffset
                    entry.Value.Offset = range.ValueOffset
                    entry.Key.Length = 0
                    entry.Value.Length = 0
                Else
                    entry.Read(data, CInt(tocStart + index * 8L))
                End If
                entries.Add(entry)
            Next

            Dim keyStart As Integer = CInt(tocStart + _state.Value.Header.TableSpace.Length)
            Dim valueEnd As Integer = CInt(buffer.Length)
            If (_state.Value.Header.Flags And HeaderFlags.Root) <> 0 Then
                valueEnd = valueEnd - LayoutHelper.TreeInfoSize()
            End If

            For index As Integer = 0 To entries.Count - 1
                entry = entries(index)
                If entry.Key.Offset <> 65535 Then
                    entry.Key.Offset = CUShort(entry.Key.Offset + keyStart)
                End If
                If entry.Value.Offset <> 65535 Then
                    entry.Value.Offset = CUShort(valueEnd - entry.Value.Offset)
                End If
                entries(index) = entry
            Next
            entries.Sort()

            If _state.Value.Header.ObjectInfo.Subtype = IndexFormat.OMap Then
                Dim mapKey As LeafHeader = Nothing
                Dim mapValue As Cell
                For index As Integer = 0 To entries.Count - 1
                    mapValue = New Cell()

                    position = entries(index).Key.Offset
                    pin = Nothing
                    address = Nothing
                    RequireWithinBuffer(data, position, Marshal.SizeOf(mapKey))
                    pin = GCHandle.Alloc(data, GCHandleType.Pinned)
                    address = pin.AddrOfPinnedObject()
                    mapKey = CType(Marshal.PtrToStructure(New IntPtr(address.ToInt64() + position), GetType(LeafHeader)), LeafHeader)
                    pin.Free()

                    position = entries(index).Value.Offset
                    pin = Nothing
                    address = Nothing
                    RequireWithinBuffer(data, position, Marshal.SizeOf(mapValue))
                    pin = GCHandle.Alloc(data, GCHandleType.Pinned)
                    address = pin.AddrOfPinnedObject()
                    Marshal.PtrToStructure(New IntPtr(address.ToInt64() + position), mapValue)
                    pin.Free()

                    Dim objectId As ULong = mapKey.GetObjectId()
                    Dim transactionId As ULong = mapKey.GetTransactionId()
                    Dim valueKey As CacheKey = _objectMap._resolver.Register(mapValue)
                    Dim versions As SortedList(Of ULong, CacheKey) = Nothing
                    SyncLock _objectMap._allocator
                        versions = Nothing
                        If Not _objectMap._buckets.TryGetValue(objectId, versions) Then
                            versions = New SortedList(Of ULong, CacheKey)()
                            _objectMap._buckets.Add(objectId, versions)
                        End If
                        versions(transactionId) = valueKey
                    End SyncLock
                Next
            End If

            If _state.Value.Header.ObjectInfo.Subtype = IndexFormat.FsTree Then
                If CType(buffer.Owner, CacheKey) = CacheKey.Empty Then
                    Dim rootNode As New NodeInfo()
                    rootNode.TransactionId = _state.Value.Header.ObjectInfo.TransactionId
                    rootNode.Level = 0
                    SyncLock _nodes
                        _nodes.Add(buffer.Offset, rootNode)
                    End SyncLock
                End If

                Dim transactionId As ULong = _state.Value.Header.ObjectInfo.TransactionId
                Dim ownerKey As CacheKey = CType(buffer.Owner, CacheKey)
                Dim recordKind As RecordType
                Dim objectId As ULong
                Dim raw As ULong

                For index As Integer = 0 To entries.Count - 1
                    entry = entries(index)
                    Dim keyPosition As Integer = entry.Key.Offset
                    raw = CULng(data(keyPosition + 0)) Or (CULng(data(keyPosition + 1)) << 8) Or (CULng(data(keyPosition + 2)) << 16) Or (CULng(data(keyPosition + 3)) << 24) Or (CULng(data(keyPosition + 4)) << 32) Or (CULng(data(keyPosition + 5)) << 40) Or (CULng(data(keyPosition + 6)) << 48) Or (CULng(data(keyPosition + 7)) << 56)
                    recordKind = CType(CByte(raw >> 60), RecordType)
                    objectId = raw And &HFFFFFFFFFFFFFFFUL

                    Select Case recordKind
                        Case RecordType.DirectoryRecord
                            Dim nameLength As UInteger = CUInt(BitConverter.ToUInt32(data, entry.Key.Offset + 8) And 1023UL)
                            Dim name As String
                            If entry.Key.Length = 10L + nameLength Then
                                name = Helpers.SanitizeFileName(Encoding.UTF8.GetString(data, entry.Key.Offset + 10, CInt(nameLength - 1L)).Normalize(NormalizationForm.FormC))
                            ElseIf entry.Key.Length = 12L + nameLength Then
                                name = Helpers.SanitizeFileName(Encoding.UTF8.GetString(data, entry.Key.Offset + 12, CInt(nameLength - 1L)).Normalize(NormalizationForm.FormC))
                            Else
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108085068), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                Continue For
                            End If

                            Dim valuePosition As Integer = entry.Value.Offset
                            Dim childId As ULong = CULng(data(valuePosition + 0)) Or (CULng(data(valuePosition + 1)) << 8) Or (CULng(data(valuePosition + 2)) << 16) Or (CULng(data(valuePosition + 3)) << 24) Or (CULng(data(valuePosition + 4)) << 32) Or (CULng(data(valuePosition + 5)) << 40) Or (CULng(data(valuePosition + 6)) << 48) Or (CULng(data(valuePosition + 7)) << 56)

                            Dim nameValue As InternedString = CType(name, InternedString)
                            Dim nameKey As CacheKey = _stringIndex._resolver.Register(nameValue)
                            Dim nameGroupKey As SortedIndex(Of ULong, InternedString).IndexKey = Nothing
                            Dim nameGroups As SortedDictionary(Of SortedIndex(Of ULong, InternedString).IndexKey, List(Of SortedIndex(Of ULong, InternedString).IndexEntry)) = Nothing
                            Dim nameItems As List(Of SortedIndex(Of ULong, InternedString).IndexEntry) = Nothing
                            Dim nameItem As SortedIndex(Of ULong, InternedString).IndexEntry = Nothing
                            nameGroupKey.Offset = buffer.Offset
                            nameGroupKey.Version = transactionId
                            SyncLock _stringIndex.SyncRoot
                                If Not _stringIndex.Groups.TryGetValue(ownerKey, nameGroups) Then
                                    nameGroups = New SortedDictionary(Of SortedIndex(Of ULong, InternedString).IndexKey, List(Of SortedIndex(Of ULong, InternedString).IndexEntry))()
                                    _stringIndex.Groups.Add(ownerKey, nameGroups)
                                End If
                                nameItems = Nothing
                                If Not nameGroups.TryGetValue(nameGroupKey, nameItems) Then
                                    nameItems = New List(Of SortedIndex(Of ULong, InternedString).IndexEntry)()
                                    nameGroups.Add(nameGroupKey, nameItems)
                                End If
                                nameItem.Key = childId
                                nameItem.Value = nameKey
                                nameItems.Add(nameItem)
                            End SyncLock

                        Case RecordType.Inode
                            Dim inodeHeader As EntryHeader = Nothing
                            Dim extraField As ExtraHeader = Nothing

                            position = entry.Value.Offset
                            pin = Nothing
                            address = Nothing
                            RequireWithinBuffer(data, position, Marshal.SizeOf(inodeHeader))
                            pin = GCHandle.Alloc(data, GCHandleType.Pinned)
                            address = pin.AddrOfPinnedObject()
                            inodeHeader = CType(Marshal.PtrToStructure(New IntPtr(address.ToInt64() + position), GetType(EntryHeader)), EntryHeader)
                            pin.Free()

                            Dim inodeEntry As New FragmentIndexEntry()
                            Try
                                inodeEntry.device = inodeHeader.ObjectId
                                inodeEntry.inode = inodeHeader.ParentId
                                inodeEntry.kind = inodeHeader.Kind
                                inodeEntry.size = CLng(inodeHeader.Size)
                                inodeEntry.mode = CType(inodeHeader.Mode, TimeConversion.UnixFileMode)
                                inodeEntry.accessTime = _timeBase + CLng(inodeHeader.AccessTime) \ 100L
                                inodeEntry.modifyTime = _timeBase + CLng(inodeHeader.ModifyTime) \ 100L
                            Catch ex As OverflowException
                                TraceLog.WriteToFile(StringResolver.Lookup(-2108084382), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            End Try

                            If inodeEntry.IsRegularFile Or inodeEntry.IsDirectory Then
                                If inodeEntry.IsRegularFile Then
                                    SetBusyCount(GetBusyCount() + 1)
                                Else
                                    DirectoryCount += 1
                                End If

                                If entry.Value.Length <> 92UL Then
                                    Dim fieldCount As Integer = BitConverter.ToUInt16(data, entry.Value.Offset + Marshal.SizeOf(Of EntryHeader)())
                                    Dim fieldTable As Integer = entry.Value.Offset + Marshal.SizeOf(Of EntryHeader)() + 4
                                    Dim fieldData As Integer = entry.Value.Offset + Marshal.SizeOf(Of EntryHeader)() + 4 + 4 * fieldCount
                                    Dim fieldKind As EntryKind
                                    Dim fieldSize As Byte

                                    For fieldIndex As Integer = 0 To fieldCount - 1
                                        fieldKind = CType(data(fieldTable + 4 * fieldIndex + 0), EntryKind)
                                        fieldSize = data(fieldTable + 4 * fieldIndex + 2)
                                        If fieldKind = EntryKind.DataStream Then
                                            position = fieldData
                                            pin = Nothing
                                            address = Nothing
                                            RequireWithinBuffer(data, position, Marshal.SizeOf(extraField))
                                            pin = GCHandle.Alloc(data, GCHandleType.Pinned)
                                            address = pin.AddrOfPinnedObject()
                                            extraField = CType(Marshal.PtrToStructure(New IntPtr(address.ToInt64() + position), GetType(ExtraHeader)), ExtraHeader)
                                            pin.Free()
                                            inodeEntry.changeTime = extraField.Size
                                        ElseIf fieldKind = EntryKind.FilesystemUuid Then
                                            TraceLog.WriteToFile(StringResolver.Lookup(-2108084409), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                        End If
                                        fieldData = CInt(fieldData + SizeFormatter.AlignUp(fieldSize, 8L))
                                    Next
                                End If

                                    Dim inodeKey As CacheKey = _fragmentEntryIndex._resolver.Register(inodeEntry)
                                    Dim inodeGroupKey As SortedIndex(Of ULong, FragmentIndexEntry).IndexKey = Nothing
                                    Dim inodeGroups As SortedDictionary(Of SortedIndex(Of ULong, FragmentIndexEntry).IndexKey, List(Of SortedIndex(Of ULong, FragmentIndexEntry).IndexEntry)) = Nothing
                                    Dim inodeItems As List(Of SortedIndex(Of ULong, FragmentIndexEntry).IndexEntry) = Nothing
                                    Dim inodeItem As SortedIndex(Of ULong, FragmentIndexEntry).IndexEntry = Nothing
                                    inodeGroupKey.Offset = buffer.Offset
                                    inodeGroupKey.Version = transactionId
                                    SyncLock _fragmentEntryIndex.SyncRoot
                                        If Not _fragmentEntryIndex.Groups.TryGetValue(ownerKey, inodeGroups) Then
                                            inodeGroups = New SortedDictionary(Of SortedIndex(Of ULong, FragmentIndexEntry).IndexKey, List(Of SortedIndex(Of ULong, FragmentIndexEntry).IndexEntry))()
                                            _fragmentEntryIndex.Groups.Add(ownerKey, inodeGroups)
                                        End If
                                        inodeItems = Nothing
                                        If Not inodeGroups.TryGetValue(inodeGroupKey, inodeItems) Then
                                            inodeItems = New List(Of SortedIndex(Of ULong, FragmentIndexEntry).IndexEntry)()
                                            inodeGroups.Add(inodeGroupKey, inodeItems)
                                        End If
                                        inodeItem.Key = objectId
                                        inodeItem.Value = inodeKey
                                        inodeItems.Add(inodeItem)
                                    End SyncLock
                            End If

                        Case RecordType.FileExtent
                            Dim extentKey As FragmentKey = Nothing
                            Dim extentValue As FragmentValue
                            extentKey.ObjectId = objectId
                            extentKey.LogicalOffset = BitConverter.ToInt64(data, entry.Key.Offset + 8)
                            extentValue = New FragmentValue(data, entry.Value.Offset)
                            TraceLog.WriteToFile(StringResolver.Lookup(-2108084395), extentValue, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                            Dim extentCacheKey As CacheKey = _fragmentIndex._resolver.Register(extentValue)
                            Dim extentGroupKey As SortedIndex(Of FragmentKey, FragmentValue).IndexKey = Nothing
                            Dim extentGroups As SortedDictionary(Of SortedIndex(Of FragmentKey, FragmentValue).IndexKey, List(Of SortedIndex(Of FragmentKey, FragmentValue).IndexEntry)) = Nothing
                            Dim extentItems As List(Of SortedIndex(Of FragmentKey, FragmentValue).IndexEntry) = Nothing
                            Dim extentItem As SortedIndex(Of FragmentKey, FragmentValue).IndexEntry = Nothing
                            extentGroupKey.Offset = buffer.Offset
                            extentGroupKey.Version = transactionId
                            SyncLock _fragmentIndex.SyncRoot
                                If Not _fragmentIndex.Groups.TryGetValue(ownerKey, extentGroups) Then
                                    extentGroups = New SortedDictionary(Of SortedIndex(Of FragmentKey, FragmentValue).IndexKey, List(Of SortedIndex(Of FragmentKey, FragmentValue).IndexEntry))()
                                    _fragmentIndex.Groups.Add(ownerKey, extentGroups)
                                End If
                                extentItems = Nothing
                                If Not extentGroups.TryGetValue(extentGroupKey, extentItems) Then
                                    extentItems = New List(Of SortedIndex(Of FragmentKey, FragmentValue).IndexEntry)()
                                    extentGroups.Add(extentGroupKey, extentItems)
                                End If
                                extentItem.Key = extentKey
                                extentItem.Value = extentCacheKey
                                extentItems.Add(extentItem)
                            End SyncLock

                        Case RecordType.ExtendedAttribute
                            HandleRecord(ownerKey, buffer.Offset, data, entries(index), objectId, transactionId)
                    End Select
                Next
            End If
            Return
        End If

        If Not (CType(buffer.Owner, CacheKey) <> CacheKey.Empty) Then
            TraceLog.WriteToFile(StringResolver.Lookup(-2108084828), buffer.Offset, buffer.Length, _state.Value.BlockAddress, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            position = 0L
            pin = Nothing
            address = Nothing
            RequireWithinBuffer(data, position, Marshal.SizeOf(_state.Value.Header))
            pin = GCHandle.Alloc(data, GCHandleType.Pinned)
            address = pin.AddrOfPinnedObject()
            _state.Value.Header = CType(Marshal.PtrToStructure(New IntPtr(address.ToInt64() + position), GetType(TreeHeader)), TreeHeader)
            pin.Free()

            If _state.Value.Header.ObjectInfo.Subtype = IndexFormat.FsTree Then
                Dim entries As New List(Of BlockOffsets)
                Dim entry As BlockOffsets = Nothing
                Dim range As EntryRange = Nothing
                Dim tocStart As Long = _state.Value.Header.TableSpace.Offset + 56L

                For index As Integer = 0 To CInt(_state.Value.Header.KeyCount - 1L)
                    If (_state.Value.Header.Flags And HeaderFlags.FixedKeyValueSize) <> 0 Then
                        range.Read(data, CInt(tocStart + index * 4L))
                        entry.Key.Offset = range.KeyOffset
                        entry.Value.Offset = range.ValueOffset
                        entry.Key.Length = 0
                        entry.Value.Length = 0
                    Else
                        entry.Read(data, CInt(tocStart + index * 8L))
                    End If
                    entries.Add(entry)
                Next

                Dim keyStart As Integer = CInt(tocStart + _state.Value.Header.TableSpace.Length)
                Dim valueEnd As Integer = CInt(buffer.Length)
                If (_state.Value.Header.Flags And HeaderFlags.Root) <> 0 Then
                    valueEnd = valueEnd - LayoutHelper.TreeInfoSize()
                End If

                For index As Integer = 0 To entries.Count - 1
                    entry = entries(index)
                    If entry.Key.Offset <> 65535 Then
                        entry.Key.Offset = CUShort(entry.Key.Offset + keyStart)
                    End If
                    If entry.Value.Offset <> 65535 Then
                        entry.Value.Offset = CUShort(valueEnd - entry.Value.Offset)
                    End If
                    entries(index) = entry
                Next
                entries.Sort()

                Dim node As New NodeInfo()
                node.TransactionId = _state.Value.Header.ObjectInfo.TransactionId
                node.Level = _state.Value.Header.Level

                Dim childId As ULong
                For index As Integer = 0 To entries.Count - 1
                    If entries(index).Value.Length <> 8 Then
                        TraceLog.WriteToFile(StringResolver.Lookup(-2108084862), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Else
                        Dim valuePosition As Integer = entries(index).Value.Offset
                        childId = CULng(data(valuePosition + 0)) Or (CULng(data(valuePosition + 1)) << 8) Or (CULng(data(valuePosition + 2)) << 16) Or (CULng(data(valuePosition + 3)) << 24) Or (CULng(data(valuePosition + 4)) << 32) Or (CULng(data(valuePosition + 5)) << 40) Or (CULng(data(valuePosition + 6)) << 48) Or (CULng(data(valuePosition + 7)) << 56)
                        node.CellKeys.Add(childId)
                    End If
                Next

                SyncLock _nodes
                    _nodes.Add(buffer.Offset, node)
                End SyncLock
            End If
        End If
    End Sub

    Private Shared Sub RequireWithinBuffer(ByVal data As Byte(), ByVal position As Long, ByVal size As Integer)
        If position < 0L OrElse size < 0 OrElse CLng(data.Length) < position + size Then
            Throw New ArgumentOutOfRangeException(NameOf(position))
        End If
    End Sub

End Class
