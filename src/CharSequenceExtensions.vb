' Extension methods over ByteSpan(Of Char), MemorySpan, ArraySegment and String that trim
' characters, build bounds-checked slices and memory views, search elements, and compare or
' case-convert text according to a StringComparison. Each trimming method finds the first or last
' index to keep and returns value.gfm with those bounds, and the two-sided forms chain the start
' pass and then the end pass. The segment and string slice builders check start and length with
' one unsigned comparison each, then add the segment's offset. The text methods use dedicated
' helpers for Ordinal, and mostly for OrdinalIgnoreCase. Every other comparison turns both slices
' into strings and calls the matching String method.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

''' <summary>
''' Extension helpers for character and element slices.
''' </summary>
Partial Friend Module CharSequenceExtensions

  ''' <summary>
  ''' Assigned once from hdg() when the module's shared fields are initialized.
  ''' </summary>
  Friend ReadOnly NativeHandle As IntPtr = hdg()

#Region "Trimming"

  <Extension()>
  Public Function Trim(value As ByteSpan(Of Char)) As ByteSpan(Of Char)
    ' Leading whitespace is removed first, then trailing whitespace is removed from that result.
    ' Both passes use Char.IsWhiteSpace, so Unicode spaces such as a no-break space are removed as
    ' well as tabs and spaces.
    Return TrimEnd(TrimStart(value))
  End Function

  <Extension()>
  Public Function TrimStart(value As ByteSpan(Of Char)) As ByteSpan(Of Char)
    ' Scans forward to the first character that Char.IsWhiteSpace rejects, so index ends up as the
    ' count of leading whitespace. Example: "  ab" stops at 2 and returns value.gfm(2). If every
    ' character is whitespace, index reaches value.gfe().
    Dim index As Integer = 0
    Do While index < value.gfe()
      If Not Char.IsWhiteSpace(value(index)) Then
        Exit Do
      End If
      index += 1
    Loop
    Return value.gfm(index)
  End Function

  <Extension()>
  Public Function TrimEnd(value As ByteSpan(Of Char)) As ByteSpan(Of Char)
    ' Walks back from the last index, so index + 1 is the number of characters kept. Example: "ab
    ' " stops at 1 and gives value.gfm(0, 2). Empty or all-whitespace input leaves index at -1 and
    ' requests gfm(0, 0).
    Dim index As Integer = value.gfe() - 1
    Do While index >= 0
      If Not Char.IsWhiteSpace(value(index)) Then
        Exit Do
      End If
      index -= 1
    Loop
    Return value.gfm(0, index + 1)
  End Function

  <Extension()>
  Public Function TrimChar(value As ByteSpan(Of Char), trimCharacter As Char) As ByteSpan(Of Char)
    ' Uses the same start-then-end order as Trim, but removes only exact matches of trimCharacter.
    ' The <> test compares chars ordinally, so no case folding applies.
    Return TrimEndChar(TrimStartChar(value, trimCharacter), trimCharacter)
  End Function

  <Extension()>
  Public Function TrimStartChar(value As ByteSpan(Of Char), trimCharacter As Char) As ByteSpan(Of Char)
    Dim index As Integer = 0
    Do While index < value.gfe()
      ' Stops at the first character that differs from trimCharacter. Example: "xxaxx" with 'x'
      ' stops at 2, leaving "axx".
      If value(index) <> trimCharacter Then
        Exit Do
      End If
      index += 1
    Loop
    Return value.gfm(index)
  End Function

  <Extension()>
  Public Function TrimEndChar(value As ByteSpan(Of Char), trimCharacter As Char) As ByteSpan(Of Char)
    ' Mirror of TrimStartChar from the end. For "axx" with 'x', index falls from 2 to 0, and
    ' gfm(0, 1) keeps "a".
    Dim index As Integer = value.gfe() - 1
    Do While index >= 0
      If value(index) <> trimCharacter Then
        Exit Do
      End If
      index -= 1
    Loop
    Return value.gfm(0, index + 1)
  End Function

  <Extension()>
  Public Function TrimAny(value As ByteSpan(Of Char), trimCharacters As ByteSpan(Of Char)) As ByteSpan(Of Char)
    Return TrimEndAny(TrimStartAny(value, trimCharacters), trimCharacters)
  End Function

  <Extension()>
  Public Function TrimStartAny(value As ByteSpan(Of Char), trimCharacters As ByteSpan(Of Char)) As ByteSpan(Of Char)
    ' When trimCharacters.gff() is True, whitespace is trimmed instead of the listed characters.
    If trimCharacters.gff() Then
      Return TrimStart(value)
    End If
    Dim index As Integer = 0
    Do While index < value.gfe()
      Dim found As Boolean = False
      ' Linear search of the trim set for value(index). A match sets found and leaves early. A
      ' character in no entry ends the outer scan, so the worst case costs value length times set
      ' size.
      For position As Integer = 0 To trimCharacters.gfe() - 1
        If value(index) = trimCharacters(position) Then
          found = True
          Exit For
        End If
      Next
      If Not found Then
        Exit Do
      End If
      index += 1
    Loop
    Return value.gfm(index)
  End Function

  <Extension()>
  Public Function TrimEndAny(value As ByteSpan(Of Char), trimCharacters As ByteSpan(Of Char)) As ByteSpan(Of Char)
    ' Same whitespace fallback as TrimStartAny, so TrimAny behaves exactly like Trim in that case.
    If trimCharacters.gff() Then
      Return TrimEnd(value)
    End If
    ' Example: after TrimStartAny has reduced "--a-+" with set "-+" to "a-+", this scan stops at 0
    ' and returns gfm(0, 1), which is "a".
    Dim index As Integer = value.gfe() - 1
    Do While index >= 0
      Dim found As Boolean = False
      For position As Integer = 0 To trimCharacters.gfe() - 1
        If value(index) = trimCharacters(position) Then
          found = True
          Exit For
        End If
      Next
      If Not found Then
        Exit Do
      End If
      index -= 1
    Loop
    Return value.gfm(0, index + 1)
  End Function

  <Extension()>
  Public Function IsWhiteSpaceOnly(value As ByteSpan(Of Char)) As Boolean
    ' If value.gfe() is 0 the loop never runs and the result is True, so an empty slice counts as
    ' whitespace-only.
    For index As Integer = 0 To value.gfe() - 1
      If Not Char.IsWhiteSpace(value(index)) Then
        Return False
      End If
    Next
    Return True
  End Function

#End Region

#Region "Slices and Memory"

  ''' <summary>
  ''' AggressiveInlining asks the JIT to inline these one-line wrappers. They only forward to the
  ''' MemorySpan constructors, which do any argument checking.
  ''' </summary>
  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function AsArraySlice(Of T)(source As T()) As MemorySpan(Of T)
    Return New MemorySpan(Of T)(source)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function AsArraySliceRange(Of T)(source As T(), start As Integer, length As Integer) As MemorySpan(Of T)
    Return New MemorySpan(Of T)(source, start, length)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function AsSegmentSlice(Of T)(segment As ArraySegment(Of T)) As MemorySpan(Of T)
    Return New MemorySpan(Of T)(segment.Array, segment.Offset, segment.Count)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function SegmentSliceFrom(Of T)(segment As ArraySegment(Of T), start As Integer) As MemorySpan(Of T)
    ' The start is widened to Long and masked with &HFFFFFFFF, so a negative start becomes a value
    ' above 2^31. One comparison therefore rejects both negative starts and starts past Count.
    ' Example: -1 becomes 4294967295. A start equal to Count passes and gives length 0 at the end
    ' of the segment.
    If (CLng(start) And &HFFFFFFFFL) > segment.Count Then
      ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.start)
    End If
    Return New MemorySpan(Of T)(segment.Array, segment.Offset + start, segment.Count - start)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function SegmentSliceRange(Of T)(segment As ArraySegment(Of T), start As Integer, length As Integer) As MemorySpan(Of T)
    If (CLng(start) And &HFFFFFFFFL) > segment.Count Then
      ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.start)
    End If
    ' This check runs only once start is known to lie in 0..Count, so Count - start cannot go
    ' negative. A negative length masks to a large value and fails. Example: Count 10, start 4,
    ' length 7 fails because 7 > 6, while length 6 passes.
    If (CLng(length) And &HFFFFFFFFL) > segment.Count - start Then
      ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.length)
    End If
    ' Adding segment.Offset makes start relative to the segment rather than to the underlying
    ' array.
    Return New MemorySpan(Of T)(segment.Array, segment.Offset + start, length)
  End Function

  <Extension()>
  Public Function AsArrayMemory(Of T)(source As T()) As ArrayMemory(Of T)
    Return New ArrayMemory(Of T)(source)
  End Function

  <Extension()>
  Public Function AsArrayMemoryFrom(Of T)(source As T(), start As Integer) As ArrayMemory(Of T)
    Return New ArrayMemory(Of T)(source, start)
  End Function

  <Extension()>
  Public Function AsArrayMemoryRange(Of T)(source As T(), start As Integer, length As Integer) As ArrayMemory(Of T)
    Return New ArrayMemory(Of T)(source, start, length)
  End Function

  <Extension()>
  Public Function AsSegmentMemory(Of T)(segment As ArraySegment(Of T)) As ArrayMemory(Of T)
    Return New ArrayMemory(Of T)(segment.Array, segment.Offset, segment.Count)
  End Function

  <Extension()>
  Public Function SegmentMemoryFrom(Of T)(segment As ArraySegment(Of T), start As Integer) As ArrayMemory(Of T)
    ' Same masked check as SegmentSliceFrom, so the ArrayMemory and MemorySpan views of a segment
    ' accept exactly the same ranges.
    If (CLng(start) And &HFFFFFFFFL) > segment.Count Then
      ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.start)
    End If
    Return New ArrayMemory(Of T)(segment.Array, segment.Offset + start, segment.Count - start)
  End Function

  <Extension()>
  Public Function SegmentMemoryRange(Of T)(segment As ArraySegment(Of T), start As Integer, length As Integer) As ArrayMemory(Of T)
    ' Same two-step start-then-length validation as SegmentSliceRange.
    If (CLng(start) And &HFFFFFFFFL) > segment.Count Then
      ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.start)
    End If
    If (CLng(length) And &HFFFFFFFFL) > segment.Count - start Then
      ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.length)
    End If
    Return New ArrayMemory(Of T)(segment.Array, segment.Offset + start, length)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Sub CopyTo(Of T)(source As T(), destination As MemorySpan(Of T))
    ' Wraps the whole source array in a ByteSpan and hands the destination to gfk. No length check
    ' is made here.
    Call New ByteSpan(Of T)(source).gfk(destination)
  End Sub

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Sub CopyToMemory(Of T)(source As T(), destination As ArrayMemory(Of T))
    ' Converts the destination with rud() and reuses CopyTo, so both overloads share one copy
    ' path.
    CopyTo(Of T)(source, destination.rud())
  End Sub

#End Region

#Region "Searching"

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function Contains(Of T)(span As MemorySpan(Of T), value As ByteSpan(Of T)) As Boolean
    ' CType between these structures needs a user-defined conversion from MemorySpan to ByteSpan.
    ' After converting, the search is delegated to hcu.
    Return hcu(Of T)(CType(span, ByteSpan(Of T)), value)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function TryIndexOf(Of T)(span As MemorySpan(Of T), value As ByteSpan(Of T), <Out()> ByRef index As Integer) As Boolean
    ' Same hcu search through its overload with a ByRef index, whose result the caller receives
    ' through the Out parameter.
    Return hcu(Of T)(CType(span, ByteSpan(Of T)), value, index)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function IndexOf2(Of T)(span As MemorySpan(Of T), comparable As IComparable(Of T)) As Integer
    ' Fixes TComparable to the interface IComparable(Of T). The generic IndexOfComparable keeps
    ' the concrete type, so a structure comparable is not boxed as the interface.
    Return IndexOfComparable(Of T, IComparable(Of T))(span, comparable)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function IndexOfComparable(Of T, TComparable As IComparable(Of T))(span As MemorySpan(Of T), comparable As TComparable) As Integer
    Return IndexOfComparableInSlice(Of T, TComparable)(CType(span, ByteSpan(Of T)), comparable)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function IndexOfWithComparer(Of T, TComparer As IComparer(Of T))(span As MemorySpan(Of T), value As T, comparer As TComparer) As Integer
    Return IndexOfWithComparerInSlice(Of T, TComparer)(CType(span, ByteSpan(Of T)), value, comparer)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function IndexOfInSlice(Of T)(span As ByteSpan(Of T), comparable As IComparable(Of T)) As Integer
    Return IndexOfComparableInSlice(Of T, IComparable(Of T))(span, comparable)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function IndexOfComparableInSlice(Of T, TComparable As IComparable(Of T))(span As ByteSpan(Of T), comparable As TComparable) As Integer
    ' Every comparable-based search in this module, including the comparer-based ones, ends in
    ' BitScanHelper.dvv.
    Return BitScanHelper.dvv(Of T, TComparable)(span, comparable)
  End Function

  <Extension(), MethodImpl(MethodImplOptions.AggressiveInlining)>
  Public Function IndexOfWithComparerInSlice(Of T, TComparer As IComparer(Of T))(span As ByteSpan(Of T), value As T, comparer As TComparer) As Integer
    ' A null comparer is rejected before any wrapping. The wrapper then pairs value with comparer,
    ' so comparer searches run on the same comparable path.
    If comparer Is Nothing Then
      ThrowHelper.ThrowArgumentNull(ArgumentNames.comparer)
    End If
    Dim wrapper As New BitScanHelper.ComparerWrapper(Of T, TComparer)(value, comparer)
    Return IndexOfComparableInSlice(Of T, BitScanHelper.ComparerWrapper(Of T, TComparer))(span, wrapper)
  End Function

  <MethodImpl(MethodImplOptions.AggressiveInlining)>
  Private Function TryGetElementSize(Of T)(<Out()> ByRef size As NativePointer) As Boolean
    ' Returns the byte width of primitive integral and Char element types: 1 for Byte and SByte, 2
    ' for Char, Short and UShort, 4 for Integer and UInteger, and 8 for Long and ULong. Any other
    ' T returns False and leaves size as Nothing.
    If GetType(T) Is GetType(Byte) OrElse GetType(T) Is GetType(SByte) Then
      size = CType(1, NativePointer)
      Return True
    End If
    If GetType(T) Is GetType(Char) OrElse GetType(T) Is GetType(Short) OrElse GetType(T) Is GetType(UShort) Then
      size = CType(2, NativePointer)
      Return True
    End If
    If GetType(T) Is GetType(Integer) OrElse GetType(T) Is GetType(UInteger) Then
      size = CType(4, NativePointer)
      Return True
    End If
    If GetType(T) Is GetType(Long) OrElse GetType(T) Is GetType(ULong) Then
      size = CType(8, NativePointer)
      Return True
    End If
    size = Nothing
    Return False
  End Function

  <Extension()>
  Public Function AsSpanFrom(Of T)(source As T(), start As Integer) As MemorySpan(Of T)
    ' Forwards to MemorySpan(Of T).ooy, which handles any argument checking.
    Return MemorySpan(Of T).ooy(source, start)
  End Function

#End Region

#Region "Text Comparison"

  <Extension()>
  Public Function ContainsText(value As ByteSpan(Of Char), other As ByteSpan(Of Char), comparison As StringComparison) As Boolean
    ' True whenever IndexOfText finds a match at any position, including 0.
    Return IndexOfText(value, other, comparison) >= 0
  End Function

  <Extension()>
  Public Function EqualsText(value As ByteSpan(Of Char), other As ByteSpan(Of Char), comparison As StringComparison) As Boolean
    ' Ordinal goes to hck. OrdinalIgnoreCase first rejects differing gfe() counts, so
    ' EqualsIgnoreCaseCore sees only equal-length pairs. Every other comparison, culture-aware
    ' ones included, builds two strings and calls String.Equals.
    If comparison = StringComparison.Ordinal Then
      Return hck(Of Char)(value, other)
    End If
    If comparison = StringComparison.OrdinalIgnoreCase Then
      If value.gfe() <> other.gfe() Then
        Return False
      End If
      Return EqualsIgnoreCaseCore(value, other)
    End If
    Return value.ToString().Equals(other.ToString(), comparison)
  End Function

  <MethodImpl(MethodImplOptions.AggressiveInlining)>
  Private Function EqualsIgnoreCaseCore(value As ByteSpan(Of Char), other As ByteSpan(Of Char)) As Boolean
    ' Each caller checks or derives value's extent from other.gfe() first. An empty other
    ' therefore counts as equal without calling hdb. Otherwise a hdb result of 0 means equal.
    If other.gfe() = 0 Then
      Return True
    End If
    Return hdb(value, other) = 0
  End Function

  <Extension()>
  Public Function CompareText(value As ByteSpan(Of Char), other As ByteSpan(Of Char), comparison As StringComparison) As Integer
    ' The result is ordered by sign: hcl for Ordinal, hdb for OrdinalIgnoreCase, and
    ' String.Compare for the rest. There is no length precheck, since slices of different lengths
    ' still have an order.
    If comparison = StringComparison.Ordinal Then
      Return hcl(Of Char)(value, other)
    End If
    If comparison = StringComparison.OrdinalIgnoreCase Then
      Return hdb(value, other)
    End If
    Return String.Compare(value.ToString(), other.ToString(), comparison)
  End Function

  <Extension()>
  Public Function IndexOfText(value As ByteSpan(Of Char), other As ByteSpan(Of Char), comparison As StringComparison) As Integer
    ' Only Ordinal has a dedicated path. OrdinalIgnoreCase and culture comparisons run
    ' String.IndexOf on strings built by ToString, which returns -1 when there is no match.
    If comparison = StringComparison.Ordinal Then
      Return hci(Of Char)(value, other)
    End If
    Return value.ToString().IndexOf(other.ToString(), comparison)
  End Function

  <Extension()>
  Public Function ToLowerInto(source As ByteSpan(Of Char), destination As MemorySpan(Of Char), culture As CultureInfo) As Integer
    ' A null culture is rejected before the length test, even when the destination is too small.
    If culture Is Nothing Then
      ThrowHelper.ThrowArgumentNull(ArgumentNames.culture)
    End If
    ' Returns -1 without writing when destination is shorter than source. Example: 5 characters
    ' into a 4-character destination returns -1.
    If destination.GetLength() < source.gfe() Then
      Return -1
    End If
    Dim sourceText As String = source.ToString()
    Dim convertedText As String = sourceText.ToLower(culture)
    ' The lowered string is copied through hcr(...).gfk, and the count reported is source.gfe().
    hcr(convertedText).gfk(destination)
    Return source.gfe()
  End Function

  <Extension()>
  Public Function ToLowerInvariantInto(source As ByteSpan(Of Char), destination As MemorySpan(Of Char)) As Integer
    ' Passing CultureInfo.InvariantCulture makes the result independent of the thread's current
    ' culture.
    Return ToLowerInto(source, destination, CultureInfo.InvariantCulture)
  End Function

  <Extension()>
  Public Function ToUpperInto(source As ByteSpan(Of Char), destination As MemorySpan(Of Char), culture As CultureInfo) As Integer
    If culture Is Nothing Then
      ThrowHelper.ThrowArgumentNull(ArgumentNames.culture)
    End If
    ' Same -1 rule and copy path as ToLowerInto, but with ToUpper(culture).
    If destination.GetLength() < source.gfe() Then
      Return -1
    End If
    Dim sourceText As String = source.ToString()
    Dim convertedText As String = sourceText.ToUpper(culture)
    hcr(convertedText).gfk(destination)
    Return source.gfe()
  End Function

  <Extension()>
  Public Function ToUpperInvariantInto(source As ByteSpan(Of Char), destination As MemorySpan(Of Char)) As Integer
    Return ToUpperInto(source, destination, CultureInfo.InvariantCulture)
  End Function

  <Extension()>
  Public Function EndsWithText(value As ByteSpan(Of Char), suffix As ByteSpan(Of Char), comparison As StringComparison) As Boolean
    If comparison = StringComparison.Ordinal Then
      Return hcp(Of Char)(value, suffix)
    End If
    If comparison = StringComparison.OrdinalIgnoreCase Then
      ' The length test runs first, so the start offset value.gfe() - suffix.gfe() is never
      ' negative. Example: value length 8 and suffix length 3 compare the slice from index 5. An
      ' empty suffix matches any value.
      Return suffix.gfe() <= value.gfe() AndAlso EqualsIgnoreCaseCore(value.gfm(value.gfe() - suffix.gfe()), suffix)
    End If
    Dim valueText As String = value.ToString()
    Dim suffixText As String = suffix.ToString()
    Return valueText.EndsWith(suffixText, comparison)
  End Function

  <Extension()>
  Public Function StartsWithText(value As ByteSpan(Of Char), prefix As ByteSpan(Of Char), comparison As StringComparison) As Boolean
    If comparison = StringComparison.Ordinal Then
      Return hco(Of Char)(value, prefix)
    End If
    If comparison = StringComparison.OrdinalIgnoreCase Then
      ' The prefix length is checked before slicing, so gfm(0, prefix.gfe()) stays inside value.
      ' An empty prefix always matches.
      Return prefix.gfe() <= value.gfe() AndAlso EqualsIgnoreCaseCore(value.gfm(0, prefix.gfe()), prefix)
    End If
    Dim valueText As String = value.ToString()
    Dim prefixText As String = prefix.ToString()
    Return valueText.StartsWith(prefixText, comparison)
  End Function

#End Region

#Region "String Slices"

  <Extension()>
  Public Function AsCharSlice(text As String) As ArraySlice(Of Char)
    ' A null string gives the default ArraySlice instead of throwing. Otherwise the string itself
    ' is passed as Object, with offset 0 and its full length.
    If text Is Nothing Then
      Return Nothing
    End If
    Return New ArraySlice(Of Char)(CObj(text), 0, text.Length)
  End Function

  <Extension()>
  Public Function AsCharSliceFrom(text As String, start As Integer) As ArraySlice(Of Char)
    ' Null text is accepted only with start 0, which returns the default slice, and any other
    ' start throws. For non-null text the masked check allows starts from 0 to text.Length, and
    ' text.Length gives an empty slice.
    If text Is Nothing Then
      If start <> 0 Then
        ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.start)
      End If
      Return Nothing
    End If
    If (CLng(start) And &HFFFFFFFFL) > text.Length Then
      ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.start)
    End If
    Return New ArraySlice(Of Char)(CObj(text), start, text.Length - start)
  End Function

  <Extension()>
  Public Function AsCharSliceRange(text As String, start As Integer, length As Integer) As ArraySlice(Of Char)
    ' Null text requires both start and length to be 0. For real text, one test rejects a start
    ' outside 0..text.Length and a length beyond what remains. Example: with 5 characters, start 2
    ' and length 4 fails because 4 > 3.
    If text Is Nothing Then
      If start <> 0 OrElse length <> 0 Then
        ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.start)
      End If
      Return Nothing
    End If
    If (CLng(start) And &HFFFFFFFFL) > text.Length OrElse (CLng(length) And &HFFFFFFFFL) > text.Length - start Then
      ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.start)
    End If
    Return New ArraySlice(Of Char)(CObj(text), start, length)
  End Function

#End Region
End Module
