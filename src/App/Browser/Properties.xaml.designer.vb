Namespace App.Browser
<System.Runtime.InteropServices.ComVisibleAttribute(True)>  _
Partial Public NotInheritable Class ExportDialog
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    Friend MenuPopup As System.Windows.Controls.Primitives.Popup

    Friend IncludeSubfolders As System.Windows.Controls.MenuItem

    Friend IncludeHiddenFiles As System.Windows.Controls.MenuItem

    Friend SaveStreamButton As System.Windows.Controls.Button

    Friend SourceSelector As ExportService

    Friend CopyFilesButton As System.Windows.Controls.Button

    Friend MoveFilesButton As System.Windows.Controls.Button

    Friend TargetSelector As ExportService

    Friend ListButton As System.Windows.Controls.Button

    Friend ZipButton As System.Windows.Controls.Button

    Friend PreviewButton As System.Windows.Controls.Button

    Friend ExportAllButton As System.Windows.Controls.Button

    Friend ShowMenuButton As System.Windows.Controls.Button

    Private contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "5.0.4.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If contentLoaded Then
            Return
        End If
        contentLoaded = True
        Dim resourceLocator As System.Uri
        resourceLocator = New System.Uri("/Dialogs/Properties.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocator)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "5.0.4.0")>  _
    Friend Function CreateHandler(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "5.0.4.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Private Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        Select Case connectionId
        Case 1
        Me.MenuPopup = CType(target, System.Windows.Controls.Primitives.Popup)
        Return
        Case 2
        Me.IncludeSubfolders = CType(target, System.Windows.Controls.MenuItem)
        AddHandler Me.IncludeSubfolders.Click, New System.Windows.RoutedEventHandler(AddressOf Me.MenuItem_Click)
        Return
        Case 3
        Me.IncludeHiddenFiles = CType(target, System.Windows.Controls.MenuItem)
        AddHandler Me.IncludeHiddenFiles.Click, New System.Windows.RoutedEventHandler(AddressOf Me.MenuItem_Click)
        Return
        Case 4
        Me.SaveStreamButton = CType(target, System.Windows.Controls.Button)
        AddHandler Me.SaveStreamButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.SaveStreamButton_Click)
        Return
        Case 5
        AddHandler CType(target, System.Windows.Controls.Button).Click, New System.Windows.RoutedEventHandler(AddressOf Me.CloseButton_Click)
        Return
        Case 6
        Me.SourceSelector = CType(target, ExportService)
        Return
        Case 7
        Me.CopyFilesButton = CType(target, System.Windows.Controls.Button)
        AddHandler Me.CopyFilesButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.CopyFilesButton_Click)
        Return
        Case 8
        Me.MoveFilesButton = CType(target, System.Windows.Controls.Button)
        AddHandler Me.MoveFilesButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.MoveFilesButton_Click)
        Return
        Case 9
        Me.TargetSelector = CType(target, ExportService)
        Return
        Case 10
        Me.ListButton = CType(target, System.Windows.Controls.Button)
        AddHandler Me.ListButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ListButton_Click)
        Return
        Case 11
        Me.ZipButton = CType(target, System.Windows.Controls.Button)
        AddHandler Me.ZipButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ZipButton_Click)
        Return
        Case 12
        Me.PreviewButton = CType(target, System.Windows.Controls.Button)
        AddHandler Me.PreviewButton.Click, New System.Windows.RoutedEventHandler(Sub(sender, e)
                                                                                    If service IsNot Nothing Then
                                                                                        service.htt(Me.SourceSelector.hqp(), Me.IncludeSubfolders.IsChecked)
                                                                                    End If
                                                                                End Sub)
        Return
        Case 13
        AddHandler CType(target, System.Windows.Controls.Button).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ResetSourceButton_Click)
        Return
        Case 14
        AddHandler CType(target, System.Windows.Controls.Button).Click, New System.Windows.RoutedEventHandler(Sub(sender, e)
                                                                                                                  Me.ResetSelector(Me.TargetSelector, Nothing)
                                                                                                              End Sub)
        Return
        Case 15
        Me.ExportAllButton = CType(target, System.Windows.Controls.Button)
        AddHandler Me.ExportAllButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ExportAllButton_Click)
        Return
        Case 16
        Me.ShowMenuButton = CType(target, System.Windows.Controls.Button)
        AddHandler Me.ShowMenuButton.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ShowMenuButton_Click)
        Return
        End Select
        Me.contentLoaded = True
    End Sub
End Class
End Namespace
