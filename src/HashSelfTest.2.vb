Imports System.Text

''' <summary>
''' checks the hash implementations at start-up
''' </summary>
Partial Friend Module HashSelfTest

    ''' <summary>
    ''' Runs once before the module is first used. It hashes a fixed ASCII text with the native
    ''' CRC-64 and with Crc64Hasher, checks the first against a fixed number, and checks the
    ''' second's digest as lowercase hex, with a table string removed, against expected text.
    ''' </summary>
    Sub New()
        Dim data As Byte() = Encoding.ASCII.GetBytes(StringTable.Get(36941009))
        Dim expected As String = StringTable.Get(36941060)
        Trace.Assert(NativeMethods.ComputeCrc64(data, 0UI, CUInt(data.Length)) = 4612709188335558104UL, StringTable.Get(36941201))
        Dim hasher As New Crc64Hasher()
        hasher.Append(data, 0, data.Length)
        hasher.Complete()
        Trace.Assert(BitConverter.ToString(hasher.GetDigest()).Replace(StringTable.Get(36932295), String.Empty).ToLower() = expected.Replace(StringTable.Get(36932295), String.Empty), StringTable.Get(36940964))
    End Sub

End Module
