''' <summary>
''' A lightweight structure holding a character and an optional numeric level,
''' written as the character followed by the level digits.
''' </summary>
<MarkerAttribute3>
Friend Structure LeveledChar
    Implements IEquatable(Of LeveledChar)
    Private ReadOnly _value As Byte
    Private ReadOnly _level As Byte

    ''' <summary>
    ''' Create a new LeveledChar value.
    ''' </summary>
    ''' <param name="value">The character.</param>
    ''' <param name="level">The level, if given, or 255 if not.</param>
    Public Sub New(value As Char, Optional level As Byte = 255)
        ' Valid levels are 0 to 99; 255 is the "no level" marker and is the only value above 99
        ' that passes.
        If level <> 255 AndAlso level > 99 Then
            ThrowHelper.ThrowArgumentOutOfRangeWithValue()
        End If

        ' Only single-byte characters please
        If AscW(value) > &HFF Then
            ThrowHelper.ThrowInvalidArgumentRange()
        End If

        _value = CByte(AscW(value) And &HFF)
        _level = level
    End Sub

    ''' <summary>
    ''' Return the character.
    ''' </summary>
    ''' <returns>The character.</returns>
    Public Function GetChar() As Char
        Return ChrW(_value)
    End Function

    ''' <summary>
    ''' Return the level.
    ''' </summary>
    ''' <returns>The level.</returns>
    Public Function GetLevel() As Byte
        Return _level
    End Function

    ''' <summary>
    ''' Returns true if a level was given, or false otherwise.
    ''' </summary>
    ''' <returns>True if a level is present, false otherwise.</returns>
    Public Function HasLevel() As Boolean
        ' A default-constructed value has level 0, not 255, so HasLevel is true for it.
        Return Not (_level = 255)
    End Function

    ''' <summary>
    ''' Returns true if this value was created using the default constructor.
    ''' </summary>
    ''' <returns>True if both the character and the level are zero.</returns>
    Public Function IsEmpty() As Boolean
        ' Parse of empty or Nothing text returns this default value. A constructed value with char
        ' 0 and level 0 is equal to it and also counts as empty.
        Return _value = 0 AndAlso _level = 0
    End Function

    ''' <summary>
    ''' Create a LeveledChar implicitly from a character.
    ''' </summary>
    ''' <param name="c">The character.</param>
    ''' <returns>A corresponding LeveledChar instance.</returns>
    Public Shared Widening Operator CType(c As Char) As LeveledChar
        Return New LeveledChar(c, 255)
    End Operator

#Region "Parsing Support"
    ''' <summary>
    ''' Parse the character span into a LeveledChar value
    ''' </summary>
    ''' <param name="text">The characters to parse.</param>
    ''' <returns>A LeveledChar value.</returns>
    Public Shared Function Parse(text As ByteSpan(Of Char)) As LeveledChar
        ' An empty span gives the default value (char 0, level 0), not an error.
        If text.GetLength() = 0 Then Return New LeveledChar()
        Dim ch As Char = text(0)
        Dim level As Byte

        If text.GetLength() = 1 Then
            level = 255
        Else
            Dim total As UInteger = 0UI

            ' Every character after the first must be a decimal digit. For example, "h12" gives
            ' 'h' with level 12, and "h007" gives level 7.
            For i As Integer = 1 To text.GetLength() - 1
                Dim digit As Integer = AscW(text(i)) - 48
                If digit < 0 OrElse digit > 9 Then
                    Throw New FormatException(ResourceText.Format(ResourceText.GetMessage09(), CObj(CByte(99))))
                End If

                total = total * 10UI + CUInt(digit)
                ' Checked after each digit, so a long digit run fails before it can overflow.
                If total > 99UI Then
                    Throw New FormatException(ResourceText.Format(ResourceText.GetMessage10(), CObj(CByte(99))))
                End If
            Next

            level = CByte(total)
        End If

        ' The first character is only range-checked here, by the constructor.
        Return New LeveledChar(ch, level)
    End Function

    ''' <summary>
    ''' Parse the string into a LeveledChar value
    ''' </summary>
    ''' <param name="text">The string to parse.</param>
    ''' <returns>A LeveledChar value.</returns>
    Public Shared Function Parse(text As String) As LeveledChar
        If text IsNot Nothing Then
            Return Parse(CharSequenceExtensions.AsSpan(text))
        End If
        Return New LeveledChar()
    End Function
#End Region

#Region "Overridden members from Object"
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is LeveledChar Then
            Dim other As LeveledChar = DirectCast(obj, LeveledChar)
            Return Equals(other)
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Collisions are possible, for example char 1 with level 2 and char 2 with level 1. Equals
        ' still compares both fields.
        Return _value.GetHashCode() Xor _level.GetHashCode()
    End Function

    Public Overloads Function Equals(other As LeveledChar) As Boolean Implements IEquatable(Of LeveledChar).Equals
        Return _value = other._value AndAlso _level = other._level
    End Function

    ''' <summary>
    ''' Return the string representation of this object.
    ''' </summary>
    ''' <returns>The string representation of this object.</returns>
    Public Overrides Function ToString() As String
        ' We know we need at most four characters
        Dim charBuf As Char() = New Char(3) {}
        Dim loc As Integer = 0
        Dim first As Char = GetChar()

        ' A zero character prints as empty even if a level is set.
        If first = Char.MinValue Then Return String.Empty

        charBuf(loc) = first
        loc = loc + 1

        Dim val As Byte = GetLevel()
        ' Without a level only the character is written. For example, 'A' with level 7 gives "A7",
        ' and with level 42 gives "A42".
        If val <> 255 Then
            If val >= 100 Then
                charBuf(loc) = ChrW(48 + (val \ 100) Mod 10)
                loc = loc + 1
                val = CByte(val Mod 100)
            End If

            If val >= 10 Then
                charBuf(loc) = ChrW(48 + (val \ 10) Mod 10)
                loc = loc + 1
                val = CByte(val Mod 10)
            End If

            charBuf(loc) = ChrW(48 + val)
            loc = loc + 1
        End If

        Return New String(charBuf, 0, loc)
    End Function
#End Region

#Region "Operator definitions"
    Public Shared Operator =(ByVal a As LeveledChar, ByVal b As LeveledChar) As Boolean
        Return a.Equals(b)
    End Operator

    Public Shared Operator <>(ByVal a As LeveledChar, ByVal b As LeveledChar) As Boolean
        Return Not a.Equals(b)
    End Operator
#End Region
End Structure
