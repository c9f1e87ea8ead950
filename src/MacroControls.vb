''' <summary>
''' Defines a storage-device base that keeps a scope and reports readability from a flag, a kernel
''' item whose name is fixed at construction, and a picture box that can take keyboard focus. The
''' picture box gains focus by click or Tab, keeps the arrow keys for itself, and repaints to add or
''' clear a focus rectangle as focus enters and leaves.
''' </summary>
Public MustInherit Class ScopedBase
    Inherits StorageDevice
    Protected _scope As StorageDevice2
    Private executing As Boolean

    Public Sub New(host As HostContext, scope As StorageDevice2, index As Integer)
        MyBase.New(host, index)
        executing = False
        Me._scope = scope
    End Sub

    Friend Overrides Function CanRead() As Boolean
        Return executing
    End Function
End Class

Public NotInheritable Class DefaultNamedItem
    Inherits KernelItem

    Private _name As String

    Public Sub New()
        _name = "EnableBrowseMode"
    End Sub

    Friend Overrides Function GetName() As String
        Return _name
    End Function

End Class

Friend NotInheritable Class FocusablePictureBox
    Inherits System.Windows.Forms.PictureBox

    Public Sub New()
        ' A PictureBox is not normally focusable, and these two settings let it receive focus.
        SetStyle(System.Windows.Forms.ControlStyles.Selectable, True)
        TabStop = True
    End Sub

    Protected Overrides Sub OnMouseDown(e As System.Windows.Forms.MouseEventArgs)
        Focus()
        MyBase.OnMouseDown(e)
    End Sub

    ''' <summary>
    ''' Returning True for the arrow keys stops the form from using them to move focus, so they
    ''' reach this control's key events.
    ''' </summary>
    Protected Overrides Function IsInputKey(keyData As System.Windows.Forms.Keys) As Boolean
        If (keyData = System.Windows.Forms.Keys.Up _
            OrElse keyData = System.Windows.Forms.Keys.Down) Then

            Return True

        ElseIf (keyData = System.Windows.Forms.Keys.Left _
            OrElse keyData = System.Windows.Forms.Keys.Right) Then

            Return True

        End If

        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnEnter(e As EventArgs)
        ' Repaints so that OnPaint draws the focus rectangle.
        Invalidate()
        MyBase.OnEnter(e)
    End Sub

    Protected Overrides Sub OnLeave(e As EventArgs)
        Invalidate()
        MyBase.OnLeave(e)
    End Sub

    Protected Overrides Sub OnPaint(pe As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(pe)

        If Not Focused Then
            Exit Sub
        End If

        Dim rect As Rectangle = ClientRectangle
        ' Shrinking by 2 pixels on each side keeps the dotted outline inset from the edges. For
        ' example, a 100x50 client area becomes a 96x46 rectangle at (2,2).
        rect.Inflate(-2, -2)
        System.Windows.Forms.ControlPaint.DrawFocusRectangle(pe.Graphics, rect)
    End Sub

End Class
