''' <summary>
''' The settings page's ribbon tab, shown while the page's tab is selected. The page keeps all its
''' controls on itself, so the tab holds no commands.
''' </summary>
Friend NotInheritable Class SettingsBinder
    Inherits Views.RibbonPartitionTab

    Friend Sub New(page As App.DiskManagement.Views.SettingsWindow)
    End Sub
End Class
