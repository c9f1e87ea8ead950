Friend Module Common
    ''' <summary>
    ''' The full form of a path, as the settings store it.
    ''' </summary>
    Friend Function NormalizePath(path As String) As String
        Return IO.Path.GetFullPath(path)
    End Function

    ''' <summary>
    ''' Opens a web address, or a file, with the program the system has for it.
    ''' </summary>
    Friend Sub OpenUrl(url As String, arguments As String)
        Process.Start(New ProcessStartInfo(url, arguments) With {.UseShellExecute = True})
    End Sub
End Module
