Friend NotInheritable Class SlotInfo

    Public Index As Integer
    Public Target As apl
    Public Mode As Byte
    Public Offset As Integer

    Friend Sub New(c As NativeMethods2.aon)

        ' mrw goes to Index, mrx to Target, mry to Mode and mrz to Offset.
        Me.New(c.mrw, c.mrx, c.mry, c.mrz)

    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <seealso cref="SlotInfo"/> class.
    ''' </summary>
    ''' <param name="index"></param>
    ''' <param name="target"></param>
    ''' <param name="mode"></param>
    ''' <param name="offset"></param>
    Private Sub New(index As Integer, target As apl, mode As Byte, offset As Integer)
        Me.Index = index
        Me.Target = target
        Me.Mode = mode
        Me.Offset = offset

    End Sub


End Class
