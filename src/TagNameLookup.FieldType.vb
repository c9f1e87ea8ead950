Partial Friend NotInheritable Class TagNameLookup
    ''' <summary>
    ''' The TIFF field type codes.
    ''' </summary>
    Friend Enum FieldType
        [Byte] = 1
        Ascii = 2
        [Short] = 3
        [Long] = 4
        Rational = 5
        Undefined = 7
        Ifd = 13
    End Enum
End Class
