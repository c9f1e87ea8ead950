<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
Friend NotInheritable Class ResourceStrings

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Sub New()
        MyBase.New()
    End Sub

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    Friend Shared Function GetResourceManager() As Global.System.Resources.ResourceManager
        ' The manager is built on the first call and cached, and later calls reuse the same
        ' instance.
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(StringResolver.Lookup(-2107917688), GetType(ResourceStrings).Assembly)
            resourceMan = temp
        End If
        Return resourceMan
    End Function

    '''<summary>
    '''  Returns the culture used for resource lookups.
    '''</summary>
    Friend Shared Function GetCulture() As Global.System.Globalization.CultureInfo
        Return resourceCulture
    End Function

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    Friend Shared Sub SetCulture(ByVal value As Global.System.Globalization.CultureInfo)
        ' Passing Nothing makes lookups follow the current thread's UI culture again.
        resourceCulture = value
    End Sub

    Friend Shared Function GetFirstMessage() As String
        ' While resourceCulture is Nothing, GetString uses the current thread's UI culture.
        Return GetResourceManager().GetString(StringResolver.Lookup(-2107937954), resourceCulture)
    End Function

    Friend Shared Function GetSecondMessage() As String
        Return GetResourceManager().GetString(StringResolver.Lookup(-2107917677), resourceCulture)
    End Function

    Friend Shared Function GetThirdMessage() As String
        Return GetResourceManager().GetString(StringResolver.Lookup(-2107932932), resourceCulture)
    End Function

End Class
