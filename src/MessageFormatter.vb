' Resolves message text from the assembly's resources and fills format strings, with an AppContext
' switch that turns both into key echoing. The switch is read once in the module constructor. When
' it is on, GetResource returns the key itself, and every FormatMessage overload joins the format
' and its arguments with a looked-up separator instead of calling String.Format. The Get...Text
' helpers are plain GetResource calls with fixed keys.
Imports System.Resources

Friend Module MessageFormatter

    Private ReadOnly _useResourceKeys As Boolean
    Private _resourceManager As ResourceManager

    Sub New()
        Dim value As Boolean
        ' A missing switch counts as off, so normal resource lookup is the default.
        _useResourceKeys = If(AppContext.TryGetSwitch(StringResolver.Lookup(-2107922197), value), value, False)
    End Sub

    Private Function UseResourceKeys() As Boolean
        Return _useResourceKeys
    End Function

    ''' <summary>
    ''' Returns Nothing when the resource file is missing, because that exception is swallowed, and
    ''' also when ResourceManager.GetString finds no such key.
    ''' </summary>
    Friend Function GetResource(resourceKey As String) As String
        If UseResourceKeys() Then
            Return resourceKey
        End If
        Dim text As String = Nothing
        Try
            text = GetResourceManager().GetString(resourceKey)
        Catch ex As MissingManifestResourceException
        End Try
        Return text
    End Function

    ''' <summary>
    ''' Falls back to defaultString when the lookup gave Nothing or echoed the key, so in key mode
    ''' it always returns the default.
    ''' </summary>
    Friend Function GetResourceOrDefault(resourceKey As String, defaultString As String) As String
        Dim text As String = GetResource(resourceKey)
        If Not String.Equals(resourceKey, text) AndAlso text IsNot Nothing Then
            Return text
        End If
        Return defaultString
    End Function

    Friend Function FormatMessage(resourceFormat As String, arg0 As Object) As String
        If UseResourceKeys() Then
            ' The fixed-count overloads pack the format and the arguments into one array, so the
            ' format comes first in the joined text and String.Join calls ToString on each item.
            Return String.Join(StringResolver.Lookup(-2108081314), New Object() {resourceFormat, arg0})
        End If
        Return String.Format(resourceFormat, arg0)
    End Function

    Friend Function FormatMessage(resourceFormat As String, arg0 As Object, arg1 As Object) As String
        If UseResourceKeys() Then
            Return String.Join(StringResolver.Lookup(-2108081314), New Object() {resourceFormat, arg0, arg1})
        End If
        Return String.Format(resourceFormat, arg0, arg1)
    End Function

    Friend Function FormatMessage(resourceFormat As String, arg0 As Object, arg1 As Object, arg2 As Object) As String
        If UseResourceKeys() Then
            Return String.Join(StringResolver.Lookup(-2108081314), New Object() {resourceFormat, arg0, arg1, arg2})
        End If
        Return String.Format(resourceFormat, arg0, arg1, arg2)
    End Function

    Friend Function FormatMessage(resourceFormat As String, args As Object()) As String
        ' A Nothing args array returns the format untouched in either mode, without calling
        ' String.Format.
        If args IsNot Nothing Then
            If UseResourceKeys() Then
                ' Unlike the fixed-count overloads, this one prefixes the format and separator by
                ' hand and joins the array on its own.
                Return resourceFormat & StringResolver.Lookup(-2108081314) & String.Join(StringResolver.Lookup(-2108081314), args)
            End If
            Return String.Format(resourceFormat, args)
        End If
        Return resourceFormat
    End Function

    Friend Function FormatMessage(provider As IFormatProvider, resourceFormat As String, arg0 As Object) As String
        If UseResourceKeys() Then
            Return String.Join(StringResolver.Lookup(-2108081314), New Object() {resourceFormat, arg0})
        End If
        Return String.Format(provider, resourceFormat, arg0)
    End Function

    Friend Function FormatMessage(provider As IFormatProvider, resourceFormat As String, arg0 As Object, arg1 As Object) As String
        If UseResourceKeys() Then
            Return String.Join(StringResolver.Lookup(-2108081314), New Object() {resourceFormat, arg0, arg1})
        End If
        Return String.Format(provider, resourceFormat, arg0, arg1)
    End Function

    Friend Function FormatMessage(provider As IFormatProvider, resourceFormat As String, arg0 As Object, arg1 As Object, arg2 As Object) As String
        If UseResourceKeys() Then
            Return String.Join(StringResolver.Lookup(-2108081314), New Object() {resourceFormat, arg0, arg1, arg2})
        End If
        Return String.Format(provider, resourceFormat, arg0, arg1, arg2)
    End Function

    Friend Function FormatMessage(provider As IFormatProvider, resourceFormat As String, args As Object()) As String
        If args IsNot Nothing Then
            If UseResourceKeys() Then
                Return resourceFormat & StringResolver.Lookup(-2108081314) & String.Join(StringResolver.Lookup(-2108081314), args)
            End If
            Return String.Format(provider, resourceFormat, args)
        End If
        Return resourceFormat
    End Function

    ''' <summary>
    ''' Created on first call and cached in the module field; keying the manager on this module's
    ''' type fixes the resource base name and the assembly it reads from.
    ''' </summary>
    Friend Function GetResourceManager() As ResourceManager
        If _resourceManager Is Nothing Then
            _resourceManager = New ResourceManager(GetType(MessageFormatter))
        End If
        Return _resourceManager
    End Function

    Friend Function GetPromptText() As String
        Return GetResource(StringResolver.Lookup(-2107921715))
    End Function

    Friend Function GetErrorText() As String
        Return GetResource(StringResolver.Lookup(-2107921749))
    End Function

    Friend Function GetWarningText() As String
        Return GetResource(StringResolver.Lookup(-2107921050))
    End Function

    Friend Function GetInfoText() As String
        Return GetResource(StringResolver.Lookup(-2107921084))
    End Function

    Friend Function GetStatusText() As String
        Return GetResource(StringResolver.Lookup(-2107921057))
    End Function
End Module
