' Gives the program shared, read-only access to localized strings stored as embedded resources in
' the assembly that contains this class. Every accessor, whether written as a function or a
' read-only property, follows the same path: it gets the shared ResourceManager from
' GetResourceManager, gets a key from Strings2.GetString with a fixed integer, and looks that key
' up using the culture held in resourceCulture. The manager is created on the first lookup and
' kept for the rest of the process. The culture is shared state set by SetCulture and read on
' every lookup, so changing it affects all later calls from anywhere in the program. Nothing needs
' to be called in a set order, because the culture is passed with each lookup rather than fixed
' when the manager is created.
Namespace App
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.InteropServices.ComVisibleAttribute(True), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")> _
    Public NotInheritable Class LocalizedResources

        ''' <summary>
        ''' Stays Nothing until the first call to GetResourceManager, then holds the one manager
        ''' that every accessor in the class shares.
        ''' </summary>
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' Stays Nothing until SetCulture assigns it. While it is Nothing, each lookup uses the
        ''' calling thread's current UI culture.
        ''' </summary>
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        ''' <summary>
        ''' Friend access stops code outside the assembly from creating instances. No instance state
        ''' exists anyway, since every member is Shared.
        ''' </summary>
        Friend Sub New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        Public Shared Function GetResourceManager() As Global.System.Resources.ResourceManager
            ' Creates the manager on demand, so the resource base name is resolved only when text
            ' is first needed, not when the class loads.
            If resourceMan Is Nothing Then
                ' The base name comes from Strings2.GetString, and resources are searched in the
                ' assembly that defines LocalizedResources. A wrong base name does not fail here;
                ' it fails later, when a lookup finds no matching manifest resource.
                resourceMan = New Global.System.Resources.ResourceManager(Strings2.GetString(-1211168821), GetType(LocalizedResources).Assembly)
            End If
            ' Later calls skip the check above and return the same cached manager, so the resource
            ' lookup state is shared by all accessors.
            Return resourceMan
        End Function

        '''<summary>
        '''  Returns the culture used for all resource lookups of this class.
        '''</summary>
        Public Shared Function GetCulture() As Global.System.Globalization.CultureInfo
            ' Returns Nothing if SetCulture has never been called or was last called with Nothing.
            ' A Nothing result means lookups follow the thread's UI culture.
            Return resourceCulture
        End Function

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        Public Shared Sub SetCulture(ByVal culture As Global.System.Globalization.CultureInfo)
            ' Only stores the value and changes no thread setting. Passing Nothing makes lookups
            ' follow each calling thread's UI culture again. Text fetched earlier keeps its old
            ' language, because accessors return strings rather than live bindings.
            resourceCulture = culture
        End Sub

        ''' <summary>
        ''' The first call to any accessor creates the shared manager. Each call does a fresh lookup
        ''' and reads resourceCulture at that moment, so the result follows the latest SetCulture
        ''' call.
        ''' </summary>
        Public Shared Function GetLocalizedText01() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211168834), resourceCulture)
        End Function

        ''' <summary>
        ''' The property form does exactly what the function form above does. Turning one form into
        ''' the other changes only the calling syntax, not the text returned.
        ''' </summary>
        Public Shared ReadOnly Property LocalizedText02() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211168867), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText03() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170697), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText04() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170706), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText05() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170721), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText06() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170767), resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' When the chosen culture has no entry for this key, ResourceManager falls back through
        ''' parent cultures to the neutral resources before giving up.
        ''' </summary>
        Public Shared Function GetLocalizedText07() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211170790), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText08() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170585), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText09() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170606), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText10() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170616), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText11() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170650), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText12() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170682), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText13() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170444), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText14() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170452), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText15() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170494), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText16() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170524), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText17() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170530), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText18() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170318), resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' If no culture in the fallback chain holds the key, ResourceManager.GetString returns
        ''' Nothing instead of throwing, so callers see Nothing rather than an error.
        ''' </summary>
        Public Shared Function GetLocalizedText19() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211170322), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText20() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170343), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText21() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170380), resourceCulture)
            End Get
        End Property

        Public Shared Function GetLocalizedText22() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211170388), resourceCulture)
        End Function

        Public Shared Function GetLocalizedText23() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211170415), resourceCulture)
        End Function

        Public Shared Function GetLocalizedText24() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211170185), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText25() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170206), resourceCulture)
            End Get
        End Property

        Public Shared Function GetLocalizedText26() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211170233), resourceCulture)
        End Function

        Public Shared Function GetLocalizedText27() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211170272), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText28() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170301), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText29() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170055), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText30() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170091), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText31() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170104), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText32() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170139), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText33() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170145), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText34() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170168), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText35() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211169947), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText36() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211169957), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText37() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211169976), resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' If the resource stored under this key is not a string, ResourceManager.GetString throws
        ''' InvalidOperationException instead of returning it.
        ''' </summary>
        Public Shared Function GetLocalizedText38() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211170011), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText39() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170017), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText40() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211170033), resourceCulture)
            End Get
        End Property

        Public Shared Function GetLocalizedText41() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211169824), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText42() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211169826), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText43() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211169843), resourceCulture)
            End Get
        End Property

        Public Shared Function GetLocalizedText44() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211169874), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText45() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211169894), resourceCulture)
            End Get
        End Property

        Public Shared Function GetLocalizedText46() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211169909), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText47() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167623), resourceCulture)
            End Get
        End Property

        Public Shared Function GetLocalizedText48() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211167640), resourceCulture)
        End Function

        Public Shared Function GetLocalizedText49() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211167696), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText50() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167725), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText51() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167498), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText52() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167517), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText53() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167526), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText54() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167568), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText55() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167576), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText56() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167603), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText57() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167367), resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' If the manager cannot find any resources for its base name in the assembly, this lookup
        ''' throws MissingManifestResourceException. Because the manager is created lazily, that
        ''' failure first shows up at whichever accessor is called first.
        ''' </summary>
        Public Shared Function GetLocalizedText58() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211167400), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText59() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167428), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText60() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167468), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText61() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167474), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText62() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167258), resourceCulture)
            End Get
        End Property

        Public Shared Function GetLocalizedText63() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211167274), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText64() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167306), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText65() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167321), resourceCulture)
            End Get
        End Property

        Public Shared Function GetLocalizedText66() As String
            Return GetResourceManager().GetString(Strings2.GetString(-1211167339), resourceCulture)
        End Function

        Public Shared ReadOnly Property LocalizedText67() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167118), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalizedText68() As String
            Get
                Return GetResourceManager().GetString(Strings2.GetString(-1211167124), resourceCulture)
            End Get
        End Property

        Public Shared Function GetLocalizedText69() As String
            ' Like every other accessor, this one differs only in the integer passed to
            ' Strings2.GetString. Any new entry has to pass that function a value that resolves to
            ' a key present in the embedded resources.
            Return GetResourceManager().GetString(Strings2.GetString(-1211167139), resourceCulture)
        End Function
    End Class
End Namespace
