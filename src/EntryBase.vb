''' <summary>
''' Abstract base that gives every derived entry a hash, a version starting at zero, and a label.
''' </summary>
Friend MustInherit Class EntryBase
    Friend Hash As ULong
    Friend Version As ULong = 0UL
    Friend Label As String = String.Empty

End Class
