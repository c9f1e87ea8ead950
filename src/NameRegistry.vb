' Tracks a shared set of names. Each method is marked Synchronized, which for Shared methods locks
' on the type, so Register, Unregister and TryRemove never interleave. Adding a name that is
' already present, or removing one that is missing, changes nothing.
Imports System.Runtime.CompilerServices

Friend NotInheritable Class NameRegistry
    Private Shared _names As New HashSet(Of String)

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Sub Register(name As String)
        _names.Add(name)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Sub Unregister(name As String)
        _names.Remove(name)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Function TryRemove(name As String) As Boolean
        If _names.Contains(name) Then
            _names.Remove(name)
            Return True
        Else
            Return False
        End If
    End Function
End Class
