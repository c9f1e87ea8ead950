' Stand-in for WPF's System.Windows.Data.CollectionViewSource, for the tests under Mono only: a
' device keeps its partitions' view in a field of this type, so the type must load.
Namespace System.Windows.Data
    Public Class CollectionViewSource
        Public Property Source As Object
    End Class
End Namespace
