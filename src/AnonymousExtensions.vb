' Provides a memory pool whose rentals come from the shared ArrayPool, and a wrapper that guards a
' nested IEnumerator. Rent creates an ArrayPoolOwner, which takes an array when it is built and
' hands it back on Dispose; after that, Memory throws. GuardedEnumerator forwards MoveNext,
' Current and Reset to the nested enumerator only while the wrapper is neither disposed nor
' released. It also records whether the last move ran past the end.
Imports System.Buffers

Friend NotInheritable Class ArrayMemoryPool(Of T)
    Inherits ArrayPoolBase(Of T)

    Public Sub New()
    End Sub

    Public Overrides Function GetCount() As Integer
        ' Reports no limit, because each Rent is served by ArrayPool(Of T).Shared and nothing here
        ' caps the count.
        Return Integer.MaxValue
    End Function

    Public Overrides Function Rent(ByVal minimumBufferSize As Integer) As MemoryOwner(Of T)
        ' -1 asks for a default size of 1 + 4095 \ UnsafeMemory.mty(Of T)() using integer
        ' division, so a result of 4 from that call gives 1 + 1023 = 1024. Any other negative
        ' value throws, and zero passes through unchanged.
        If (minimumBufferSize = -1) Then
            minimumBufferSize = 1 + 4095 \ UnsafeMemory.mty(Of T)()
        ElseIf ((minimumBufferSize < 0)) Then
            ThrowHelper.ThrowArgumentOutOfRangeForArgument(ArgumentNames.minimumBufferSize)
        End If
        Return New ArrayPoolOwner(minimumBufferSize)
    End Function

    Protected Overrides Sub ReleaseResources(ByVal disposing As Boolean)
    End Sub

    Private NotInheritable Class ArrayPoolOwner
        Implements MemoryOwner(Of T), IDisposable

        Private _array As T()

        Public Sub New(ByVal size As Integer)
            ' ArrayPool.Rent may return an array longer than size, and Memory wraps the whole
            ' array, so callers get at least the requested length.
            _array = ArrayPool(Of T).Shared.Rent(size)
        End Sub

        Public ReadOnly Property Memory As ArrayMemory(Of T) Implements MemoryOwner(Of T).Memory
            Get
                ' Reading the field once into a local means the null check and the wrapped array
                ' refer to the same reference.
                Dim array As T() = _array
                If array Is Nothing Then
                    ThrowHelper.ThrowObjectDisposed()
                End If
                Return New ArrayMemory(Of T)(array)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Clearing the field before returning the array makes a second Dispose do nothing, so
            ' the array never goes back to the pool twice. Passing False leaves the old contents
            ' in the pooled array.
            Dim array As T() = _array
            If array IsNot Nothing Then
                _array = Nothing
                ArrayPool(Of T).Shared.Return(array, False)
            End If
        End Sub
    End Class

End Class

Friend Class GuardedEnumerator
    Inherits NativeHandleWrapper
    Implements IEnumerator

    ' Fields
    Private m_NestedEnumerator As IEnumerator
    Private m_bIsAtEnd As Boolean
    Private m_bIsDisposed As Boolean

    ' Methods
    Public Sub New(ByVal owner As ArgumentSet, ByVal enumerator As IEnumerator)
        MyBase.New(owner)
        Me.m_NestedEnumerator = enumerator
        ' Starts in the at-end state, the same state Reset restores, so IsAtEnd is True until a
        ' MoveNext succeeds.
        Me.m_bIsAtEnd = True
    End Sub

    Public Overridable Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        Me.CheckDisposed()
        Me.EnsureValid()
        If (Me.m_NestedEnumerator IsNot Nothing) Then
            Me.m_bIsAtEnd = Not Me.m_NestedEnumerator.MoveNext()
            If Not Me.m_bIsAtEnd Then
                ' The base generation advances only on a successful move, not when the sequence
                ' ends.
                Me.AdvanceGeneration()
            End If
            Return Not Me.m_bIsAtEnd
        End If
        Return False
    End Function

    Public Overridable ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get
            Me.CheckDisposed()
            Me.EnsureValid()
            If (Me.m_NestedEnumerator IsNot Nothing) Then
                Return Me.m_NestedEnumerator.Current
            End If
            Return Nothing
        End Get
    End Property

    Public Overridable Sub Reset() Implements IEnumerator.Reset
        Me.CheckDisposed()
        Me.EnsureValid()
        If (Me.m_NestedEnumerator IsNot Nothing) Then
            Me.m_NestedEnumerator.Reset()
            Me.m_bIsAtEnd = True
        End If
    End Sub

    Public Overridable Function IsAtEnd() As Boolean
        Me.CheckDisposed()
        Me.EnsureValid()
        Return Me.m_bIsAtEnd
    End Function

    Public Overridable Function HasEnumerator() As Boolean
        Me.CheckDisposed()
        Return (Me.m_NestedEnumerator IsNot Nothing)
    End Function

    Public Overridable Sub ReleaseEnumerator()
        If (Me.m_NestedEnumerator IsNot Nothing) Then
            Me.m_NestedEnumerator = Nothing
        End If
    End Sub

    Public Overridable Sub EnsureValid()
        Me.CheckDisposed()
        ' Once ReleaseEnumerator has cleared the nested enumerator, MoveNext, Current, Reset and
        ' IsAtEnd all throw InvalidOperationException here, while HasEnumerator just returns
        ' False.
        If Not Me.HasEnumerator() Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2107917661))
        End If
    End Sub

    Private Sub CheckDisposed()
        If Me.m_bIsDisposed Then
            Throw New ObjectDisposedException(GetType(GuardedEnumerator).Name)
        End If
    End Sub

    Protected Overrides Sub ReleaseResources(ByVal bDisposing As Boolean)
        Try
            ' The nested enumerator is released only on the first call. The Finally still runs the
            ' base release and sets the disposed flag even if releasing fails, and after that
            ' CheckDisposed throws.
            If Not Me.m_bIsDisposed Then
                Me.ReleaseEnumerator()
            End If
        Finally
            MyBase.ReleaseResources(bDisposing)
            Me.m_bIsDisposed = True
        End Try
    End Sub

End Class
