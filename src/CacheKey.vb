Imports System.Runtime.InteropServices

''' <summary>
''' A 128-bit key of two 64-bit words. High is the more significant word, so keys sort by High
''' and then by Low. The layout stays blittable because native hashes write keys in place.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Friend Structure CacheKey
    Implements IComparable(Of CacheKey), IEquatable(Of CacheKey)

    Friend Low As ULong
    Friend High As ULong

    ''' <summary>
    ''' Both words zero: no key yet, and the owner of items at the top of a tree.
    ''' </summary>
    Friend Shared ReadOnly Empty As CacheKey

    ''' <summary>
    ''' The key that stands for a negative (invalid) id; no widened id reaches it.
    ''' </summary>
    Friend Shared ReadOnly Invalid As New CacheKey(ULong.MaxValue, ULong.MaxValue)

    Friend Sub New(high As ULong, low As ULong)
        Me.High = high
        Me.Low = low
    End Sub

    ''' <summary>
    ''' A single value becomes the low word, so 5 becomes the key (High 0, Low 5).
    ''' </summary>
    Public Shared Widening Operator CType(value As ULong) As CacheKey
        Return New CacheKey(0UL, value)
    End Operator

    Public Shared Operator =(first As CacheKey, second As CacheKey) As Boolean
        Return first.Low = second.Low AndAlso first.High = second.High
    End Operator

    Public Shared Operator <>(first As CacheKey, second As CacheKey) As Boolean
        Return Not first = second
    End Operator

    Public Function CompareTo(other As CacheKey) As Integer Implements IComparable(Of CacheKey).CompareTo
        If High <> other.High Then Return High.CompareTo(other.High)
        Return Low.CompareTo(other.Low)
    End Function

    Public Overloads Function Equals(other As CacheKey) As Boolean Implements IEquatable(Of CacheKey).Equals
        Return Me = other
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is CacheKey AndAlso Me = DirectCast(obj, CacheKey)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return (Low Xor (High << 1)).GetHashCode()
    End Function

    ''' <summary>
    ''' Writes the 16 bytes of WordPairCodec's layout to the session stream; Read takes them back.
    ''' </summary>
    Friend Sub Write()
        WordPairCodec.WriteWordPair(BinaryIo.Buffer, 0, Me)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 16)
    End Sub

    Friend Shared Function Read() As CacheKey
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 16)
        Return WordPairCodec.ReadWordPair(BinaryIo.Buffer, 0)
    End Function

    Public Overrides Function ToString() As String
        Return High.ToString("X16") & Low.ToString("X16")
    End Function

End Structure

''' <summary>
''' An object that a pool hands out again: Reset runs when it is given back, RefreshFromPool when
''' it is handed out.
''' </summary>
Friend Interface IResettable
    Sub Reset()
    Sub RefreshFromPool()
End Interface

''' <summary>
''' An object whose memory a pool or cache counts.
''' </summary>
Friend Interface CacheItem
    Function GetByteSize() As Long
End Interface

''' <summary>
''' A pool or cache that MemoryPressureMonitor watches and asks to give memory back.
''' </summary>
Friend Interface ICacheStatistics
    Sub RecordUsage(value As Long)
    Function GetLastUsage() As Long
    Function GetCachedBytes() As Long
    Function GetStatusText() As String
    Function ReleaseMemory(bytesToFree As Long) As Long
    Sub Clear()
End Interface

''' <summary>
''' Base of the entries that a KeyedRegistry stores under a CacheKey.
''' </summary>
Friend MustInherit Class CacheEntryBase
End Class
