Imports System.Runtime.InteropServices
Imports System.Windows.Input
Imports Fluent

Namespace Shell
Partial Public NotInheritable Class MainWindow
    Inherits RibbonWindow

    <DllImport("dwmapi.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr,
    attribute As WindowAttribute, ByRef data As CornerPreference, size As UInteger) As Long
    End Function

    Private Enum WindowAttribute
        WindowCornerPreference = 33
    End Enum

    Private Enum CornerPreference
        DoNotRound = 1
        Round = 2
    End Enum

    Public Delegate Sub CanEditChangedHandler(sender As Object, e As EventArgs)
    Public Delegate Sub ContentChangedHandler(sender As Object, e As EventArgs)
    Friend Delegate Sub PreviewKeyHandler(e As KeyEventArgs)

End Class
End Namespace
