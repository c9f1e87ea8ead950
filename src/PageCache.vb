' Nested helpers for a page cache: a sort key ordered by three descending fields, a comparer on
' one item field, a slot index made of two parallel arrays, a timed entry, and a page record that
' persists two long keys. PageRecord.WriteState writes the outer key and then the inner key as
' eight bytes each after the base state, and ReadState reads them back in that same order after
' the base state. ToString looks up both keys in a table reached through the record's owner to
' report the largest value among the matching items.
Imports ThreadMonitor

Partial Public NotInheritable Class PageCache : Inherits PageStoreBase : Implements IBinaryState

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Partial Private Structure SortKey

        Public Function CompareTo(ByVal other As SortKey) As Integer
            Dim result As Integer = 0

            ' Each comparison is negated, so the order is descending: tpx decides first, then wgd
            ' breaks ties, then tps. For tpx 5 against 3, CompareTo gives 1, which becomes -1, so
            ' the key with 5 sorts first.
            result = 0 - tpx.CompareTo(other.tpx)
            If result <> 0 Then
                Return result
            End If

            result = 0 - wgd.CompareTo(other.wgd)
            If result <> 0 Then
                Return result
            End If

            result = 0 - tps.CompareTo(other.tps)
            Return result
        End Function

    End Structure

    Private NotInheritable Class ItemComparer

        Public Sub New()
        End Sub

        Public Function Compare(ByVal x As boa, ByVal y As boa) As Integer
            ' This comparer sorts items ascending by teg, unlike SortKey's descending order.
            Return x.teg.CompareTo(y.teg)
        End Function

    End Class

    Partial Private NotInheritable Class SlotIndex

        Public Sub New(ByVal count As Integer)
            tqp = New Integer(count - 1) {}
            tqq = New Long(count - 1) {}

            ' Both arrays start filled with -1 instead of the default zero; a count of zero gives
            ' empty arrays and the loop does not run.
            For index As Integer = 0 To count - 1
                tqp(index) = -1
                tqq(index) = -1L
            Next
        End Sub

        Public Sub New(ByVal source As SlotIndex)
            Dim length As Integer = source.tqp.Length

            tqp = New Integer(length - 1) {}
            tqq = New Long(length - 1) {}

            ' Copying the primitive arrays makes the new index independent, so later writes to one
            ' index do not change the other.
            Array.Copy(source.tqp, tqp, length)
            Array.Copy(source.tqq, tqq, length)
        End Sub

    End Class

    Partial Public NotInheritable Class ExpiringEntry : Inherits TimedEntryBase

        Public Sub New(ByVal owner As ItemOwner, ByVal value As Long)
            MyBase.New(owner)

            ' Only this overload sets tqr; the other constructor leaves it at its default.
            tqr = value
        End Sub

        Public Sub New(ByVal owner As ItemOwner)
            MyBase.New(owner)
        End Sub

    End Class

    Partial Private NotInheritable Class PageRecord : Inherits RecordBase

        Public Sub New(ByVal owner As RecordOwnerBase)
            MyBase.New(owner)
        End Sub

        Public Sub New(ByVal owner As RecordOwnerBase, ByVal outerKey As Long, ByVal innerKey As Long, ByVal firstValue As Long, ByVal secondValue As Long, ByVal thirdValue As Long)
            MyBase.New(owner)

            tqt = innerKey
            tqs = outerKey

            tyn(firstValue)
            typ(secondValue)
            tyr(thirdValue)
        End Sub

        Friend Overrides Sub WriteState()
            MyBase.WriteState()

            ' The least significant byte is written first, which BitConverter.ToInt64 in ReadState
            ' decodes correctly on little-endian machines.
            Dim value As Long = tqs
            Dim buffer As Byte() = BinaryIO.jat
            buffer(0) = CByte(value And 255L)
            buffer(1) = CByte((value >> 8) And 255L)
            buffer(2) = CByte((value >> 16) And 255L)
            buffer(3) = CByte((value >> 24) And 255L)
            buffer(4) = CByte((value >> 32) And 255L)
            buffer(5) = CByte((value >> 40) And 255L)
            buffer(6) = CByte((value >> 48) And 255L)
            buffer(7) = CByte((value >> 56) And 255L)
            ' Each key fills the shared jat buffer completely before it is written, so reusing the
            ' buffer for the next key is fine.
            BinaryIO.jai.Write(BinaryIO.jat, 0, 8)

            ' The inner key comes after the outer key, and ReadState depends on this order.
            value = tqt
            buffer = BinaryIO.jat
            buffer(0) = CByte(value And 255L)
            buffer(1) = CByte((value >> 8) And 255L)
            buffer(2) = CByte((value >> 16) And 255L)
            buffer(3) = CByte((value >> 24) And 255L)
            buffer(4) = CByte((value >> 32) And 255L)
            buffer(5) = CByte((value >> 40) And 255L)
            buffer(6) = CByte((value >> 48) And 255L)
            buffer(7) = CByte((value >> 56) And 255L)
            BinaryIO.jai.Write(BinaryIO.jat, 0, 8)
        End Sub

        Friend Overrides Sub ReadState(ByVal state As IBinaryState)
            MyBase.ReadState(state)

            BinaryIO.jau(BinaryIO.jat, 0, 8)
            tqs = BitConverter.ToInt64(BinaryIO.jat, 0)

            BinaryIO.jau(BinaryIO.jat, 0, 8)
            tqt = BitConverter.ToInt64(BinaryIO.jat, 0)
        End Sub

        Public Overrides Function ToString() As String
            Dim formatText As String = Resources.hkw(-1202469960)
            Dim maxValue As Long = 0
            Dim entries As List(Of boa) = Nothing
            Dim index As Integer = 0

            maxValue = 0

            Dim table As bnu = DirectCast(tyg.hhf(), PageCache).swq(DirectCast(CObj(tyg), bnq).tfp).tdp
            Dim outerKey As Long = tqs
            Dim innerKey As Long = tqt

            Dim innerTable As LookupTable(Of Long, List(Of boa)) = Nothing
            Dim found As List(Of boa) = Nothing
            Dim candidate As List(Of boa) = Nothing

            ' If the outer key or the inner key is missing, the code falls back to bnu.tge, so the
            ' loop below always has a list to scan.
            If Not table.tgd.TryGetValue(outerKey, innerTable) Then
                found = bnu.tge
            Else
                candidate = Nothing

                If innerTable.TryGetValue(innerKey, candidate) Then
                    found = candidate
                Else
                    found = bnu.tge
                End If
            End If

            entries = found
            ' maxValue starts at 0, so an empty list or all-negative tef values report 0. For tef
            ' values 3, 7 and 2, the result is 7.
            For index = 0 To entries.Count - 1
                maxValue = Math.Max(maxValue, entries(index).tef)
            Next

            ' The inner key tqt fills the placeholder before the outer key tqs.
            Return String.Format(formatText, tqt, tqs, maxValue, tym(), tyo(), tyq())
        End Function

    End Class
End Class
