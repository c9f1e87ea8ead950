''' <summary>
''' Abstract pool whose subclasses hand out MemoryOwner(Of T0) values, with one shared
''' ArrayMemoryPool(Of T0) instance per element type reached through GetShared; Dispose passes True
''' to ReleaseResources, then suppresses finalization.
''' </summary>
Friend MustInherit Class ArrayPoolBase(Of T0)
    Implements IDisposable

    Public MustOverride Function __n0a3daba54165f9c175102e98(ByVal p0 As Integer) As MemoryOwner(Of T0)
    Public MustOverride Function GetCount() As Integer
    Protected MustOverride Sub ReleaseResources(ByVal p0 As Boolean)

    Protected Sub New()
    End Sub

    Private Shared ReadOnly sharedInstance As ArrayPoolBase(Of T0) = New ArrayMemoryPool(Of T0)()

    Public Shared Function GetShared() As ArrayPoolBase(Of T0)
        Return sharedInstance
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ReleaseResources(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
