''' <summary>
''' A decoded picture: one row of pixels per image line and, for each pixel, the input offset it
''' was decoded from. Raw pictures also carry their colour filter pattern.
''' </summary>
Friend NotInheritable Class Frame

    Friend Enum ColorSpace
        Rgb
        Extended
    End Enum

    <Flags>
    Friend Enum CellFlag
        None = 0
        Red = 1
        Green = 2
        Blue = 4
    End Enum

    Friend Structure Pixel
        Friend Red As UShort
        Friend Green As UShort
        Friend Blue As UShort
    End Structure

    ''' <summary>One cell of a colour filter pattern: the colours its sensor site records.</summary>
    Friend Structure CfaCell
        Friend Red As CellFlag
        Friend Green As CellFlag
        Friend Blue As CellFlag
    End Structure

    Friend Pixels As Pixel()()
    Friend Offsets As Integer()()
    Friend ColorMode As ColorSpace = ColorSpace.Rgb
    Friend BitsPerSample As Integer
    Friend Cells As CfaCell(,)

    Friend Sub Allocate(width As Integer, height As Integer, bitsPerSample As Integer)
        Me.BitsPerSample = bitsPerSample
        Pixels = New Pixel(height - 1)() {}
        Offsets = New Integer(height - 1)() {}
        For row As Integer = 0 To height - 1
            Pixels(row) = New Pixel(width - 1) {}
            Offsets(row) = New Integer(width - 1) {}
        Next
    End Sub

    Friend Sub SetCfaPattern(cells As CfaCell(,))
        Me.Cells = cells
    End Sub
End Class
