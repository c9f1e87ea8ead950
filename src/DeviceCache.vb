''' <summary>
''' The physical drives found by the last scan of the device slots, by device path.
''' </summary>
Friend NotInheritable Class DeviceCache
    Private Shared ReadOnly _devices As New Dictionary(Of String, StorageDevice2)

    ''' <summary>
    ''' Forgets the drives of an earlier scan; a scan starts with this.
    ''' </summary>
    Friend Shared Sub Reset()
        SyncLock _devices
            _devices.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called from the parallel slot workers, so the table is locked.
    ''' </summary>
    Friend Shared Sub Register(ByVal device As StorageDevice2)
        SyncLock _devices
            _devices(device._deviceId) = device
        End SyncLock
    End Sub
End Class
