''' <summary>
''' The extraction target as the job sees it: the names each folder already holds (keys and names
''' in upper case), and the files that are open for writing.
''' </summary>
Friend NotInheritable Class ExtractionCache
    Friend Shared ReadOnly SyncRoot As New Object
    Friend Shared ReadOnly Directories As New Dictionary(Of String, HashSet(Of String))
    Friend Shared ReadOnly Files As New List(Of FileIo.NativeFileStream)
    Friend Shared RootId As String

    ''' <summary>
    ''' The names taken in a folder, by its normalized path with the trailing separator.
    ''' </summary>
    Friend Shared Function GetNames(ByVal folder As String) As HashSet(Of String)
        Dim names As HashSet(Of String) = Nothing
        If Not Directories.TryGetValue(folder, names) Then
            names = New HashSet(Of String)
            Directories.Add(folder, names)
        End If
        Return names
    End Function

    ''' <summary>
    ''' The root of the volume that holds the target folder.
    ''' </summary>
    Friend Shared Function GetRootId(ByVal path As String) As String
        Return IO.Path.GetPathRoot(IO.Path.GetFullPath(path))
    End Function

    ''' <summary>
    ''' Creates the folder and returns True. A folder that already exists, or that cannot be
    ''' made, returns False; the names an existing folder holds are taken from then on.
    ''' </summary>
    Friend Shared Function CreateDirectory(ByVal path As String) As Boolean
        Dim names As HashSet(Of String) = GetNames(Helpers.ResolveString(path).ToUpperInvariant())
        If IO.Directory.Exists(path) Then
            For Each entry As String In IO.Directory.EnumerateFileSystemEntries(path)
                names.Add(IO.Path.GetFileName(entry).ToUpperInvariant())
            Next
            Return False
        End If
        Try
            IO.Directory.CreateDirectory(path)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens folder &amp; name for writing with the version's times, and takes the name.
    ''' </summary>
    Friend Shared Function CreateFile(ByVal folder As String, ByVal name As String, ByVal created As DateTime, ByVal modified As DateTime) As FileIo.NativeFileStream
        Dim output As New FileIo.NativeFileStream(folder & name, IO.FileMode.Create, IO.FileAccess.ReadWrite, created, modified)
        SyncLock SyncRoot
            GetNames(folder.ToUpperInvariant()).Add(name.ToUpperInvariant())
            Files.Add(output)
        End SyncLock
        Return output
    End Function

    Friend Shared Sub WriteChunk(ByVal output As FileIo.NativeFileStream, ByVal state As Views.ArchiveFolder.SelectionState, ByVal buffer As Byte(), ByVal count As Long)
        output.Write(buffer, 0, CInt(count))
    End Sub

    Friend Shared Sub CloseFile(ByVal output As FileIo.NativeFileStream)
        SyncLock SyncRoot
            Files.Remove(output)
        End SyncLock
        output.Close()
    End Sub

    ''' <summary>
    ''' Closes what a cancelled or failed job left open.
    ''' </summary>
    Friend Shared Sub Finish()
        SyncLock SyncRoot
            For Each output As FileIo.NativeFileStream In Files
                output.Close()
            Next
            Files.Clear()
        End SyncLock
    End Sub
End Class
