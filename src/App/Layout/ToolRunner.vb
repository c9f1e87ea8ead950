' Names each tool section by a string key and offers one way to open a tool by title. RunTool logs
' the request and then hands AppState a loading message built from that title.
Namespace App.Layout
    Public NotInheritable Class ToolRunner

        ''' <summary>
        ''' User defined settings
        ''' </summary>
        ''' <remarks></remarks>
        Public Const SettingsTool As String = "settings"


        ''' <summary>
        ''' Drives found
        ''' </summary>
        ''' <remarks></remarks>
        Public Const DiskListTool As String = "disk-list"


        ''' <summary>
        ''' Drive recorvery and image
        ''' </summary>
        ''' <remarks></remarks>
        Public Const DiskImagerTool As String = "disk-imager"


        Public Const RaidAnalysisTool As String = "raid-analysis"
        Public Const FilesystemTool As String = "filesystem"
        Public Const RaidManualTool As String = "raid-manual"

        Friend Shared Sub RunTool(title As String)
            Logger.gfw(Strings.ahm(1821457115), title, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' The title is joined in unchanged, so "disk-list" gives "Loading disk-list section";
            ' nothing checks it against the keys above.
            AppState.itl("Loading " & title & " section", Nothing)
        End Sub


    End Class

End Namespace
