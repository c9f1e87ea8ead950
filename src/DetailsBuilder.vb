Imports System.Collections.ObjectModel

''' <summary>
''' Reads an NVMe drive's SMART / health information log page (log page 2) through the storage
''' protocol query and lists its counters. Where the device call fails, both lists stay empty.
''' </summary>
Friend NotInheritable Class DetailsBuilder

    Private Const QueryProperty As Integer = &H2D1400
    Private Const ProtocolSpecificProperty As Integer = 50
    Private Const ProtocolTypeNvme As Integer = 3
    Private Const NvmeDataTypeLogPage As Integer = 2
    Private Const HealthLogPage As Integer = 2
    ' The property query header (8 bytes) and the protocol-specific data (40 bytes) come first;
    ' the log page follows them in the same buffer.
    Private Const DataOffset As Integer = 48
    Private Const LogLength As Integer = 512

    Friend Shared Sub ReadNvmeLog(ByVal device As NativeBuffer3, ByVal values As ObservableCollection(Of Views.ExportStatistic), ByVal logs As ObservableCollection(Of Views.SmartLogEntry))
        values.Clear()
        logs.Clear()

        Dim buffer As Byte() = New Byte(DataOffset + LogLength - 1) {}
        BitConverter.GetBytes(ProtocolSpecificProperty).CopyTo(buffer, 0)
        BitConverter.GetBytes(ProtocolTypeNvme).CopyTo(buffer, 8)
        BitConverter.GetBytes(NvmeDataTypeLogPage).CopyTo(buffer, 12)
        BitConverter.GetBytes(HealthLogPage).CopyTo(buffer, 16)
        BitConverter.GetBytes(40).CopyTo(buffer, 24)
        BitConverter.GetBytes(LogLength).CopyTo(buffer, 28)
        Dim returned As Integer = 0
        Dim output As Object = buffer
        If Not device.CallNative(QueryProperty, output, buffer.Length, output, buffer.Length, returned, 500) Then
            TraceLog.WriteToFile("NVMe health log not read", device.DisplayName)
            Return
        End If

        Dim log As Byte() = New Byte(LogLength - 1) {}
        Array.Copy(buffer, DataOffset, log, 0, LogLength)
        values.Add(New Views.ExportStatistic("Critical warning", String.Format("0x{0:X2}", log(0))))
        values.Add(New Views.ExportStatistic("Temperature", String.Format("{0} °C", CInt(BitConverter.ToUInt16(log, 1)) - 273)))
        values.Add(New Views.ExportStatistic("Available spare", String.Format("{0} %", log(3))))
        values.Add(New Views.ExportStatistic("Available spare threshold", String.Format("{0} %", log(4))))
        values.Add(New Views.ExportStatistic("Percentage used", String.Format("{0} %", log(5))))
        ' A data unit is 1000 sectors of 512 bytes.
        values.Add(New Views.ExportStatistic("Data read", SizeFormatter.FormatSize(CLng(BitConverter.ToUInt64(log, 32)) * 512000L)))
        values.Add(New Views.ExportStatistic("Data written", SizeFormatter.FormatSize(CLng(BitConverter.ToUInt64(log, 48)) * 512000L)))
        values.Add(New Views.ExportStatistic("Host read commands", BitConverter.ToUInt64(log, 64).ToString("N0")))
        values.Add(New Views.ExportStatistic("Host write commands", BitConverter.ToUInt64(log, 80).ToString("N0")))
        values.Add(New Views.ExportStatistic("Controller busy time", String.Format("{0:N0} min", BitConverter.ToUInt64(log, 96))))
        values.Add(New Views.ExportStatistic("Power cycles", BitConverter.ToUInt64(log, 112).ToString("N0")))
        values.Add(New Views.ExportStatistic("Power on hours", BitConverter.ToUInt64(log, 128).ToString("N0")))
        values.Add(New Views.ExportStatistic("Unsafe shutdowns", BitConverter.ToUInt64(log, 144).ToString("N0")))
        values.Add(New Views.ExportStatistic("Media errors", BitConverter.ToUInt64(log, 160).ToString("N0")))
        values.Add(New Views.ExportStatistic("Error log entries", BitConverter.ToUInt64(log, 176).ToString("N0")))

        Dim warnings As New Views.SmartLogEntry("Critical warning", String.Format("0x{0:X2}", log(0)))
        Dim bits As String() = {"Available spare below threshold", "Temperature outside threshold", "Reliability degraded", "Media read-only", "Volatile memory backup failed"}
        For i As Integer = 0 To bits.Length - 1
            If (log(0) And (1 << i)) <> 0 Then warnings.AddChild(bits(i), String.Empty)
        Next
        logs.Add(warnings)
    End Sub
End Class
