' Holds six fixed lowercase hyphenated string keys as constants, in a class that cannot be
' inherited from.
Namespace App.Browser
Public NotInheritable Class ToolKeys

    Public Const SettingsKey As String = "settings"

    Public Const DiskListKey As String = "disk-list"

    Public Const DiskImagerKey As String = "disk-imager"

    Public Const RaidAnalysisKey As String = "raid-analysis"

    Public Const FilesystemKey As String = "filesystem"

    Public Const RaidManualKey As String = "raid-manual"

End Class
End Namespace
