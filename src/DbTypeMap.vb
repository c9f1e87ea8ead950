' Registers ParameterSpec entries keyed by type name, compared case-insensitively through
' CaseInsensitiveStringComparer. It also keeps a second index from DbType to spec. Register fills
' both maps and AddRange calls it for each spec. ClearAll and the DbType lookups check that second
' index for Nothing before using it.
Imports System.Runtime.InteropServices

Friend NotInheritable Class DbTypeMap
    Inherits Dictionary(Of String, ParameterSpec)

#Region "Private Data"
    ''' <summary>
    ''' Holds only specs whose IsNullable is true, so a registered name can lack a DbType entry.
    ''' </summary>
    Private dbTypeMapping As Dictionary(Of DbType, ParameterSpec)
#End Region

#Region "Public Constructors"
    Public Sub New()
        MyBase.New(DirectCast(New CaseInsensitiveStringComparer(), IEqualityComparer(Of String)))
        dbTypeMapping = New Dictionary(Of DbType, ParameterSpec)()
    End Sub

    Public Sub New(ByVal dataTypes As IEnumerable(Of ParameterSpec))
        Me.New()
        AddRange(dataTypes)
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns how many entries both maps held together; for example, 3 names and 2 DbType entries
    ''' give 5.
    ''' </summary>
    Public Function ClearAll() As Integer
        Dim count As Integer = 0

        If dbTypeMapping IsNot Nothing Then
            count += dbTypeMapping.Count
            dbTypeMapping.Clear()
        End If

        count += MyBase.Count
        MyBase.Clear()

        Return count
    End Function

    Public Sub AddRange(ByVal dataTypes As IEnumerable(Of ParameterSpec))
        If dataTypes Is Nothing Then Throw New ArgumentNullException(NameOf(dataTypes))

        ' A spec that fails to register stops the loop, and the specs registered before it stay
        ' registered.
        For Each dataType As ParameterSpec In dataTypes
            Register(dataType)
        Next
    End Sub

    Public Sub Register(ByVal dataType As ParameterSpec)
        If dataType Is Nothing Then Throw New ArgumentNullException(NameOf(dataType))
        If dataType.Name Is Nothing Then Throw New ArgumentException("data type must have a type name")

        ' A repeated name makes Add throw before the DbType index is touched. A repeated DbType
        ' throws at the next Add, after the name is already stored.
        MyBase.Add(dataType.Name, dataType)

        If dataType.IsNullable Then
            dbTypeMapping.Add(dataType.DbType, dataType)
        End If
    End Sub

    Public Function ContainsDbType(ByVal dbType As DbType) As Boolean
        If dbTypeMapping Is Nothing Then Return False
        Return dbTypeMapping.ContainsKey(dbType)
    End Function

    Public Function TryGetByDbType( _
        ByVal dbType As DbType, _
        <Out()> ByRef dataType As ParameterSpec _
    ) As Boolean

        If dbTypeMapping Is Nothing Then
            dataType = Nothing
            Return False
        End If

        Return dbTypeMapping.TryGetValue(dbType, dataType)
    End Function

    Public Function RemoveDbType(ByVal dbType As DbType) As Boolean
        If dbTypeMapping Is Nothing Then Return False
        Return dbTypeMapping.Remove(dbType)
    End Function
#End Region
End Class
