Imports System.Threading

''' <summary>
''' The recovery page's other kind of scan, opened by the hub's Open, Normal and Mixed buttons over
''' the selected devices. Nothing in the sources tells what each mode looks for, so this scan
''' finds nothing yet: its worker ends at once and shows the empty tree. Exporting a selection
''' writes all its versions one after another.
''' </summary>
Public NotInheritable Class ArchiveExtraction
    Inherits ScanTask

    Public Enum ExtractionKind
        None
        Open
        Normal
        Mixed
    End Enum

    Friend ReadOnly Mode As ExtractionKind
    Friend ReadOnly Sources As StorageDevice2()
    Friend WorkerThread As Thread

    Friend Sub New(ByVal owner As Views.ExtractWindow, ByVal sources As Object(), ByVal mode As ExtractionKind)
        MyBase.New(owner)
        Me.Mode = mode
        Me.Sources = New StorageDevice2(sources.Length - 1) {}
        For i As Integer = 0 To sources.Length - 1
            Me.Sources(i) = CType(sources(i), StorageDevice2)
        Next
    End Sub

    Friend Overrides Sub Initialize()
        WorkerThread = New Thread(Sub()
                                      RaiseStateChanged()
                                      WorkerThread = Nothing
                                  End Sub)
        WorkerThread.Start()
    End Sub

    Friend Sub WriteStateSnapshot()
    End Sub

    Friend Sub ReadStateSnapshot()
        Me.IsReady = True
    End Sub

    Protected Overrides Sub SetVerbose(ByVal enabled As Boolean)
    End Sub

    Protected Overrides Function GetCapacity() As Long
        Return 0
    End Function

    Friend Overrides Sub CollectStats(ByVal stats As ScanStatistics)
        ScanChunkSet(GetHostReference(), False, stats)
    End Sub

    Friend Overrides Sub ScanChunks(ByVal retry As Boolean)
    End Sub

    Friend Sub ExportSelection(ByVal selection As ArchiveSelection, ByVal output As FileIo.NativeFileStream)
        Dim buffer As Byte() = BufferPool.RentBuffer(1048576)
        Try
            For index As Integer = 0 To selection.GetEntryCount() - 1
                selection.BeginRead(selection.GetTag(), index)
                selection.PrepareRead(selection.GetTag(), index)
                Try
                    Dim size As Long = selection.GetEntry(index).GetSize()
                    Dim position As Long = 0
                    While position < size AndAlso Not ProgressRunner._isFinished
                        Dim count As Long = Math.Min(1048576L, size - position)
                        selection.ReadData(selection.GetTag(), position, count, buffer, 0, index)
                        output.Write(buffer, 0, CInt(count))
                        position += count
                    End While
                Finally
                    selection.EndRead(selection.GetTag(), index)
                End Try
            Next
        Finally
            BufferPool.ReturnBuffer(buffer)
        End Try
    End Sub

    ''' <summary>
    ''' A found archive: its versions are saved together.
    ''' </summary>
    Friend MustInherit Class ArchiveSelection
        Inherits Views.ArchiveFolder

        Protected Sub New(ByVal owner As Object)
            MyBase.New(owner)
        End Sub
    End Class
End Class
