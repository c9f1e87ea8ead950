' Stand-in for ControlzEx.Theming.ThemeManager (the ControlzEx library is not served by the package
' registry). The ribbon stand-in beside it has no themes of its own, so changing the base color
' ("Light", "Dark") has nothing to restyle; the program's own light and dark dictionaries are
' swapped by ThemeSwitcher.
Namespace ControlzEx.Theming

    Public NotInheritable Class ThemeManager
        Public Shared ReadOnly Property Current As New ThemeManager

        Public Sub ChangeThemeBaseColor(app As Application, baseColor As String)
        End Sub
    End Class

End Namespace
