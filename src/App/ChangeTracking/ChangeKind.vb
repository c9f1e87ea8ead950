' Integer-coded, COM-visible change categories numbered 0 through 4.
Namespace App.ChangeTracking
<Global.System.Runtime.InteropServices.ComVisibleAttribute(True)> _
Public Enum ChangeKind As Integer
    ''' <summary>
    ''' Brackets let the keyword Nothing serve as a member name.
    ''' </summary>
    [Nothing] = 0

    Added = 1

    Deleted = 2

    Modified = 3

    All = 4
End Enum
End Namespace
