''' <summary>
''' Each property reads the current theme on every access. Colours are packed Integer values, and
''' Dunkel and Hell share the header, border and selection values.
''' </summary>
Friend NotInheritable Class ThemeColors
    Friend Shared ReadOnly Property PanelColor As Integer
        Get
            Select Case ThemeSwitcher.GetCurrentTheme()
                Case ThemeKind.Dunkel
                    Return 6316272
                Case ThemeKind.Hell
                    Return 6316128
                ' Any theme other than Dunkel or Hell throws here, so a new ThemeKind needs a case
                ' in every property of this class.
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        End Get
    End Property

    Friend Shared ReadOnly Property HeaderColor As Integer
        Get
            Select Case ThemeSwitcher.GetCurrentTheme()
                Case ThemeKind.Dunkel
                    Return 15539236
                Case ThemeKind.Hell
                    Return 15539236
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        End Get
    End Property

    Friend Shared ReadOnly Property BorderColor As Integer
        Get
            Select Case ThemeSwitcher.GetCurrentTheme()
                Case ThemeKind.Dunkel
                    Return 3203120
                Case ThemeKind.Hell
                    Return 3203120
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        End Get
    End Property

    Friend Shared ReadOnly Property SelectionColor As Integer
        Get
            Select Case ThemeSwitcher.GetCurrentTheme()
                Case ThemeKind.Dunkel
                    Return 16773632
                Case ThemeKind.Hell
                    Return 16773632
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        End Get
    End Property

    Friend Shared ReadOnly Property ForegroundColor As Integer
        Get
            Select Case ThemeSwitcher.GetCurrentTheme()
                Case ThemeKind.Dunkel
                    Return 14540253
                Case ThemeKind.Hell
                    Return 4210752
                Case Else
                    Throw New Helpers.EngineException()
            End Select
        End Get
    End Property
End Class
