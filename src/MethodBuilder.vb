' Collects the pieces of a rendered method node: its parameters, dependency columns, prologue,
' epilogue, header, footer, trailer, return-type writer and wrapper. WriteTo first gathers the
' aliases of the dependency columns, expanding bnu composites through szt. It then renames any
' parameter whose name clashes with those aliases, using the name counters from the builder's ezh
' map. Last, it renders the sections in a fixed order one indent level deeper. Header, footer,
' trailer, extra parameters and dependencies are created lazily by their getters, so WriteTo
' checks the fields directly to tell an untouched section from an empty one.
Imports System.Globalization

Friend NotInheritable Class MethodBuilder
    Inherits RenderNode

    Private _hasBody As Boolean
    Private _parameters As List(Of ColumnNode)
    Private _extraParameters As List(Of ColumnNode)
    ''' <summary>
    ''' WriteTo reads only the keys of this map; the Boolean values are not consulted here.
    ''' </summary>
    Private _dependencies As Dictionary(Of ColumnNode, Boolean)
    Private _returnType As WrappedWriter
    Private _wrapper As PrefixedWriter
    Private _header As CompositeNode
    Private _footer As CompositeNode
    Private _trailer As CompositeNode
    Private _isInline As Boolean
    ''' <summary>
    ''' Prologue and epilogue exist from construction, unlike the lazily created header, footer and
    ''' trailer.
    ''' </summary>
    Private _prologue As New CompositeNode()
    Private _epilogue As New CompositeNode()

    Public Sub New()
    End Sub

    Friend Function GetHasBody() As Boolean
        Return _hasBody
    End Function

    Friend Sub SetHasBody(value As Boolean)
        _hasBody = value
    End Sub

    Friend Function GetParameters() As List(Of ColumnNode)
        Return _parameters
    End Function

    Friend Sub SetParameters(value As List(Of ColumnNode))
        _parameters = value
    End Sub

    Friend Function GetExtraParameters() As List(Of ColumnNode)
        If _extraParameters Is Nothing Then
            _extraParameters = New List(Of ColumnNode)()
        End If
        Return _extraParameters
    End Function

    Friend Function GetDependencies() As Dictionary(Of ColumnNode, Boolean)
        If _dependencies Is Nothing Then
            _dependencies = New Dictionary(Of ColumnNode, Boolean)()
        End If
        Return _dependencies
    End Function

    Friend Function GetReturnType() As WrappedWriter
        Return _returnType
    End Function

    Friend Sub SetReturnType(value As WrappedWriter)
        _returnType = value
    End Sub

    Friend Function GetWrapper() As PrefixedWriter
        Return _wrapper
    End Function

    Friend Sub SetWrapper(value As PrefixedWriter)
        _wrapper = value
    End Sub

    Friend Function GetPrologue() As CompositeNode
        Return _prologue
    End Function

    Friend Function GetEpilogue() As CompositeNode
        Return _epilogue
    End Function

    Friend Function GetHeader() As CompositeNode
        If _header Is Nothing Then
            _header = New CompositeNode()
        End If
        Return _header
    End Function

    Friend Function GetFooter() As CompositeNode
        If _footer Is Nothing Then
            _footer = New CompositeNode()
        End If
        Return _footer
    End Function

    Public Function GetTrailer() As CompositeNode
        If _trailer Is Nothing Then
            _trailer = New CompositeNode()
        End If
        Return _trailer
    End Function

    Friend Function GetIsInline() As Boolean
        Return _isInline
    End Function

    Friend Sub SetIsInline(value As Boolean)
        _isInline = value
    End Sub

    ''' <summary>
    ''' A non-empty trailer, a return type or a wrapper counts as content; prologue, epilogue,
    ''' header, footer and parameters do not.
    ''' </summary>
    Public Function HasContent() As Boolean
        If _trailer IsNot Nothing AndAlso Not _trailer.IsEmpty() Then
            Return True
        End If
        If _returnType IsNot Nothing Then
            Return True
        End If
        If _wrapper IsNot Nothing Then
            Return True
        End If
        Return False
    End Function

    Public Sub WriteTo(writer As IndentedStringWriter, builder As CommandTextBuilder)
        ' Stays null until the first alias is added, so no list is allocated when there are no
        ' dependencies or parameters.
        Dim names As List(Of String) = Nothing
        Dim counter As Integer
        Dim newAlias As String
        Dim columns As List(Of ColumnNode)
        If _dependencies IsNot Nothing AndAlso 0 < _dependencies.Count Then
            Dim composite As bnu
            For Each column As ColumnNode In _dependencies.Keys
                composite = TryCast(column, bnu)
                If composite IsNot Nothing Then
                    ' A composite contributes the aliases of its inner columns instead of its own.
                    For Each inner As ColumnNode In composite.szt()
                        If names Is Nothing Then
                            names = New List(Of String)()
                        End If
                        names.Add(inner.GetAlias())
                    Next
                    Continue For
                End If
                If names Is Nothing Then
                    names = New List(Of String)()
                End If
                names.Add(column.GetAlias())
            Next
        End If

        ' The extra parameters are used only when GetParameters returns null; the two lists are
        ' never walked together.
        columns = If(GetParameters(), _extraParameters)
        If columns IsNot Nothing Then
            For Each column As ColumnNode In columns
                ' The clash test compares the column's Name against every alias gathered so far,
                ' including aliases of earlier parameters in this loop.
                If names IsNot Nothing AndAlso names.Contains(column.Name) Then
                    ' Suffixes continue from the counter stored for the name; for example, with
                    ' "id" mapped to 1 and "id2" already present, the loop tries id2, then id3,
                    ' stores 3 for "id" and gives the column the alias id3.
                    counter = builder.ezh()(column.Name)
                    Do
                        counter += 1
                        newAlias = column.Name & counter.ToString(CultureInfo.InvariantCulture)
                    Loop While builder.ezh().ContainsKey(newAlias)
                    ' Storing the chosen counter means the next clash on the same name starts
                    ' searching after this suffix.
                    builder.ezh()(column.Name) = counter
                    column.SetAlias(newAlias)
                    ' Registering the new alias with 0 stops later renames from reusing it, and a
                    ' later column that clashes with this alias starts its own suffixes from 1.
                    builder.ezh()(newAlias) = 0
                End If
                If names Is Nothing Then
                    names = New List(Of String)()
                End If
                ' The alias is read after any rename, so later parameters are checked against the
                ' final name.
                names.Add(column.GetAlias())
            Next
        End If

        ' The whole method renders one level deeper, and the level is restored at the end; an
        ' exception in between leaves it raised.
        writer.SetIndentLevel(writer.IndentLevel() + 1)
        writer.Write("")
        If GetHasBody() Then
            writer.Write("")
        End If
        If _prologue Is Nothing OrElse GetPrologue().IsEmpty() Then
            writer.Write("")
        Else
            GetPrologue().Render(writer, builder)
        End If
        writer.WriteLine()
        writer.Write("")
        ' The epilogue is always rendered, even when empty, unlike the header, footer and trailer.
        GetEpilogue().Render(writer, builder)
        ' Testing the field before calling the getter keeps rendering from creating the lazy node.
        If _header IsNot Nothing AndAlso Not GetHeader().IsEmpty() Then
            writer.WriteLine()
            writer.Write("")
            GetHeader().Render(writer, builder)
        End If
        If _footer IsNot Nothing AndAlso Not GetFooter().IsEmpty() Then
            writer.WriteLine()
            writer.Write("")
            GetFooter().Render(writer, builder)
        End If
        If _trailer IsNot Nothing AndAlso Not GetTrailer().IsEmpty() Then
            ' A trailer is written only for inline methods or when a return type is set; otherwise
            ' it is left out here, though HasContent still counts it.
            If GetIsInline() OrElse GetReturnType() IsNot Nothing Then
                writer.WriteLine()
                writer.Write("")
                GetTrailer().Render(writer, builder)
            End If
        End If
        ' The return type and the wrapper write themselves after every section, still inside the
        ' raised indent.
        If GetReturnType() IsNot Nothing Then
            GetReturnType().WriteTo(writer, builder)
        End If
        If _wrapper IsNot Nothing Then
            GetWrapper().WriteTo(writer, builder)
        End If
        writer.SetIndentLevel(writer.IndentLevel() - 1)
    End Sub

End Class
