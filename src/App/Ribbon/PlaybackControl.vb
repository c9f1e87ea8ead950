' Declares a COM-visible WPF user control for playback, with its working state, the menu and
' layout elements it exposes within the assembly, and the notification events it raises. Its
' constructor builds the designer-defined element tree first and then runs its setup steps in a
' fixed order, ending with a refresh of the view state. Most permission-style flags start as True,
' so the control begins with those actions enabled until its own code clears them.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports FontStyle = System.Drawing.FontStyle
Imports TextBox = System.Windows.Controls.TextBox
Imports System.Windows.Shapes


Namespace App.Ribbon
<ComVisible(True)> Partial Public NotInheritable Class PlaybackControl
    Inherits UserControl
    Implements IDisposable
    ''' <summary>
    ''' Friend, so other types in the same assembly can read or assign the host surface directly.
    ''' </summary>
    Friend Host As PlayerSurface
    Private timeline As TimelineModel
#Region "Members"
    Private previousView() As Int64

    Private buffer() As Byte
    Private previousSelection() As Int64
    Private currentOffset As Int64

    Private isLoading As Boolean
    Private isUpdating As Boolean
    Private rangeStart As Int64
    Private rangeEnd As Int64
    Private isDragging As Boolean
    Private isScrolling As Boolean
    Private renderer As FrameRenderer
    Private scaleTransform As ScaleTransform
    Private isInitialized As Boolean
    ''' <summary>
    ''' Nullable, so "no value recorded yet" stays distinct from a stored byte of 0.
    ''' </summary>
    Private lastFlag As Nullable(Of Byte)
    Private suppressEvents As Boolean

    ''' <summary>
    ''' These element fields are Friend, so other types in the assembly can reach the menu items and
    ''' layout elements without going through the control.
    ''' </summary>
    Friend MainMenu As ContextMenu
    Friend OpenItem As MenuItem
    Friend CloseItem As MenuItem
    Friend PlayItem As MenuItem
    Friend PauseItem As MenuItem
    Friend StopItem As MenuItem
    Friend SeekItem As MenuItem
    Friend MuteItem As MenuItem
    Friend LoopItem As MenuItem
    Friend SpeedItem As MenuItem
    Friend ZoomItem As MenuItem
    Friend FrameItem As MenuItem
    Friend ExportItem As MenuItem
    Friend CopyItem As MenuItem
    Friend PasteItem As MenuItem
    Friend DeleteItem As MenuItem
    Friend RenameItem As MenuItem
    Friend SelectAllItem As MenuItem
    Friend RefreshItem As MenuItem
    Friend HelpItem As MenuItem
    Friend RootGrid As Grid
    Friend LeftPanel As StackPanel
    Friend CenterPanel As StackPanel
    Friend RightPanel As StackPanel
    Friend ButtonPanel As StackPanel
    Friend ControlGrid As Grid
    Friend TimeLabel As Label
    Friend StatusItem As StatusBarItem
    Friend PositionLabel As Label
    Friend DurationLabel As Label
    Friend InfoLabel As Label
    Friend ScrollTrack As ScrollBar
    Friend OverlayGrid As Grid
    Friend LeftMarker As Rectangle
    Friend RightMarker As Rectangle
    Friend LoadProgress As ProgressBar
    Friend FrameBorder As Border
    Friend NoteLabel As Label

    ''' <summary>
    ''' Keyed by Long and starting empty, so any lookup before an entry is added finds nothing.
    ''' </summary>
    Private offsetMap As New Dictionary(Of Long, Long)
    ''' <summary>
    ''' Starts at -1, which lies outside the non-negative range of list indexes.
    ''' </summary>
    Private lastSelectedIndex As Int64 = -1
    ''' <summary>
    ''' ReadOnly, so each control keeps the same cache instance for its whole lifetime, although the
    ''' cache contents can still change.
    ''' </summary>
    Private ReadOnly cache As New PlaybackCache
    Private autoScroll As Boolean = True
    Private allowRefresh As Boolean = True
    ''' <summary>
    ''' The zoom mode starts as Fit and the quality level starts at Maximum.
    ''' </summary>
    Private currentZoomMode As ZoomMode = ZoomMode.Fit
    Private upAllowed As Boolean = True
    Private downAllowed As Boolean = True
    Private currentQuality As QualityLevel = QualityLevel.Maximum
    Private restoreEnabled As Boolean = True
    Private eraseEnabled As Boolean = True
    Private saveEnabled As Boolean = True
    Private propertiesEnabled As Boolean = True
    Private items As New List(Of TrackItem)

#End Region

#Region "Events"

    ''' <summary>
    ''' Shadows hides the inherited member of the same name, so code that refers to this control's
    ''' type sees this plain EventHandler event instead of the base event.
    ''' </summary>
    Friend Shadows Event MouseWheel As EventHandler
    Friend Shadows Event PreviewMouseMove As EventHandler

    Friend Shadows Event PreviewMouseDown As EventHandler

    Friend Event ZoomLevelChanged As EventHandler

    Friend Event ViewChanged As EventHandler
    Friend Event ViewUpReset As EventHandler
    Friend Event ViewUpAllowChanged As EventHandler
    Friend Event ViewDownAllowChanged As EventHandler
    Friend Event UpButtonClicked As EventHandler
    Friend Event DownButtonClicked As EventHandler
    Friend Event HistoryChanged As EventHandler
    Friend Shadows Event SelectionChanged As EventHandler
    Friend Event IconExportClicked As EventHandler
    ''' <summary>
    ''' These events pass a MarkerArgs payload to their handlers, while the events above use plain
    ''' EventHandler.
    ''' </summary>
    Friend Event CanRestoreChanged As EventHandler(Of MarkerArgs)
    Friend Event CanRedoIllegalChanged As EventHandler
    Friend Event CanEraseChanged As EventHandler
    Friend Event CanViewPropertiesChanged As EventHandler(Of MarkerArgs)
    Friend Event CanSaveHexChanged As EventHandler(Of MarkerArgs)
    Friend Event CanSaveChanged As EventHandler
    Friend Event GoHexButtonClicked As EventHandler(Of MarkerArgs)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Backing field for the zoom level 
    ''' </summary>
    Private zoomValue As Double = 100

#End Region

#Region "Constructors"

    ''' <summary>
    ''' InitializeComponent runs first, so the designer-defined elements exist before the setup
    ''' calls that follow use them.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.InitializeView()
        Me.InitializeHandlers()
        Me.InitializeState()
        ' Runs last, so the view refresh uses the state that the preceding setup calls have
        ' already established.
        Me.UpdateViewState(True, True)

    End Sub

#End Region

End Class

End Namespace
