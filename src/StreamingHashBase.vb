''' <summary>
''' Base for incremental hashes that enforces the call order Begin, then any number of Write calls,
''' then Finish, before the result can be read. Subclasses supply the algorithm through the OnBegin,
''' OnWrite, OnFinish and OnCopyFrom hooks. They leave the result in the protected _valueLow and
''' _valueHigh fields. Calling Begin again restarts the sequence, and CopyStateFrom clones progress
''' from another instance.
''' </summary>
Friend MustInherit Class StreamingHashBase

    Private _finished As Boolean = False
    Private _started As Boolean = False
    Protected _valueLow As ULong = 0UL
    Protected _valueHigh As ULong = 0UL

    Protected MustOverride Sub OnBegin()
    Protected MustOverride Sub OnWrite(ByVal buffer As Byte(), ByVal offset As Long, ByVal count As Long)
    Protected MustOverride Sub OnFinish()
    Protected MustOverride Sub OnCopyFrom(ByVal source As StreamingHashBase)

    ''' <summary>
    ''' OnBegin runs before the flags change, so if it throws, the previous started and finished
    ''' state is kept.
    ''' </summary>
    Public Sub Begin()
        OnBegin()
        _started = True
        _finished = False
    End Sub

    ''' <summary>
    ''' Offset and count reach OnWrite exactly as given by the caller.
    ''' </summary>
    Public Sub Write(ByVal buffer As Byte(), ByVal offset As Long, ByVal count As Long)
        If Not _started Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108067304))
        End If
        If _finished Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108067131))
        End If
        OnWrite(buffer, offset, count)
    End Sub

    Public Sub Write(ByVal buffer As Byte())
        If Not _started Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108067304))
        End If
        If _finished Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108067131))
        End If
        ' A Nothing or empty buffer is accepted and skips OnWrite entirely.
        If buffer IsNot Nothing Then
            Dim length As Long = buffer.Length
            If length <> 0 Then
                OnWrite(buffer, 0, length)
            End If
        End If
    End Sub

    Public Sub Finish()
        If Not _started Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108067304))
        End If
        If _finished Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108067156))
        End If
        ' The finished flag is set only after OnFinish returns, so a throwing OnFinish leaves the
        ' hash open for more writes.
        OnFinish()
        _finished = True
    End Sub

    Public Function GetLow32() As ULong
        If Not _finished Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108067186))
        End If
        ' Keeps only the low 32 bits: &H1234567890ABCDEF gives &H90ABCDEF.
        Return _valueLow And &HFFFFFFFFUL
    End Function

    Public Function GetValue() As ULong
        If Not _finished Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108067186))
        End If
        Return _valueLow
    End Function

    Public Sub GetHashParts(ByRef low As ULong, ByRef high As ULong)
        If Not _finished Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108067186))
        End If
        low = _valueLow
        high = _valueHigh
    End Sub

    ''' <summary>
    ''' Flags are copied before OnCopyFrom runs; a Nothing source throws NullReferenceException at
    ''' the first field access.
    ''' </summary>
    Public Sub CopyStateFrom(ByVal source As StreamingHashBase)
        _started = source._started
        _finished = source._finished
        OnCopyFrom(source)
    End Sub

End Class
