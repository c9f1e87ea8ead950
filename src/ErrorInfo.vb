''' <summary>
''' Holds one error entry's message, offset and severity, and formats them into text together with
''' Hash and Label.
''' </summary>
Friend NotInheritable Class ErrorInfo
  Inherits EntryBase

  Friend Message As String = String.Empty

  Friend Offset As ULong

  Friend Severity As Byte

  Public Overrides Function ToString() As String
    Return String.Format(StringResolver.Lookup(-2108058312),
        New Object() {Hash, Label, Message, Severity, Offset})
  End Function
End Class
