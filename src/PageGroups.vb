Imports System.Collections.ObjectModel

''' <summary>
''' The program's device lists: PendingPages holds the disks found on this machine, OpenedPages
''' the devices opened for work (images, RAID sets, restored sessions), shown grouped by ViewGroup.
''' </summary>
Friend NotInheritable Class PageGroups
    Friend Shared ReadOnly PendingPages As New ObservableCollection(Of StorageDevice2)()
    Friend Shared ReadOnly OpenedPages As New ObservableCollection(Of StorageDevice2)()

    ''' <summary>
    ''' Opens device under the group name; False when it is already open.
    ''' </summary>
    Friend Shared Function TryAddPage(device As StorageDevice2, group As String) As Boolean
        If OpenedPages.Contains(device) Then Return False
        device.ViewGroup = group
        OpenedPages.Add(device)
        Return True
    End Function
End Class
