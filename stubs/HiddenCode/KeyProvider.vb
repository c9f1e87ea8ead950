' Stand-in for the key source of the encrypted embedded resources (KeyProvider), which is not in the
' sources. It holds no key and decodes nothing: XorWithKey leaves the bytes it is given unchanged.

Friend NotInheritable Class KeyProvider
    Friend Shared Sub XorWithKey(data As Byte())
    End Sub
End Class
