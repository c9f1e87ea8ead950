''' <summary>
''' One SMART attribute of a drive as SmartReader.ReadSmartData reads it: the normalized value,
''' the worst value and the threshold of its ID, and the raw counter with its formatted text.
''' </summary>
Public NotInheritable Class SmartAttribute
    Public Property ID As Integer
    Public Property Value As Integer
    Public Property Worst As Integer
    Public Property Threshold As Integer
    Public Property RawValue As ULong
    Public Property RawText As String
    Public Property IsPrefailure As Boolean
End Class
