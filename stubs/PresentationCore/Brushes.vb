' Stand-in for WPF's System.Windows.Media.Brush and Brushes, for the tests under Mono only: the
' display helpers keep shared brushes, so that module loads when a tree node raises a change.
Namespace System.Windows.Media
    Public MustInherit Class Brush
    End Class

    Public NotInheritable Class SolidColorBrush
        Inherits Brush
    End Class

    Public NotInheritable Class Brushes
        Public Shared ReadOnly Property DarkRed As New SolidColorBrush
        Public Shared ReadOnly Property Green As New SolidColorBrush
        Public Shared ReadOnly Property Black As New SolidColorBrush
    End Class
End Namespace
