' COM-visible integer enumeration of change categories, numbered Nothing (0) through All (4).
Imports System.Runtime.InteropServices

Namespace App.Layout
    <ComVisible(True)>
    Public Enum ChangeKind As Integer
        [Nothing] = 0
        Added = 1
        Deleted = 2
        Modified = 3
        All = 4
    End Enum
End Namespace
