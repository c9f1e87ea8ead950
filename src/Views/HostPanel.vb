Namespace Views
''' <summary>
''' The strip above the preview's map that holds what a page puts there.
''' </summary>
Public Class HostPanel
    Inherits System.Windows.Controls.ContentControl
End Class
End Namespace
