''' <summary>
''' Gives derived classes a single cleanup hook. Dispose calls ReleaseResources(True) and suppresses
''' finalization. The finalizer writes a trace line and calls ReleaseResources(False) before the
''' base finalizer runs.
''' </summary>
Friend MustInherit Class DisposableBase
  Inherits NativeObjectBase
  Implements IDisposable

#Region "IDisposable Members"
  Public Sub Dispose() _
    Implements IDisposable.Dispose
    ReleaseResources(True)
    GC.SuppressFinalize(Me)
    GC.KeepAlive(Me)
  End Sub
#End Region

#Region "Destructor"
  Protected Overrides Sub Finalize()
    Try
      Trace.WriteLine(ToString() & StringResolver.Lookup(-2108083473), StringResolver.Lookup(-2108083458))
      ReleaseResources(False)
    Finally
      MyBase.Finalize()
    End Try
  End Sub
#End Region

#Region "Protected Dispose Methods"
  Protected MustOverride Sub ReleaseResources(disposing As Boolean)
#End Region
End Class
