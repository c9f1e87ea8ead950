''' <summary>
''' Looks up localized strings from a ResourceManager that is created on first use for this module's
''' type. An AppContext switch, read once in the module constructor, turns lookups off. When lookups
''' are off, Localize returns the key itself and every Format overload joins the format string and
''' its arguments with a separator instead of substituting placeholders. Each GetMessage function
''' runs one fixed key through Localize.
''' </summary>
Friend Module ResourceText

    ''' <summary>
    ''' Set only in the module constructor. When the switch is undefined it stays False, so resource
    ''' lookups are on by default.
    ''' </summary>
    Private ReadOnly disableResourceStrings As Boolean
    Private resourceMan As Global.System.Resources.ResourceManager

    Sub New()
        Dim switchValue As Boolean
        ' TryGetSwitch returns False when the switch is not defined, and the If then yields False
        ' instead of the uninitialized switchValue.
        disableResourceStrings = If(AppContext.TryGetSwitch(StringResolver.Lookup(-2107922197), switchValue), switchValue, False)
    End Sub

    Private Function Disabled() As Boolean
        Return disableResourceStrings
    End Function

    Friend Function Localize(ByVal name As String) As String
        If Disabled() Then
            Return name
        End If

        ' Stays Nothing when the resource set is missing, because that exception is swallowed.
        ' GetString also returns Nothing for an unknown name, so callers must handle Nothing.
        Dim s As String = Nothing
        Try
            s = GetResourceManager().GetString(name)
        Catch e As System.Resources.MissingManifestResourceException
        End Try

        Return s
    End Function

    Friend Function Localize(ByVal name As String, ByVal defaultValue As String) As String
        Dim result As String = Localize(name)
        ' When lookups are off, Localize returns the key, so this equality test falls back to
        ' defaultValue. A resource whose text equals its own key also yields the default.
        If String.Equals(name, result) OrElse result Is Nothing Then
            Return defaultValue
        End If
        Return result
    End Function

    Friend Function Format(ByVal resourceFormat As String, ByVal p1 As Object) As String
        If Disabled() Then
            ' No placeholder substitution happens here. For "{0} of {1}" with 3 and 5, the result
            ' is the format string, 3 and 5 joined by the looked-up separator.
            Return String.Join(StringResolver.Lookup(-2108081314), resourceFormat, p1)
        End If
        Return String.Format(resourceFormat, p1)
    End Function

    Friend Function Format(ByVal resourceFormat As String, ByVal p1 As Object, ByVal p2 As Object) As String
        If Disabled() Then
            Return String.Join(StringResolver.Lookup(-2108081314), resourceFormat, p1, p2)
        End If
        Return String.Format(resourceFormat, p1, p2)
    End Function

    Friend Function Format(ByVal resourceFormat As String, ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As String
        If Disabled() Then
            Return String.Join(StringResolver.Lookup(-2108081314), resourceFormat, p1, p2, p3)
        End If
        Return String.Format(resourceFormat, p1, p2, p3)
    End Function

    Friend Function Format(ByVal resourceFormat As String, ByVal args As Object()) As String
        ' A Nothing argument array returns the format string unchanged whether lookups are on or
        ' off, so String.Format never sees a null array.
        If args IsNot Nothing Then
            If Disabled() Then
                ' The separator goes once after the format string and then between each pair of
                ' arguments, which gives the same shape as the fixed-arity overloads.
                Return resourceFormat + StringResolver.Lookup(-2108081314) + String.Join(StringResolver.Lookup(-2108081314), args)
            End If
            Return String.Format(resourceFormat, args)
        End If
        Return resourceFormat
    End Function

    Friend Function Format(ByVal provider As IFormatProvider, ByVal resourceFormat As String, ByVal p1 As Object) As String
        If Disabled() Then
            ' The provider is not used on this path, and the same holds for the other provider
            ' overloads.
            Return String.Join(StringResolver.Lookup(-2108081314), resourceFormat, p1)
        End If
        Return String.Format(provider, resourceFormat, p1)
    End Function

    Friend Function Format(ByVal provider As IFormatProvider, ByVal resourceFormat As String, ByVal p1 As Object, ByVal p2 As Object) As String
        If Disabled() Then
            Return String.Join(StringResolver.Lookup(-2108081314), resourceFormat, p1, p2)
        End If
        Return String.Format(provider, resourceFormat, p1, p2)
    End Function

    Friend Function Format(ByVal provider As IFormatProvider, ByVal resourceFormat As String, ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object) As String
        If Disabled() Then
            Return String.Join(StringResolver.Lookup(-2108081314), resourceFormat, p1, p2, p3)
        End If
        Return String.Format(provider, resourceFormat, p1, p2, p3)
    End Function

    Friend Function Format(ByVal provider As IFormatProvider, ByVal resourceFormat As String, ByVal args As Object()) As String
        If args IsNot Nothing Then
            If Disabled() Then
                Return resourceFormat + StringResolver.Lookup(-2108081314) + String.Join(StringResolver.Lookup(-2108081314), args)
            End If
            Return String.Format(provider, resourceFormat, args)
        Else
            Return resourceFormat
        End If
    End Function

    Friend Function GetResourceManager() As Global.System.Resources.ResourceManager
        ' Created on the first call and reused afterward. A ResourceManager built from a type
        ' finds its resources by that type's full name in the type's assembly.
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(GetType(ResourceText))
            resourceMan = temp
        End If
        Return resourceMan
    End Function

    Friend Function GetMessage01() As String
        ' Localize can return Nothing for a missing key, or the key itself when lookups are off,
        ' and each GetMessage returns that value as is.
        Return Localize(StringResolver.Lookup(-2107922216))
    End Function

    Friend Function GetMessage02() As String
        Return Localize(StringResolver.Lookup(-2107922302))
    End Function

    Friend Function GetMessage03() As String
        Return Localize(StringResolver.Lookup(-2107921551))
    End Function

    Friend Function GetMessage04() As String
        Return Localize(StringResolver.Lookup(-2107921620))
    End Function

    Friend Function GetMessage05() As String
        Return Localize(StringResolver.Lookup(-2107921649))
    End Function

    Friend Function GetMessage06() As String
        Return Localize(StringResolver.Lookup(-2107921436))
    End Function

    Friend Function GetMessage07() As String
        Return Localize(StringResolver.Lookup(-2107921416))
    End Function

    Friend Function GetMessage08() As String
        Return Localize(StringResolver.Lookup(-2107921446))
    End Function

    Friend Function GetMessage09() As String
        Return Localize(StringResolver.Lookup(-2107921524))
    End Function

    Friend Function GetMessage10() As String
        Return Localize(StringResolver.Lookup(-2107921816))
    End Function

    Friend Function GetMessage11() As String
        Return Localize(StringResolver.Lookup(-2107921847))
    End Function

    Friend Function GetMessage12() As String
        Return Localize(StringResolver.Lookup(-2107921871))
    End Function

    Friend Function GetMessage13() As String
        Return Localize(StringResolver.Lookup(-2107921899))
    End Function

End Module
