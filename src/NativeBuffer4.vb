' Copies a table set and per-slot state between managed objects and a native header block that
' points to three separately allocated arrays. The header holds, in order, an entry count, the
' entries pointer, a cache count, the caches pointer and the columns pointer. ReadFromNative and
' WriteToNative continue past these into the active slot, label, rows, columns, ratio, timeout,
' sync mode and maximum size. AllocateNative builds the block and FreeNative frees it, and all
' four methods walk the same field order with MemoryAccess.AlignOffset, so a layout change must be
' made in every one of them.
Imports System.Runtime.InteropServices

Friend NotInheritable Class NativeBuffer4
    ''' <summary>
    ''' Holds the SlotInfo and HeaderInfo arrays that correspond to the native entries and caches
    ''' blocks.
    ''' </summary>
    Private _tables As HandleTables
    ''' <summary>
    ''' Holds the ColumnTag array and the scalar fields that come after the header pointers.
    ''' </summary>
    Private _slotState As SlotState

    ''' <summary>
    ''' The two counts size the managed tables; ReadFromNative passes in the counts it read from the
    ''' header.
    ''' </summary>
    Friend Sub New(ByVal entryCount As Integer, ByVal cacheCount As Integer)
        _tables = New HandleTables(entryCount, cacheCount)
        _slotState = New SlotState(entryCount)
    End Sub

    Private Shared Sub GetStructureSizes(<Out()> ByRef headerSize As Integer, <Out()> ByRef entrySize As Integer, <Out()> ByRef cacheSize As Integer, <Out()> ByRef columnSize As Integer)
        ' These marshalled sizes of the header, entry, cache and column structures size each
        ' native block in AllocateNative.
        headerSize = Marshal.SizeOf(GetType(NativeMethods2.aob))
        entrySize = Marshal.SizeOf(GetType(NativeMethods2.aon))
        cacheSize = Marshal.SizeOf(GetType(NativeMethods2.CacheInfo))
        columnSize = Marshal.SizeOf(GetType(NativeMethods2.ColumnInfo))
    End Sub

    Private Shared Function AllocateNative(ByVal entryCount As Integer, ByVal cacheCount As Integer) As IntPtr
        Dim offset As Integer
        Dim header, entries, caches, columns As IntPtr
        Dim result As IntPtr = IntPtr.Zero
        header = IntPtr.Zero
        entries = IntPtr.Zero
        caches = IntPtr.Zero
        columns = IntPtr.Zero
        Try
            Dim headerSize, entrySize, cacheSize, columnSize As Integer
            GetStructureSizes(headerSize, entrySize, cacheSize, columnSize)
            ' If any structure reports a size of zero, nothing is allocated and the method returns
            ' IntPtr.Zero.
            If headerSize > 0 AndAlso entrySize > 0 AndAlso cacheSize > 0 AndAlso columnSize > 0 Then
                header = NativeMemory.rtj(headerSize)
                ' Each array block is its element size times its count, so an entry size of 16
                ' with 10 entries gives a 160-byte entries block. The columns block is also sized
                ' by entryCount.
                entries = NativeMemory.rtj(entrySize * entryCount)
                caches = NativeMemory.rtj(cacheSize * cacheCount)
                columns = NativeMemory.rtj(columnSize * entryCount)
                If header <> IntPtr.Zero AndAlso entries <> IntPtr.Zero AndAlso caches <> IntPtr.Zero AndAlso columns <> IntPtr.Zero Then
                    ' Each AlignOffset call receives the width of the field just handled and the
                    ' width of the next field. The other three methods replay this same sequence
                    ' to find each field.
                    offset = 0
                    MemoryAccess.WriteInt32(header, offset, entryCount)
                    offset = MemoryAccess.AlignOffset(offset, 4, IntPtr.Size)
                    MemoryAccess.WriteIntPtr(header, offset, entries)
                    offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, 4)
                    MemoryAccess.WriteInt32(header, offset, cacheCount)
                    offset = MemoryAccess.AlignOffset(offset, 4, IntPtr.Size)
                    MemoryAccess.WriteIntPtr(header, offset, caches)
                    offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, IntPtr.Size)
                    MemoryAccess.WriteIntPtr(header, offset, columns)
                    ' A block is returned only when it is fully built; otherwise result stays
                    ' zero, which tells the Finally below to free whatever was obtained.
                    result = header
                End If
            End If
        Finally
            ' On any failure, including an exception, the blocks obtained so far are freed in
            ' reverse order of allocation.
            If result = IntPtr.Zero Then
                If columns <> IntPtr.Zero Then
                    NativeMemory.rtp(columns)
                    columns = IntPtr.Zero
                End If
                If caches <> IntPtr.Zero Then
                    NativeMemory.rtp(caches)
                    caches = IntPtr.Zero
                End If
                If entries <> IntPtr.Zero Then
                    NativeMemory.rtp(entries)
                    entries = IntPtr.Zero
                End If
                If header <> IntPtr.Zero Then
                    NativeMemory.rtp(header)
                    header = IntPtr.Zero
                End If
            End If
        End Try
        Return result
    End Function

    Private Shared Sub FreeNative(ByVal buffer As IntPtr)
        ' A zero pointer is ignored, so calling this with no block does nothing.
        If buffer = IntPtr.Zero Then
            Return
        End If
        Dim offset As Integer = 0
        offset = MemoryAccess.AlignOffset(offset, 4, IntPtr.Size)
        Dim entries As IntPtr = MemoryAccess.ReadIntPtr(buffer, offset)
        Dim caches, columns As IntPtr
        Dim entriesOffset As Integer = offset
        ' These two steps skip over the cache count to reach the caches pointer, following the
        ' order AllocateNative wrote the fields.
        offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, 4)
        offset = MemoryAccess.AlignOffset(offset, 4, IntPtr.Size)
        caches = MemoryAccess.ReadIntPtr(buffer, offset)
        Dim cachesOffset As Integer = offset
        offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, IntPtr.Size)
        columns = MemoryAccess.ReadIntPtr(buffer, offset)
        Dim columnsOffset As Integer = offset
        ' The array blocks are freed before the header because their pointers are read from it,
        ' and each pointer field in the header is zeroed as its block is released.
        If columns <> IntPtr.Zero Then
            NativeMemory.rtp(columns)
            columns = IntPtr.Zero
            MemoryAccess.WriteIntPtr(buffer, columnsOffset, columns)
        End If
        If caches <> IntPtr.Zero Then
            NativeMemory.rtp(caches)
            caches = IntPtr.Zero
            MemoryAccess.WriteIntPtr(buffer, cachesOffset, caches)
        End If
        If entries <> IntPtr.Zero Then
            NativeMemory.rtp(entries)
            entries = IntPtr.Zero
            MemoryAccess.WriteIntPtr(buffer, entriesOffset, entries)
        End If
        If buffer <> IntPtr.Zero Then
            NativeMemory.rtp(buffer)
            buffer = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' Builds a new NativeBuffer4 into target from a header laid out as AllocateNative writes it. A
    ''' zero buffer leaves target untouched. Otherwise target is assigned before any table is
    ''' filled, so an early return leaves a partly populated object.
    ''' </summary>
    Friend Shared Sub ReadFromNative(ByVal buffer As IntPtr, ByVal includeSlots As Boolean, ByRef target As NativeBuffer4)
        If buffer = IntPtr.Zero Then
            Return
        End If
        Dim offset As Integer = 0
        Dim slotState As SlotState
        Dim i, j, k As Integer
        Dim entryCount As Integer = MemoryAccess.ReadInt32(buffer, offset)
        offset = MemoryAccess.AlignOffset(offset, 4, IntPtr.Size)
        Dim tables As HandleTables
        Dim cacheCount As Integer
        Dim columnsPtr As IntPtr
        Dim slots As SlotInfo()
        Dim headers As HeaderInfo()
        Dim entryType, cacheType As Type
        Dim columns As ColumnTag()
        Dim columnType As Type
        Dim entriesPtr As IntPtr = MemoryAccess.ReadIntPtr(buffer, offset)
        offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, 4)
        cacheCount = MemoryAccess.ReadInt32(buffer, offset)
        offset = MemoryAccess.AlignOffset(offset, 4, IntPtr.Size)
        Dim cachesPtr As IntPtr = MemoryAccess.ReadIntPtr(buffer, offset)
        columnsPtr = IntPtr.Zero
        ' Without includeSlots, the columns pointer and every field after it are left unread.
        If includeSlots Then
            offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, IntPtr.Size)
            columnsPtr = MemoryAccess.ReadIntPtr(buffer, offset)
        End If
        target = New NativeBuffer4(entryCount, cacheCount)
        tables = target.GetPrimary()
        If tables Is Nothing Then
            Return
        End If
        slots = tables.GetPrimaryTable()
        If slots Is Nothing Then
            Return
        End If
        headers = tables.GetSecondaryTable()
        If headers Is Nothing Then
            Return
        End If
        entryType = GetType(NativeMethods2.aon)
        Dim entrySize As Integer = Marshal.SizeOf(entryType)
        Dim entry As NativeMethods2.aon
        ' Elements are read at strides of the marshalled size. The loops assume the tables created
        ' for target hold at least entryCount and cacheCount items.
        For i = 0 To entryCount - 1
            entry = DirectCast(Marshal.PtrToStructure(MemoryAccess.OffsetPointer(entriesPtr, i * entrySize), entryType), NativeMethods2.aon)
            slots(i) = New SlotInfo(entry)
        Next
        cacheType = GetType(NativeMethods2.CacheInfo)
        Dim cacheSize As Integer = Marshal.SizeOf(cacheType)
        For j = 0 To cacheCount - 1
            Dim cache As NativeMethods2.CacheInfo = DirectCast(Marshal.PtrToStructure(MemoryAccess.OffsetPointer(cachesPtr, j * cacheSize), cacheType), NativeMethods2.CacheInfo)
            headers(j) = New HeaderInfo(cache)
        Next
        If includeSlots Then
            slotState = target.GetSecondary()
            If slotState Is Nothing Then
                Return
            End If
            columns = slotState.GetSlots()
            If columns Is Nothing Then
                Return
            End If
            columnType = GetType(NativeMethods2.ColumnInfo)
            Dim columnSize As Integer = Marshal.SizeOf(columnType)
            For k = 0 To entryCount - 1
                Dim column As NativeMethods2.ColumnInfo = DirectCast(Marshal.PtrToStructure(MemoryAccess.OffsetPointer(columnsPtr, k * columnSize), columnType), NativeMethods2.ColumnInfo)
                columns(k) = New ColumnTag(column)
            Next
            ' From here the offset moves from the columns pointer into the trailing scalar fields.
            offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, 4)
            slotState.SetActiveSlot(MemoryAccess.ReadInt32(buffer, offset))
            offset = MemoryAccess.AlignOffset(offset, 4, IntPtr.Size)
            slotState.SetLabel(Utf8Marshal.PtrToString(MemoryAccess.ReadIntPtr(buffer, offset)))
            offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, 4)
            slotState.SetRows(MemoryAccess.ReadInt32(buffer, offset))
            offset = MemoryAccess.AlignOffset(offset, 4, 4)
            slotState.SetColumns(MemoryAccess.ReadInt32(buffer, offset))
            offset = MemoryAccess.AlignOffset(offset, 4, 8)
            slotState.SetRatio(New Nullable(Of Double)(MemoryAccess.ReadDouble(buffer, offset)))
            offset = MemoryAccess.AlignOffset(offset, 8, 8)
            ' The offset still advances past version-gated fields that are not read, so later
            ' fields keep fixed positions whatever the Supports checks return.
            If slotState.SupportsSqlite382() Then
                slotState.SetTimeout(New Nullable(Of Long)(MemoryAccess.ReadInt64(buffer, offset)))
            End If
            offset = MemoryAccess.AlignOffset(offset, 8, 4)
            If slotState.SupportsSqlite390() Then
                slotState.SetSyncMode(New Nullable(Of SyncMode)(CType(MemoryAccess.ReadInt32(buffer, offset), SyncMode)))
            End If
            offset = MemoryAccess.AlignOffset(offset, 4, 8)
            If slotState.SupportsSqlite3100() Then
                slotState.SetMaxSize(New Nullable(Of Long)(MemoryAccess.ReadInt64(buffer, offset)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes source back into an existing header block, and with includeTables also rewrites the
    ''' entries and caches arrays. Any failed check returns without further writes, and the counts
    ''' already stored in the buffer decide how many elements are written.
    ''' </summary>
    Friend Shared Sub WriteToNative(ByVal source As NativeBuffer4, ByVal buffer As IntPtr, ByVal includeTables As Boolean)
        If source Is Nothing Then
            Return
        End If
        Dim offset As Integer
        Dim slotState As SlotState = source.GetSecondary()
        If slotState Is Nothing Then
            Return
        End If
        Dim i, j, k As Integer
        Dim tables As HandleTables
        Dim slots As SlotInfo()
        Dim headers As HeaderInfo()
        Dim entryCount As Integer
        Dim columns As ColumnTag() = slotState.GetSlots()
        If columns Is Nothing Then
            Return
        End If
        tables = Nothing
        slots = Nothing
        headers = Nothing
        If includeTables Then
            tables = source.GetPrimary()
            If tables Is Nothing Then
                Return
            End If
            slots = tables.GetPrimaryTable()
            If slots Is Nothing Then
                Return
            End If
            headers = tables.GetSecondaryTable()
            If headers Is Nothing Then
                Return
            End If
        End If
        If buffer = IntPtr.Zero Then
            Return
        End If
        offset = 0
        entryCount = MemoryAccess.ReadInt32(buffer, offset)
        ' The count already in the buffer must match the managed lengths, for example 10 native
        ' entries against 10 slots and 10 columns; on a mismatch nothing is written.
        If includeTables AndAlso entryCount <> slots.Length Then
            Return
        End If
        If entryCount <> columns.Length Then
            Return
        End If
        offset = MemoryAccess.AlignOffset(offset, 4, IntPtr.Size)
        Dim cacheCount As Integer
        Dim entriesPtr As IntPtr
        Dim entrySize As Integer
        If includeTables Then
            entriesPtr = MemoryAccess.ReadIntPtr(buffer, offset)
            entrySize = Marshal.SizeOf(GetType(NativeMethods2.aon))
            For i = 0 To entryCount - 1
                Marshal.StructureToPtr(Of NativeMethods2.aon)(New NativeMethods2.aon(slots(i)), MemoryAccess.OffsetPointer(entriesPtr, i * entrySize), False)
            Next
        End If
        ' Without includeTables the cache count is not read and the caches block is left alone,
        ' but the offset still moves past both fields.
        offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, 4)
        cacheCount = If(includeTables, MemoryAccess.ReadInt32(buffer, offset), 0)
        ' The entries block has already been rewritten by this point, so a cache count mismatch
        ' stops after that step.
        If includeTables AndAlso cacheCount <> headers.Length Then
            Return
        End If
        offset = MemoryAccess.AlignOffset(offset, 4, IntPtr.Size)
        Dim cachesPtr As IntPtr
        Dim cacheSize As Integer
        If includeTables Then
            cachesPtr = MemoryAccess.ReadIntPtr(buffer, offset)
            cacheSize = Marshal.SizeOf(GetType(NativeMethods2.CacheInfo))
            For j = 0 To cacheCount - 1
                Marshal.StructureToPtr(Of NativeMethods2.CacheInfo)(New NativeMethods2.CacheInfo(headers(j)), MemoryAccess.OffsetPointer(cachesPtr, j * cacheSize), False)
            Next
        End If
        offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, IntPtr.Size)
        Dim columnsPtr As IntPtr = MemoryAccess.ReadIntPtr(buffer, offset)
        Dim columnSize As Integer = Marshal.SizeOf(GetType(NativeMethods2.ColumnInfo))
        For k = 0 To entryCount - 1
            Marshal.StructureToPtr(Of NativeMethods2.ColumnInfo)(New NativeMethods2.ColumnInfo(columns(k)), MemoryAccess.OffsetPointer(columnsPtr, k * columnSize), False)
        Next
        offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, 4)
        MemoryAccess.WriteInt32(buffer, offset, slotState.GetActiveSlot())
        offset = MemoryAccess.AlignOffset(offset, 4, IntPtr.Size)
        ' Each call marshals a new UTF-8 copy of the label and stores its pointer in the header.
        MemoryAccess.WriteIntPtr(buffer, offset, Utf8Marshal.StringToPtr(slotState.GetLabel(), False))
        offset = MemoryAccess.AlignOffset(offset, IntPtr.Size, 4)
        ' A row count of zero is stored as 1, so GetRows() = 0 writes 1 while 5 writes 5.
        Dim rows As Integer = If(slotState.GetRows() <> 0, slotState.GetRows(), 1)
        MemoryAccess.WriteInt32(buffer, offset, rows)
        offset = MemoryAccess.AlignOffset(offset, 4, 4)
        MemoryAccess.WriteInt32(buffer, offset, slotState.GetColumns())
        offset = MemoryAccess.AlignOffset(offset, 4, 8)
        ' An optional field with no value leaves the native bytes as they were instead of writing
        ' a default.
        If slotState.GetRatio().HasValue Then
            MemoryAccess.WriteDouble(buffer, offset, slotState.GetRatio().GetValueOrDefault())
        End If
        offset = MemoryAccess.AlignOffset(offset, 8, 8)
        ' Fields gated by the Supports checks are written only when the check passes, and the
        ' offset always advances so positions match ReadFromNative.
        If slotState.SupportsSqlite382() Then
            If slotState.GetTimeout().HasValue Then
                MemoryAccess.WriteInt64(buffer, offset, slotState.GetTimeout().GetValueOrDefault())
            End If
        End If
        offset = MemoryAccess.AlignOffset(offset, 8, 4)
        If slotState.SupportsSqlite390() Then
            If slotState.GetSyncMode().HasValue Then
                MemoryAccess.WriteInt32(buffer, offset, CInt(slotState.GetSyncMode().GetValueOrDefault()))
            End If
        End If
        offset = MemoryAccess.AlignOffset(offset, 4, 8)
        If slotState.SupportsSqlite3100() Then
            If slotState.GetMaxSize().HasValue Then
                MemoryAccess.WriteInt64(buffer, offset, slotState.GetMaxSize().GetValueOrDefault())
            End If
        End If
    End Sub

    Public Function GetPrimary() As HandleTables
        Return _tables
    End Function

    Public Function GetSecondary() As SlotState
        Return _slotState
    End Function
End Class
