' Represents a named, typed column whose written alias can be made unique at write time. The alias
' starts as the column name. Once SetNeedsAlias(True) is called, WriteTo picks the next free
' numbered variant from a name-to-counter table held by the CommandTextBuilder and records it
' there. It then writes the result of CommandTextBuilder.fbu on the alias.
Imports System.Data.Entity.Core.Metadata.Edm
Imports System.Globalization

Friend Class ColumnNode
    Inherits RenderNode

    Private needsAlias As Boolean
    Private isVisited As Boolean
    Private columnName As String
    Private aliasName As String
    Private columnType As TypeUsage
    ''' <summary>
    ''' Child lookups ignore case under the current culture, so keys that differ only in letter case
    ''' name the same child.
    ''' </summary>
    Private children As Dictionary(Of String, ColumnNode) = New Dictionary(Of String, ColumnNode)(StringComparer.CurrentCultureIgnoreCase)

    Public Sub New(ByVal name As String, ByVal type As TypeUsage)
        columnName = name
        aliasName = name
        SetTypeUsage(type)
    End Sub

    Friend Function GetChildren() As Dictionary(Of String, ColumnNode)
        Return children
    End Function

    Friend Function GetNeedsAlias() As Boolean
        Return needsAlias
    End Function

    Friend Sub SetNeedsAlias(ByVal value As Boolean)
        needsAlias = value
    End Sub

    Friend Function GetIsVisited() As Boolean
        Return isVisited
    End Function

    Friend Sub SetIsVisited(ByVal value As Boolean)
        isVisited = value
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return columnName
        End Get
    End Property

    Public Function GetAlias() As String
        Return aliasName
    End Function

    Public Sub SetAlias(ByVal value As String)
        aliasName = value
    End Sub

    Friend Function GetTypeUsage() As TypeUsage
        Return columnType
    End Function

    Friend Sub SetTypeUsage(ByVal value As TypeUsage)
        columnType = value
    End Sub

    Public Sub WriteTo(ByVal writer As IndentedStringWriter, ByVal builder As CommandTextBuilder)
        If GetNeedsAlias() Then
            ' ezi() maps each alias in use to the last suffix tried for it. Example: with Name
            ' "Total" and an ezi holding Total=0 and Total1, the loop tries Total1, which is
            ' taken, and then Total2.
            Dim counter As Integer = builder.ezi()(GetAlias())
            Dim candidate As String

            Do
                counter += 1
                candidate = Name & counter.ToString(CultureInfo.InvariantCulture)
            Loop While builder.ezi().ContainsKey(candidate)

            ' The old alias keeps the counter it reached, so a later search for it starts past
            ' Total2. The new alias is reserved with 0, and the cleared flag makes a repeat
            ' WriteTo write the same alias.
            builder.ezi()(GetAlias()) = counter
            SetNeedsAlias(False)
            SetAlias(candidate)
            builder.ezi()(candidate) = 0
        End If

        writer.Write(CommandTextBuilder.fbu(GetAlias()))
    End Sub
End Class
