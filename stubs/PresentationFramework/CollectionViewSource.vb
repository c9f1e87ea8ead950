' Stand-in for WPF's System.Windows.Data.CollectionViewSource, for the tests under Mono only: a
' device keeps its partitions' view in a field of this type, so the type must load, and the device
' lists attach their filter to it.
Namespace System.Windows.Data
    Public Class CollectionViewSource
        Public Property Source As Object
        Public Event Filter As FilterEventHandler
    End Class

    Public Delegate Sub FilterEventHandler(sender As Object, e As FilterEventArgs)

    Public Class FilterEventArgs
    End Class
End Namespace
