''' <summary>
''' A stage over all drives at once (stage 9, Btrfs): one instance reads every drive's buffers.
''' </summary>
Public MustInherit Class Base
    Inherits ScopedBase

    Friend ReadOnly Devices As StorageDevice2()
    Private _dirCount As Long

    Public Sub New(host As HostContext, drives As StorageDevice2())
        MyBase.New(host, drives(0), 0)
        Devices = drives
    End Sub

    Friend Overrides Function CanRead() As Boolean
        Return True
    End Function

    Friend Function GetDirCount() As Long
        Return _dirCount
    End Function

    Friend Sub SetDirCount(value As Long)
        _dirCount = value
    End Sub
End Class
