' Defines a Fluent ribbon tab with an empty, overridable Initialize hook for subclasses.
Imports Fluent
Namespace App.Ribbon
Public Class MainRibbonTab
    Inherits RibbonTabItem

    Public Sub New()
    End Sub

    Friend Overridable Sub Initialize()
    End Sub
End Class
End Namespace
