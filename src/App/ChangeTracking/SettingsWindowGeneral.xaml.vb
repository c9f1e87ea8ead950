' A settings page that shows the build version and year, lets the user pick a text code page and
' an entry from a second combo box, and keeps both choices in the registry. Every registry access
' uses the same steps: under a lock on RegistryStore.cly, a section name is looked up upper-cased.
' On a miss, a subkey of RegistryStore.clx is created and cached, so later calls reuse the same
' open key. The constructor preselects both combo boxes from stored values. Because Connect has
' already attached their SelectionChanged handlers, those preselections are written back straight
' away. A reset button deletes every value in one section.
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Namespace App.ChangeTracking
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public NotInheritable Class EncodingSettingsPage
    Inherits ConfigPageBase
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Created with this page before InitializeComponent and handed out by GetBinder.
    ''' </summary>
    Friend binder As PageBinder

    Private versionLabel As System.Windows.Controls.Label

    Private yearLabel As System.Windows.Controls.Label

    Private infoLabel As System.Windows.Controls.Label

    Private resetButton As System.Windows.Controls.Button

    Private codePageComboBox As System.Windows.Controls.ComboBox

    Private encodingList As System.Windows.Controls.ListBox

    Private indexComboBox As System.Windows.Controls.ComboBox

    Private itemsListBox As System.Windows.Controls.ListBox

    Private contentLoaded As Boolean

    Public Sub New()
        binder = New PageBinder(Me)
        InitializeComponent()
        ' The version text is a fixed format string filled with BuildInfo.bwo().
        GetVersionLabel().Content = String.Format(Strings.aem(1409631181), BuildInfo.bwo())


        Dim buildDate As DateTime = BuildInfo.bwp()
        Dim buildYear As Integer = buildDate.Year
        ' Builds at or before a fixed year show a fixed text; later ones show the build year in a
        ' format string.
        If buildYear <= 2022 Then
            GetYearLabel().Content = Strings.aem(1409657836)
        Else
            GetYearLabel().Content = String.Format(Strings.aem(1409657751), buildYear)
        End If

        Dim pageBox As ComboBox = GetCodePageComboBox()
        ' Cleared first so the box holds only the entries added below, in the order built here.
        pageBox.Items.Clear()
        ' The current culture's OEM code page is the fallback when no code page has been stored.
        Dim oemCodePage As Integer = CultureInfo.CurrentCulture.TextInfo.OEMCodePage
        ' A code page saved earlier is preselected instead of the OEM one.
        Dim codePageSection As String = Strings.aem(1409628375)
        Dim codePageKey As RegistryKey
        ' Holding the lock on RegistryStore.cly makes the lookup and the Add one step, so two
        ' callers cannot both miss and create the same section. Keys are upper-cased with the
        ' invariant culture, so names that differ only in case share one cached RegistryKey. An
        ' empty name selects RegistryStore.clx itself.
        SyncLock RegistryStore.cly
            If String.IsNullOrEmpty(codePageSection) Then
                codePageKey = RegistryStore.clx
            Else
                Dim cached As RegistryKey = Nothing
                If RegistryStore.cly.TryGetValue(codePageSection.ToUpperInvariant(), cached) Then
                    codePageKey = cached
                Else
                    cached = RegistryStore.clx.CreateSubKey(codePageSection)
                    RegistryStore.cly.Add(codePageSection.ToUpperInvariant(), cached)
                    codePageKey = cached
                End If
            End If
        End SyncLock
        ' GetValue returns the OEM code page when the value is absent; CInt then converts whatever
        ' is stored.
        Dim savedCodePage As Integer = CInt(codePageKey.GetValue(Strings.aem(1409628385), oemCodePage))
        Dim indexToReturnOnDefault As Integer = 0
        Dim codepages As New List(Of Integer)
        ' Code pages are collected and sorted ascending so the list is in numeric order: pages 20,
        ' 3 and 10 would appear as 3, 10, 20.
        For Each info As EncodingInfo In Encoding.GetEncodings()
            codepages.Add(info.CodePage)
        Next
        codepages.Sort()
        For i As Integer = 0 To codepages.Count - 1
            ' Each code page is looked up again with GetEncoding to get the CodePage and
            ' EncodingName for its entry; if the same code page matched twice, the later index
            ' would win.
            Dim enc As Encoding = Encoding.GetEncoding(codepages(i))
            If enc.CodePage = savedCodePage Then
                ' Items.Count is read before the Add, so it equals the index the matching entry
                ' will get. If no code page matches the saved or OEM one, the first entry stays
                ' the default.
                indexToReturnOnDefault = pageBox.Items.Count
            End If
            ' Each entry is the code page number, a fixed separator string and the encoding name;
            ' CodePageComboBox_SelectionChanged reads the number back from the front of this text.
            pageBox.Items.Add(enc.CodePage.ToString() & Strings.aem(1409631649) & enc.EncodingName)
        Next
        ' The SelectionChanged handler is already attached by Connect, so this assignment runs it
        ' and stores the preselected code page when the page opens.
        pageBox.SelectedIndex = indexToReturnOnDefault


        pageBox = Nothing
        ' The second combo box is restored from its own section and value name, the same pair that
        ' IndexComboBox_SelectionChanged writes.
        Dim indexBox As ComboBox = GetIndexComboBox()
        Dim section As String = Strings.aem(1409622190)
        Dim valueName As String = Strings.aem(1409646420)
        Dim sectionKey As RegistryKey
        ' Uses the same cached lookup-or-create as for the code page section.
        SyncLock RegistryStore.cly
            If String.IsNullOrEmpty(section) Then
                sectionKey = RegistryStore.clx
            Else
                Dim cached As RegistryKey = Nothing
                If RegistryStore.cly.TryGetValue(section.ToUpperInvariant(), cached) Then
                    sectionKey = cached
                Else
                    cached = RegistryStore.clx.CreateSubKey(section)
                    RegistryStore.cly.Add(section.ToUpperInvariant(), cached)
                    sectionKey = cached
                End If
            End If
        End SyncLock
        ' A missing value restores index 0; setting SelectedIndex runs
        ' IndexComboBox_SelectionChanged, which stores the index straight back.
        indexBox.SelectedIndex = CInt(sectionKey.GetValue(valueName, 0))
    End Sub

    ''' <summary>
    ''' Nothing is refreshed when the page is shown again; all state is loaded once in the
    ''' constructor.
    ''' </summary>
    Public Overrides Sub OnActivated()

    End Sub

    ''' <summary>
    ''' The handlers write each change at once, so the page never holds back navigation.
    ''' </summary>
    Public Overrides Function CanLeave() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Hands out the PageBinder created in the constructor.
    ''' </summary>
    Public Overrides Function GetBinder() As PageBase
        Return binder
    End Function

    ''' <summary>
    ''' Clears one registry section by deleting every value under it, then shows an information
    ''' message box. Subkeys are not touched, and the cached RegistryKey stays in RegistryStore.cly
    ''' for later use.
    ''' </summary>
    Private Sub ResetButton_Click(
            ByVal sender As Object,
            ByVal e As RoutedEventArgs)
        Dim section As String = Strings.aem(1409613978)
        Dim sectionKey As RegistryKey
        SyncLock RegistryStore.cly
            If String.IsNullOrEmpty(section) Then
                sectionKey = RegistryStore.clx
            Else
                Dim cached As RegistryKey = Nothing
                If RegistryStore.cly.TryGetValue(section.ToUpperInvariant(), cached) Then
                    sectionKey = cached
                Else
                    cached = RegistryStore.clx.CreateSubKey(section)
                    RegistryStore.cly.Add(section.ToUpperInvariant(), cached)
                    sectionKey = cached
                End If
            End If
        End SyncLock
        ' The names are taken as an array first, so deleting values does not disturb the loop; an
        ' empty section deletes nothing but still shows the message.
        Dim names As String() = sectionKey.GetValueNames()
        For Each name As String In names
            sectionKey.DeleteValue(name)
        Next
        MessageBox.Show(Strings.aem(1409668162), String.Empty, MessageBoxButton.OK, MessageBoxImage.Asterisk)
    End Sub


    ''' <summary>
    ''' Turns the selected entry back into a code page number and stores it in the same section and
    ''' value that the constructor reads.
    ''' </summary>
    Private Sub CodePageComboBox_SelectionChanged(
            ByVal sender As Object,
            ByVal e As SelectionChangedEventArgs)
        Dim selected As String = CStr(GetCodePageComboBox().SelectedItem)
        ' A whitespace-only entry stores nothing.
        If selected.Trim() = String.Empty Then
            Return
        End If
        Dim separatorIndex As Integer = selected.IndexOf(Strings.aem(1409615124))
        ' Keeps the text before the character just ahead of the separator, then trims it: a
        ' separator found at index 5 keeps the first 4 characters. CInt then parses that text and
        ' throws if it is not a number.
        selected = selected.Substring(0, separatorIndex - 1).Trim()
        Dim section As String = Strings.aem(1409628375)
        Dim valueName As String = Strings.aem(1409628385)
        Dim codePage As Integer = CInt(selected)
        Dim sectionKey As RegistryKey
        SyncLock RegistryStore.cly
            If String.IsNullOrEmpty(section) Then
                sectionKey = RegistryStore.clx
            Else
                Dim cached As RegistryKey = Nothing
                If RegistryStore.cly.TryGetValue(section.ToUpperInvariant(), cached) Then
                    sectionKey = cached
                Else
                    cached = RegistryStore.clx.CreateSubKey(section)
                    RegistryStore.cly.Add(section.ToUpperInvariant(), cached)
                    sectionKey = cached
                End If
            End If
        End SyncLock
        ' An Integer passed to SetValue is stored as a DWORD value, matching the CInt read in the
        ' constructor.
        sectionKey.SetValue(valueName, codePage)
    End Sub

    ''' <summary>
    ''' The link's target URI is passed as text to Shell.bpe.
    ''' </summary>
    Private Sub Hyperlink_RequestNavigate(
            ByVal sender As Object,
            ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        Shell.bpe(e.Uri.ToString(), Nothing)
    End Sub

    ''' <summary>
    ''' Stores the current SelectedIndex; with no selection, WPF reports -1 and that value is
    ''' written.
    ''' </summary>
    Private Sub IndexComboBox_SelectionChanged(
            ByVal sender As Object,
            ByVal e As SelectionChangedEventArgs)
        Dim section As String = Strings.aem(1409622190)
        Dim valueName As String = Strings.aem(1409646420)
        Dim selectedIndex As Integer = GetIndexComboBox().SelectedIndex
        Dim sectionKey As RegistryKey
        SyncLock RegistryStore.cly
            If String.IsNullOrEmpty(section) Then
                sectionKey = RegistryStore.clx
            Else
                Dim cached As RegistryKey = Nothing
                If RegistryStore.cly.TryGetValue(section.ToUpperInvariant(), cached) Then
                    sectionKey = cached
                Else
                    cached = RegistryStore.clx.CreateSubKey(section)
                    RegistryStore.cly.Add(section.ToUpperInvariant(), cached)
                    sectionKey = cached
                End If
            End If
        End SyncLock
        sectionKey.SetValue(valueName, selectedIndex)
    End Sub

    Friend Function GetVersionLabel() As System.Windows.Controls.Label
        Return Me.versionLabel
    End Function

    ''' <summary>
    ''' Synchronized locks this instance for the duration of each setter; the getters read without a
    ''' lock.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetVersionLabel(ByVal value As System.Windows.Controls.Label)
        Me.versionLabel = value
    End Sub

    Friend Function GetYearLabel() As System.Windows.Controls.Label
        Return Me.yearLabel
    End Function

    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetYearLabel(ByVal value As System.Windows.Controls.Label)
        Me.yearLabel = value
    End Sub

    Friend Function GetInfoLabel() As System.Windows.Controls.Label
        Return Me.infoLabel
    End Function

    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetInfoLabel(ByVal value As System.Windows.Controls.Label)
        Me.infoLabel = value
    End Sub

    Friend Function GetResetButton() As System.Windows.Controls.Button
        Return Me.resetButton
    End Function

    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetResetButton(ByVal value As System.Windows.Controls.Button)
        Me.resetButton = value
    End Sub

    Friend Function GetCodePageComboBox() As System.Windows.Controls.ComboBox
        Return Me.codePageComboBox
    End Function

    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetCodePageComboBox(ByVal value As System.Windows.Controls.ComboBox)
        Me.codePageComboBox = value
    End Sub

    Friend Function GetEncodingList() As System.Windows.Controls.ListBox
        Return Me.encodingList
    End Function

    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetEncodingList(ByVal value As System.Windows.Controls.ListBox)
        Me.encodingList = value
    End Sub

    Friend Function GetIndexComboBox() As System.Windows.Controls.ComboBox
        Return Me.indexComboBox
    End Function

    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetIndexComboBox(ByVal value As System.Windows.Controls.ComboBox)
        Me.indexComboBox = value
    End Sub

    Friend Function GetItemsListBox() As System.Windows.Controls.ListBox
        Return Me.itemsListBox
    End Function

    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetItemsListBox(ByVal value As System.Windows.Controls.ListBox)
        Me.itemsListBox = value
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If Me.contentLoaded Then
            Return
        End If
        Me.contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri(Strings.aem(1409668221), System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    ''' <summary>
    ''' Binds a named instance method of this page to a delegate of the given type; CreateDelegate
    ''' throws ArgumentException when none matches.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Friend Function CreateHandler(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function

    ''' <summary>
    ''' Called during LoadComponent for each connected element. Ids 6 and 8 attach their
    ''' SelectionChanged handlers here, before the constructor sets SelectedIndex, which is why
    ''' those assignments already write to the registry. Id 3 is a Hyperlink that is not kept in a
    ''' field; only its RequestNavigate handler is attached.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub Connect(
            ByVal connectionId As Integer,
            ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.SetVersionLabel(CType(target, System.Windows.Controls.Label))

        ElseIf (connectionId = 2) Then
            Me.SetYearLabel(CType(target, System.Windows.Controls.Label))

        ElseIf (connectionId = 3) Then
            AddHandler CType(target, System.Windows.Documents.Hyperlink).RequestNavigate, New System.Windows.Navigation.RequestNavigateEventHandler(AddressOf Me.Hyperlink_RequestNavigate)

        ElseIf (connectionId = 4) Then
            Me.SetInfoLabel(CType(target, System.Windows.Controls.Label))

        ElseIf (connectionId = 5) Then
            Me.SetResetButton(CType(target, System.Windows.Controls.Button))
            AddHandler Me.GetResetButton().Click, New RoutedEventHandler(AddressOf Me.ResetButton_Click)
        ElseIf (connectionId = 6) Then
            Me.SetCodePageComboBox(CType(target, System.Windows.Controls.ComboBox))
            AddHandler Me.GetCodePageComboBox().SelectionChanged, New SelectionChangedEventHandler(AddressOf Me.CodePageComboBox_SelectionChanged)
        ElseIf (connectionId = 7) Then
            Me.SetEncodingList(CType(target, System.Windows.Controls.ListBox))

        ElseIf (connectionId = 8) Then
            Me.SetIndexComboBox(CType(target, System.Windows.Controls.ComboBox))
            AddHandler Me.GetIndexComboBox().SelectionChanged, New SelectionChangedEventHandler(AddressOf Me.IndexComboBox_SelectionChanged)
        ElseIf (connectionId = 9) Then
            Me.SetItemsListBox(CType(target, System.Windows.Controls.ListBox))

        Else
            ' Unknown ids mark the content as loaded.
            Me.contentLoaded = True
        End If
    End Sub
End Class
End Namespace
