' Puts a single mutable value of type T inside a reference type.
Imports System.Runtime.InteropServices

Friend NotInheritable Class ValueHolder(Of T)
    Public Value As T
End Class
