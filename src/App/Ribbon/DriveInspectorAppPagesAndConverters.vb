' Holds the WPF pieces of a drive-inspection ribbon app: the application class with its entry
' point, two markup-backed pages and two binding converters. Loading each page's markup calls
' Connect once per named element, which stores the control through a synchronized setter and, for
' ActionPanel, attaches a Click handler. Constructors call InitializeComponent first so those
' fields are filled before they are read. DriveDetailsPage casts its argument to a DriveRecord,
' fills its text blocks, list and tree from it, and puts a fixed command string into the Tag of
' ieq's tag button, which TagButton_Click later passes to loe. The converters turn bound values
' into display values and fall back to an empty string.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Namespace App.Ribbon
Public NotInheritable Class ActionPanel
    Inherits PageBase
    Implements Global.System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Set in the constructor and used only by ConfirmButton_Click, which hands the confirm action
    ''' to ndt on this window.
    ''' </summary>
    Private hostWindow As MainWindow2
    Private confirmButton As Fluent.Button
    Private tagButton As Fluent.Button
    Private contentLoaded As Boolean

    Public Sub New(ownerWindow As MainWindow2)
        InitializeComponent()
        hostWindow = ownerWindow
    End Sub

    ''' <summary>
    ''' Calls ktn with a fixed key and ten Nothing arguments, then reads the command text that
    ''' DriveDetailsPage stored in the clicked button's Tag and passes it to loe.
    ''' </summary>
    Private Sub TagButton_Click(sender As Object, e As RoutedEventArgs)
        AppStartup.ktn("2B45C3C1A8810D7D104F1", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim tagText As String = CType(CType(sender, Fluent.Button).Tag, String)
        dje_z2ESSRUS5CSVG5Z9FA95RLRCH2M9A_ejd.loe(tagText)
    End Sub

    Private Sub ConfirmButton_Click(sender As Object, e As RoutedEventArgs)
        hostWindow.ndt()
    End Sub

    Friend Function GetConfirmButton() As Fluent.Button
        Return confirmButton
    End Function

    ''' <summary>
    ''' Synchronized locks on this instance for the whole call, so concurrent setters on the same
    ''' object run one at a time.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Sub SetConfirmButton(ByVal button As Fluent.Button)
        confirmButton = button
    End Sub

    Friend Function GetTagButton() As Fluent.Button
        Return tagButton
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Sub SetTagButton(ByVal button As Fluent.Button)
        tagButton = button
    End Sub

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If contentLoaded Then
            Return
        End If
        contentLoaded = True
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("", System.UriKind.Relative)
        
        Application.LoadComponent(Me, resourceLocater)
        
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function CreateHandler(ByVal delegateType As Type, ByVal handlerName As String) As [Delegate]
        Return [Delegate].CreateDelegate(delegateType, Me, handlerName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        ' Id 1 is the confirm button and id 2 the tag button. The field is stored before the
        ' handler is attached because the handler is attached through the getter.
        If connectionId = 1 Then
            Me.SetConfirmButton(CType(target, Fluent.Button))
            AddHandler Me.GetConfirmButton().Click, AddressOf ConfirmButton_Click
            Return
        End If
        If connectionId = 2 Then
            Me.SetTagButton(CType(target, Fluent.Button))
            AddHandler Me.GetTagButton().Click, AddressOf TagButton_Click
            Return
        End If
        ' Any other id marks the content as loaded without storing a control.
        Me.contentLoaded = True
    End Sub
End Class
Public NotInheritable Class DriveInspectorApp
    Inherits Application

    Friend Splash As SplashScreen
    Private contentLoaded As Boolean

    Public Sub New()
        ' Run raises Startup, so the splash appears only after Main has called Run.
        AddHandler Me.Startup, Sub(sender As Object, e As StartupEventArgs)
                                   Splash = New SplashScreen("image/water_map.png")
                                   ' With autoClose False the splash stays open until something
                                   ' calls Close on the Friend Splash field, and topMost True
                                   ' keeps it above other windows.
                                   Splash.Show(False, True)
                                   AppStartup.kti()
                               End Sub
    End Sub

''' <summary>
''' Wraps the running assembly in the Visual Basic AssemblyInfo helper, which exposes its title,
''' version and similar attributes.
''' </summary>
<Global.System.Diagnostics.DebuggerHiddenAttribute()> _
    Friend Function GetAssemblyInfo() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly)
    End Function

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeApplication()
        ' Repeat calls return early, so app.xaml is loaded only once.
        If contentLoaded Then
            Return
        End If
        contentLoaded = True
        
        ' This must be set before Run, which opens this page as the first window after the Startup
        ' handlers finish.
        Me.StartupUri = New System.Uri("maintest.xaml", System.UriKind.Relative)
        
        System.Windows.Application.LoadComponent(Me, New System.Uri("/CymeTra;component/app.xaml", System.UriKind.Relative))
        
    End Sub

    '''<summary>
    '''Application Entry Point.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.STAThreadAttribute()>  _
    Public Shared Sub Main()
        ' STAThread gives WPF the single-threaded apartment it needs. InitializeApplication must
        ' come before Run so StartupUri and the app.xaml resources are in place when Run starts.
        Dim app As DriveInspectorApp = New DriveInspectorApp()
        app.InitializeApplication()
        app.Run()
    End Sub
End Class
Public NotInheritable Class DriveDetailsPage
    Inherits DetailPageBase
    Implements Global.System.Windows.Markup.IComponentConnector


    Private displayNameBlock As TextBlock

    Private serialBlock As TextBlock

    Private nvmeList As ListView

    Private smartLogTree As TreeView
 
Public Sub New(data As Object)
        InitializeComponent()
        ' InitializeComponent above loads the markup and calls Connect, which fills the fields
        ' read below. The cast fails if data is not a DriveRecord.
        iep = CType(data, DriveRecord)
        GetDisplayNameBlock().Text = iep.DisplayName
        GetSerialBlock().Text = iep.Serial
        ' fdr receives the record and its two collections before they are bound, and RefreshData
        ' repeats the same call.
        DriveDetailsBuilder.fdr(iep, iep.NvmeData, iep.SmartLog)
        
        ' Stores a fixed command string in ieq's tag button, where TagButton_Click later reads it
        ' back.
        ieq.GetTagButton().Tag = "smartctl -x /dev/disk/by-id/scsi-35000c50021c15133"
        
        GetNvmeList().ItemsSource = iep.NvmeData
        GetSmartLogControl().ItemsSource = iep.SmartLog
    End Sub
    
    Public Overrides Sub ClearState()
        
    End Sub

    ''' <summary>
    ''' Always reports that a refresh is possible. RefreshData reruns fdr on the same record without
    ''' reassigning ItemsSource.
    ''' </summary>
    Public Overrides Function CanRefresh() As Boolean
        Return True
    End Function

    Friend Overrides Sub RefreshData()
        DriveDetailsBuilder.fdr(iep, iep.NvmeData, iep.SmartLog)
    End Sub
    Friend Overrides Function GetNvmeListControl() As ListView
        Return GetNvmeList()
    End Function

    ''' <summary>
    ''' Returns the tree through its getter, so it is Nothing until Connect has run for id 4.
    ''' </summary>
    Friend Overrides Function GetSmartLogControl() As TreeView
        Return GetSmartLogTree()
    End Function

    Friend Function GetDisplayNameBlock() As TextBlock
        Return displayNameBlock
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Sub SetDisplayNameBlock(ByVal block As TextBlock)
        displayNameBlock = block
    End Sub

    Friend Function GetSerialBlock() As TextBlock
        Return serialBlock
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Sub SetSerialBlock(ByVal block As TextBlock)
        serialBlock = block
    End Sub

    Friend Function GetNvmeList() As ListView
        Return nvmeList
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Sub SetNvmeList(ByVal list As ListView)
        nvmeList = list
    End Sub

    Friend Function GetSmartLogTree() As TreeView
        Return smartLogTree
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Sub SetSmartLogTree(ByVal tree As TreeView)
        smartLogTree = tree
    End Sub

    Private contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If contentLoaded Then
            Return
        End If
        contentLoaded = True
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/CymeTra;component/views/_disk/disk_techtest_bench.xaml", System.UriKind.Relative)
        
        Application.LoadComponent(Me, resourceLocater)
        
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        ' Ids 1 to 4 map in order to the display name block, the serial block, the NVMe list and
        ' the SMART log tree.
        If connectionId = 1 Then
            Me.SetDisplayNameBlock(CType(target, Global.System.Windows.Controls.TextBlock))
            Return
        End If
        If connectionId = 2 Then
            Me.SetSerialBlock(CType(target, Global.System.Windows.Controls.TextBlock))
            Return
        End If
        If connectionId = 3 Then
            Me.SetNvmeList(CType(target, Global.System.Windows.Controls.ListView))
            Return
        End If
        If connectionId = 4 Then
            Me.SetSmartLogTree(CType(target, Global.System.Windows.Controls.TreeView))
            Return
        End If
        Me.contentLoaded = True
    End Sub
End Class
End Namespace
Namespace App.Ribbon
<ComVisible(True)> _
Public NotInheritable Class FileNameConverter
 Implements IValueConverter
 ''' <summary>
 ''' Any non-string value, including Nothing, yields an empty string. Otherwise only the last path
 ''' segment is kept: C:\logs\run1.txt gives run1.txt, and a path ending in a separator gives an
 ''' empty string.
 ''' </summary>
 Public Function Convert(ByVal value As Object,ByVal targetType As Type,ByVal parameter As Object,ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
  Dim filePath As String=TryCast(value,String)
  If filePath Is Nothing Then
   Return String.Empty
  End If
  Return Path.GetFileName(filePath)
 End Function
 ''' <summary>
 ''' Returns the value unchanged, so a two-way binding writes back the shown name rather than a full
 ''' path.
 ''' </summary>
 Public Function ConvertBack(ByVal value As Object,ByVal targetType As Type,ByVal parameter As Object,ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
  Return value
 End Function
End Class
End Namespace
Namespace App.Ribbon
<ComVisible(True)> _
Public NotInheritable Class NumericValueConverter
 Implements IValueConverter
 ''' <summary>
 ''' Returns either an empty string or a boxed Long, so the binding target must accept both.
 ''' </summary>
 Public Function Convert(ByVal value As Object,ByVal targetType As Type,ByVal parameter As Object,ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
  If value Is Nothing Then
   Return String.Empty
  End If
  ' jyx receives the value's text and returns a success flag together with the parsed number. The
  ' number is used only when the flag is True.
  Dim parsed As ValueTuple(Of Boolean,Long)=NumberParser.jyx(value.ToString())
  Dim success As Boolean=parsed.Item1
  Dim number As Long=parsed.Item2
  If Not success Then
   Return String.Empty
  End If
  Return number
 End Function
 ''' <summary>
 ''' Passes the edited value back as is, without parsing it into a number.
 ''' </summary>
 Public Function ConvertBack(ByVal value As Object,ByVal targetType As Type,ByVal parameter As Object,ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
  Return value
 End Function
End Class
End Namespace
