Imports System.Runtime.InteropServices

''' <summary>
''' Processor features that pick the native code paths, as Windows reports them through
''' IsProcessorFeaturePresent.
''' </summary>
Friend NotInheritable Class CpuFeatures

    <Flags>
    Friend Enum CpuFlags
        None = 0
        AVX2 = 1
    End Enum

    Friend Shared ReadOnly Features As CpuFlags

    ''' <summary>
    ''' Set by TraceLog when the processor name contains the vendor it looks for; SMART logs are
    ''' then not read.
    ''' </summary>
    Friend Shared VendorMatches As Boolean

    <DllImport("kernel32.dll")>
    Private Shared Function IsProcessorFeaturePresent(feature As Integer) As Boolean
    End Function

    Shared Sub New()
        ' 40 is PF_AVX2_INSTRUCTIONS_AVAILABLE.
        If IsProcessorFeaturePresent(40) Then Features = Features Or CpuFlags.AVX2
    End Sub

    Friend Shared ReadOnly Property Summary As String
        Get
            Return Features.ToString()
        End Get
    End Property
End Class
