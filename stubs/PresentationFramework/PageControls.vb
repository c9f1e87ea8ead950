' Stand-ins for WPF controls, for the tests under Mono only: a page's type loads only when the
' types of its named controls and of its ribbon tab's base (TabItem, through Fluent's
' RibbonTabItem, and the types of its fields) exist. Each stand-in is just the type.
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

    Public Class StackPanel
    End Class

    Public Class HeaderedItemsControl
    End Class

    Public Class ToolTip
    End Class

    Public Class Image
    End Class

    Public Class TextBox
    End Class

    Public Class Grid
    End Class

    Public Class DataGrid
    End Class

    Public Class MenuItem
    End Class
End Namespace

Namespace System.Windows.Controls.Primitives
    Public Class ToggleButton
    End Class
End Namespace
