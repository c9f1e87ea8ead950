''' <summary>
''' The stored theme choice: Vom_System follows the Windows setting, Hell is light, Dunkel is dark.
''' </summary>
Friend Enum ThemeKind
    Vom_System
    Hell
    Dunkel
End Enum
