' A Variable that holds a row's member variables, both in constructor order in a list and in a
' case-insensitive dictionary keyed by name. The owned and related member lists are created empty
' the first time they are read. A built flag is stored for callers to read and set.
Imports System.Data.Metadata.Edm

Friend NotInheritable Class RowType2
    Inherits Variable

    Private m_ownedMembers As List(Of Variable)
    Private m_members As List(Of Variable)
    Private m_relatedMembers As List(Of Variable)
    Private m_membersByName As Dictionary(Of String, Variable)
    Private m_isBuilt As Boolean

    Public Sub New(name As String, typeUsage As TypeUsage, members As List(Of Variable))
        MyBase.New(name, typeUsage)
        ' Both collections are sized to the incoming count, and members must not be Nothing. Two
        ' names that differ only in case leave only the later member in the dictionary, while both
        ' stay in the list.
        m_members = New List(Of Variable)(members.Count)
        m_membersByName = New Dictionary(Of String, Variable)(members.Count, StringComparer.OrdinalIgnoreCase)
        For Each member As Variable In members
            m_membersByName(member.Name) = member
            GetMembers().Add(member)
        Next
    End Sub

    Friend Function GetOwnedMembers() As List(Of Variable)
        ' The getter never returns Nothing. Even after SetOwnedMembers(Nothing), the next read
        ' replaces the field with a new empty list, and GetRelatedMembers works the same way.
        If m_ownedMembers Is Nothing Then
            m_ownedMembers = New List(Of Variable)
        End If
        Return m_ownedMembers
    End Function

    Friend Sub SetOwnedMembers(value As List(Of Variable))
        m_ownedMembers = value
    End Sub

    Friend Function GetMembers() As List(Of Variable)
        Return m_members
    End Function

    Friend Function GetRelatedMembers() As List(Of Variable)
        If m_relatedMembers Is Nothing Then
            m_relatedMembers = New List(Of Variable)
        End If
        Return m_relatedMembers
    End Function

    Friend Sub SetRelatedMembers(value As List(Of Variable))
        m_relatedMembers = value
    End Sub

    Friend Function GetMembersByName() As Dictionary(Of String, Variable)
        Return m_membersByName
    End Function

    Friend Function GetIsBuilt() As Boolean
        Return m_isBuilt
    End Function

    Friend Sub SetIsBuilt(value As Boolean)
        m_isBuilt = value
    End Sub

End Class
