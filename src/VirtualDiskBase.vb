''' <summary>
''' Base for file-backed disks. It sets the bus type to file-backed virtual at construction, returns
''' a fixed display model, holds a settable view group and reports the disk as its own only owner.
''' Setting the display model or calling LoadID throws.
''' </summary>
Friend MustInherit Class VirtualDiskBase
    Inherits StorageDevice2

    Private _busType As NativeMethods3.BusType
    Private _viewGroup As String

    Protected Sub New()
        ' SetBusType is overridable, so an override in a derived class runs here, before that
        ' class's own constructor body.
        SetBusType(NativeMethods3.BusType.BusTypeFileBackedVirtual)
        ViewGroup = StringResolver.Lookup(-2108067966)
    End Sub

    Public Overrides Property DisplayModel As String
        Get
            Return StringResolver.Lookup(-2108067940)
        End Get
        Set(value As String)
            Throw New NotSupportedException()
        End Set
    End Property

    Friend Overrides Sub CollectOwners(owners As HashSet(Of StorageDevice2))
        owners.Add(Me)
    End Sub

    Friend Overrides Function GetBusType() As NativeMethods3.BusType
        Return _busType
    End Function

    Friend Overrides Sub SetBusType(value As NativeMethods3.BusType)
        _busType = value
    End Sub

    Public Overrides Property ViewGroup As String
        Get
            Return _viewGroup
        End Get
        Set(value As String)
            _viewGroup = value
        End Set
    End Property

    Friend Overrides Sub WriteHeader()
        MyBase.WriteHeader()
    End Sub

    Friend Overrides Sub LoadID()
        Throw New InvalidOperationException()
    End Sub
End Class
