Imports Microsoft.Win32

''' <summary>
''' The program's settings by section and key. They are read from the current user's registry key
''' on first use, a section being a subkey and a setting one of its values, and written back by
''' Flush. Callers hold SyncRoot while they use Sections.
''' </summary>
Friend NotInheritable Class SettingsCache
    Friend Shared ReadOnly SyncRoot As New Object
    Friend Shared ReadOnly Sections As New Dictionary(Of String, Dictionary(Of String, String))
    Private Shared ReadOnly KeyPath As String = "Software\" & GetType(SettingsCache).Assembly.GetName().Name

    Shared Sub New()
        Using root As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyPath)
            If root Is Nothing Then Return
            For Each sectionName As String In root.GetSubKeyNames()
                Using sectionKey As RegistryKey = root.OpenSubKey(sectionName)
                    Sections(sectionName) = sectionKey.GetValueNames().ToDictionary(Function(name) name, Function(name) CStr(sectionKey.GetValue(name)))
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Drops one section, here and in the registry, so each of its settings reads its default.
    ''' </summary>
    Friend Shared Sub Reset(section As String)
        SyncLock SyncRoot
            Sections.Remove(section)
            Using root As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyPath)
                root.DeleteSubKeyTree(section, False)
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores the cache as it stands: stored sections and keys that it no longer holds are removed.
    ''' </summary>
    Friend Shared Sub Flush()
        SyncLock SyncRoot
            Registry.CurrentUser.DeleteSubKeyTree(KeyPath, False)
            Using root As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyPath)
                For Each section As KeyValuePair(Of String, Dictionary(Of String, String)) In Sections
                    Using sectionKey As RegistryKey = root.CreateSubKey(section.Key)
                        For Each setting As KeyValuePair(Of String, String) In section.Value
                            sectionKey.SetValue(setting.Key, setting.Value)
                        Next
                    End Using
                Next
            End Using
        End SyncLock
    End Sub
End Class
