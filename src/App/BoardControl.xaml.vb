' Holds the row and column counts and pending counts that BoardControl's accessor methods read and
' write.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows.Ink
Namespace App

Partial Public NotInheritable Class BoardControl
    Inherits UserControl

    Private rowCount As Int64
    Private columnCount As Int64
    Private Property PendingRowCount As Int64
    Private Property PendingColumnCount As Int64

End Class
End Namespace
