Option Strict On
Option Explicit On

Imports System

'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Friend NotInheritable Class ResourceStrings2

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Sub New()
        MyBase.New()
    End Sub

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    Friend Shared Function GetResourceManager() As Global.System.Resources.ResourceManager
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(StringResolver.Lookup(-2108111316), GetType(ResourceStrings2).Assembly)
            resourceMan = temp
        End If
        Return resourceMan
    End Function

    Friend Shared Function GetResourceCulture() As Global.System.Globalization.CultureInfo
        Return resourceCulture
    End Function

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    Friend Shared Sub SetResourceCulture(value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
    End Sub

    Friend Shared Function GetLabelText() As String
        Return GetResourceManager().GetString(StringResolver.Lookup(-2108111305), resourceCulture)
    End Function

    Friend Shared Function GetSummaryText() As String
        Return GetResourceManager().GetString(StringResolver.Lookup(-2108111349), resourceCulture)
    End Function
End Class
