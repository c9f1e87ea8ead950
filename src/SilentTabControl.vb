' A tab control that, outside the designer, answers one window message itself with result 1
' instead of passing it on.
Imports System.Windows.Forms

Public NotInheritable Class SilentTabControl
    Inherits TabControl

    Protected Overrides Sub WndProc(ByRef a As Message)
        If Not Me.DesignMode AndAlso a.Msg = &H1328 Then
            a.Result = New IntPtr(1)

            Return
        End If

        MyBase.WndProc(a)
    End Sub

End Class
