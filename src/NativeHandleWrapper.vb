''' <summary>
''' Wraps a native handle together with an owning ArgumentSet, a kind, a label and an item array,
''' and checks for disposal in every getter except GetGeneration. The public constructor chains to
''' the private one, so the generation counter starts at InitialGeneration before the owner is
''' stored. Initialize loads each item to validate it and stores all three values only if every item
''' loads; the handle is set separately through SetHandle. Dispose and the finalizer both go through
''' ReleaseResources, which only marks the object disposed. After that, the checked getters and
''' Initialize throw ObjectDisposedException.
''' </summary>
Friend Class NativeHandleWrapper
    Inherits NativeObject
    Implements IDisposable

    Protected Shared ReadOnly InitialGeneration As Integer

    Private _generation As Integer, _owner As ArgumentSet, _kind As Integer, _label As String, _items() As NativeVariant

    Private _handle As IntPtr

    Private _disposed As Boolean

    Public Sub New(owner As ArgumentSet)
        Me.New()
        _owner = owner
    End Sub

    Private Sub New()
        _generation = InitialGeneration
    End Sub

    Shared Sub New()
    End Sub

    Public Overridable Function GetOwner() As ArgumentSet
        CheckDisposed()
        Return _owner
    End Function

    Public Overridable Function GetKind() As Integer
        CheckDisposed()
        Return _kind
    End Function

    Public Overridable Function GetLabel() As String
        CheckDisposed()
        Return _label
    End Function

    Public Overridable Function GetItems() As NativeVariant()
        CheckDisposed()
        Return _items
    End Function

    ''' <summary>
    ''' Counts entries that are not Nothing and whose Load returns True, calling Load once on each
    ''' non-null entry; a Nothing array gives 0.
    ''' </summary>
    Protected Overridable Function CountActiveItems(items() As NativeVariant) As Integer
        Dim count As Integer

        count = 0
        If items IsNot Nothing Then
            For Each item In items

                If item IsNot Nothing AndAlso item.Load() Then
                    count += 1
                End If

            Next
        End If
        Return count
    End Function

    Public Overridable Sub Initialize(kind As Integer, label As String, items() As NativeVariant)
        CheckDisposed()

        ' Every entry must be non-null and must load. For three items where one Load returns False
        ' the count is 2, not 3, so it throws and no field changes. A Nothing array skips the
        ' check and is stored as Nothing.
        If items IsNot Nothing AndAlso CountActiveItems(items) <> items.Length Then

            Throw New SqliteException(StringResolver.Lookup(-2107917576))
        End If

        _kind = kind

        _label = label

        _items = items

    End Sub

    ''' <summary>
    ''' Generation can still be read and advanced after Dispose, since neither method checks the
    ''' disposed flag.
    ''' </summary>
    Public Overridable Function GetGeneration() As Integer
        Return _generation
    End Function

    Public Overridable Sub AdvanceGeneration()
        _generation += 1
    End Sub

    Public Overridable Function GetHandle() As IntPtr
        CheckDisposed()
        Return _handle

    End Function

    ''' <summary>
    ''' SetHandle also skips the disposed check, so a handle can be stored after Dispose, though
    ''' GetHandle will then throw.
    ''' </summary>
    Friend Overridable Sub SetHandle(value As IntPtr)
        _handle = value
    End Sub

    ''' <summary>
    ''' Suppressing finalization here means the finalizer's ReleaseResources(False) does not run
    ''' after an explicit Dispose.
    ''' </summary>
    Public Sub Dispose() _
        Implements IDisposable.Dispose
        ReleaseResources(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub CheckDisposed()
        If _disposed Then Throw New ObjectDisposedException(GetType(NativeHandleWrapper).Name)
    End Sub

    ''' <summary>
    ''' Only sets the flag, whether reached from Dispose or the finalizer, so a second call has no
    ''' further effect.
    ''' </summary>
    Protected Overridable Sub ReleaseResources(disposing As Boolean)
        If Not _disposed Then
            _disposed = True
        End If
    End Sub

    Protected Overrides Sub Finalize()
        Try
            ReleaseResources(False)
        Finally
            MyBase.Finalize()
        End Try
    End Sub

End Class
