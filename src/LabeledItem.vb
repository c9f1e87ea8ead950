''' <summary>
''' An entry with a label that other code sets directly and that ToString formats after the hash.
''' </summary>
Friend NotInheritable Class LabeledItem
    Inherits EntryBase

    Friend _label As String

    Public Sub New()
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format(StringResolver.Lookup(-2108058926), Hash, _label)
    End Function
End Class
