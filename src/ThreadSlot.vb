' Gives each thread a fixed slot number in a power-of-two range sized from the processor count,
' handing slots out round-robin the first time a thread asks. The static constructor computes the
' count, mask and shift once.
Imports System.Threading

Friend NotInheritable Class ThreadSlot
    Friend Shared ReadOnly SlotCount As Integer
    Friend Shared ReadOnly SlotMask As ULong
    Friend Shared ReadOnly SlotShift As Integer
    Private Shared _counter As Long
    Private Shared _threadSlot As ThreadLocal(Of Integer) = New ThreadLocal(Of Integer)()

    Shared Sub New()
        ' Rounds 2 x ProcessorCount up to a power of two: with 3 processors, 5 fills to 7 and
        ' becomes 8; with 4, 7 becomes 8. The result is capped at 128.
        SlotCount = 2 * Environment.ProcessorCount - 1
        SlotCount = SlotCount Or (SlotCount >> 1)
        SlotCount = SlotCount Or (SlotCount >> 2)
        SlotCount = SlotCount Or (SlotCount >> 4)
        SlotCount = SlotCount Or (SlotCount >> 8)
        SlotCount = SlotCount Or (SlotCount >> 16)
        SlotCount += 1
        If SlotCount = 0 Then
            SlotCount = 1
        End If
        If SlotCount > 128 Then
            SlotCount = 128
        End If
        SlotMask = CULng(SlotCount - 1)
        Dim value As Long = SlotCount
        Dim bit As Integer = 0
        Dim shift As Integer = 0
        Dim check As Long = 0L
        Dim found As Boolean = False
        check = value
        ' SlotShift is the index of the single set bit, so 8 slots give a shift of 3.
        Trace.Assert((check And (check - 1L)) = 0L)
        bit = 0
        Do
            If (value And 1L) <> 0L Then
                shift = bit
                found = True
                Exit Do
            End If
            value >>= 1
            bit += 1
        Loop While bit <= 63
        If Not found Then
            Throw New ArgumentException()
        End If
        SlotShift = shift
    End Sub

    Friend Shared Function GetThreadSlot() As Integer
        Dim slot As Integer
        If _threadSlot.IsValueCreated Then
            slot = _threadSlot.Value
        Else
            ' Interlocked keeps concurrent first calls distinct; with 8 slots, successive new
            ' threads get 1, 2, up to 7, then 0, 1 and so on. ThreadLocal keeps the slot stable
            ' for that thread afterward.
            Dim newSlot As Integer = CInt(Interlocked.Increment(_counter) And CLng(SlotMask))
            _threadSlot.Value = newSlot
            slot = newSlot
        End If
        Return slot
    End Function
End Class
