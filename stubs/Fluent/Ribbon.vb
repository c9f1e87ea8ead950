' Stand-in for the Fluent ribbon library (namespace Fluent, XAML urn:fluent-ribbon), which the package
' registry does not serve. Only the types and members the program uses, each built on the plain WPF
' control it resembles, so that windows lay out and events fire.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("urn:fluent-ribbon", "Fluent")>

Namespace Fluent

    Public Class RibbonWindow
        Inherits Window
    End Class

    ''' <summary>The ribbon: a tab strip whose tabs are RibbonTabItems.</summary>
    Public Class Ribbon
        Inherits TabControl
        Public Property IsMinimized As Boolean
        Public ReadOnly Property Tabs As ItemCollection
            Get
                Return Items
            End Get
        End Property
    End Class

    ''' <summary>A ribbon tab; its groups stand side by side.</summary>
    <ContentProperty("Groups")>
    Public Class RibbonTabItem
        Inherits TabItem
        Private ReadOnly _groups As New StackPanel With {.Orientation = Orientation.Horizontal}
        Public Sub New()
            Content = _groups
        End Sub
        Public ReadOnly Property Groups As UIElementCollection
            Get
                Return _groups.Children
            End Get
        End Property
    End Class

    ''' <summary>A group of ribbon controls in a row, its header below them.</summary>
    Public Class RibbonGroupBox
        Inherits HeaderedItemsControl
        Public Sub New()
            ItemsPanel = New ItemsPanelTemplate(New FrameworkElementFactory(GetType(StackPanel)))
            ItemsPanel.VisualTree.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            Dim root As New FrameworkElementFactory(GetType(DockPanel))
            Dim header As New FrameworkElementFactory(GetType(ContentPresenter))
            header.SetValue(ContentPresenter.ContentSourceProperty, "Header")
            header.SetValue(DockPanel.DockProperty, Dock.Bottom)
            header.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Center)
            root.AppendChild(header)
            root.AppendChild(New FrameworkElementFactory(GetType(ItemsPresenter)))
            Template = New ControlTemplate(GetType(RibbonGroupBox)) With {.VisualTree = root}
        End Sub
    End Class

    Public Class Button
        Inherits System.Windows.Controls.Button
        Public Property Header As Object
            Get
                Return Content
            End Get
            Set(value As Object)
                Content = value
            End Set
        End Property
        Public Property Icon As Object
        Public Property LargeIcon As Object
    End Class

    Public Class ToggleButton
        Inherits System.Windows.Controls.Primitives.ToggleButton
        Public Property Header As Object
            Get
                Return Content
            End Get
            Set(value As Object)
                Content = value
            End Set
        End Property
    End Class

    ''' <summary>A button that opens its items (menu items or any content) in a popup below it.</summary>
    <ContentProperty("Items")>
    Public Class DropDownButton
        Inherits Button
        Private ReadOnly _list As New ItemsControl
        Private ReadOnly _popup As New Popup With {.StaysOpen = False, .Placement = PlacementMode.Bottom}
        Public Event DropDownClosed As EventHandler
        Public Sub New()
            _popup.Child = New Border With {.Child = _list, .Background = SystemColors.MenuBrush, .BorderBrush = SystemColors.ActiveBorderBrush, .BorderThickness = New Thickness(1)}
            _popup.PlacementTarget = Me
            AddLogicalChild(_popup)
            AddHandler _popup.Closed, Sub(s, e) RaiseEvent DropDownClosed(Me, EventArgs.Empty)
            _list.AddHandler(System.Windows.Controls.MenuItem.ClickEvent, New RoutedEventHandler(Sub(s, e) IsDropDownOpen = False))
        End Sub
        Public ReadOnly Property Items As ItemCollection
            Get
                Return _list.Items
            End Get
        End Property
        Public Property IsDropDownOpen As Boolean
            Get
                Return _popup.IsOpen
            End Get
            Set(value As Boolean)
                _popup.IsOpen = value
            End Set
        End Property
        Protected Overrides ReadOnly Property LogicalChildren As IEnumerator
            Get
                Return New Object() {Content, _popup}.Where(Function(child) child IsNot Nothing).GetEnumerator()
            End Get
        End Property
        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            IsDropDownOpen = Not IsDropDownOpen
        End Sub
    End Class

    Public Class MenuItem
        Inherits System.Windows.Controls.MenuItem
    End Class

    Public Class ComboBox
        Inherits System.Windows.Controls.ComboBox
        Public Property Header As Object
    End Class

    Public Class TextBox
        Inherits System.Windows.Controls.TextBox
        Public Property Header As Object
    End Class

    Public Class CheckBox
        Inherits System.Windows.Controls.CheckBox
        Public Property Header As Object
            Get
                Return Content
            End Get
            Set(value As Object)
                Content = value
            End Set
        End Property
    End Class

    Public Class RadioButton
        Inherits System.Windows.Controls.RadioButton
        Public Property Header As Object
            Get
                Return Content
            End Get
            Set(value As Object)
                Content = value
            End Set
        End Property
    End Class

    ''' <summary>A tooltip with a title, a text and the reason its control is disabled.</summary>
    Public Class ScreenTip
        Inherits ToolTip
        Private _title, _text, _disableReason As String
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                _title = value : Update()
            End Set
        End Property
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value : Update()
            End Set
        End Property
        Public Property DisableReason As String
            Get
                Return _disableReason
            End Get
            Set(value As String)
                _disableReason = value : Update()
            End Set
        End Property
        Private Sub Update()
            Content = String.Join(vbLf, New String() {_title, _text, _disableReason}.Where(Function(part) Not String.IsNullOrEmpty(part)))
        End Sub
    End Class

    ''' <summary>The quick access toolbar; the program only tests for its type.</summary>
    Public Class QuickAccessToolBar
        Inherits ToolBar
    End Class

End Namespace
