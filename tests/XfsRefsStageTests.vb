Imports System.Diagnostics
Imports System.Text
Imports System.Text.RegularExpressions
Imports Views

''' <summary>
''' The XFS stage (7) and the ReFS stage (3), run through HostContext's scan as the recovery page
''' runs it, on images made here.
''' </summary>
Public Class XfsRefsStageTests

    ''' <summary>
    ''' mkfs.xfs fills the image from a protofile, each file in one extent; xfs_db then splits
    ''' three.bin's extent in two around a hole, so that the file reads its first and last blocks
    ''' from the disk and zeros between them.
    ''' </summary>
    <Fact>
    Public Sub XfsScanListsFoldersAndFilesAndReadsTheirData()
        Dim folder As String = ScanEngineTests.NewFolder()
        Dim notes As Byte() = Encoding.ASCII.GetBytes("notes kept in a folder")
        Dim big As Byte() = RandomBytes(1, 300000)
        Dim three As Byte() = RandomBytes(2, 12288)
        File.WriteAllBytes(Path.Combine(folder, "notes"), notes)
        File.WriteAllBytes(Path.Combine(folder, "big"), big)
        File.WriteAllBytes(Path.Combine(folder, "three"), three)
        Dim proto As String = Path.Combine(folder, "proto")
        File.WriteAllText(proto, String.Join(vbLf, "/dev/null", "0 0", "d--755 0 0",
            "docs d--755 0 0", "notes.txt ---644 0 0 " & Path.Combine(folder, "notes"),
            "deeper d--755 0 0", "big.bin ---644 0 0 " & Path.Combine(folder, "big"), "$", "$",
            "three.bin ---644 0 0 " & Path.Combine(folder, "three"), "$", ""))
        Dim image As String = Path.Combine(folder, "xfs.img")
        Using stream As New FileStream(image, FileMode.Create)
            stream.SetLength(64 * 1048576)
        End Using
        Output("mkfs.xfs", String.Format("-q -p {0} {1}", proto, image))
        Dim extent As Match = Regex.Match(Output("xfs_db", String.Format("-r -c ""path /three.bin"" -c ""p u3.bmx"" {0}", image)), "0:\[0,(\d+),3,0\]")
        Assert.True(extent.Success)
        Output("xfs_db", String.Format("-x -c ""path /three.bin"" -c ""write core.nextents 2"" -c ""write u3.bmx[0].blockcount 1"" -c ""write u3.bmx[1].startoff 2"" -c ""write u3.bmx[1].startblock {0}"" -c ""write u3.bmx[1].blockcount 1"" {1}", CLng(extent.Groups(1).Value) + 2, image))
        Array.Clear(three, 4096, 4096)

        Dim files As Dictionary(Of String, ArchiveFolder) = ScanEngineTests.FilesByName(ScanEngineTests.Scan(image).Stages(7)(0).GetRoot())

        Assert.Equal("deeper", files("big.bin").GetParent().GetName())
        Assert.Equal("docs", files("big.bin").GetParent().GetParent().GetName())
        Assert.Equal("docs", files("notes.txt").GetParent().GetName())
        Assert.Equal(CLng(big.Length), files("big.bin").GetEntry(0).GetSize())
        Assert.Equal(notes, ScanEngineTests.ReadAll(files("notes.txt")))
        Assert.Equal(big, ScanEngineTests.ReadAll(files("big.bin")))
        Assert.Equal(three, ScanEngineTests.ReadAll(files("three.bin")))
    End Sub

    Private Shared Function RandomBytes(seed As Integer, length As Integer) As Byte()
        Dim data As Byte() = New Byte(length - 1) {}
        Call New Random(seed).NextBytes(data)
        Return data
    End Function

    ''' <summary>
    ''' Runs a tool and returns what it printed. mkfs.xfs refuses volumes under 300 MB unless it is
    ''' told that it runs for tests.
    ''' </summary>
    Private Shared Function Output(tool As String, arguments As String) As String
        Dim info As New ProcessStartInfo(tool, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("TEST_DIR") = "1"
        info.EnvironmentVariables("TEST_DEV") = "1"
        info.EnvironmentVariables("QA_CHECK_FS") = "1"
        Using process As Process = Process.Start(info)
            Dim text As String = process.StandardOutput.ReadToEnd()
            Dim errors As String = process.StandardError.ReadToEnd()
            process.WaitForExit()
            Assert.True(process.ExitCode = 0, tool & ": " & errors & text)
            Return text
        End Using
    End Function
End Class
