''' <summary>
''' Gathers copy segments, each made of a storage start, a buffer index and a length. It merges
''' segments that continue one another in both storage and buffer, then issues one cached read per
''' merged segment in storage order. Callers add segments with AddSegment, call WriteSegments, and
''' return entries through Reset. Entries come from one pool shared by every collector.
''' </summary>
Public NotInheritable Class SegmentCollector
    Implements IResettable, CacheItem

    Private Shared unit_pool As ObjectPool(Of SegmentEntry) = New ObjectPool(Of SegmentEntry)(StringResolver.Lookup(-2108048573))
    Friend Shared SegmentPool As ObjectPool(Of SegmentCollector) = New ObjectPool(Of SegmentCollector)(StringResolver.Lookup(-2108048553))

    Private NotInheritable Class SegmentEntry
        Implements IResettable, CacheItem

        Friend Start As Long
        Friend Index As Long
        Friend Length As Long

        Public Sub New()
        End Sub

        Friend Sub CopyFrom(prototype As SegmentEntry)
            Start = prototype.Start
            Index = prototype.Index
            Length = prototype.Length
        End Sub

        Friend Function GetEnd() As Long
            Return Start + Length
        End Function

        Friend Function GetIndexEnd() As Long
            Return Index + Length
        End Function

        Public Sub ReleaseEntry() Implements IResettable.Reset
        End Sub

        Public Sub ClearEntry() Implements IResettable.RefreshFromPool
        End Sub

        ''' <summary>
        ''' Fixed size estimate of 48 bytes for a pooled entry.
        ''' </summary>
        Public Function FixedSize() As Long Implements CacheItem.GetByteSize
            Return 6 * 8
        End Function
    End Class

    Private data_list1 As List(Of SegmentEntry)
    Private data_list2 As List(Of SegmentEntry)

    Public Sub New()
        data_list1 = New List(Of SegmentEntry)()
        data_list2 = New List(Of SegmentEntry)()
    End Sub

    Friend Sub AddSegment(start As Long, index As Long, length As Long)
        Dim item As SegmentEntry

        ' Empty segments are dropped, so they never reach the merge step.
        If (length = 0) Then
            Return
        End If

        item = unit_pool.Rent()
        item.Start = start
        item.Index = index
        item.Length = length
        data_list1.Add(item)
    End Sub

    Private Function CompareByStart(item1 As SegmentEntry, item2 As SegmentEntry) As Integer
        Return item1.Start.CompareTo(item2.Start)
    End Function

    Friend Function WriteSegments(stream As StorageDevice2, data As Byte(), position As Integer) As Boolean
        Dim result As Boolean
        If (data_list1.Count = 0) Then
            result = True
        Else
            Dim source_item As SegmentEntry
            Dim i As Integer
            Dim current_item As SegmentEntry
            Dim last_item_on_list2 As SegmentEntry
            Dim new_item As SegmentEntry
            Dim flag As Boolean
            ' Sorting by buffer index places neighbouring pieces next to each other. For example,
            ' (start 100, index 0, length 10) followed by (110, 10, 5) merges into (100, 0, 15). A
            ' following (120, 15, 5) stays separate because 120 is not 115.
            data_list1.Sort(Function(left As SegmentEntry, right As SegmentEntry) left.Index.CompareTo(right.Index))
            new_item = unit_pool.Rent()
            ' Merged entries are fresh copies, so lengthening them leaves the entries in
            ' data_list1 unchanged.
            new_item.CopyFrom(data_list1(0))
            data_list2.Add(new_item)
            For i = 1 To data_list1.Count - 1
                last_item_on_list2 = data_list2(data_list2.Count - 1)
                source_item = data_list1(i)
                If source_item.Start = last_item_on_list2.GetEnd() AndAlso source_item.Index = last_item_on_list2.GetIndexEnd() Then
                    last_item_on_list2.Length += source_item.Length
                Else
                    new_item = unit_pool.Rent()
                    new_item.CopyFrom(source_item)
                    data_list2.Add(new_item)
                End If
            Next i
            data_list2.Sort(AddressOf CompareByStart)
            flag = True
            For i = 0 To data_list2.Count - 1
                current_item = data_list2(i)
                ' And does not short-circuit, so every segment is read even after one read fails.
                ' The result is True only if every read succeeds, and it is also True when no
                ' segment was added.
                flag = flag And stream.TryReadCached(current_item.Start, data, current_item.Length, CInt(current_item.Index), position)
            Next i
            result = flag
        End If
        Return result
    End Function

    Public Sub ReleasePools() Implements IResettable.Reset
        unit_pool.ReturnRange(data_list1)
        unit_pool.ReturnRange(data_list2)
    End Sub

    Public Sub Touch() Implements IResettable.RefreshFromPool
    End Sub

    Public Function EstimateSize() As Long Implements CacheItem.GetByteSize
        ' Counts eight 8-byte words plus 8 bytes per reserved slot in each list, using capacity
        ' rather than count.
        Return 8 * 8 + data_list2.Capacity * 8 + data_list1.Capacity * 8
    End Function
End Class
