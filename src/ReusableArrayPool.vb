''' <summary>
''' Keeps, per thread, lists of returned arrays keyed by exact length, and Rent hands back the most
''' recently returned array of that length before allocating a new one. Rented arrays keep their old
''' contents. Zero-length requests share one empty array and are never pooled. Lists grow without
''' limit, and an array returned twice is stored twice.
''' </summary>
Friend NotInheritable Class ReusableArrayPool(Of T)
    <ThreadStatic>
    Private Shared _pools As Dictionary(Of Integer, List(Of T()))
    Private Shared _empty As T() = New T(-1) {}

    Public Sub New()
    End Sub

    Friend Shared Function Rent(size As Integer) As T()
        If size = 0 Then
            Return _empty
        End If

        If _pools Is Nothing Then
            _pools = New Dictionary(Of Integer, List(Of T()))
        End If

        Dim bucket As List(Of T()) = Nothing
        If _pools.TryGetValue(size, bucket) AndAlso bucket.Count > 0 Then
            Dim pooled As T() = bucket(bucket.Count - 1)
            bucket.RemoveAt(bucket.Count - 1)
            Return pooled
        End If

        Return New T(size - 1) {}
    End Function

    Friend Shared Sub [Return](items As T())
        If items Is Nothing OrElse items.Length = 0 Then
            Return
        End If

        If _pools Is Nothing Then
            _pools = New Dictionary(Of Integer, List(Of T()))
        End If

        Dim bucket As List(Of T()) = Nothing
        If Not _pools.TryGetValue(items.Length, bucket) Then
            bucket = New List(Of T())
            _pools(items.Length) = bucket
        End If

        bucket.Add(items)
    End Sub
End Class
