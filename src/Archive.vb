' Holds a serializable snapshot record and a small evaluation routine inside an archive type.
' Snapshot.Save writes the name, three tick values and the item list to BinaryIo.Output in a fixed
' binary layout, reusing the shared BinaryIo.Buffer for each fixed-width field. Snapshot.Load
' reads the same layout back, in the same order, through BinaryIo.ReadExact. While loading, it
' feeds each item's ids into the snapshot's tracker, set and index. The evaluator computes a score
' from its fields and uses -1 when its first check fails.
Partial Public NotInheritable Class Archive
    Inherits Persistable
    Implements ISnapshotable

    Private NotInheritable Class Evaluation
        Partial Friend NotInheritable Class Evaluator
            Friend eus As Boolean
            Friend eut As Boolean
            Friend euu As Double
            ''' <summary>
            ''' Sets eus from emm(euv, euw). Only when that holds does it compute eut and take euu
            ''' from euv.enm(euw), doubling it when eut is true, so a base of 1.5 becomes 3.0.
            ''' </summary>
            Friend Sub Evaluate()
                eus = emm(euv, euw)
                If eus Then
                    eut = eml(euv, euw)
                    euu = euv.enm(euw)
                    If eut Then euu *= 2
                Else
                    ' -1.0 marks the case where the first check failed, and eut keeps whatever
                    ' value it had before.
                    euu = -1.0
                End If

            End Sub
        End Class
    End Class
    ''' <summary>
    ''' Record that Save writes and Load reads, with the three tick fields stored as raw Long
    ''' values.
    ''' </summary>
    Friend NotInheritable Class Snapshot
        Friend name As String
        Friend createdTicks As Long
        Friend updatedTicks As Long
        Friend accessedTicks As Long
        Friend ReadOnly idTracker As New MaxTracker
        Friend ReadOnly seenIds As New HashSet(Of UInteger)
        Friend ReadOnly index As New IdIndex
        Friend ReadOnly items As New List(Of Item)
        ''' <summary>
        ''' Layout is an Int32 name length, the UTF-8 name bytes, created, updated and accessed
        ''' ticks as Int64, an Int32 item count, then each item in list order; Load must read the
        ''' fields in exactly this order.
        ''' </summary>
        Friend Sub Save()
            Dim text As String = name
            Dim bytes As Byte() = If(text Is Nothing, Nothing, System.Text.Encoding.UTF8.GetBytes(text))
            Dim buffer As Byte()
            Dim length As Integer
            ' A Nothing name is written as length -1 with no bytes, which Load turns back into
            ' Nothing, while an empty name is written as 0 and loads as an empty string.
            If bytes Is Nothing Then
                length = -1
                buffer = BinaryIo.Buffer
                buffer(0) = CByte(length And 255)
                buffer(1) = CByte((length >> 8) And 255)
                buffer(2) = CByte((length >> 16) And 255)
                buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            ElseIf bytes.Length = 0 Then
                length = 0
                buffer = BinaryIo.Buffer
                buffer(0) = CByte(length And 255)
                buffer(1) = CByte((length >> 8) And 255)
                buffer(2) = CByte((length >> 16) And 255)
                buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            Else
                length = bytes.Length
                buffer = BinaryIo.Buffer
                ' Bytes go lowest first, so a 300-byte name gives the prefix 2C 01 00 00.
                buffer(0) = CByte(length And 255)
                buffer(1) = CByte((length >> 8) And 255)
                buffer(2) = CByte((length >> 16) And 255)
                buffer(3) = CByte((length >> 24) And 255)
                BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
                BinaryIo.Output.Write(bytes, 0, bytes.Length)
            End If
            ' Each Long is split into eight bytes, lowest first, in the shared buffer, which must
            ' be written out before the buffer is refilled for the next field; a value of 1
            ' becomes 01 followed by seven zero bytes.
            Dim value As Long = createdTicks
            buffer = BinaryIo.Buffer
            buffer(0) = CByte(value And 255L)
            buffer(1) = CByte((value >> 8) And 255L)
            buffer(2) = CByte((value >> 16) And 255L)
            buffer(3) = CByte((value >> 24) And 255L)
            buffer(4) = CByte((value >> 32) And 255L)
            buffer(5) = CByte((value >> 40) And 255L)
            buffer(6) = CByte((value >> 48) And 255L)
            buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            value = updatedTicks
            buffer = BinaryIo.Buffer
            buffer(0) = CByte(value And 255L)
            buffer(1) = CByte((value >> 8) And 255L)
            buffer(2) = CByte((value >> 16) And 255L)
            buffer(3) = CByte((value >> 24) And 255L)
            buffer(4) = CByte((value >> 32) And 255L)
            buffer(5) = CByte((value >> 40) And 255L)
            buffer(6) = CByte((value >> 48) And 255L)
            buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            value = accessedTicks
            buffer = BinaryIo.Buffer
            buffer(0) = CByte(value And 255L)
            buffer(1) = CByte((value >> 8) And 255L)
            buffer(2) = CByte((value >> 16) And 255L)
            buffer(3) = CByte((value >> 24) And 255L)
            buffer(4) = CByte((value >> 32) And 255L)
            buffer(5) = CByte((value >> 40) And 255L)
            buffer(6) = CByte((value >> 48) And 255L)
            buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
            length = items.Count
            buffer = BinaryIo.Buffer
            buffer(0) = CByte(length And 255)
            buffer(1) = CByte((length >> 8) And 255)
            buffer(2) = CByte((length >> 16) And 255)
            buffer(3) = CByte((length >> 24) And 255)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
            ' Each item writes its own data after the count, in the same order Load will rebuild
            ' them.
            For i = 0 To items.Count - 1
                items(i).__n20e7b874f4dcf93c1133f5d4()
            Next
        End Sub
        ''' <summary>
        ''' Reads back the layout from Save, appending items to the existing list and merging ids
        ''' into the existing collections without clearing them first.
        ''' </summary>
        Friend Sub Load()
            Dim text As String = Nothing
            Dim length As Integer = 0
            Dim bytes As Byte() = Nothing
            Dim data As Byte() = Nothing

            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            length = System.BitConverter.ToInt32(BinaryIo.Buffer, 0)
            ' A negative length yields a Nothing name, zero yields an empty string, and a positive
            ' length reads exactly that many bytes.
            If length < 0 Then
                bytes = Nothing
            ElseIf length = 0 Then
                bytes = New Byte() {}
            Else
                data = New Byte(length - 1) {}
                BinaryIo.ReadExact(data, 0, length)
                bytes = data
            End If
            If bytes Is Nothing Then
                text = Nothing
            Else
                text = System.Text.Encoding.UTF8.GetString(bytes)
            End If
            name = text
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            createdTicks = System.BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            updatedTicks = System.BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            accessedTicks = System.BitConverter.ToInt64(BinaryIo.Buffer, 0)

            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
            ' The count is read once into the loop bound, so a count of zero or less reads no
            ' items.
            For i = 0 To System.BitConverter.ToInt32(BinaryIo.Buffer, 0) - 1

                Dim entry = New Item()
                entry.__nff04ef338c50095f49e5e9c1()
                items.Add(entry)

                ' Registers each loaded item's ids: every value in ene goes through idTracker.max,
                ' every value in enf goes into seenIds (the set drops duplicates), and wcw with
                ' wcx go into index.
                With entry
                    For Each id In .ene
                        idTracker.max(id)
                    Next
                    For Each id In .enf
                        seenIds.Add(id)
                    Next
                    index.hut(.wcw, .wcx)
                End With

            Next
        End Sub
        ''' <summary>
        ''' accessedTicks is not part of the formatted text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(Resources.gmm(1684362451), name, createdTicks, updatedTicks)
        End Function
    End Class
End Class
