' Base list-view model for a file whose size, deletion state and colour all come from the version
' at index 0 of a tb collection. It also keeps per-instance reference counts around abstract open,
' deactivate, read, close and lookup hooks that subclasses implement. For an instance id, Open
' must come first, because Read, TryGetValue and Close assert that the id's count is positive.
' Close calls OnClose only when the count falls to zero. Setting IsChecked pushes the value to
' every version while the shared counter hi.cqh is raised, and cqj is called afterwards only at
' the outermost level or while staged.
#If True Then
Namespace a
Public MustInherit Class FileListViewItemModel
    Inherits hy

    Private s_Versions As tb
    ''' <summary>
    ''' Ids opened and not yet deactivated, or Nothing when there are none.
    ''' </summary>
    Private instance_reference_ids As HashSet(Of Integer)
    ''' <summary>
    ''' Open count per id. An entry is removed when it reaches zero, and the dictionary goes back to
    ''' Nothing when it is empty.
    ''' </summary>
    Private instance_reference_counts As Dictionary(Of Integer, Integer)

    Friend MustOverride Function GetCreationTime() As Long
    Friend MustOverride Sub SetCreationTime(ByVal value As Long)
    Friend MustOverride Function GetModificationTime() As Long
    Friend MustOverride Sub SetModificationTime(ByVal value As Long)

    Public Sub New()

        Me.SetVersions(New tb())

        Me.instance_reference_ids = Nothing

        Me.instance_reference_counts = Nothing

        ' cqk is attached to the collection created here. A collection later passed to SetVersions
        ' is not subscribed by this constructor.
        AddHandler Me.GetVersions().CollectionChanged, AddressOf cqk

    End Sub

    Public Property DisplayCTime As String

        Get

            ' The value is treated as DateTime ticks and formatted with the current culture. A
            ' value outside DateTime's range makes the constructor throw.
            Return New DateTime(Me.GetCreationTime()).ToString()

        End Get

        Set(ByVal value As String)

            ' These display properties are declared read-write, but any assignment, including one
            ' from a binding, throws.
            Throw New InvalidOperationException

        End Set

    End Property

    Public Property DisplayMTime As String

        Get

            Return New DateTime(Me.GetModificationTime()).ToString()

        End Get

        Set(ByVal value As String)

            Throw New InvalidOperationException

        End Set

    End Property

    Friend Function GetVersions() As tb

        Return s_Versions

    End Function

    Friend Sub SetVersions(ByVal value As tb)

        s_Versions = value

    End Sub

    Friend Function GetVersionCount() As Integer

        Return Me.GetVersions().fqy()

    End Function

    Public Property DisplaySize As String
        Get

            Return Me.GetVersions().fqx(0).DisplaySize

        End Get

        Set(value As String)

            Throw New InvalidOperationException

        End Set

    End Property

    Public Property HasMultipleVersions As Boolean

        Get

            ' The result is True only with two or more versions. For example, a count of 1 gives
            ' False.
            Return Me.GetVersionCount() > 1

        End Get

        Set(value As Boolean)

            Throw New InvalidOperationException

        End Set

    End Property

    Public Property ExtraVersions As ti(Of dje_zBFARCJUQLAEA46MKX83TUX5CJEZA_ejd)

        Get

            Return Me.GetVersions().ExtraVersions

        End Get

        Set(value As ti(Of dje_zBFARCJUQLAEA46MKX83TUX5CJEZA_ejd))

            Throw New InvalidOperationException

        End Set

    End Property

    Public Property ValidationColorBrush As System.Windows.Media.Brush

        Get

            ' The colour is looked up in [to].fsh. On Nothing, a SolidColorBrush is built from
            ' [to].fsi(color) and stored back, so later reads for that colour return the stored
            ' brush.
            Dim color As [to].tr = Me.GetVersions().fqx(0).gnm()

            Dim brush As System.Windows.Media.Brush = [to].fsh(color)

            If brush Is Nothing Then

                brush = New System.Windows.Media.SolidColorBrush([to].fsi(color))

                [to].fsh(color) = brush

            End If

            Return brush

        End Get

        Set(value As System.Windows.Media.Brush)

            Throw New InvalidOperationException

        End Set

    End Property

    Public Overrides Property DisplayIsDeleted As System.Windows.Visibility

        Get

            Return Me.GetVersions().fqx(0).DisplayIsDeleted

        End Get

        Set(value As System.Windows.Visibility)

            Throw New InvalidOperationException

        End Set

    End Property

    Public Overrides Function ToString() As String

        Return String.Format("{0} : {1}", Me.__nc586651f26f873c1fe60afd0(), Me.DisplaySize)

    End Function

    Friend Sub Open(ByVal source As kk, ByVal instance_id As Integer)

        ' TryGetValue leaves 0 when the id has no entry, so a first Open starts from 0.
        Dim instanceCount As Integer = 0

        Try

            If Me.instance_reference_counts IsNot Nothing Then

                Me.instance_reference_counts.TryGetValue(instance_id, instanceCount)

            End If

            If Me.instance_reference_ids Is Nothing Then

                Me.instance_reference_ids = New HashSet(Of Integer)

            End If

            ' Adding an id that is already present does nothing. Two Opens therefore leave the set
            ' as {id} but the count at 2.
            Me.instance_reference_ids.Add(instance_id)

            Me.OnOpen(source, instance_id)

        Finally

            ' This runs in Finally, so the count rises and is stored even if OnOpen throws. A
            ' matching Close is then still needed to bring it back down.
            instanceCount += 1

            If Me.instance_reference_counts Is Nothing Then

                Me.instance_reference_counts = New Dictionary(Of Integer, Integer)

            End If

            Me.instance_reference_counts(instance_id) = instanceCount

        End Try

    End Sub

    Protected MustOverride Sub OnOpen(ByVal source As kk, ByVal instance_id As Integer)

    Friend Sub Deactivate(ByVal source As kk, ByVal instance_id As Integer)

        ' Only an id still in the set is handled, so OnDeactivate runs at most once per id until
        ' it is opened again. Counts are not touched here.
        If Me.instance_reference_ids IsNot Nothing AndAlso Me.instance_reference_ids.Contains(instance_id) Then

            Trace.Assert(Me.instance_reference_counts IsNot Nothing AndAlso Me.instance_reference_counts.ContainsKey(instance_id) AndAlso Me.instance_reference_counts(instance_id) > 0)

            Me.OnDeactivate(source, instance_id)

            Me.instance_reference_ids.Remove(instance_id)

            If Me.instance_reference_ids.Count = 0 Then

                Me.instance_reference_ids = Nothing

            End If

        End If

    End Sub

    Protected MustOverride Sub OnDeactivate(ByVal source As kk, ByVal instance_id As Integer)

    Friend Sub Read(ByVal source As kk, ByVal dest As Long, ByVal dest_offset As Long, ByVal src() As Byte, ByVal src_offset As Long, ByVal instance_id As Integer)

        Trace.Assert(Me.instance_reference_counts IsNot Nothing AndAlso Me.instance_reference_counts.ContainsKey(instance_id) AndAlso Me.instance_reference_counts(instance_id) > 0)

        Me.OnRead(source, dest, dest_offset, src, src_offset, instance_id)

    End Sub

    Protected MustOverride Sub OnRead(ByVal source As kk, ByVal dest As Long, ByVal dest_offset As Long, ByVal src() As Byte, ByVal src_offset As Long, ByVal instance_id As Integer)

    Friend Sub Close(ByVal source As kk, ByVal instance_id As Integer)

        Trace.Assert(Me.instance_reference_counts IsNot Nothing AndAlso Me.instance_reference_counts.ContainsKey(instance_id) AndAlso Me.instance_reference_counts(instance_id) > 0)

        ' For example, a count of 2 becomes 1 and OnClose is skipped, while a count of 1 calls
        ' OnClose and drops the entry. The id stays in instance_reference_ids unless Deactivate
        ' removed it.
        Dim new_refCount As Integer = Me.instance_reference_counts(instance_id) - 1

        If new_refCount = 0 Then

            Me.OnClose(source, instance_id)

            Me.instance_reference_counts.Remove(instance_id)

            If Me.instance_reference_counts.Count = 0 Then

                Me.instance_reference_counts = Nothing

            End If

        Else

            Me.instance_reference_counts(instance_id) = new_refCount

        End If

    End Sub

    Protected MustOverride Sub OnClose(ByVal source As kk, ByVal instance_id As Integer)

    Friend Function TryGetValue(ByVal source As kk, ByRef value As String, ByVal instance_id As Integer) As Boolean

        ' The hook receives String.Empty by reference, so a caller gets an empty string if the
        ' hook leaves value alone.
        value = String.Empty

        Trace.Assert(Me.instance_reference_counts IsNot Nothing AndAlso Me.instance_reference_counts.ContainsKey(instance_id) AndAlso Me.instance_reference_counts(instance_id) > 0)

        Return Me.OnTryGetValue(source, value, instance_id)

    End Function

    Protected MustOverride Function OnTryGetValue(ByVal source As kk, ByRef value As String, ByVal instance_id As Integer) As Boolean

    Public Overrides Property IsChecked As Boolean?

        Get

            Return MyBase.IsChecked

        End Get

        Set

            Me.__n6dfa7844bf2c66f173f063ed(value)

        End Set

    End Property

    ''' <summary>
    ''' A null value throws ArgumentException, and a value equal to the current IsChecked returns
    ''' early. Otherwise the old value goes to cqg and the new one to cqc, and the version count
    ''' goes to cqe when checking or to cqd when unchecking.
    ''' </summary>
    Friend Overrides Sub __n6dfa7844bf2c66f173f063ed(ByVal value As Boolean?)

        If Not value.HasValue Then Throw New ArgumentException

        If value.Equals(IsChecked) Then Return

        cqg = IsChecked

        cqc = value.Value

        cqe = 0

        cqd = 0

        cqf = 0

        If value Then

            cqe = Me.GetVersions().fqy()

        Else

            cqd = Me.GetVersions().fqy()

        End If

        ' On a top-level call hi.cqh goes 0→1→0, so the check below runs. A call nested inside
        ' another goes 1→2→1 and skips it unless cqb is set.
        hi.cqh += 1

        For index = 0 To Me.GetVersions().fqy() - 1

            Me.GetVersions().fqx(index).__n6dfa7844bf2c66f173f063ed(value)

        Next

        hi.cqh -= 1

        If hi.cqh <= 0 OrElse Me.cqb Then

            ' The comparison uses IsChecked after the loop, so cqj is called only if the base
            ' value actually changed from cqg.
            If Not Me.cqg.Equals(Me.IsChecked) Then

                Me.cqj("IsChecked")

            End If

        End If

    End Sub

    Friend Sub SetStaged(ByVal value As Boolean)

        ' cqb also lets the IsChecked setter call cqj during nested updates, and gnl passes the
        ' staged flag to every version.
        cqb = value

        For index = 0 To Me.GetVersions().fqy() - 1

            Me.GetVersions().fqx(index).gnl(value)

        Next

    End Sub

End Class
End Namespace
#End If
