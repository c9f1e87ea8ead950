' Exports the rows shown in the host window's results ListView. It copies the text out of each
' row's generated cells, reshapes it by a format code, and sends it either to the clipboard or to
' a file chosen in a save dialog. The export menu items wired by Connect share
' ExportMenuItem_Click and tell target and format apart by their Tag. A separate ribbon button
' runs ExportButton_Click, and another button calls back into the host window. The host window
' passed to the constructor is the only source of the exported data.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace App.ChangeTracking
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public NotInheritable Class ExportRibbon
    Inherits PageBase
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Set by the constructor after InitializeComponent returns, and read only inside click
    ''' handlers, so it is already assigned by the time any of them runs.
    ''' </summary>
    Private hostWindow As MainWindow

    Private exportGroup As Fluent.RibbonGroupBox

    ''' <summary>
    ''' Set by Connect for id 9, which also attaches ExportButton_Click to it.
    ''' </summary>
    Private exportButton As Fluent.Button

    ''' <summary>
    ''' Makes InitializeComponent load the markup at most once; Connect also sets it when handed an
    ''' id it does not know.
    ''' </summary>
    Private contentLoaded As Boolean

    ''' <summary>
    ''' InitializeComponent runs first and wires every handler through Connect; handlers read
    ''' hostWindow only when clicked, so assigning it afterwards is enough.
    ''' </summary>
    Public Sub New(ByVal host As MainWindow)
        InitializeComponent()
        Me.hostWindow = host
    End Sub

    Private Sub ExportMenuItem_Click(
            ByVal sender As Object,
            ByVal e As RoutedEventArgs)
        Dim item As MenuItem = CType(sender, MenuItem)
        ' The Tag's first character selects where the output goes and the second how it is shaped,
        ' both upper-cased: a Tag of "ab" gives target "A" and format "B". A Tag shorter than two
        ' characters makes Substring throw.
        Dim exportTarget As String = item.Tag.ToString().Substring(0, 1).ToUpperInvariant()
        Dim exportFormat As String = item.Tag.ToString().Substring(1, 1).ToUpperInvariant()
        Telemetry.dmu(Strings.aem(1409647213), exportTarget, exportFormat, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' The ListView comes from the host window and its View must be a GridView; the GridView
        ' column headers become the first output line.
        Dim resultsList As ListView = hostWindow.__n7a6c187fd75bd3025d7ffecd()
        Dim columnsView As GridView = CType(resultsList.View, GridView)
        Dim columnCount As Integer = columnsView.Columns.Count
        Dim headers As String() = New String(columnCount - 1) {}
        Dim rows As New List(Of String())
        For column As Integer = 0 To columnCount - 1
            headers(column) = columnsView.Columns(column).Header.ToString()
        Next
        Dim rowCount As Integer = resultsList.Items.Count
        For index As Integer = 0 To resultsList.Items.Count - 1
            ' A row without a generated container is scrolled into view so one is generated. Rows
            ' still without one are left out rather than written blank.
            Dim container As ListViewItem = CType(resultsList.ItemContainerGenerator.ContainerFromIndex(index), ListViewItem)
            If container Is Nothing Then
                resultsList.ScrollIntoView(resultsList.Items(index))
                resultsList.UpdateLayout()
                container = CType(resultsList.ItemContainerGenerator.ContainerFromIndex(index), ListViewItem)
            End If
            If container IsNot Nothing Then
                ' Cells are read from the GridViewRowPresenter that VisualHelpers.dfx returns for
                ' the container; its visual children are taken in column order, one per column,
                ' and must be TextBlocks.
                Dim presenter As GridViewRowPresenter = VisualHelpers.dfx(Of GridViewRowPresenter)(container)
                Dim cells As String() = New String(columnCount - 1) {}
                For column As Integer = 0 To columnCount - 1
                    Dim cellText As TextBlock = CType(VisualTreeHelper.GetChild(presenter, column), TextBlock)
                    ' A missing child becomes an empty string, so every row keeps exactly
                    ' columnCount entries, which the padding and join steps rely on.
                    If cellText Is Nothing Then
                        cells(column) = String.Empty
                    Else
                        cells(column) = cellText.Text
                    End If
                Next
                rows.Add(cells)
            End If
        Next
        ' Items with no container were skipped, so every later loop uses the collected count, not
        ' resultsList.Items.Count.
        rowCount = rows.Count
        ' Reshapes the cell text in place by format code; the headers are untouched for the first
        ' code and padded along with the cells for the other two.
        Select Case exportFormat
            Case Strings.aem(1409647124)
                For row As Integer = 0 To rowCount - 1
                    For column As Integer = 0 To columnCount - 1
                        ' Every occurrence of one fixed string in the cell is replaced with
                        ' another, and the result is placed into a fixed format string.
                        rows(row)(column) = String.Format(Strings.aem(1409647190), rows(row)(column).Replace(Strings.aem(1409632141), Strings.aem(1409647202)))
                    Next
                Next
            Case Strings.aem(1409647132), Strings.aem(1409647140)
                ' Pads each column to its widest entry, header included: a header of length 4 with
                ' cells of length 2 and 7 gives width 7, so all three are right-padded with spaces
                ' to 7 characters.
                For column As Integer = 0 To columnCount - 1
                    Dim width As Integer = headers(column).Length
                    For row As Integer = 0 To rowCount - 1
                        width = Math.Max(width, rows(row)(column).Length)
                    Next
                    headers(column) = headers(column).PadRight(width)
                    For row As Integer = 0 To rowCount - 1
                        rows(row)(column) = rows(row)(column).PadRight(width)
                    Next
                Next
            Case Else
                ' Any other format code throws here, before any output is built.
                Throw New Shell.eg()
        End Select

        Dim separator As String
        Dim extension As String
        Dim fileFilter As String
        ' The two padded formats share an extension and a file filter and differ only in the
        ' separator placed between columns.
        Select Case exportFormat
            Case Strings.aem(1409647132)
                separator = Strings.aem(1409613866)
                extension = Strings.aem(1409647148)
                fileFilter = Strings.aem(1409647161)
            Case Strings.aem(1409647140)
                separator = Strings.aem(1409637128)
                extension = Strings.aem(1409647148)
                fileFilter = Strings.aem(1409647161)
            Case Strings.aem(1409647124)
                separator = Strings.aem(1409622214)
                extension = Strings.aem(1409647338)
                fileFilter = Strings.aem(1409647351)
            Case Else
                Throw New Shell.eg()
        End Select
        ' Writes one line for the headers, then one per collected row, each joined with the
        ' separator; AppendLine ends every line, the last included, with Environment.NewLine.
        Dim output As New System.Text.StringBuilder()
        output.AppendLine(String.Join(separator, headers))
        For row As Integer = 0 To rowCount - 1
            output.AppendLine(String.Join(separator, rows(row)))
        Next

        ' Target codes are compared with the same decoded values as two of the format codes; one
        ' sends the text to the clipboard, the other asks for a file name.
        Select Case exportTarget
            Case Strings.aem(1409647124)
                Clipboard.SetText(output.ToString())
            Case Strings.aem(1409647132)
                Dim dialog As New Microsoft.Win32.SaveFileDialog()
                dialog.Filter = fileFilter
                dialog.DefaultExt = extension
                dialog.Title = Strings.aem(1409647273)
                dialog.FilterIndex = 0
                ' ShowDialog returns a nullable Boolean, and only an explicit True writes the
                ' file, so cancelling or closing the dialog writes nothing.
                Dim result As Boolean? = dialog.ShowDialog()
                If result.Equals(True) Then
                    ' WriteAllText creates the chosen file or overwrites it.
                    System.IO.File.WriteAllText(dialog.FileName, output.ToString())
                End If
            Case Else
                Throw New Shell.eg()
        End Select

    End Sub

    ''' <summary>
    ''' Reads a page name from the button's Tag and passes it to Telemetry.dmn, then hands Shell.bpe
    ''' that name placed between two fixed strings.
    ''' </summary>
    Private Sub ExportButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Telemetry.dmu(Strings.aem(1409647429), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim page As String = CStr(CType(sender, Fluent.Button).Tag)
        Telemetry.dmn(Strings.aem(1409626023), page, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Shell.bpe(Strings.aem(1409626043) & page & Strings.aem(1409624161), Nothing)
    End Sub

    Friend Function GetExportGroup() As Fluent.RibbonGroupBox
        Return Me.exportGroup
    End Function

    ''' <summary>
    ''' Synchronized makes this setter hold a lock on the instance for the call; the matching getter
    ''' takes no lock.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetExportGroup(ByVal value As Fluent.RibbonGroupBox)
        Me.exportGroup = value
    End Sub

    Friend Function GetExportButton() As Fluent.Button
        Return Me.exportButton
    End Function

    <System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Friend Sub SetExportButton(ByVal value As Fluent.Button)
        Me.exportButton = value
    End Sub

    <System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"), System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If Me.contentLoaded Then
            Return
        End If
        Me.contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri(Strings.aem(1409647442), System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    ''' <summary>
    ''' Binds the named instance method of this page to the given delegate type; CreateDelegate
    ''' throws ArgumentException when no matching method exists.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>
    Friend Function CreateHandler(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function

    ''' <summary>
    ''' Called by LoadComponent with the ids given to connected elements in the markup. Ids 3 to 8
    ''' all attach ExportMenuItem_Click, which tells the items apart by Tag alone.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>
    Public Sub Connect(
            ByVal connectionId As Integer,
            ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.SetExportGroup(CType(target, Fluent.RibbonGroupBox))

        ElseIf (connectionId = 2) Then
            ' The lambda reads hostWindow only when clicked, after the constructor has assigned
            ' it.
            AddHandler CType(target, Fluent.Button).Click, New RoutedEventHandler(Sub(ByVal clickSender As Object, ByVal clickArgs As RoutedEventArgs)
                                                                                       Telemetry.dmu(Strings.aem(1409647172), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                                                       Me.hostWindow.__n29bec054d4c67d6a5ed53281()
                                                                                   End Sub)
        ElseIf (connectionId = 3) Then
            AddHandler CType(target, Fluent.MenuItem).Click, New RoutedEventHandler(AddressOf Me.ExportMenuItem_Click)

        ElseIf (connectionId = 4) Then
            AddHandler CType(target, Fluent.MenuItem).Click, New RoutedEventHandler(AddressOf Me.ExportMenuItem_Click)

        ElseIf (connectionId = 5) Then
            AddHandler CType(target, Fluent.MenuItem).Click, New RoutedEventHandler(AddressOf Me.ExportMenuItem_Click)

        ElseIf (connectionId = 6) Then
            AddHandler CType(target, Fluent.MenuItem).Click, New RoutedEventHandler(AddressOf Me.ExportMenuItem_Click)

        ElseIf (connectionId = 7) Then
            AddHandler CType(target, Fluent.MenuItem).Click, New RoutedEventHandler(AddressOf Me.ExportMenuItem_Click)

        ElseIf (connectionId = 8) Then
            AddHandler CType(target, Fluent.MenuItem).Click, New RoutedEventHandler(AddressOf Me.ExportMenuItem_Click)

        ElseIf (connectionId = 9) Then
            Me.SetExportButton(CType(target, Fluent.Button))
            AddHandler Me.GetExportButton().Click, New RoutedEventHandler(AddressOf Me.ExportButton_Click)
        Else
            ' An unknown id marks the content as loaded instead of failing.
            Me.contentLoaded = True
        End If
    End Sub
End Class
End Namespace
