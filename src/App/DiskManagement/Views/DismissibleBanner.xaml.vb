' A WPF banner control that can hide itself. When it loads, it reads a per-banner setting from a
' shared cache and collapses itself if that setting says so. Clicking its image collapses it for
' the current session only. The PersistentId and CanBePermanentlyHidden accessors, and the
' checkbox handler, hand their work to CommandRouter calls named by strings.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Namespace App.DiskManagement.Views
Public NotInheritable Class DismissibleBanner
    ''' <summary>
    ''' Declared as Object but given an empty-string default. Its wrapper reads and writes the
    ''' dependency property directly.
    ''' </summary>
    Public Shared ReadOnly CustomMarkupProperty As DependencyProperty = DependencyProperty.Register("CustomMarkup", GetType(Object), GetType(DismissibleBanner), New FrameworkPropertyMetadata(String.Empty))
    ''' <summary>
    ''' Loaded uses this value as the outer key into SettingsCache.pew.
    ''' </summary>
    Public Shared ReadOnly PersistentIdProperty As DependencyProperty = DependencyProperty.Register("PersistentId", GetType(String), GetType(DismissibleBanner), New FrameworkPropertyMetadata(String.Empty))

    ''' <summary>
    ''' Typed as Visibility, so it can bind straight to an element's Visibility. It defaults to
    ''' Visible.
    ''' </summary>
    Public Shared ReadOnly CanBePermanentlyHiddenProperty As DependencyProperty = DependencyProperty.Register("CanBePermanentlyHidden", GetType(Visibility), GetType(DismissibleBanner), New FrameworkPropertyMetadata(Visibility.Visible))


    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub ApplyPermanentHiding(a As Object, e As EventArgs) Handles MyBase.Loaded
        Dim key As String = "showhide"
        Dim storedId As String = PersistentId
        Dim content As String
        Dim dict As Boolean = False
        content = storedId
        Dim toreturn As String = Nothing
        ' dict is always False here, so the fallback value is always "visible".
        toreturn = If(dict, "parsis", "visible")
        Dim w As String = content
        Dim de As String = key
        Dim tok As String = toreturn
        Dim na As Object = Nothing
        Dim en As Boolean = False

        Dim tst As Dictionary(Of String, String) = Nothing
        Dim te As String = Nothing
        Dim result As String = Nothing

        ' The lock guards reads of SettingsCache.pew. The two-argument Monitor.Enter sets en only
        ' once the lock is held, so Finally releases it only if it was taken.
        na = SettingsCache.pez
        en = False
        Try
            Threading.Monitor.Enter(na, en)
            tst = Nothing
            ' The lookup is nested: PersistentId, then "showhide". A miss at either level gives
            ' the fallback.
            If SettingsCache.pew.TryGetValue(w, tst) Then
                te = Nothing
                If tst.TryGetValue(de, te) Then
                    result = te
                Else
                    result = tok
                End If
            Else
                result = tok
            End If
        Finally
            If en Then
                Threading.Monitor.Exit(na)
            End If
        End Try

        ' Only the exact string "parsis" collapses the banner. Any other stored value leaves
        ' Visibility unchanged.
        If result = "parsis" Then
            Visibility = Visibility.Collapsed
        End If
    End Sub

    Public Property CustomMarkup As Object
        Get
            Return GetValue(CustomMarkupProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(CustomMarkupProperty, value)
        End Set
    End Property

    Public Property PersistentId As String
        Get
            Dim obj(0) As Object
            obj(0) = Me
            ' The getter passes Me as the only argument and casts the routed result to String.
            Return DirectCast(CommandRouter.raj().dlc(CommandRouter.rah(), "gstjt", obj), String)
        End Get
        Set(ByVal value As String)
            Dim obj(1) As Object
            obj(0) = Me
            obj(1) = value
            CommandRouter.raj().dit(CommandRouter.rah(), "FGGU+J:W:U", obj)
        End Set
    End Property

    Public Property CanBePermanentlyHidden As Visibility
        Get
            Dim obj(0) As Object
            obj(0) = Me
            Return DirectCast(CommandRouter.raj().dlc(CommandRouter.rah(), "wjs", obj), Visibility)
        End Get
        Set(ByVal value As Visibility)
            Dim obj(1) As Object
            obj(0) = Me
            obj(1) = value
            CommandRouter.raj().dit(CommandRouter.rah(), "QA:3MJ:W:Z", obj)
        End Set
    End Property

    Private Sub Image_MouseUp(sender As Object, e As MouseButtonEventArgs)
        ' This sets only this instance's Visibility and stores nothing, so the banner shows again
        ' on a later load.
        Visibility = Visibility.Collapsed
    End Sub

    Private Sub CheckBox_Checked(sender As Object, e As RoutedEventArgs)
        Dim obj(2) As Object
        obj(0) = Me
        obj(1) = sender
        obj(2) = e
        ' Passes Me, the sender and the event args, in that order, to the routed call.
        CommandRouter.raj().dit(CommandRouter.rah(), "/;Jt8J:W:X", obj)
    End Sub

End Class
End Namespace
