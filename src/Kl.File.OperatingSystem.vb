' Fills a dictionary with the sizes of the files matched by a Win32 FindFirstFile/FindNextFile
' search built around the given name, keyed by both the uppercased long name and the short name.
' Only Windows is handled: Linux throws NotImplementedException and any other platform throws
' UnexpectedStateException.
Partial Friend Module FileSizeScanner

    ' Get the size of each file and add the results to "result".
    Friend Sub CollectFileSizes(ByVal fileName As String, ByVal result As Dictionary(Of String, Long))

        ' The caller must pass an empty dictionary. Entries are set by key, so a short name equal
        ' to the long name overwrites the same slot.
        Trace.Assert(result.Count = 0)
        Dim size As Long
        Dim platform As PlatformKind = CurrentPlatform

        Select Case platform
            Case PlatformKind.Windows
                Dim handle As IntPtr
                Dim fileData As NativeMethods2.FindData
                fileData = New NativeMethods2.FindData()
                handle = NativeMethods2.FindFirstFile(StringTable.GetString(36946904) + ByteUtilities.CleanFileName(fileName) + StringTable.GetString(36935130), fileData)
                ' If the handle is invalid because nothing matched, the Windows case ends without
                ' adding anything and result stays empty.
                If handle.ToInt64() <> (New IntPtr(NativeMethods2.InvalidHandleValue)).ToInt64() Then
                    Do
                        size = CLng(fileData.GetFileSize())
                        ' An entry with attribute bit 16 set is stored with size -1 instead of its
                        ' reported size.
                        If (fileData.Attributes And 16UI) <> 0 Then
                            size = -1
                        End If
                        If Not String.IsNullOrEmpty(fileData.GetFileName()) Then
                            result(fileData.GetFileName().ToUpperInvariant()) = size
                        End If
                        If Not String.IsNullOrEmpty(fileData.GetAlternateFileName()) Then
                            result(fileData.GetAlternateFileName().ToUpperInvariant()) = size
                        End If
                    Loop While NativeMethods2.FindNextFile(handle, fileData)
                    ' The search handle is closed after FindNextFile returns False, just before
                    ' returning.
                    NativeMethods2.FindClose(handle)
                    Return
                End If

            Case PlatformKind.Linux
                Throw New NotImplementedException()
            Case Else
                Throw New ByteUtilities.UnexpectedStateException()
        End Select
    End Sub

End Module
