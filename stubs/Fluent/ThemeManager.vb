' Stand-in for ControlzEx.Theming.ThemeManager (the ControlzEx library is not served by the package
' registry). The ribbon stand-in beside it has no themes of its own, so changing the base color
' ("Light", "Dark") has nothing to restyle. The light and dark dictionaries that ThemeSwitcher
' loads by hidden names are not in the sources.
Namespace ControlzEx.Theming

    Public NotInheritable Class ThemeManager
        Public Shared ReadOnly Property Current As New ThemeManager

        Public Sub ChangeThemeBaseColor(app As Application, baseColor As String)
        End Sub
    End Class

End Namespace
