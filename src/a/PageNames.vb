' Declares six string constants, such as "settings" and "disk-list". Being Const, their values are
' compiled into each caller.
#If True Then
Namespace a
Public NotInheritable Class PageNames

    Public Const Settings As String = "settings"
    Public Const DiskList As String = "disk-list"
    Public Const DiskImager As String = "disk-imager"
    Public Const RaidAnalysis As String = "raid-analysis"
    Public Const FileSystem As String = "filesystem"
    Public Const RaidManual As String = "raid-manual"

End Class
End Namespace
#End If
