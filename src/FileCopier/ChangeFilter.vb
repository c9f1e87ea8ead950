' Enumerates change kinds from none through added, deleted, modified and all.
Imports System.Runtime.InteropServices

Namespace FileCopier
<ComVisible(True)>
Public Enum ChangeFilter As Integer
    [Nothing] = 0
    Added = 1
    Deleted = 2
    Modified = 3
    All = 4
End Enum
End Namespace
