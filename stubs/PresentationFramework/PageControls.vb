' Stand-ins for WPF controls, for the tests under Mono only: a page's type loads only when the
' types of its named controls and of its ribbon tab's base (TabItem, through Fluent's
' RibbonTabItem) exist. Each stand-in is just the type.
Namespace System.Windows.Controls
    Public Class TabItem
    End Class

    Public Class Label
    End Class

    Public Class TextBlock
    End Class

    Public Class Button
    End Class

    Public Class CheckBox
    End Class

    Public Class ComboBox
    End Class

    Public Class ListBox
    End Class
End Namespace
