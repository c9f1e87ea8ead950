''' <summary>
''' Holds two pointer-sized values; the Integer and Long constructors wrap each argument in an
''' IntPtr, and in a 32-bit process a Long outside 32-bit range throws OverflowException. ToString
''' joins both values with a separator from StringResolver.
''' </summary>
Friend Structure IntPtrPair
    Public First As IntPtr
    Public Second As IntPtr

    Public Sub New(ByVal firstValue As Integer, ByVal secondValue As Integer)
        Me.New(New IntPtr(firstValue), New IntPtr(secondValue))
    End Sub

    Public Sub New(ByVal firstValue As Long, ByVal secondValue As Long)
        Me.New(New IntPtr(firstValue), New IntPtr(secondValue))
    End Sub

    Public Sub New(ByVal firstValue As IntPtr, ByVal secondValue As IntPtr)
        First = firstValue
        Second = secondValue
    End Sub

    Public Overrides Function ToString() As String
        Return First.ToString() & StringResolver.Lookup(-2108083508) & Second.ToString()
    End Function
End Structure
