Imports System.IO

''' <summary>
''' What unreadable bytes are filled with, the simulated read errors, and the opening of disk
''' image files as devices.
''' </summary>
Friend NotInheritable Class FillPattern

    ''' <summary>
    ''' Bytes repeated over every range that cannot be read; empty gives zeros.
    ''' </summary>
    Friend Shared Pattern As Byte() = New Byte() {}

    ''' <summary>
    ''' When set, each byte read has a 1 in ErrorRate chance of getting one bit flipped.
    ''' </summary>
    Friend Shared InjectErrors As Boolean = False
    Friend Shared ErrorRate As Integer = 1000000

    Friend Enum ImageLoadMode
        Raw
        Vhd
        Vhdx
    End Enum

    ''' <summary>
    ''' Opens an image file as a device, choosing the class by the file's first bytes. A file that
    ''' cannot be opened gives Nothing.
    ''' </summary>
    Friend Shared Function OpenImage(fileName As String) As StorageDevice2
        Dim head(511) As Byte
        Dim device As StorageDevice2
        Try
            Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                stream.Read(head, 0, head.Length)
            End Using
            Dim magic = BitConverter.ToUInt32(head, 0)
            If magic = &H564D444BUI Then
                device = New SparseImageStream()
            ElseIf magic = &H44574F43UI Then
                device = New SparseDisk()
            ElseIf BitConverter.ToUInt64(head, 0) = &HFF0A0D09465645UL Then
                device = New PackArchive()
            ElseIf System.Text.Encoding.ASCII.GetString(head).StartsWith("# Disk DescriptorFile") Then
                device = New MultifileVmdkDisk()
            Else
                device = New ByteMaskFilter()
            End If
            device.AttachChild(fileName, StorageDevice2.AccessMode.Read, StorageDevice2.AccessMode2.None, 0, Nothing)
        Catch ex As Exception
            TraceLog.LogMessage(ex.Message, fileName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return Nothing
        End Try
        ' The whole disk is listed as one partition, so it can be picked like one.
        device.Partitions.Add(New PartitionView(device))
        Return device
    End Function

    ''' <summary>
    ''' Reopens a device saved with a session by its path.
    ''' </summary>
    Friend Shared Function OpenDevice(path As String) As StorageDevice2
        Return OpenImage(path)
    End Function

    ''' <summary>
    ''' Creates the image file that a disk is copied into. The imaging page writes it through
    ''' TryReadRaw and closes it with Initialize.
    ''' </summary>
    Friend Shared Function CreateImage(fileName As String, mode As ImageLoadMode, source As StorageDevice2) As StorageDevice2
        Dim image As StorageDevice2
        Select Case mode
            Case ImageLoadMode.Raw
                image = New ByteMaskFilter()
            Case Else
                Throw New NotSupportedException(mode.ToString())
        End Select
        image.AttachChild(fileName, StorageDevice2.AccessMode.Write, StorageDevice2.AccessMode2.None, source.GetSize(), source)
        Return image
    End Function

End Class
