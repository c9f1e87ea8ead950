''' <summary>
''' Holds a pointer value that counts as valid while nonzero; Release sets it to zero.
''' </summary>
Friend Structure HandleHolder
    Public ReadOnly Property Value As IntPtr

    Public Function IsValid() As Boolean
        Return _Value <> IntPtr.Zero
    End Function

    Public Sub Release()
        _Value = IntPtr.Zero
    End Sub
End Structure
