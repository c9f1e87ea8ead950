#Region "User function attribute class..."

''' <summary>
''' This class holds the data for the custom attribute used to describe a
''' user-defined function: its name, argument count, kind and options.
''' </summary>
<AttributeUsage(AttributeTargets.Class, Inherited:=False, AllowMultiple:=True)>
Friend NotInheritable Class UserFunctionAttribute
  Inherits Attribute

#Region "Private Data"

  ''' <summary>
  ''' AllowMultiple lets one class carry several of these attributes, each describing a separate
  ''' function.
  ''' </summary>
  Private _name As String
  Private _argumentCount As Integer
  Private _functionType As FunctionKind
  Private _options As FunctionOptions

  ''' <summary>
  ''' No constructor or public property sets these five, so attribute syntax can't supply them. They
  ''' start as Nothing and are filled only through the Friend setters.
  ''' </summary>
  Private _resultType As Type
  Private _stepDelegate As [Delegate]
  Private _finalDelegate As [Delegate]
  Private _compareDelegate As [Delegate]
  Private _collationDelegate As [Delegate]

#End Region

#Region "Public Constructors"

  ''' <summary>
  ''' This is the default constructor for this custom attribute class.
  ''' </summary>
  Public Sub New()
    ' The parameterless form leaves the name as Nothing and the argument count at -1 with the
    ' scalar kind. Properties can then be set by name where the attribute is applied.
    Me.New(Nothing, -1, FunctionKind.Scalar)
  End Sub

  ''' <summary>
  ''' Initializes the name, argument count and function kind.
  ''' </summary>
  Public Sub New(name As String, argumentCount As Integer, functionType As FunctionKind)
    Me.New(name, argumentCount, functionType, FunctionOptions.None)
  End Sub

  ''' <summary>
  ''' Initializes the name, argument count, function kind and options.
  ''' </summary>
  Public Sub New(name As String, argumentCount As Integer, functionType As FunctionKind, options As FunctionOptions)
    Me._name = name
    Me._argumentCount = argumentCount
    Me._functionType = functionType
    Me._options = options

    Me._resultType = Nothing
    Me._stepDelegate = Nothing
    Me._finalDelegate = Nothing
    Me._compareDelegate = Nothing
    Me._collationDelegate = Nothing
  End Sub

#End Region

#Region "Public Properties"

  ''' <summary>
  ''' The name of the function.
  ''' </summary>
  Public Property Name As String
    Get
      Return Me._name
    End Get
    Set(value As String)
      Me._name = value
    End Set
  End Property

  ''' <summary>
  ''' The number of arguments the function takes.
  ''' </summary>
  Public Property ArgumentCount As Integer
    Get
      Return Me._argumentCount
    End Get
    Set(value As Integer)
      Me._argumentCount = value
    End Set
  End Property

  ''' <summary>
  ''' The kind of the function.
  ''' </summary>
  Public Property FunctionType As FunctionKind
    Get
      Return Me._functionType
    End Get
    Set(value As FunctionKind)
      Me._functionType = value
    End Set
  End Property

  ''' <summary>
  ''' The options of the function.
  ''' </summary>
  Public Property Options As FunctionOptions
    Get
      Return Me._options
    End Get
    Set(value As FunctionOptions)
      Me._options = value
    End Set
  End Property

#End Region

#Region "Internal Properties"
  Friend Function GetResultType() As Type
    Return Me._resultType
  End Function

  Friend Sub SetResultType(value As Type)
    Me._resultType = value
  End Sub

  Friend Function GetStepDelegate() As [Delegate]
    Return Me._stepDelegate
  End Function

  Friend Sub SetStepDelegate(value As [Delegate])
    Me._stepDelegate = value
  End Sub

  Friend Function GetFinalDelegate() As [Delegate]
    Return Me._finalDelegate
  End Function

  Friend Sub SetFinalDelegate(value As [Delegate])
    Me._finalDelegate = value
  End Sub

  Friend Function GetCompareDelegate() As [Delegate]
    Return Me._compareDelegate
  End Function

  Friend Sub SetCompareDelegate(value As [Delegate])
    Me._compareDelegate = value
  End Sub

  Friend Function GetCollationDelegate() As [Delegate]
    Return Me._collationDelegate
  End Function

  Friend Sub SetCollationDelegate(value As [Delegate])
    Me._collationDelegate = value
  End Sub
#End Region
End Class

#End Region
