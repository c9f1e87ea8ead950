' Stand-ins for WPF's UserControl and IStyleConnector, for the tests under Mono only: a scan holds
' the recovery page that owns it (a UserControl that connects events in its templates) in a field,
' so the page's type must load. Each stand-in is just the type.
Namespace System.Windows.Controls
    Public Class UserControl
    End Class
End Namespace

Namespace System.Windows.Markup
    Public Interface IStyleConnector
        Sub Connect(connectionId As Integer, target As Object)
    End Interface
End Namespace
