' Stores a growable array of value-type elements in a temporary, delete-on-close swap file instead
' of in memory, split into 16384-byte pages. Each read or write maps an element index to a page
' and an offset within it, then copies bytes between the page and a pinned staging area with
' NativeCrypto.MemCopy. Pages stay in a 256-entry LRU cache, and the most recently touched page is
' kept as a shortcut in front of it. A dirty page reaches the file only when its cache slot is
' reused for another page, or when FlushAll runs before a buffered range read. Every public entry
' point is synchronized on the instance, so the cache, the shortcut and the file position are
' never changed by two calls at once.
Option Strict Off
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

''' <summary>
''' Only whole elements fit in a page, and an element never spans two pages, so any leftover bytes
''' at the end of a page are unused.
''' </summary>
Friend NotInheritable Class PagedSwapArray(Of T As Structure)
    ''' <summary>
    ''' One 16384-byte page of the swap file held in memory, plus the file offset it was loaded from
    ''' and whether it has changed since.
    ''' </summary>
    Private NotInheritable Class Page
        Friend Data(16383) As Byte
        Friend FileOffset As Int64
        Friend IsDirty As Boolean
        ''' <summary>
        ''' Data is pinned for the page's whole lifetime, so Address stays valid for the raw MemCopy
        ''' calls; the finalizer releases the pin.
        ''' </summary>
        Private _handle As GCHandle
        Friend Address As Int64
        Public Sub New()
            _handle = GCHandle.Alloc(Data, GCHandleType.Pinned)
            Address = _handle.AddrOfPinnedObject.ToInt64
        End Sub
        Public Overrides Function ToString() As String
            Return String.Format("Offset={0:X16} Modified={1}", FileOffset, IsDirty)
        End Function
        Protected Overrides Sub Finalize()
            If (_handle.IsAllocated) Then _handle.Free()
            MyBase.Finalize()
        End Sub
    End Class
    ''' <summary>
    ''' Size in bytes of one marshalled T, the stride of elements within a page.
    ''' </summary>
    Private _elementSize As Int64
    ''' <summary>
    ''' Integer division of the page size by the element size; e.g. a 12-byte T gives 1365 elements
    ''' per page, with 4 bytes unused.
    ''' </summary>
    Private _elementsPerPage As Int64
    ''' <summary>
    ''' Largest index ever written, or -1 when nothing has been written; reads above it return
    ''' _default without touching the file.
    ''' </summary>
    Private _highestIndex As Int64
    ''' <summary>
    ''' Highest page the file has been extended to cover; the file length is kept at (_highestPage +
    ''' 1) * 16384.
    ''' </summary>
    Private _highestPage As Int64
    Private _file As FileStream
    Private _cache As LruCache(Of Int64, Page)
    ''' <summary>
    ''' _lastPageIndex and _lastPage cache the page used by the previous call, so runs of accesses
    ''' to one page skip the LRU lookup. -1 means no page is cached yet.
    ''' </summary>
    Private _lastPageIndex As Int64
    Private _lastPage As Page
    Private _default As T
    ''' <summary>
    ''' One-element array pinned in the constructor; it is the source or destination for
    ''' single-element copies, so a T is moved as raw bytes through _singleAddress.
    ''' </summary>
    Private _single As T()
    Private _singleAddress As IntPtr
    Private _singleHandle As GCHandle
    Public Sub New()
        _elementSize = Marshal.SizeOf(Of T)()
        _elementsPerPage = 16384L \ Marshal.SizeOf(Of T)()
        _highestIndex = -1
        _highestPage = -1
        _cache = New LruCache(Of Int64, Page)(256)
        _lastPageIndex = -1
        _lastPage = Nothing
        _single = New T(0) {}
        _singleHandle = GCHandle.Alloc(_single, GCHandleType.Pinned)
        _singleAddress = _singleHandle.AddrOfPinnedObject
        _highestIndex = -1
        ' The temp folder comes from a settings section and key when both are present, otherwise
        ' from Path.GetTempPath; SettingsCache is read under its SyncRoot.
        Dim sectionName As String = StringResolver.Lookup(-2108064611)
        Dim keyName As String = StringResolver.Lookup(-2108067929)
        Dim tempFolder As String
        Dim defaultFolder As String = Path.GetTempPath()
        SyncLock SettingsCache.SyncRoot
            Dim section As Dictionary(Of String, String) = Nothing
            Dim setting As String = Nothing
            If (Not SettingsCache.Sections.TryGetValue(sectionName, section)) Then
                tempFolder = defaultFolder
            ElseIf (Not section.TryGetValue(keyName, setting)) Then
                tempFolder = defaultFolder
            Else
                tempFolder = setting
            End If
        End SyncLock
        ' The folder and the GUID are joined with no separator, so a configured folder must end
        ' with a path separator, as Path.GetTempPath's result does.
        Dim strFileName As String = String.Format("{0}{1}.tmp", tempFolder, Guid.NewGuid(), Helpers.NextRandomLong(4294967295L))
        ' DeleteOnClose removes the swap file when the stream closes, and FileShare.Read lets
        ' other handles only read it while it is open.
        _file = New FileStream(strFileName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read, 16384, FileOptions.DeleteOnClose)
        ' Marks the file sparse so that extending it with SetLength does not allocate disk space
        ' for pages that are never written. Such pages read back as zeros.
        SetSparse(_file.SafeFileHandle)
    End Sub
    Friend Function GetHighestIndex() As Int64
        Return _highestIndex
    End Function
    ''' <summary>
    ''' Releases the pin on the staging array; Page instances release their own pins.
    ''' </summary>
    Protected Overrides Sub Finalize()
        If (_singleHandle.IsAllocated) Then _singleHandle.Free()
        MyBase.Finalize()
    End Sub
    ''' <summary>
    ''' Issues FSCTL_SET_SPARSE with no input or output buffer; the call's result is not checked, so
    ''' a volume without sparse support simply leaves the file non-sparse.
    ''' </summary>
    Private Shared Sub SetSparse(a As Microsoft.Win32.SafeHandles.SafeFileHandle)
        Const FSCTL_SET_SPARSE As Int32 = &H900C4
        Dim bytesReturned As Int32 = 0
        NativeMethods3.DeviceIoControl(a, FSCTL_SET_SPARSE, IntPtr.Zero, 0UI, IntPtr.Zero, 0UI, bytesReturned, IntPtr.Zero)
    End Sub
    ''' <summary>
    ''' Copies element uiDataIndex into x. Example with 1365 elements per page: index 3000 is page
    ''' 2, offset 270, which is byte 270 * 12 = 3240 of that page.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> Friend Sub ReadElement(uiDataIndex As Int64, ByRef x As T)
        Dim iNodeIndex As Int64
        Dim iNodeOffset As Int64
        If (uiDataIndex < 0) Then Throw New IndexOutOfRangeException()
        iNodeIndex = uiDataIndex \ _elementsPerPage
        iNodeOffset = uiDataIndex Mod _elementsPerPage

        ' An index above the highest written one yields the default T, and no page is loaded.
        If (uiDataIndex > GetHighestIndex()) Then
            x = _default
            Exit Sub
        End If

        ' Reads can also grow the file, so the later Seek and full-page Read always stay within
        ' its length.
        If (iNodeIndex > _highestPage) Then
            _highestPage = iNodeIndex
            _file.SetLength((_highestPage + 1) * 16384)
        End If

        Dim slot As Page = Nothing
        Dim result As Int64 = 0
        Dim node As Page = Nothing

        ' Fast path: the page touched by the previous call is reused without consulting the LRU
        ' cache.
        If (_lastPageIndex = iNodeIndex) Then
            ' The last accessed node is this same node.
            NativeCrypto.MemCopy(_singleAddress, New IntPtr(_lastPage.Address + _elementSize * iNodeOffset), New IntPtr(_elementSize))
        Else

            ' On a hit, node is the cached page. On a miss, slot receives a page object to reuse
            ' (possibly one being evicted) or Nothing, and the page is then loaded into it.
            If (_cache.TryGetOrEvict(iNodeIndex, node, slot)) Then
                ' The value was found in the cache.
                NativeCrypto.MemCopy(_singleAddress, New IntPtr(node.Address + _elementSize * iNodeOffset), New IntPtr(_elementSize))
                _lastPageIndex = iNodeIndex
                _lastPage = node
            Else
                ' The value wasn't found in the cache.
                If (slot Is Nothing) Then slot = New Page()
                ' Flush whatever's in the slot.
                If (slot.IsDirty) Then
                    ' A reused slot may still hold changes to its previous page, so those are
                    ' written back at that page's old offset before the buffer is overwritten;
                    ' otherwise they would be lost.
                    result = _file.Seek(slot.FileOffset, SeekOrigin.Begin)

                    If (result <> slot.FileOffset) Then
                        Throw New Helpers.DataException()
                    End If

                    _file.Write(slot.Data, 0, slot.Data.Length)
                    slot.IsDirty = False
                End If
                ' The page is read from its position in the file; pages never written read as
                ' zeros because the file was only extended.
                slot.FileOffset = iNodeIndex * 16384
                result = _file.Seek(slot.FileOffset, SeekOrigin.Begin)

                If (result <> slot.FileOffset) Then
                    Throw New Helpers.DataException()
                End If

                _file.Read(slot.Data, 0, slot.Data.Length)
                slot.IsDirty = False
                NativeCrypto.MemCopy(_singleAddress, New IntPtr(slot.Address + _elementSize * iNodeOffset), New IntPtr(_elementSize))
                ' The loaded page is registered under its page index and also becomes the shortcut
                ' page, so the next access to it takes the fast path.
                _cache.AddOrUpdate(iNodeIndex, slot)
                _lastPageIndex = iNodeIndex
                _lastPage = slot
            End If
        End If

        ' The MemCopy above filled _single(0) with the element's bytes; this assignment returns it
        ' as a T.
        x = _single(0)
    End Sub
    ''' <summary>
    ''' Copies elementCount elements starting at uiDataIndex into arrayTarget, one page-sized chunk
    ''' at a time through the same cache path as ReadElement. The target array is pinned so chunks
    ''' can be copied straight into it.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> Friend Sub ReadRange(uiDataIndex As Int64, arrayTarget As T(), elementCount As Int64)
        Dim node As Page = Nothing
        Dim iNodeIndex As Int64
        Dim iNodeOffset As Int64
        Dim iReadNodeSize As Int32
        Dim pinnedNodeAddr As IntPtr
        Dim result As Int64 = 0
        Dim filePos2 As Int64
        Dim node2 As Page
        If (uiDataIndex < 0) Then Throw New IndexOutOfRangeException()
        If (elementCount = 0) Then Exit Sub

        ' The whole request is treated as unwritten only when its first index is above the highest
        ' written one; a range that starts below and runs past it is read from the pages as they
        ' are.
        If (uiDataIndex > GetHighestIndex()) Then
            For h As Int32 = 0 To CInt(elementCount - 1)
                arrayTarget(h) = _default
            Next
            Exit Sub
        End If

        ' Index of the page holding the element just past the range, used to grow the file before
        ' any page is read.
        filePos2 = (uiDataIndex + elementCount) \ _elementsPerPage

        If (filePos2 > _highestPage) Then
            _highestPage = filePos2
            _file.SetLength((_highestPage + 1) * 16384)
        End If

        Dim pinnedTarget As GCHandle = GCHandle.Alloc(arrayTarget, GCHandleType.Pinned)
        pinnedNodeAddr = pinnedTarget.AddrOfPinnedObject()

        Try
            While (elementCount > 0)
                iNodeIndex = uiDataIndex \ _elementsPerPage
                iNodeOffset = uiDataIndex Mod _elementsPerPage
                ' The chunk size is the rest of the request or the rest of the current page,
                ' whichever is smaller. E.g. with 1365 per page, start 1360 and count 10 read 5
                ' elements from page 0, then 5 from page 1.
                iReadNodeSize = CInt(Math.Min(elementCount, _elementsPerPage - iNodeOffset))
                node2 = Nothing
                node = Nothing

                If (_lastPageIndex = iNodeIndex) Then
                    ' The last accessed node is this same node.
                    NativeCrypto.MemCopy(pinnedNodeAddr, New IntPtr(_lastPage.Address + _elementSize * iNodeOffset), New IntPtr(_elementSize * iReadNodeSize))
                Else

                    If (_cache.TryGetOrEvict(iNodeIndex, node, node2)) Then
                        ' The value was found in the cache.
                        NativeCrypto.MemCopy(pinnedNodeAddr, New IntPtr(node.Address + _elementSize * iNodeOffset), New IntPtr(_elementSize * iReadNodeSize))
                        _lastPageIndex = iNodeIndex
                        _lastPage = node
                    Else
                        ' The value wasn't found in the cache.
                        If (node2 Is Nothing) Then node2 = New Page()
                        ' Flush whatever's in the slot.
                        If (node2.IsDirty) Then
                            result = _file.Seek(node2.FileOffset, SeekOrigin.Begin)
                            If (result <> node2.FileOffset) Then Throw New Helpers.DataException()
                            _file.Write(node2.Data, 0, node2.Data.Length)
                            node2.IsDirty = False
                        End If
                        node2.FileOffset = iNodeIndex * 16384
                        result = _file.Seek(node2.FileOffset, SeekOrigin.Begin)
                        If (result <> node2.FileOffset) Then Throw New Helpers.DataException()
                        _file.Read(node2.Data, 0, node2.Data.Length)
                        node2.IsDirty = False
                        NativeCrypto.MemCopy(pinnedNodeAddr, New IntPtr(node2.Address + _elementSize * iNodeOffset), New IntPtr(_elementSize * iReadNodeSize))
                        _cache.AddOrUpdate(iNodeIndex, node2)
                        _lastPageIndex = iNodeIndex
                        _lastPage = node2
                    End If
                End If

                ' Moves the destination pointer by the bytes just copied and the source index by
                ' the elements just copied, keeping the two in step.
                pinnedNodeAddr = IntPtr.Add(pinnedNodeAddr, CInt(iReadNodeSize * _elementSize))
                uiDataIndex += iReadNodeSize
                elementCount -= iReadNodeSize
            End While
        Finally
            pinnedTarget.Free()
        End Try
    End Sub
    ''' <summary>
    ''' Reads the same range as ReadRange, but with one file read covering every page it spans, into
    ''' a pooled buffer, instead of going through the page cache.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> Friend Sub ReadRangeViaBuffer(uiDataIndex As Int64, arrayTarget As T(), elementCount As Int64)
        Dim filePos2 As Int64
        If (uiDataIndex < 0) Then Throw New IndexOutOfRangeException()
        If (elementCount = 0) Then Exit Sub
        If (uiDataIndex > GetHighestIndex()) Then
            For h As Int32 = 0 To CInt(elementCount - 1)
                arrayTarget(h) = _default
            Next
            Exit Sub
        End If
        ' Dirty cached pages are written first so the file, which is read directly below, holds
        ' the latest values.
        FlushAll()
        filePos2 = (uiDataIndex + elementCount) \ _elementsPerPage

        If (filePos2 > _highestPage) Then
            _highestPage = filePos2
            _file.SetLength((_highestPage + 1) * 16384)
        End If

        Dim pinnedTarget As GCHandle = GCHandle.Alloc(arrayTarget, GCHandleType.Pinned)
        Dim pinnedNodeAddr As IntPtr = pinnedTarget.AddrOfPinnedObject()
        Dim currentNodeIndex As Int64 = uiDataIndex \ _elementsPerPage
        ' Buffer size is the number of pages spanned times 16384; e.g. start 1360 and count 10 at
        ' 1365 per page span pages 0 and 1, so 32768 bytes.
        Dim fileData As Byte() = BufferPool.RentBuffer(CInt(((uiDataIndex + elementCount - 1) \ _elementsPerPage - currentNodeIndex + 1L) * 16384L))
        Dim pinnedFileData As GCHandle = GCHandle.Alloc(fileData, GCHandleType.Pinned)

        Try

            If (_file.Seek(currentNodeIndex * 16384, SeekOrigin.Begin) <> currentNodeIndex * 16384) Then Throw New Helpers.DataException()
            _file.Read(fileData, 0, fileData.Length)
            ' u2 counts elements from the start of the first page read, so u2 \ _elementsPerPage
            ' gives the page's position inside fileData.
            Dim u2 As Int64 = uiDataIndex Mod _elementsPerPage

            While (elementCount > 0)
                Dim iNodeIndex2 As Int64 = u2 \ _elementsPerPage
                Dim iNodeOffset2 As Int64 = u2 Mod _elementsPerPage
                Dim iReadNodeSize2 As Int32 = CInt(Math.Min(elementCount, _elementsPerPage - iNodeOffset2))
                ' The source address is the buffer start, plus whole pages, plus the element
                ' offset within the page; this skips the unused tail bytes of each page.
                NativeCrypto.MemCopy(pinnedNodeAddr, New IntPtr(pinnedFileData.AddrOfPinnedObject.ToInt64 + iNodeIndex2 * 16384 + _elementSize * iNodeOffset2), New IntPtr(_elementSize * iReadNodeSize2))
                pinnedNodeAddr = IntPtr.Add(pinnedNodeAddr, CInt(iReadNodeSize2 * _elementSize))
                u2 += iReadNodeSize2
                elementCount -= iReadNodeSize2
            End While
        Finally
            pinnedTarget.Free()
            pinnedFileData.Free()
            ' The pins are released before the buffer goes back to the pool.
            BufferPool.ReturnBuffer(fileData)
        End Try
    End Sub
    ''' <summary>
    ''' Stores x at uiDataIndex, first raising the highest written index so later reads of this
    ''' index return the stored value instead of the default.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> Friend Sub WriteElement(uiDataIndex As Int64, x As T)
        Dim iNodeIndex As Int64
        Dim iNodeOffset As Int64
        Dim result As Int64 = 0

        If (uiDataIndex < 0) Then Throw New IndexOutOfRangeException()
        If (uiDataIndex > _highestIndex) Then _highestIndex = uiDataIndex
        iNodeIndex = uiDataIndex \ _elementsPerPage
        iNodeOffset = uiDataIndex Mod _elementsPerPage

        If (iNodeIndex > _highestPage) Then
            _highestPage = iNodeIndex
            _file.SetLength((_highestPage + 1) * 16384)
        End If

        ' The value is staged in the pinned array so it can be copied into the page as raw bytes.
        _single(0) = x
        Dim slot As Page = Nothing
        Dim node2 As Page = Nothing

        If (_lastPageIndex = iNodeIndex) Then
            ' The last accessed node is this same node.
            NativeCrypto.MemCopy(New IntPtr(_lastPage.Address + _elementSize * iNodeOffset), _singleAddress, New IntPtr(_elementSize))
            ' Marking the page dirty is what makes a later eviction or FlushAll write it back to
            ' the file.
            _lastPage.IsDirty = True
        ElseIf (_cache.TryGetOrEvict(iNodeIndex, node2, slot)) Then
            ' The value was found in the cache.
            NativeCrypto.MemCopy(New IntPtr(node2.Address + _elementSize * iNodeOffset), _singleAddress, New IntPtr(_elementSize))
            node2.IsDirty = True
            _lastPage = node2
            _lastPageIndex = iNodeIndex
        Else
            ' The value wasn't found in the cache.
            If (slot Is Nothing) Then slot = New Page()
            ' Flush whatever's in the slot.

            If (slot.IsDirty) Then
                result = _file.Seek(slot.FileOffset, SeekOrigin.Begin)

                If (result <> slot.FileOffset) Then
                    Throw New Helpers.DataException()
                End If

                _file.Write(slot.Data, 0, slot.Data.Length)
            End If

            ' On a miss the page is read from the file before one element is overwritten, so the
            ' other elements in that page keep their stored values.
            slot.IsDirty = True
            slot.FileOffset = iNodeIndex * 16384
            result = _file.Seek(slot.FileOffset, SeekOrigin.Begin)

            If (result <> slot.FileOffset) Then
                Throw New Helpers.DataException()
            End If

            _file.Read(slot.Data, 0, slot.Data.Length)
            NativeCrypto.MemCopy(New IntPtr(slot.Address + _elementSize * iNodeOffset), _singleAddress, New IntPtr(_elementSize))
            _cache.AddOrUpdate(iNodeIndex, slot)
            _lastPage = slot
            _lastPageIndex = iNodeIndex
        End If
    End Sub
    ''' <summary>
    ''' Writes elementCount elements from arrayTarget starting at uiDataIndex, page chunk by page
    ''' chunk, marking each touched page dirty.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> Friend Sub WriteRange(uiDataIndex As Int64, arrayTarget As T(), elementCount As Int64)
        Dim iNodeIndex As Int64
        Dim iNodeOffset As Int64
        Dim iReadNodeSize As Int32
        Dim pinnedNodeAddr As IntPtr
        Dim result As Int64 = 0
        Dim filePos2 As Int64
        Dim node As Page
        Dim node2 As Page

        If (uiDataIndex < 0) Then Throw New IndexOutOfRangeException()
        If (elementCount = 0) Then Exit Sub
        ' The highest written index becomes the range's last index; e.g. start 10 and count 5 make
        ' it at least 14.
        If (uiDataIndex + elementCount - 1 > _highestIndex) Then _highestIndex = uiDataIndex + elementCount - 1

        filePos2 = (uiDataIndex + elementCount) \ _elementsPerPage

        If (filePos2 > _highestPage) Then
            _highestPage = filePos2
            _file.SetLength((_highestPage + 1) * 16384)
        End If

        Dim pinnedTarget As GCHandle = GCHandle.Alloc(arrayTarget, GCHandleType.Pinned)
        pinnedNodeAddr = pinnedTarget.AddrOfPinnedObject

        Try

            While (elementCount > 0)
                iNodeIndex = uiDataIndex \ _elementsPerPage
                iNodeOffset = uiDataIndex Mod _elementsPerPage
                iReadNodeSize = CInt(Math.Min(elementCount, _elementsPerPage - iNodeOffset))
                node = Nothing
                node2 = Nothing

                If (_lastPageIndex = iNodeIndex) Then
                    ' The last accessed node is this same node.
                    NativeCrypto.MemCopy(New IntPtr(_lastPage.Address + _elementSize * iNodeOffset), pinnedNodeAddr, New IntPtr(_elementSize * iReadNodeSize))
                    _lastPage.IsDirty = True
                ElseIf (_cache.TryGetOrEvict(iNodeIndex, node2, node)) Then
                    ' The value was found in the cache.
                    NativeCrypto.MemCopy(New IntPtr(node2.Address + _elementSize * iNodeOffset), pinnedNodeAddr, New IntPtr(_elementSize * iReadNodeSize))
                    node2.IsDirty = True
                    _lastPage = node2
                    _lastPageIndex = iNodeIndex
                Else

                    ' The value wasn't found in the cache.
                    If (node Is Nothing) Then node = New Page()
                    ' Flush whatever's in the slot.
                    If (node.IsDirty) Then
                        result = _file.Seek(node.FileOffset, SeekOrigin.Begin)
                        If (result <> node.FileOffset) Then Throw New Helpers.DataException()
                        _file.Write(node.Data, 0, node.Data.Length)
                    End If

                    ' The page is read first and then overwritten only in the chunk's span, so
                    ' elements outside the span are kept.
                    node.IsDirty = True
                    node.FileOffset = iNodeIndex * 16384
                    result = _file.Seek(node.FileOffset, SeekOrigin.Begin)
                    If (result <> node.FileOffset) Then Throw New Helpers.DataException()
                    _file.Read(node.Data, 0, node.Data.Length)
                    NativeCrypto.MemCopy(New IntPtr(node.Address + _elementSize * iNodeOffset), pinnedNodeAddr, New IntPtr(_elementSize * iReadNodeSize))
                    _cache.AddOrUpdate(iNodeIndex, node)
                    _lastPage = node
                    _lastPageIndex = iNodeIndex
                End If

                pinnedNodeAddr = IntPtr.Add(pinnedNodeAddr, CInt(iReadNodeSize * _elementSize))
                uiDataIndex += iReadNodeSize
                elementCount -= iReadNodeSize
            End While
        Finally
            pinnedTarget.Free()
        End Try
    End Sub
    ''' <summary>
    ''' Walks every cached page and writes the dirty ones back at their own file offsets, clearing
    ''' their dirty flags; the pages stay in the cache.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> Private Sub FlushAll()
        _cache.Enumerate(New LruCache(Of Int64, Page).EntryVisitor(
        Function(key As Int64, node As Page) As Boolean
            If (node.IsDirty) Then
                If (_file.Seek(node.FileOffset, SeekOrigin.Begin) <> node.FileOffset) Then Throw New Helpers.DataException()
                _file.Write(node.Data, 0, node.Data.Length)
                node.IsDirty = False
            End If
            Return True
        End Function))
    End Sub
End Class
