''' <summary>
''' Stand-in for the last stage of the Analyze chain (PartitionManagerView.RunAnalysis). What that
''' stage detects is not in the sources, so it finds nothing and opens no device.
''' </summary>
Friend NotInheritable Class ImageFinalizer
    Friend Shared Sub Scan(items As List(Of Object))
    End Sub
End Class
