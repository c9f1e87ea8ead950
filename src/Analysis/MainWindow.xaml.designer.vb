Imports System.Windows
Imports System.Windows.Controls

Namespace Analysis
    <Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Public NotInheritable Class MainWindow
        Inherits ViewBase
        Implements System.Windows.Markup.IComponentConnector

        Friend WithEvents StatusGrid As Grid
        Friend WithEvents ProgressPanel As ProgressReporter
        Friend WithEvents ToolGrid As Grid
        Friend WithEvents ChannelView As ChannelRow
        Friend WithEvents LayoutGrid As Grid
        Friend WithEvents RowsGrid As Grid
        Friend WithEvents StatusPanel As Grid
        Friend WithEvents Board As PuzzleBoard
        Friend WithEvents ResultList As ListView

        Private _contentLoaded As Boolean

        <DebuggerNonUserCode(),
         System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")>
        Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
            If Not _contentLoaded Then
                _contentLoaded = True
                Dim resourceLocater As New Uri(Analysis.Resources.jpu(-1552289608), UriKind.Relative)
                Application.LoadComponent(Me, resourceLocater)
            End If
        End Sub

        <DebuggerNonUserCode(),
         System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")>
        Friend Function CreateEventDelegate(delegateType As Type, handlerName As String) As [Delegate]
            Return [Delegate].CreateDelegate(delegateType, Me, handlerName)
        End Function

        <DebuggerNonUserCode(),
         System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0"),
         System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
        Public Sub Connect(connectionId As Integer, target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
            If connectionId = 1 Then
                StatusGrid = CType(target, Grid)
                Return
            End If
            If connectionId = 2 Then
                ProgressPanel = CType(target, ProgressReporter)
                Return
            End If
            If connectionId = 3 Then
                ToolGrid = CType(target, Grid)
                Return
            End If
            If connectionId = 4 Then
                ChannelView = CType(target, ChannelRow)
                Return
            End If
            If connectionId = 5 Then
                LayoutGrid = CType(target, Grid)
                Return
            End If
            If connectionId = 6 Then
                RowsGrid = CType(target, Grid)
                Return
            End If
            If connectionId = 7 Then
                StatusPanel = CType(target, Grid)
                Return
            End If
            If connectionId = 8 Then
                Board = CType(target, PuzzleBoard)
                Return
            End If
            If connectionId = 9 Then
                ResultList = CType(target, ListView)
                AddHandler ResultList.SelectionChanged,
                    Sub(sender As Object, e As SelectionChangedEventArgs)
                        Board.SelectedIndex = ResultList.SelectedIndex
                    End Sub
                Return
            End If
            _contentLoaded = True
        End Sub
    End Class
End Namespace
