''' <summary>
''' Stores a set of 32-bit unsigned values in hash-set buckets chosen by the value's high bits, so
''' range scans only touch the buckets covering the range. The bucket index is the value shifted
''' right by shiftBits. Once an index would reach 65536, the set rebalances with a wider shift and
''' redistributes every stored value. Add, Contains and both scans rely on the same shift, span and
''' mask.
''' </summary>
Friend NotInheritable Class SparseBitSet

	Private buckets() As HashSet(Of UInteger)
	Private shiftBits As UInteger
	Private bucketSpan As UInteger
	Private rangeMask As UInteger

	Public Sub New()
		buckets = New HashSet(Of UInteger)() {}

		shiftBits = 1
		bucketSpan = 2
		rangeMask = Not (bucketSpan - 1UI)
	End Sub

	Private Sub Rebalance(value As UInteger)

		Dim newBuckets() As HashSet(Of UInteger) = New HashSet(Of UInteger)() {}
		Dim d As Integer
		Dim index As UInteger

		' The new shift is the bit length of the value aligned up to 65536 and divided by 65536.
		' For 131072, k is 2, giving shift 2 and span 4, so 131072 lands in bucket 32768.
		Dim k As UInteger = CUInt(SizeFormatter.AlignUp(value, 65536L) \ 65536L)

		Dim g As UInteger = 0
		Do While CLng(k) > 0
			g += 1I
			k >>= 1
		Loop

		shiftBits = g
		bucketSpan = CUInt(1 << CInt(shiftBits))
		rangeMask = Not (bucketSpan - 1UI)

		Dim bucket As HashSet(Of UInteger)
		Dim gw = buckets.Length - 1
		d = 0
		Do While d <= gw

			If buckets(d) IsNot Nothing Then
				For Each f As UInteger In buckets(d)

					index = f >> CInt(shiftBits)
					If index > UBound(newBuckets) Then
						ReDim Preserve newBuckets(CInt(index))
					End If
					bucket = newBuckets(CInt(index))
					If bucket Is Nothing Then
						bucket = New HashSet(Of UInteger)()
						newBuckets(CInt(index)) = bucket
					End If
					bucket.Add(f)
				Next
			End If
			d += 1
		Loop
		buckets = newBuckets
	End Sub

	Friend Function Add(value As UInteger) As Boolean

		Dim c As UInteger = value >> CInt(shiftBits)
		' Contains rebalances on a large value too, so a lookup can reorganise the buckets.
		If c >= &H10000UI Then
			Rebalance(value)
			c = value >> CInt(shiftBits)
		End If

		If c > UBound(buckets) Then
			ReDim Preserve buckets(CInt(c))
		End If

		Dim d As HashSet(Of UInteger) = buckets(CInt(c))
		If d Is Nothing Then
			d = New HashSet(Of UInteger)()
			buckets(CInt(c)) = d
		End If
		Return d.Add(value)
	End Function

	Friend Function Contains(value As UInteger) As Boolean

		Dim c As UInteger = value >> CInt(shiftBits)
		If c >= &H10000UI Then
			Rebalance(value)
			c = value >> CInt(shiftBits)
		End If

		If c > UBound(buckets) Then
			Return False
		End If

		Dim d As HashSet(Of UInteger) = buckets(CInt(c))
		If d Is Nothing Then
			Return False
		End If

		Return d.Contains(value)
	End Function

	Friend Sub ForEachKey(action As KeyAction)

		Dim gw = buckets.Length - 1
		Dim j As Integer = 0
		Do While j <= gw

			Dim d As HashSet(Of UInteger) = buckets(j)
			If d IsNot Nothing Then
				For Each key As UInteger In d
					action.Invoke(key)
				Next
			End If
			j += 1
		Loop
	End Sub

	Friend Sub ForEachInRange(low As UInteger, high As UInteger, action As KeyAction)

		If buckets.Length = 0 Then
			Return
		End If

		' Both ends are rounded down to bucket boundaries, and whole buckets are visited from
		' low's bucket through the one after high's. With shift 1, low 5 and high 9 visit buckets
		' 2 to 5, covering values 4 to 11, so the action can receive keys outside the range. Keys
		' arrive in hash-set order, not sorted.
		low = low And rangeMask

		Dim upper As ULong = CULng(high And rangeMask) + CULng(bucketSpan)

		Dim j As UInteger
		' An upper bound past UInteger.MaxValue is clamped to the last bucket.
		If upper > UInteger.MaxValue Then
			j = CUInt(UBound(buckets))
		Else
			j = CUInt(upper) >> CInt(shiftBits)
			If j > UBound(buckets) Then
				j = CUInt(UBound(buckets))
			End If
		End If

		Dim first As UInteger = low >> CInt(shiftBits)

		If first <= UBound(buckets) Then
			For k = CInt(first) To CInt(j)
				Dim d As HashSet(Of UInteger) = buckets(k)
				If d IsNot Nothing Then
					For Each key As UInteger In d
						action.Invoke(key)
					Next
				End If
			Next
		End If
	End Sub

	Friend Sub Clear()
		buckets = New HashSet(Of UInteger)() {}

		shiftBits = 1
		bucketSpan = 2
		rangeMask = Not (bucketSpan - 1UI)
	End Sub

	Friend Delegate Sub KeyAction(key As UInteger)
End Class
