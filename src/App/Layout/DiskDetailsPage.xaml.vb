' Shows one disk's name, serial number, SMART attributes and SMART log on a details page. The
' constructor casts its source to DiskSource, fills the text blocks, and passes the disk's
' SmartData and SmartLog collections to SmartReader.Load. It then binds the list and tree to those
' same collections, and RefreshSmartData reloads into them.
Imports System.Windows
Imports System.Windows.Controls

Namespace App.Layout
Public NotInheritable Class DiskDetailsPage : Inherits DetailsViewBase
    Public Sub New(source As Object)
        InitializeComponent()
        ' CType throws if source is not a DiskSource, and a Nothing source fails on the next line.
        CurrentDisk = CType(source, DiskSource)
        NameBlock.Text = CurrentDisk.DisplayName
        SerialBlock.Text = CurrentDisk.Serial
        SmartReader.Load(CType(CurrentDisk, ISmartDevice), CurrentDisk.SmartData, CurrentDisk.SmartLog)
        CType(DetailsLayout.GetControl(), FrameworkElement).Tag = ""
        ' The controls bind to the same collection instances that RefreshSmartData later hands to
        ' SmartReader.Load, so refreshing does not rebind them.
        SmartList.ItemsSource = CurrentDisk.SmartData
        SmartLogTree.ItemsSource = CurrentDisk.SmartLog
    End Sub

    Public Overrides ReadOnly Property TabItem As IControlHost
        Get
            Return DetailsLayout
        End Get
    End Property

    Public Overrides Sub ReleaseResources()
    End Sub

    Public Overrides Function CanClose() As Boolean
        Return True
    End Function

    Friend Overrides Sub RefreshSmartData()
        SmartReader.Load(CType(CurrentDisk, ISmartDevice), CurrentDisk.SmartData, CurrentDisk.SmartLog)
    End Sub

    Friend Overrides ReadOnly Property SmartListBase As ListView
        Get
            Return SmartList
        End Get
    End Property

    Friend Overrides ReadOnly Property SmartLogTree As TreeView
        Get
            Return LogTree
        End Get
    End Property
End Class
End Namespace
