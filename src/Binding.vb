''' <summary>
''' Pairs a BindCallback and its Target with two opaque objects, and is built only through Create.
''' After construction the tag is the only value that can change.
''' </summary>
Friend NotInheritable Class Binding

    Private Sub New(ByVal callback As BindCallback, ByVal bindTarget As Target, ByVal state As Object, ByVal userContext As Object)
        _source = callback
        _target = bindTarget
        _state = state
        _context = userContext
    End Sub

    Public Shared Function Create(ByVal callback As BindCallback, ByVal bindTarget As Target, ByVal state As Object, ByVal userContext As Object) As Binding
        Return New Binding(callback, bindTarget, state, userContext)
    End Function

    Private _tag As String

    Public Function GetTag() As String
        Return _tag
    End Function

    ''' <summary>
    ''' This setter is Friend, so code outside the assembly can read the tag but never change it.
    ''' </summary>
    Friend Sub SetTag(ByVal value As String)
        _tag = value
    End Sub

    Private _source As BindCallback
    Public Function GetSource() As BindCallback
        Return _source
    End Function

    Private _target As Target
    Public Function GetTarget() As Target
        Return _target
    End Function

    ''' <summary>
    '''   Optional user-defined data
    ''' </summary>
    Private _state As Object
    Public Function GetState() As Object
        Return _state
    End Function

    ''' <summary>
    ''' This holds whatever was passed as userContext, and this class never reads it.
    ''' </summary>
    Private _context As Object
    Public Function GetContext() As Object
        Return _context
    End Function

End Class
