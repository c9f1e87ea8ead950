'''<summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
Friend NotInheritable Class LocalizedStrings

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
    Friend Sub New()
        MyBase.New
    End Sub

    '''<summary>
    '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
    '''</summary>
    Friend Shared Function GetResourceManager() As Global.System.Resources.ResourceManager
        If Object.ReferenceEquals(LocalizedStrings.resourceMan, Nothing) Then
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(StringResolver.Lookup(-2107954511), GetType(LocalizedStrings).Assembly)
            LocalizedStrings.resourceMan = temp
        End If
        Return LocalizedStrings.resourceMan
    End Function

    '''<summary>
    '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
    '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
    '''</summary>
    Friend Shared Function GetResourceCulture() As Global.System.Globalization.CultureInfo
        Return LocalizedStrings.resourceCulture
    End Function

    Friend Shared Sub SetResourceCulture(ByVal a As Global.System.Globalization.CultureInfo)
        LocalizedStrings.resourceCulture = a
    End Sub

    Friend Shared Function GetPrimaryText() As String
        Return LocalizedStrings.GetResourceManager().GetString(StringResolver.Lookup(-2108111305), LocalizedStrings.resourceCulture)
    End Function

    Friend Shared Function GetSecondaryText() As String
        Return LocalizedStrings.GetResourceManager().GetString(StringResolver.Lookup(-2108111349), LocalizedStrings.resourceCulture)
    End Function
End Class
