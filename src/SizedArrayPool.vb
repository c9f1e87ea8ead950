' Pools arrays grouped by exact length in a dictionary of lists, guarded by one SpinLock. Return
' adds arrays to their length's bucket. Rent takes them back last-in first-out and allocates new
' arrays when a bucket runs short. The batch Return nulls each slot it pools, and Clear drops
' every pooled array.
Imports System.Threading

Friend NotInheritable Class SizedArrayPool(Of T0)
    ''' <summary>
    ''' SpinLock is a structure, so it must stay in this field and never be copied; otherwise Enter
    ''' and Exit would act on different locks.
    ''' </summary>
    Private bucketLock As SpinLock = New SpinLock() ' Lock to synchronize the dictionary
    Private buckets As Dictionary(Of Integer, List(Of T0())) = New Dictionary(Of Integer, List(Of T0()))()

    Friend Sub [Return](ByVal array As T0(), ByVal clearArray As Boolean)
        If (array IsNot Nothing) Then
            Dim length As Integer = array.Length
            ' Zero-length arrays are never pooled, so Rent with length 0 always builds a fresh
            ' empty array.
            If (length <> 0) Then
                ' Clearing runs before the lock is taken, which keeps the spin section short.
                If (clearArray) Then
                    System.Array.Clear(array, 0, array.Length)
                End If
                Dim bucket As List(Of T0()) = Nothing
                Dim lockTaken As Boolean = False
                Try
                    bucketLock.Enter(lockTaken)
                    ' Keys are exact lengths, so a 16-element array only serves requests for 16.
                    If (Not buckets.TryGetValue(length, bucket)) Then
                        bucket = New List(Of T0())()
                        buckets(length) = bucket
                    End If

                    bucket.Add(array)
                Finally
                    If (lockTaken) Then bucketLock.Exit()
                End Try
            End If
        End If
    End Sub

    Friend Sub [Return](ByVal arrays As T0()(), ByVal startIndex As Integer, ByVal endIndex As Integer)
        If (arrays IsNot Nothing AndAlso arrays.GetLength(0) <> 0) Then
            ' endIndex is inclusive. Each slot is set to Nothing after pooling, so the caller no
            ' longer holds an array the pool now owns. Null entries pass harmlessly through the
            ' single-array Return.
            For index As Integer = startIndex To endIndex
                [Return](arrays(index), False)
                arrays(index) = Nothing
            Next

        End If
    End Sub

    Friend Sub [Return](ByVal arrays As T0()())
        If (arrays IsNot Nothing AndAlso arrays.GetLength(0) <> 0) Then
            [Return](arrays, 0, arrays.GetLength(0) - 1)
        End If
    End Sub

    Friend Function Rent(ByVal count As Integer, ByVal length As Integer) As T0()()
        Dim result(count - 1)() As T0
        Dim filled As Integer = 0
        Dim lockTaken As Boolean = False
        Dim bucket As List(Of T0()) = Nothing
        Try
            bucketLock.Enter(lockTaken)
            If (buckets.TryGetValue(length, bucket)) Then
                ' Popping from the list's end avoids shifting. For example, with count 3 and 2
                ' pooled arrays, 2 come from the bucket and 1 is allocated below.
                While filled < count AndAlso bucket.Count > 0
                    result(filled) = bucket.Item(bucket.Count - 1)
                    bucket.RemoveAt(bucket.Count - 1)
                    filled = filled + 1
                End While
            End If
        Finally
            If (lockTaken) Then bucketLock.Exit()
        End Try

        ' Any shortfall is allocated after the lock is released.
        While filled < count
            result(filled) = New T0(length - 1) {}
            filled = filled + 1
        End While

        Return result
    End Function

    Friend Function Rent(ByVal length As Integer) As T0()
        Dim lockTaken As Boolean = False
        Dim bucket As List(Of T0())
        Try
            bucketLock.Enter(lockTaken)
            bucket = Nothing
            ' Returning inside Try still runs Finally, so the lock is released.
            If (buckets.TryGetValue(length, bucket) AndAlso bucket.Count > 0) Then
                Dim pooled As T0() = bucket.Item(bucket.Count - 1)
                bucket.RemoveAt(bucket.Count - 1)
                Return pooled
            End If
        Finally
            If (lockTaken) Then bucketLock.Exit()
        End Try

        Return New T0(length - 1) {}
    End Function

    Friend Sub Clear()
        Dim lockTaken As Boolean = False
        Try
            bucketLock.Enter(lockTaken)
            ' Arrays already rented out are unaffected and can still be returned later.
            buckets.Clear()
        Finally
            If (lockTaken) Then bucketLock.Exit()
        End Try
    End Sub
End Class
