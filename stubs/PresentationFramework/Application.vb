' Stand-ins for WPF's Window and Application, for the tests under Mono only: the progress runner
' keeps its wait window in a field and reads the application's dispatcher in the method that shows
' progress, so both types must load when an export reports its progress. Only those members.
Namespace System.Windows
    Public Class Window
    End Class

    Public Class Application
        Public Shared Property Current As Application
        Public ReadOnly Property Dispatcher As Threading.Dispatcher
    End Class
End Namespace
