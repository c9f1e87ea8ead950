''' <summary>
''' Holds a key and an IV, each allocated as a 16-byte array at construction; ToString formats the
''' inherited Hash.
''' </summary>
Friend NotInheritable Class KeyMaterial
    Inherits EntryBase

    Friend Key As Byte()
    Friend Iv As Byte()

    Public Sub New()

        Key = New Byte(15) {}
        Iv = New Byte(15) {}

    End Sub

    Public Overrides Function ToString() As String

        Return String.Format(StringResolver.Decode2(-2108058960), Hash)

    End Function

End Class
