' Abstract base for tree nodes that are devices themselves and hold child devices in Members.
' Matching, emptiness, name search and refresh all recurse through those children.
Imports System.ComponentModel
'Containers represent the tree structure of the partition (volume)
Namespace App
Public MustInherit Class StorageNode
    Inherits Device

#Region "Property"
    Public MustOverride Property DisplayPartitionName As String

    Public Property Members As New List(Of Device)

    Friend Overrides ReadOnly Property CanSelect As Boolean = True
#End Region

    ''' <summary>
    ''' Returns the smallest FirstAddress among Members, or 0 when there are none; members at 2048,
    ''' 512 and 4096 give 512.
    ''' </summary>
    Protected Function GetMinimumStart() As Long
        Dim funcResult = If(Me.Members.Count = 0, 0, Me.Members(0).FirstAddress)

        For i = 1 To Me.Members.Count - 1
            funcResult = Math.Min(funcResult, Me.Members(i).FirstAddress)
        Next

        Return funcResult
    End Function

#Region "Function & Sub"

    Friend Overrides ReadOnly Property AnyMatch As Boolean
        Get
            ' True when any member matches, so a node with no members never matches.
            Return (From item In Me.Members Where item.AnyMatch).Any
        End Get
    End Property

    Friend Overrides ReadOnly Property IsEmpty As Boolean
        Get
            ' True when no member is non-empty, which includes a node with no members at all.
            Return Not (From item In Me.Members Where item.IsEmpty = False).Any
        End Get
    End Property

    ''' <summary>
    ''' Compares by Name only, starting with this node, then depth-first into child nodes; members
    ''' that are plain devices are skipped.
    ''' </summary>
    Friend Function HasNamedDescendant(p_ElemtToFind As StorageNode) As Boolean

        If Me.Name = p_ElemtToFind.Name Then
            Return True
        End If

        For index = 0 To Members.Count - 1

            If TypeOf Members(index) Is StorageNode Then
                If CType(Members(index), StorageNode).HasNamedDescendant(p_ElemtToFind) Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' The base only walks the child nodes, so an override that does not call it stops the walk
    ''' below that node.
    ''' </summary>
    Friend Overridable Sub PropagateRefresh()

        For index = 0 To Members.Count - 1
            If TypeOf Members(index) Is StorageNode Then
                CType(Members(index), StorageNode).PropagateRefresh()
            End If

        Next

    End Sub

#End Region

End Class
End Namespace
