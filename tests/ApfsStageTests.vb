Imports Views

''' <summary>
''' The APFS stage (stage 4) in HostContext's scan, on images made here.
''' </summary>
Public Class ApfsStageTests

    ''' <summary>
    ''' mkapfs makes a container with one volume whose root folder is empty: the scan finds the
    ''' container (block size and start voted from its objects) and shows the volume's folder.
    ''' </summary>
    <Fact>
    Public Sub ScanFindsContainerAndVolume()
        Dim image As String = Path.Combine(Path.GetTempPath(), "apfs-" & Guid.NewGuid().ToString("N") & ".img")
        Using stream As New FileStream(image, FileMode.Create)
            stream.SetLength(128 * 1048576)
        End Using
        ScanEngineTests.Run("mkapfs", image)
        Dim host As HostContext = ScanEngineTests.Scan(image)
        Dim stage As ApfsScanner = DirectCast(host.Stages(4)(0), ApfsScanner)
        Assert.Equal(4096L, stage.BlockSize)
        Assert.Equal(0L, stage.BaseOffset)
        Assert.Single(stage.GetRoot().Subdirs)
    End Sub
End Class
