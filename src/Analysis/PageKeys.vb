' Fixed lowercase, hyphen-separated keys, one constant per page, naming analysis pages such as
' settings, encryption, disk list and RAID analysis.
Namespace Analysis
Public NotInheritable Class PageKeys
    Public Const Settings = "settings"
    Public Const Encryption = "encryption"
    Public Const DiskList = "disk-list"
    Public Const DiskImager = "disk-imager"
    Public Const RaidAnalysis = "raid-analysis"
    Public Const Filesystem = "filesystem"
    Public Const RaidManual = "raid-manual"
    Public Const DiskHexViewer = "disk-hex-viewer"
End Class
End Namespace
