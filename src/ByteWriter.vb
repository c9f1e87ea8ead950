''' <summary>Byte order of multi-byte values in a file.</summary>
Friend NotInheritable Class ByteWriter
    Friend Enum Endianness
        LittleEndian
        BigEndian
    End Enum
End Class
