Namespace App.Layout
    ''' <summary>
    ''' Supplies localized texts to the rest of the program from resources embedded in this
    ''' assembly. Every text member asks GetResourceManager for one process-wide ResourceManager,
    ''' created on first use, and looks up a key obtained from Strings.ahm, passing the shared
    ''' culture set by SetCulture. No call order is required: lookups work before SetCulture by
    ''' using each thread's UI culture, and a SetCulture call changes the result of every later
    ''' lookup. The class keeps no per-instance state, so the shared manager and culture are the
    ''' only state its members share.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"), _
     Global.System.Runtime.InteropServices.ComVisibleAttribute(True), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public NotInheritable Class StringResources

        ''' <summary>
        ''' Created on first use by GetResourceManager and kept for the life of the process. All
        ''' members share it.
        ''' </summary>
        Private Shared resourceManager As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' Stays Nothing until SetCulture is called. A Nothing culture makes ResourceManager use
        ''' the calling thread's current UI culture.
        ''' </summary>
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        ''' <summary>
        ''' Friend, so only this assembly can create an instance. All members are Shared, so an
        ''' instance carries no state.
        ''' </summary>
        Friend Sub New()
            ' The constructor only runs the base Object constructor. It does not touch
            ' resourceManager or resourceCulture, so creating an instance neither builds the
            ' manager nor changes the culture.
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        Public Shared Function GetResourceManager() As Global.System.Resources.ResourceManager
            ' This is lazy creation without a lock. Two threads arriving together may each build a
            ' manager, and the later assignment replaces the earlier one.
            If Object.ReferenceEquals(resourceManager, Nothing) Then
                ' The base name is resolved against this class's assembly. A name that matches no
                ' embedded resource does not fail here. It fails on the first GetString, with
                ' MissingManifestResourceException.
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(Strings.ahm(1821376986), GetType(StringResources).Assembly)
                ' The shared field is assigned only after the manager is fully constructed.
                resourceManager = temp
            End If
            ' Nothing in this class clears resourceManager once it is set, so after the first call
            ' every caller gets the same instance. The only exception is the brief race noted
            ' above, in which a thread may hold a manager that is not the one left in the field.
            ' Both managers use the same base name and assembly, so they return the same texts.
            Return resourceManager
        End Function

        '''<summary>
        '''  Returns the culture used for all resource lookups of this class.
        '''</summary>
        Public Shared Function GetCulture() As Global.System.Globalization.CultureInfo
            ' Returns Nothing until SetCulture has been called.
            Return resourceCulture
        End Function

        '''<summary>
        '''  Sets the culture used for all resource lookups of this class.
        '''</summary>
        Public Shared Sub SetCulture(ByVal culture As Global.System.Globalization.CultureInfo)
            ' The culture is shared across the process, not kept per thread, and applies to every
            ' later lookup of every member. Passing Nothing returns lookups to each thread's
            ' current UI culture.
            resourceCulture = culture
        End Sub

        ''' <summary>
        ''' Some texts are exposed as Functions and others as ReadOnly properties, and callers must
        ''' use the matching form. For a key with no entry in the chosen culture, ResourceManager
        ''' falls back through parent cultures to the neutral resources. If the key is still missing
        ''' there, GetString returns Nothing.
        ''' </summary>
        Public Shared Function Message01() As String
            ' resourceCulture is read at the moment of each call, not when the class loads. A text
            ' fetched before SetCulture and stored by the caller keeps its old language, and only
            ' a fresh call picks up the new culture.
            Return GetResourceManager().GetString(Strings.ahm(1821376801), resourceCulture)
        End Function

        ''' <summary>
        ''' The getter has no side effect besides creating the manager on first use, so reading it
        ''' repeatedly is equivalent to reading it once per culture.
        ''' </summary>
        Public Shared ReadOnly Property Message02() As String
            Get
                ' The key is computed by Strings.ahm on every read rather than kept in a field, so
                ' each access repeats that call before GetString runs.
                Return GetResourceManager().GetString(Strings.ahm(1821376780), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message03() As String
            Get
                ' When the key is absent everywhere, Nothing comes back. VB's & operator treats it
                ' as an empty string, but passing it as the format to String.Format raises
                ' ArgumentNullException, so any caller that uses a text as a format string depends
                ' on the entry existing.
                Return GetResourceManager().GetString(Strings.ahm(1821376870), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message04() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821376881), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message05() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821376846), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message06() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378208), resourceCulture)
            End Get
        End Property

        ''' <summary>
        ''' Because this text is a Function rather than a property, it does not appear among the
        ''' type's properties. Anything that finds texts by property name, through reflection or
        ''' data binding, will not see it.
        ''' </summary>
        Public Shared Function Message07() As String
            Return GetResourceManager().GetString(Strings.ahm(1821378189), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message08() As String
            Get
                ' GetString throws InvalidOperationException when the entry under the key exists
                ' but holds an object that is not a string.
                Return GetResourceManager().GetString(Strings.ahm(1821378294), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message09() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378245), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message10() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378267), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message11() As String
            Get
                ' Keys are matched case-sensitively unless IgnoreCase is set on the manager. Since
                ' GetResourceManager hands out the shared instance, such a change would affect
                ' this lookup and every other member at once.
                Return GetResourceManager().GetString(Strings.ahm(1821378089), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message12() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378057), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message13() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378151), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message14() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378175), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message15() As String
            Get
                ' Fallback example: with SetCulture given fr-CA and no fr-CA entry for this key,
                ' the lookup tries fr and then the neutral resources. Nothing is returned only if
                ' all three lack the key.
                Return GetResourceManager().GetString(Strings.ahm(1821378133), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message16() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378487), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message17() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378433), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message18() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378533), resourceCulture)
            End Get
        End Property

        Public Shared Function Message19() As String
            ' The first lookup in a given culture makes the manager locate and load that culture's
            ' resource set. Later lookups in the same culture reuse the set the manager keeps, so
            ' only the first call per culture carries the loading cost.
            Return GetResourceManager().GetString(Strings.ahm(1821378545), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message20() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378504), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message21() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378343), resourceCulture)
            End Get
        End Property

        Public Shared Function Message22() As String
            ' With resourceCulture left as Nothing, two threads whose UI cultures differ, for
            ' example de-DE and en-US, can call this same member at once and receive different
            ' texts, because the culture is resolved for each calling thread.
            Return GetResourceManager().GetString(Strings.ahm(1821378367), resourceCulture)
        End Function

        Public Shared Function Message23() As String
            Return GetResourceManager().GetString(Strings.ahm(1821378304), resourceCulture)
        End Function

        Public Shared Function Message24() As String
            Return GetResourceManager().GetString(Strings.ahm(1821378406), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message25() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378421), resourceCulture)
            End Get
        End Property

        Public Shared Function Message26() As String
            Return GetResourceManager().GetString(Strings.ahm(1821378390), resourceCulture)
        End Function

        Public Shared Function Message27() As String
            Return GetResourceManager().GetString(Strings.ahm(1821377715), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message28() As String
            Get
                ' If SetCulture runs on another thread during a lookup, the field is read once as
                ' an argument. This call then uses either the old or the new culture in full,
                ' never a mix of the two.
                Return GetResourceManager().GetString(Strings.ahm(1821377682), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message29() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821377768), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message30() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821377732), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message31() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821377755), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message32() As String
            Get
                ' The returned string is not kept anywhere, so every property read goes through
                ' GetResourceManager and GetString again. A caller reading a text inside a loop
                ' can hold it in a local, provided it does not need to see a later SetCulture.
                Return GetResourceManager().GetString(Strings.ahm(1821377588), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message33() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821377550), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message34() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821377563), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message35() As String
            Get
                ' Passing CultureInfo.InvariantCulture to SetCulture makes this and every other
                ' lookup go straight to the neutral resources and skip any satellite assembly.
                Return GetResourceManager().GetString(Strings.ahm(1821377652), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message36() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821377610), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message37() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821377627), resourceCulture)
            End Get
        End Property

        Public Shared Function Message38() As String
            Return GetResourceManager().GetString(Strings.ahm(1821377972), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message39() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821377934), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message40() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821377950), resourceCulture)
            End Get
        End Property

        Public Shared Function Message41() As String
            Return GetResourceManager().GetString(Strings.ahm(1821378035), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message42() As String
            Get
                ' Because the class is marked DebuggerNonUserCode, a debugger using Just My Code
                ' steps over this getter and GetResourceManager rather than into them.
                Return GetResourceManager().GetString(Strings.ahm(1821377985), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message43() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821378012), resourceCulture)
            End Get
        End Property

        Public Shared Function Message44() As String
            Return GetResourceManager().GetString(Strings.ahm(1821377841), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message45() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821377805), resourceCulture)
            End Get
        End Property

        Public Shared Function Message46() As String
            ' An entry stored as an empty string comes back as an empty string, while an absent
            ' one comes back as Nothing. Callers that must tell these cases apart should test for
            ' Nothing rather than use String.IsNullOrEmpty.
            Return GetResourceManager().GetString(Strings.ahm(1821377818), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message47() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821377896), resourceCulture)
            End Get
        End Property

        Public Shared Function Message48() As String
            Return GetResourceManager().GetString(Strings.ahm(1821377915), resourceCulture)
        End Function

        Public Shared Function Message49() As String
            Return GetResourceManager().GetString(Strings.ahm(1821379235), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message50() As String
            Get
                ' Shared members such as this one are not exposed through COM, despite ComVisible
                ' on the class, so COM clients cannot read these texts directly.
                Return GetResourceManager().GetString(Strings.ahm(1821379202), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message51() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379225), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message52() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379314), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message53() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379277), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message54() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379107), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message55() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379131), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message56() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379100), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message57() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379176), resourceCulture)
            End Get
        End Property

        Public Shared Function Message58() As String
            ' The numeric argument to Strings.ahm is the only thing that sets this member apart
            ' from its neighbours. Changing that argument changes the key passed to GetString, and
            ' nothing checks at compile time that an entry exists for it.
            Return GetResourceManager().GetString(Strings.ahm(1821379147), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message59() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379503), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message60() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379463), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message61() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379473), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message62() As String
            Get
                ' The culture and manager are shared by the whole process. Tests that call
                ' SetCulture should therefore restore the previous value, read with GetCulture, or
                ' later tests in the same process will see the changed culture.
                Return GetResourceManager().GetString(Strings.ahm(1821379561), resourceCulture)
            End Get
        End Property

        Public Shared Function Message63() As String
            Return GetResourceManager().GetString(Strings.ahm(1821379577), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message64() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379545), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message65() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379382), resourceCulture)
            End Get
        End Property

        Public Shared Function Message66() As String
            ' Removing or renaming the entry behind this key does not break the build. The failure
            ' shows up only at run time, as a Nothing result from this member.
            Return GetResourceManager().GetString(Strings.ahm(1821379332), resourceCulture)
        End Function

        Public Shared ReadOnly Property Message67() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379429), resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message68() As String
            Get
                Return GetResourceManager().GetString(Strings.ahm(1821379455), resourceCulture)
            End Get
        End Property

        Public Shared Function Message69() As String
            ' The text members do not depend on each other or on their order. A new text is added
            ' by repeating this pattern with its own key, as either a Function or a ReadOnly
            ' property.
            Return GetResourceManager().GetString(Strings.ahm(1821379404), resourceCulture)
        End Function
    End Class
End Namespace
