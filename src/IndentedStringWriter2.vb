Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Represents a StringWriter extension with a text intendation capability.
''' </summary>
Friend NotInheritable Class IndentedStringWriter2
    Inherits StringWriter

    ''' <summary>
    ''' Initializes a new instance of the IndentedStringWriter2 class.
    ''' That instance uses a specified StringBuilder and it writes to it.
    ''' </summary>
    ''' <param name="a">The StringBuilder to use.</param>
    Public Sub New(ByVal a As StringBuilder)
        ' Invariant culture keeps formatted numbers independent of the user's locale.
        MyBase.New(a, CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Gets the current text indentation level.
    ''' </summary>
    ''' <returns>The current text indentation level.</returns>
    Friend Function GetIndent() As Integer
        Return _indent
    End Function

    ''' <summary>
    ''' Sets the text indentation level.
    ''' </summary>
    ''' <param name="a">The text indentation level.</param>
    Friend Sub SetIndent(ByVal a As Integer)
        _indent = a
    End Sub

    ''' <summary>
    ''' Writes the indentation to the underlying StringBuilder, if needed.
    ''' </summary>
    Public Overrides Sub Write(ByVal a As String)
        ' Only an exact match ends a line and marks the next write for indentation. Line breaks
        ' embedded in other strings pass through, and the text after them is not indented.
        If String.Equals(a, StringResolver.Lookup(-2108082850)) Then
            MyBase.WriteLine()
            _atLineStart = True
        Else
            If _atLineStart Then
                ' Indentation is written lazily, on the first write of a line, as _indent tabs;
                ' level 2 gives two tabs. The initial level of -1 writes none.
                If _indent > 0 Then MyBase.Write(New String(ControlChars.Tab, _indent))
                _atLineStart = False
            End If
            MyBase.Write(a)
        End If
    End Sub

    ''' <summary>
    ''' Write(Char) and the Char-array overloads of StringWriter do not pass through the indenting
    ''' Write(String).
    ''' </summary>
    Public Overrides Sub WriteLine()
        MyBase.WriteLine()
        _atLineStart = True
    End Sub

    ''' <summary>
    ''' Represents the current text indentation level.
    ''' </summary>
    Private _indent As Integer = -1

    ''' <summary>
    ''' Indicates whether a data is about to be written by this TextWriter.
    ''' </summary>
    Private _atLineStart As Boolean = True

End Class
