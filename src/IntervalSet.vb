' Keeps a set of Long points as maximal runs of consecutive values, storing only each run's
' boundary marks in an ordered AvlMap, so a run of any length costs one or two entries. Every
' change to the map goes through InsertMark, SetMark and RemoveMark, which keep the run count and
' the cached element total in step with the marks. Add, AddRange, Remove and RemoveRange decide
' which marks to create, retag or drop from the marks beside the edited points, and they throw
' SetCorruptException on any pattern the representation cannot hold. Queries such as Contains,
' CountInRange and GetNextAbsent find the nearest mark at or above a point with TryGetNextKey and
' judge from its kind whether the point lies in a run. IntervalEnumerator pairs each Start with
' the End after it to yield Interval objects; Serialize writes these after a marker, a record
' sequence number and the run count, and Deserialize replays them through AddRange.
Imports System.Threading

Partial Friend NotInheritable Class IntervalSet
    Implements IEnumerable(Of Interval)

    ''' <summary>
    ''' Maps each boundary point to its mark. A one-point run has a Single at that point; a longer
    ''' run has Start at its first point and End at its last, and its interior points have no entry.
    ''' The mutators merge runs that touch or overlap, so runs stay disjoint with at least one
    ''' absent point between them, and every point from a Start up to the next End is in the set.
    ''' </summary>
    Private ReadOnly State As AvlMap(Of RunMark)

    ''' <summary>
    ''' Number of runs, which equals the number of Single and Start marks in State; only InsertMark,
    ''' SetMark, RemoveMark and Clear change it.
    ''' </summary>
    Private IntervalCount As Integer

    ''' <summary>
    ''' Total number of points last computed by GetElementCount, or -1 while it is unknown; every
    ''' mark change resets it to -1.
    ''' </summary>
    Private CachedLength As Long

    Public Sub New()
        Me.State = New AvlMap(Of RunMark)()
        Me.IntervalCount = 0
        ' Starts as unknown; GetElementCount answers an empty map with 0 without reading this
        ' field.
        Me.CachedLength = -1
    End Sub

    ''' <summary>
    ''' Gets the number of disjoint intervals in the list.
    ''' </summary>
    Friend Function GetRangeCount() As Integer
        ' Read from the counter kept by the mark helpers, so no walk of the map is needed.
        Return Me.IntervalCount
    End Function

    ''' <summary>
    ''' Adds a mark at a key that has none yet. A Single or Start begins a new run and raises the
    ''' run count, while an End belongs to a run already counted by its Start.
    ''' </summary>
    Private Sub InsertMark(key As Long, mark As RunMark)
        If mark = RunMark.Single Or mark = RunMark.Start Then
            Me.IntervalCount += 1
        End If
        Me.State.Add(key, mark)
        Me.CachedLength = -1
    End Sub

    ''' <summary>
    ''' Replaces an existing mark, first uncounting the old mark if it began a run and then counting
    ''' the new one. Retagging Single to Start leaves the count unchanged; Single to End lowers it
    ''' by one, because two runs have become one.
    ''' </summary>
    Private Sub SetMark(key As Long, mark As RunMark)
        Dim old As RunMark = RunMark.None
        If Me.State.TryGetValue(key, old) AndAlso (old = RunMark.Single Or old = RunMark.Start) Then
            Me.IntervalCount -= 1
        End If
        If mark = RunMark.Single Or mark = RunMark.Start Then
            Me.IntervalCount += 1
        End If
        Me.State(key) = mark
        Me.CachedLength = -1
    End Sub

    ''' <summary>
    ''' Returns False and leaves the count and cache untouched when the key has no mark, so callers
    ''' such as AddRange may remove at a point that is only possibly a boundary.
    ''' </summary>
    Private Function RemoveMark(key As Long) As Boolean
        Dim old As RunMark = RunMark.None
        If Me.State.TryGetValue(key, old) Then
            If old = RunMark.Single Or old = RunMark.Start Then
                Me.IntervalCount -= 1
            End If
            Me.CachedLength = -1
            Return Me.State.Remove(key)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Adds one point by inspecting the marks at its two neighbours and rewriting at most three
    ''' marks; a point already in the set is left as it is. For example, with runs {4} and {6},
    ''' adding 5 turns 4 into Start and 6 into End, and 5 stays unmarked as the interior of the run
    ''' 4 to 6.
    ''' </summary>
    Friend Sub Add(value As Long)
        Dim before As RunMark = RunMark.None
        Dim after As RunMark = RunMark.None

        If Not Me.Contains(value) Then
            ' Because value is absent, value-1 can only hold an End or Single (a Start there would
            ' put value inside its run) and value+1 only a Start or Single (an End there would do
            ' the same).
            If Not Me.State.TryGetValue(value - 1, before) Then
                before = RunMark.None
            End If
            If Not Me.State.TryGetValue(value + 1, after) Then
                after = RunMark.None
            End If

            If before = RunMark.None AndAlso after = RunMark.None Then
                ' new isolated point
                Me.InsertMark(value, RunMark.Single)
            ElseIf after = RunMark.None AndAlso before = RunMark.Single Then
                ' The lone point at value-1 becomes the first point of a two-point run ending at
                ' value.
                Me.SetMark(value - 1, RunMark.Start)
                Me.InsertMark(value, RunMark.End)
            ElseIf after = RunMark.None AndAlso before = RunMark.End Then
                ' The run ending at value-1 grows by one, so its End moves up to value.
                Me.RemoveMark(value - 1)
                Me.InsertMark(value, RunMark.End)
            ElseIf before = RunMark.None AndAlso after = RunMark.Single Then
                ' Mirror of the case below value: the lone point above becomes the End and value
                ' becomes the Start.
                Me.SetMark(value + 1, RunMark.End)
                Me.InsertMark(value, RunMark.Start)
            ElseIf before = RunMark.None AndAlso after = RunMark.Start Then
                ' The run starting at value+1 grows downward, so its Start moves to value.
                Me.RemoveMark(value + 1)
                Me.InsertMark(value, RunMark.Start)
            ElseIf before = RunMark.Single AndAlso after = RunMark.Single Then
                ' Both neighbours were lone points; they become the boundaries and value is the
                ' interior of a three-point run.
                Me.SetMark(value - 1, RunMark.Start)
                Me.SetMark(value + 1, RunMark.End)
            ElseIf before = RunMark.Single AndAlso after = RunMark.Start Then
                ' The lone point below takes over as Start of the merged run, and dropping the
                ' Start at value+1 lets that run's End close the whole range.
                Me.SetMark(value - 1, RunMark.Start)
                Me.RemoveMark(value + 1)
            ElseIf before = RunMark.End AndAlso after = RunMark.Single Then
                ' The lone point above becomes the End of the merged run, and the old End at
                ' value-1 is dropped so the Start below opens it.
                Me.SetMark(value + 1, RunMark.End)
                Me.RemoveMark(value - 1)
            ElseIf before = RunMark.End AndAlso after = RunMark.Start Then
                ' joins two runs
                Me.RemoveMark(value - 1)
                Me.RemoveMark(value + 1)
            Else
                ' Any other neighbour pair, such as a Start at value-1, contradicts value being
                ' absent.
                Throw New SetCorruptException()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the points start through start+length-1; length 1 is passed to Add and a length of 0 or
    ''' less changes nothing. First the marks near start are arranged so a Start at or before start
    ''' opens the new run, then every mark inside the range is removed, then the end is closed
    ''' against whatever lies at or past the last point. For example, with {3} and 7 to 9,
    ''' AddRange(4, 3) turns 3 into Start, finds 7 just past the last point 6 and removes it,
    ''' leaving the single run 3 to 9.
    ''' </summary>
    Friend Sub AddRange(start As Long, length As Long)
        If length = 1 Then
            Me.Add(start)
            Return
        End If

        If length > 1 Then
            Dim key As Long = 0
            Dim mark As RunMark = RunMark.None
            Dim last As Long = 0
            Trace.Assert(length > 1)

            ' A mark at start-1 means a run touches the new range from below, and that run is
            ' merged rather than a new Start being made.
            If Not Me.State.TryGetValue(start - 1, mark) Then
                mark = RunMark.None
            End If

            If mark = RunMark.Start Then
                ' The run beginning at start-1 already covers start; the only mark that can sit on
                ' start is its End when the run has two points, and removing it lets the run
                ' continue.
                Me.RemoveMark(start)
            ElseIf mark = RunMark.End Then
                ' Dropping the End just below start lets the run before it carry on into the new
                ' range.
                Me.RemoveMark(start - 1)
            ElseIf mark = RunMark.Single Then
                ' The lone point at start-1 becomes the Start of the merged run.
                Me.SetMark(start - 1, RunMark.Start)
            ElseIf mark = RunMark.None Then
                ' With nothing at start-1, the first mark at or above start tells whether start is
                ' in a gap, on a boundary or inside a run.
                If Not Me.State.TryGetNextKey(start, key, mark) Then
                    mark = RunMark.None
                End If

                If mark = RunMark.None Then
                    ' No marks at or above start, so start opens a new run.
                    Me.InsertMark(start, RunMark.Start)
                ElseIf key <> start OrElse mark <> RunMark.Start Then
                    If key = start AndAlso mark = RunMark.End Then
                        ' A run ends exactly at start; removing its End lets it continue across
                        ' the new range.
                        Me.RemoveMark(start)
                    ElseIf key = start AndAlso mark = RunMark.Single Then
                        ' The lone point at start becomes the Start of the widened run.
                        Me.SetMark(start, RunMark.Start)
                    ElseIf key > start AndAlso mark = RunMark.Start Then
                        ' The next mark above start opens a later run, so start lies in a gap and
                        ' opens a new run.
                        Me.InsertMark(start, RunMark.Start)
                    ElseIf key > start AndAlso mark = RunMark.Single Then
                        Me.InsertMark(start, RunMark.Start)
                    ElseIf key <= start OrElse mark <> RunMark.End Then
                        Throw New SetCorruptException()
                    End If
                End If
            End If

            ' Inclusive last point of the new range; for start 10 and length 5 it is 14.
            last = start + length - 1
            Do
                ' Each pass takes the lowest mark above start. When none is left, nothing lies
                ' above, so the new run simply ends at last.
                If Not Me.State.TryGetNextKey(start + 1, key, mark) Then
                    Me.InsertMark(last, RunMark.End)
                    Return
                End If
                ' The first mark at or past last decides how the run is closed; marks below it lie
                ' strictly inside the range and are swallowed.
                If key >= last Then
                    Exit Do
                End If
                ' everything inside the new range goes
                Me.RemoveMark(key)
            Loop

            ' A run starting at last is merged in, and its own End becomes the End of the combined
            ' run.
            If key = last AndAlso mark = RunMark.Start Then
                Me.RemoveMark(key)
            ElseIf key <> last OrElse mark <> RunMark.End Then
                If key = last AndAlso mark = RunMark.Single Then
                    ' The lone point at last becomes the End.
                    Me.SetMark(key, RunMark.End)
                ElseIf key = last + 1 AndAlso mark = RunMark.Start Then
                    ' A run starting right after last touches the range, so its Start is dropped
                    ' and its End closes the merged run.
                    Me.RemoveMark(last + 1)
                ElseIf key <> last + 1 OrElse mark <> RunMark.End Then
                    If key = last + 1 AndAlso mark = RunMark.Single Then
                        ' The lone point right after last is merged and becomes the End.
                        Me.SetMark(last + 1, RunMark.End)
                    ElseIf key > last AndAlso mark = RunMark.Start Then
                        ' The next run starts further up, leaving a gap, so the new run ends at
                        ' last.
                        Me.InsertMark(last, RunMark.End)
                    ElseIf key <= last OrElse mark <> RunMark.End Then
                        ' A lone point further up also leaves a gap and gets the same End at last.
                        If key > last AndAlso mark = RunMark.Single Then
                            Me.InsertMark(last, RunMark.End)
                        Else
                            Throw New SetCorruptException()
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes one point by retagging the boundaries around it; a point not in the set is left as
    ''' it is.
    ''' </summary>
    Friend Sub Remove(value As Long)
        Dim mark As RunMark = RunMark.None
        Dim before As RunMark = RunMark.None
        Dim after As RunMark = RunMark.None

        If Me.Contains(value) Then
            If Not Me.State.TryGetValue(value, mark) Then
                mark = RunMark.None
            End If
            If Not Me.State.TryGetValue(value - 1, before) Then
                before = RunMark.None
            End If
            If Not Me.State.TryGetValue(value + 1, after) Then
                after = RunMark.None
            End If

            ' A lone point removes its whole run.
            If mark = RunMark.Single Then
                Me.RemoveMark(value)
            ElseIf mark = RunMark.Start AndAlso after = RunMark.None Then
                ' A run of three or more points loses its first point, so its Start moves up by
                ' one.
                Me.RemoveMark(value)
                Me.InsertMark(value + 1, RunMark.Start)
            ElseIf mark = RunMark.Start AndAlso after = RunMark.End Then
                ' A two-point run loses its first point, leaving its second as a lone point.
                Me.RemoveMark(value)
                Me.SetMark(value + 1, RunMark.Single)
            ElseIf mark = RunMark.End AndAlso before = RunMark.None Then
                Me.RemoveMark(value)
                ' A run of three or more points loses its last point, so its End moves down by
                ' one.
                Me.InsertMark(value - 1, RunMark.End)
            ElseIf mark = RunMark.End AndAlso before = RunMark.Start Then
                Me.RemoveMark(value)
                ' A two-point run loses its last point, leaving its first as a lone point.
                Me.SetMark(value - 1, RunMark.Single)
            ElseIf mark = RunMark.None AndAlso before = RunMark.None AndAlso after = RunMark.None Then
                ' splits a run in two
                Me.InsertMark(value - 1, RunMark.End)
                ' An interior point with interior neighbours splits its run, and the new Start
                ' adds one to the run count.
                Me.InsertMark(value + 1, RunMark.Start)
            ElseIf mark = RunMark.None AndAlso before = RunMark.Start AndAlso after = RunMark.None Then
                ' The point below was the run's Start and is now alone; the rest of the run
                ' restarts at value+1.
                Me.SetMark(value - 1, RunMark.Single)
                Me.InsertMark(value + 1, RunMark.Start)
            ElseIf mark = RunMark.None AndAlso before = RunMark.None AndAlso after = RunMark.End Then
                ' The point above was the run's End and is now alone; the lower part of the run
                ' now ends at value-1.
                Me.SetMark(value + 1, RunMark.Single)
                Me.InsertMark(value - 1, RunMark.End)
            ElseIf mark = RunMark.None AndAlso before = RunMark.Start AndAlso after = RunMark.End Then
                ' A three-point run loses its middle, leaving two lone points; for 4 to 6,
                ' removing 5 leaves {4} and {6}.
                Me.SetMark(value - 1, RunMark.Single)
                Me.SetMark(value + 1, RunMark.Single)
            Else
                ' Any other combination is a pattern the representation cannot hold.
                Throw New SetCorruptException()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the points start through start+length-1; length 1 goes to Remove and a length of 0
    ''' or less changes nothing. When no mark lies at or above start there is nothing to remove. For
    ''' example, removing 3 through 6 from 0 to 9 puts an End at 2 for the part below and a Start at
    ''' 7 for the part above.
    ''' </summary>
    Friend Sub RemoveRange(start As Long, length As Long)
        If length = 1 Then
            Me.Remove(start)
            Return
        End If

        If length > 1 Then
            Dim key As Long = 0
            Dim mark As RunMark = RunMark.None
            Dim before As RunMark = RunMark.None
            Dim last As Long = 0
            Trace.Assert(length > 1)

            If Me.State.TryGetNextKey(start, key, mark) Then
                ' The Start of a run at start is dropped; the loop then deals with that run's End.
                If key = start AndAlso mark = RunMark.Start Then
                    Me.RemoveMark(start)
                ElseIf key = start AndAlso mark = RunMark.End Then
                    ' A run ends exactly at start, and Remove trims it to end at start-1 or leaves
                    ' a lone point.
                    Me.Remove(start)
                ElseIf key = start AndAlso mark = RunMark.Single Then
                    Me.RemoveMark(start)
                ElseIf key <= start OrElse mark <> RunMark.Start Then
                    If key <= start OrElse mark <> RunMark.Single Then
                        If key > start AndAlso mark = RunMark.End Then
                            ' the range begins inside a run
                            If Not Me.State.TryGetValue(start - 1, before) Then
                                before = RunMark.None
                            End If
                            ' No mark at start-1 means it was interior and now ends the lower
                            ' part; a Start there leaves the lower part as one point.
                            If before = RunMark.None Then
                                Me.InsertMark(start - 1, RunMark.End)
                            ElseIf before = RunMark.Start Then
                                Me.SetMark(start - 1, RunMark.Single)
                            Else
                                Throw New SetCorruptException()
                            End If
                        Else
                            Throw New SetCorruptException()
                        End If
                    End If
                End If

                ' Inclusive last point of the removed range.
                last = start + length - 1
                ' Each pass finds the lowest remaining mark above start; marks dealt with earlier
                ' were removed or lie below start.
                Do While Me.State.TryGetNextKey(start + 1, key, mark)
                    ' Marks strictly inside the range go; the runs they bounded either vanish or
                    ' are cut by the boundary steps.
                    If key < last Then
                        Me.RemoveMark(key)
                    Else
                        ' A run ending at last ends with the range, and its Start was removed
                        ' earlier or cut to start-1.
                        If key = last AndAlso mark = RunMark.End Then
                            Me.RemoveMark(last)
                            Exit Do
                        End If
                        If key = last AndAlso mark = RunMark.Single Then
                            Me.RemoveMark(last)
                            Exit Do
                        End If
                        ' A run beginning at last loses only that point, and Remove moves its
                        ' Start to last+1 or leaves a lone point.
                        If key = last AndAlso mark = RunMark.Start Then
                            Me.Remove(last)
                            Exit Do
                        End If
                        ' A mark past last that opens a run means last is in a gap, so nothing
                        ' above needs cutting.
                        If key > last AndAlso mark = RunMark.Start OrElse key > last AndAlso mark = RunMark.Single Then
                            Exit Do
                        End If
                        ' The run's Start lay inside the range, so only last+1 survives and
                        ' becomes a lone point.
                        If key = last + 1 AndAlso mark = RunMark.End Then
                            Me.SetMark(last + 1, RunMark.Single)
                            Exit Do
                        End If
                        ' An End further above means the range ended inside a run, which resumes
                        ' at last+1.
                        If key > last + 1 AndAlso mark = RunMark.End Then
                            ' the range ends inside a run
                            Me.InsertMark(last + 1, RunMark.Start)
                            Exit Do
                        End If
                        ' Any other pattern is corrupt.
                        Throw New SetCorruptException()
                    End If
                Loop
            End If
        End If
    End Sub

    Friend Function IsEmpty() As Boolean
        ' Emptiness is judged from the map itself rather than from the run counter.
        Return Me.State.GetCount() = 0
    End Function

    ''' <summary>
    ''' Returns the number of elements in the set. The total is cached until the set changes.
    ''' </summary>
    Public Function GetElementCount() As Long
        ' Sums the lengths of all runs by walking the marks in key order and caches the total
        ' until the next change. For marks 3 Single, 5 Start and 8 End the total is 1 + (8 - 5 +
        ' 1) = 5.
        Dim key As Long = 0
        Dim mark As RunMark = RunMark.None

        If Me.CachedLength >= 0 Then
            Return Me.CachedLength
        ElseIf Me.State.GetCount() = 0 Then
            Return 0
        Else
            ' The cache is reset before summing so the runs are added to 0.
            Me.CachedLength = 0
            If Not Me.State.TryGetFirst(key, mark) Then
                Throw New SetCorruptException()
            End If
            Do
                If mark = RunMark.Single Then
                    Me.CachedLength += 1
                ElseIf mark = RunMark.Start Then
                    Dim first As Long = key
                    ' Each Start is followed by its run's End, so the next mark above the Start
                    ' gives the run's last point.
                    If Not Me.State.TryGetNextKey(key + 1, key, mark) Then
                        Throw New SetCorruptException()
                    End If
                    Dim lastKey As Long = key
                    Trace.Assert(mark = RunMark.End)
                    Me.CachedLength += lastKey - first + 1
                End If
            Loop While Me.State.TryGetNextKey(key + 1, key, mark)
            Return Me.CachedLength
        End If
    End Function

    ''' <summary>
    ''' The first mark at or above value decides membership. With the run 2 to 9, Contains(5) finds
    ''' End 9 and returns True; with the next run starting at 12, Contains(10) finds Start 12 and
    ''' returns False.
    ''' </summary>
    Friend Function Contains(value As Long) As Boolean
        Dim key As Long = 0
        Dim mark As RunMark = RunMark.None

        If Not Me.State.TryGetNextKey(value, key, mark) Then
            Return False
        ElseIf value = key Then
            ' Any mark sits on a member point, whatever its kind.
            Return True
        ElseIf mark = RunMark.End Then
            ' inside a run that ends above this point
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tells whether every point from start to start+length-1 is in the set; an empty set or a
    ''' length of 0 or less gives False, and length 1 goes to Contains.
    ''' </summary>
    Friend Function ContainsRange(start As Long, length As Long) As Boolean
        Dim last As Long
        Dim key As Long = 0
        Dim mark As RunMark = RunMark.None
        Dim endKey As Long = 0
        Dim endMark As RunMark = RunMark.None

        If Me.IsEmpty() Then
            Return False
        ElseIf length <= 0 Then
            Return False
        ElseIf length = 1 Then
            Return Me.Contains(start)
        Else
            last = start + length - 1
            If Not Me.State.TryGetNextKey(start, key, mark) Then
                Return False
            End If
            Select Case mark
                Case RunMark.Start
                    ' A Start above start means start itself lies in a gap.
                    If key > start Then
                        Return False
                    ElseIf key = start Then
                        ' When start begins a run, the range fits exactly when that run's End
                        ' reaches last.
                        If Not Me.State.TryGetNextKey(key + 1, endKey, endMark) Then
                            Throw New SetCorruptException()
                        End If
                        Trace.Assert(endMark = RunMark.End)
                        Return endKey >= last
                    Else
                        ' TryGetNextKey never returns a key below its argument, so a lower key
                        ' means the map is inconsistent.
                        Throw New SetCorruptException()
                    End If
                Case RunMark.Single
                    ' A Single is either start as a lone point, too short for a range of two or
                    ' more, or a later point with start in a gap.
                    Return False
                Case RunMark.End
                    ' start lies inside the run ending at key, so the range fits when key reaches
                    ' last; for the run 2 to 9, ContainsRange(4, 5) has last 8 and returns True.
                    Return key >= last
                Case Else
                    Throw New SetCorruptException()
            End Select
        End If
    End Function

    ''' <summary>
    ''' Returns the whole run holding value, or Nothing when value is not in the set, using the mark
    ''' at or below value and, when needed, the run's other boundary.
    ''' </summary>
    Friend Function GetIntervalContaining(value As Long) As Interval
        Dim otherKey As Long = 0
        Dim key As Long = 0
        Dim otherMark As RunMark = RunMark.None
        Dim mark As RunMark = RunMark.None

        If Me.GetRangeCount() = 0 Then
            Return Nothing
        ElseIf Me.State.TryGetPreviousKey(value, key, mark) Then
            If key = value Then
                ' When value is itself a boundary, the run is rebuilt from the matching boundary
                ' on the other side.
                Select Case mark
                    Case RunMark.Single
                        Return New Interval(value, 1)
                    Case RunMark.Start
                        If Not Me.State.TryGetNextKey(value + 1, otherKey, otherMark) Then
                            Throw New SetCorruptException()
                        End If
                        Trace.Assert(otherMark = RunMark.End)
                        Return New Interval(value, otherKey - value + 1)
                    Case RunMark.End
                        ' The Start is searched for downward from value-1 so the End at value is
                        ' not found again.
                        If Not Me.State.TryGetPreviousKey(value - 1, otherKey, otherMark) Then
                            Throw New SetCorruptException()
                        End If
                        Trace.Assert(otherMark = RunMark.Start)
                        Return New Interval(otherKey, value - otherKey + 1)
                    Case Else
                        Throw New SetCorruptException()
                End Select
            End If

            ' A mark strictly below value encloses it only when that mark is a Start; an End or
            ' Single below means value is in a gap. With the run 10 to 20, value 15 finds Start 10
            ' and the End at 20, giving length 11.
            If mark = RunMark.Start Then
                If Not Me.State.TryGetNextKey(value, otherKey, otherMark) Then
                    Throw New SetCorruptException()
                End If
                Trace.Assert(otherMark = RunMark.End)
                Return New Interval(key, otherKey - key + 1)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Friend Function ToList() As List(Of Interval)
        ' Capacity is the run count, which is also the number of intervals the enumeration yields
        ' in ascending order.
        Dim result As New List(Of Interval)(Me.GetRangeCount())
        For Each item As Interval In Me
            result.Add(item)
        Next
        Return result
    End Function

    Friend Function PopMin() As Long
        Dim key As Long = 0
        Dim mark As RunMark = RunMark.None
        ' The first key is the lowest point; an empty set has no first key and throws
        ' SetCorruptException.
        If Not Me.State.TryGetFirst(key, mark) Then
            Throw New SetCorruptException()
        End If
        ' Remove shrinks the first run from below or deletes it when it was a lone point.
        Me.Remove(key)
        Return key
    End Function

    ''' <summary>
    ''' Reads the first run and then removes it whole; returns False and leaves start and length
    ''' unchanged when the set is empty.
    ''' </summary>
    Private Function TryTakeFirstRange(ByRef start As Long, ByRef length As Long) As Boolean
        If Not Me.TryGetFirstRange(start, length) Then
            Return False
        Else
            Me.RemoveRange(start, length)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Gives the lowest run without changing the set; start and length are left unchanged when it
    ''' returns False.
    ''' </summary>
    Friend Function TryGetFirstRange(ByRef start As Long, ByRef length As Long) As Boolean
        Dim key As Long = 0
        Dim mark As RunMark = RunMark.None

        If Me.GetRangeCount() = 0 Then
            Return False
        Else
            If Not Me.State.TryGetFirst(key, mark) Then
                Throw New SetCorruptException()
            End If
            If mark = RunMark.Single Then
                start = key
                length = 1
            ElseIf mark = RunMark.Start Then
                start = key
                ' The first mark is a Start, so the second mark in order is that run's End.
                If Not Me.State.TryGetSecond(key, mark) Then
                    Throw New SetCorruptException()
                End If
                Trace.Assert(mark = RunMark.End)
                length = key - start + 1
            Else
                ' An End as the first mark means its Start is missing.
                Throw New SetCorruptException()
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the first point at or above the given one that is not in the set.
    ''' </summary>
    Friend Function GetNextAbsent(value As Long) As Long
        ' For example, with the run 4 to 7, GetNextAbsent(5) finds End 7 and returns 8, while
        ' GetNextAbsent(2) finds Start 4 above it and returns 2.
        Dim key As Long = 0
        Dim mark As RunMark = RunMark.None

        If Me.IsEmpty() Then
            Return value
        End If

        ' No mark at or above value means value lies past every run.
        If Not Me.State.TryGetNextKey(value, key, mark) Then
            mark = RunMark.None
        End If

        If mark = RunMark.None Then
            Return value
        ElseIf key = value AndAlso mark = RunMark.Start Then
            ' value opens a run, so the first absent point is just past that run's End.
            If Not Me.State.TryGetNextKey(key + 1, key, mark) Then
                Throw New SetCorruptException()
            End If
            Trace.Assert(mark = RunMark.End)
            Return key + 1
        ElseIf key = value AndAlso mark = RunMark.End Then
            ' value is a run's last point; the next point is absent because runs never touch.
            Return value + 1
        ElseIf key = value AndAlso mark = RunMark.Single Then
            ' A lone point is followed by an absent point for the same reason.
            Return value + 1
        ElseIf key > value AndAlso mark = RunMark.Start Then
            ' A run starts above value, so value is in a gap and absent.
            Return value
        ElseIf key > value AndAlso mark = RunMark.End Then
            ' value lies inside a run whose End is key.
            Return key + 1
        ElseIf key > value AndAlso mark = RunMark.Single Then
            Return value
        Else
            Throw New SetCorruptException()
        End If
    End Function

    ''' <summary>
    ''' Returns the map's last key, which is the highest point in the set, or 0 for an empty set;
    ''' callers must check IsEmpty to tell an empty set from one whose highest point is 0.
    ''' </summary>
    Friend Function GetMin() As Long
        Dim key As Long = 0
        Dim mark As RunMark = RunMark.None

        If Me.IsEmpty() Then
            Return 0
        Else
            If Not Me.State.TryGetLast(key, mark) Then
                Throw New SetCorruptException()
            End If
            Return key
        End If
    End Function

    ''' <summary>
    ''' Returns the map's first key, which is the lowest point in the set, or 0 for an empty set.
    ''' </summary>
    Friend Function GetMax() As Long
        Dim key As Long = 0
        Dim mark As RunMark = RunMark.None

        If Me.IsEmpty() Then
            Return 0
        Else
            If Not Me.State.TryGetFirst(key, mark) Then
                Throw New SetCorruptException()
            End If
            Return key
        End If
    End Function

    Friend Sub ExceptWith(other As IntervalSet)
        ' Removes each run of other; runs of this set are trimmed, split or deleted where they
        ' overlap.
        For Each item As Interval In other
            Me.RemoveRange(item.Start(), item.Length)
        Next
    End Sub

    Friend Sub UnionWith(other As IntervalSet)
        ' Adds each run of other; runs that overlap or touch merge through AddRange.
        For Each item As Interval In other
            Me.AddRange(item.Start(), item.Length)
        Next
    End Sub

    ''' <summary>
    ''' Counts the elements of the set that fall within the given range.
    ''' </summary>
    Friend Function CountInRange(start As Long, length As Long) As Long
        ' Walks the marks from start upward and stops at the first mark past the range. With the
        ' run 1 to 3, CountInRange(0, 5) sets runStart at 1, adds 3 at End 3 and finds no more
        ' marks, returning 3.
        Dim key As Long = 0
        Dim mark As RunMark = RunMark.None
        Dim total As Long
        Dim last As Long
        Dim runStart As Long
        Dim position As Long

        ' A negative length is rejected by the assertion, and length 0 returns 0 before the set is
        ' read.
        Trace.Assert(length >= 0)

        If length = 0 Then
            Return 0
        ElseIf Me.IsEmpty() Then
            Return 0
        Else
            last = start + length - 1
            total = 0
            ' runStart begins at start so that, when start lies inside a run, the first End found
            ' counts only from start.
            runStart = start
            position = start
            Do While Me.State.TryGetNextKey(position, key, mark)
                ' key equals position on the first pass when start is itself a mark, and later for
                ' the End of a two-point run, because such an End sits just past its Start.
                If key = position Then
                    Select Case mark
                        Case RunMark.Single
                            If key > last Then
                                Exit Do
                            End If
                            total += 1
                        Case RunMark.Start
                            If key > last Then
                                Exit Do
                            End If
                            ' The run opened at position is counted from here when its End is
                            ' reached.
                            runStart = position
                        Case RunMark.End
                            If key <= last Then
                                total += key - runStart + 1
                            Else
                                ' The run passes last, so only the points up to last count; with
                                ' the run 2 to 3, CountInRange(2, 1) adds 2 - 2 + 1 = 1.
                                total += last - runStart + 1
                                Exit Do
                            End If
                        Case Else
                            Throw New SetCorruptException()
                    End Select
                ElseIf key > position Then
                    Select Case mark
                        Case RunMark.Single
                            If key > last Then
                                Exit Do
                            End If
                            total += 1
                        Case RunMark.Start
                            ' A Start below last opens a run to be counted at its End; a Start
                            ' exactly at last adds just that one point, since its run continues
                            ' past the range.
                            If key < last Then
                                runStart = key
                            ElseIf key = last Then
                                total += 1
                                Exit Do
                            Else
                                Exit Do
                            End If
                        Case RunMark.End
                            If key <= last Then
                                total += key - runStart + 1
                            Else
                                total += last - runStart + 1
                                Exit Do
                            End If
                        Case Else
                            Throw New SetCorruptException()
                    End Select
                Else
                    Throw New SetCorruptException()
                End If
                ' Moves past the mark just handled so the next search finds the following mark.
                position = key + 1
            Loop
            Return total
        End If
    End Function

    ''' <summary>
    ''' Moves value down to the nearest point whose residue modulo stride equals offset's, but not
    ''' below offset. For value 13, offset 2 and stride 4, remainder is 15 Mod 4 = 3 and the result
    ''' is 10; for value 1 the result -2 is below offset, so 2 is returned.
    ''' </summary>
    Private Shared Function AlignDown(value As Long, offset As Long, stride As Long) As Long
        Dim remainder As Long
        Dim result As Long

        ' Equal residues mean value is already on the grid.
        If value Mod stride = offset Mod stride Then
            Return value
        End If
        remainder = (value + stride - offset) Mod stride
        result = value - remainder
        If result < offset Then
            result = offset
        End If
        Return result
    End Function

    ''' <summary>
    ''' Moves value up to the nearest point at or above it whose residue modulo stride equals
    ''' offset's. For value 13, offset 2 and stride 4, remainder is 3 and the result is 13 + 4 - 3 =
    ''' 14.
    ''' </summary>
    Private Shared Function AlignUp(value As Long, offset As Long, stride As Long) As Long
        Dim normalizedValue As Long = value
        Dim normalizedOffset As Long = offset
        Dim remainder As Long
        Dim result As Long

        ' Mod in Visual Basic keeps the sign of the dividend, so negative numbers are shifted up
        ' by whole strides before residues are compared; -3 with stride 4 becomes 1. The shifted
        ' values are used only for that comparison.
        If normalizedOffset < 0 Then
            normalizedOffset += ((0 - normalizedOffset) \ stride + 1) * stride
        End If
        If normalizedValue < 0 Then
            normalizedValue += ((0 - normalizedValue) \ stride + 1) * stride
        End If
        If normalizedValue Mod stride = normalizedOffset Mod stride Then
            Return value
        End If
        ' The remainder is taken from the raw value and offset, as AlignDown does.
        remainder = (value + stride - offset) Mod stride
        result = value + stride - remainder
        Trace.Assert(result Mod stride = offset Mod stride)
        Trace.Assert(result >= value)
        Return result
    End Function

    ''' <summary>
    ''' Widens every run outwards to the stride grid given by offset and stride.
    ''' </summary>
    Friend Sub AlignToStride(offset As Long, stride As Long)
        ' Widens each run so that its first point and the point past its end fall on the grid. The
        ' widened runs are built in a separate set and copied back after Clear, so this set is not
        ' changed while it is being enumerated; runs that meet after widening merge. With offset 0
        ' and stride 4, the run 5 to 9 becomes 4 to 11.
        Dim aligned As New IntervalSet()
        Dim first As Long
        Dim last As Long

        For Each item As Interval In Me
            first = AlignDown(item.Start(), offset, stride)
            ' End + 1 is the first point past the run, so the widened range keeps its last point.
            last = AlignUp(item.[End]() + 1, offset, stride)
            aligned.AddRange(first, last - first)
        Next

        Me.Clear()
        Me.UnionWith(aligned)

        For Each item As Interval In Me
            ' The assertion compares Start Mod stride directly with offset, so it expects offset
            ' to lie from 0 up to stride - 1.
            Trace.Assert(item.Start() Mod stride = offset)
            Trace.Assert(item.Length Mod stride = 0)
        Next
    End Sub

    ''' <summary>
    ''' Shrinks every run inwards to the stride grid given by offset and stride.
    ''' </summary>
    Friend Sub AlignRangesToStride(offset As Long, stride As Long)
        ' Narrows each run so its first point and the point past its end fall on the grid, and
        ' drops runs too short to hold a whole grid step. With offset 0 and stride 4, the run 5 to
        ' 17 becomes 8 to 15, while 5 to 9 aligns to 8 and 8 and is dropped.
        Dim first As Long
        Dim aligned As New IntervalSet()
        Dim last As Long

        For Each item As Interval In Me
            first = AlignUp(item.Start(), offset, stride)
            last = AlignDown(item.[End]() + 1, offset, stride)
            ' A run with no whole grid step inside it gives first equal to or above last and is
            ' left out.
            If first < last Then
                aligned.AddRange(first, last - first)
            End If
        Next

        Me.Clear()
        Me.UnionWith(aligned)

        For Each item As Interval In Me
            Trace.Assert(item.Start() Mod stride = offset)
            Trace.Assert(item.Length Mod stride = 0)
        Next
    End Sub

    Friend Sub Clear()
        Me.State.Clear()
        Me.IntervalCount = 0
        ' An empty set's total is known, so the cache is set to 0 rather than marked unknown.
        Me.CachedLength = 0
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Interval) Implements IEnumerable(Of Interval).GetEnumerator
        ' Each call makes a fresh enumerator over the live map, starting before the lowest run.
        Return New IntervalEnumerator(Me)
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New IntervalEnumerator(Me)
    End Function

    Friend Sub Serialize()
        ' Writes one record to the shared BinaryIo stream: a fixed 32-bit marker, the current
        ' sequence number, the run count, then each run's start and length. Every number is
        ' written a byte at a time, lowest byte first, through the shared buffer.
        Dim magic As UInteger = &HABCDEF00UI
        Dim sequence As Integer
        Dim value As Long
        Dim written As Long

        BinaryIo.Buffer(0) = CByte(magic And &HFFUI)
        BinaryIo.Buffer(1) = CByte((magic >> 8) And &HFFUI)
        BinaryIo.Buffer(2) = CByte((magic >> 16) And &HFFUI)
        BinaryIo.Buffer(3) = CByte((magic >> 24) And &HFFUI)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)

        sequence = BinaryIo.Sequence
        BinaryIo.Buffer(0) = CByte(sequence And 255)
        BinaryIo.Buffer(1) = CByte((sequence >> 8) And 255)
        BinaryIo.Buffer(2) = CByte((sequence >> 16) And 255)
        BinaryIo.Buffer(3) = CByte((sequence >> 24) And 255)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 4)
        ' Writer and reader each advance BinaryIo.Sequence after a record, wrapping 65535 to 0. Records
        ' must therefore be read back in the same order they were written.
        BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535

        ' The run count is widened to a Long so it takes 8 bytes, like the values that follow.
        value = Me.GetRangeCount()
        BinaryIo.Buffer(0) = CByte(value And 255L)
        BinaryIo.Buffer(1) = CByte((value >> 8) And 255L)
        BinaryIo.Buffer(2) = CByte((value >> 16) And 255L)
        BinaryIo.Buffer(3) = CByte((value >> 24) And 255L)
        BinaryIo.Buffer(4) = CByte((value >> 32) And 255L)
        BinaryIo.Buffer(5) = CByte((value >> 40) And 255L)
        BinaryIo.Buffer(6) = CByte((value >> 48) And 255L)
        BinaryIo.Buffer(7) = CByte((value >> 56) And 255L)
        BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

        written = 0
        ' Runs are written in ascending order, each as start then length.
        For Each item As Interval In Me
            written += 1

            value = item.Start()
            BinaryIo.Buffer(0) = CByte(value And 255L)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((value >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((value >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((value >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)

            value = item.Length
            BinaryIo.Buffer(0) = CByte(value And 255L)
            BinaryIo.Buffer(1) = CByte((value >> 8) And 255L)
            BinaryIo.Buffer(2) = CByte((value >> 16) And 255L)
            BinaryIo.Buffer(3) = CByte((value >> 24) And 255L)
            BinaryIo.Buffer(4) = CByte((value >> 32) And 255L)
            BinaryIo.Buffer(5) = CByte((value >> 40) And 255L)
            BinaryIo.Buffer(6) = CByte((value >> 48) And 255L)
            BinaryIo.Buffer(7) = CByte((value >> 56) And 255L)
            BinaryIo.Output.Write(BinaryIo.Buffer, 0, 8)
        Next

        ' Checks that the enumeration yielded exactly the counted runs, matching the count already
        ' written.
        Trace.Assert(written = Me.GetRangeCount())
    End Sub

    Friend Sub Deserialize()
        ' Clearing first makes the loaded runs replace the current contents instead of adding to
        ' them.
        Me.Clear()

        Dim magic As UInteger = &HABCDEF00UI
        Dim readMagic As UInteger
        Dim readSequence As Integer
        Dim count As Long
        Dim start As Long
        Dim length As Long

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        ' The marker and sequence are read back with BitConverter from the same 4-byte slots the
        ' writer filled.
        readMagic = BitConverter.ToUInt32(BinaryIo.Buffer, 0)
        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 4)
        readSequence = BitConverter.ToInt32(BinaryIo.Buffer, 0)
        ' A wrong marker or a sequence number other than the one expected means this record is not
        ' the next one written, and loading stops before the set changes further.
        If Not (readMagic = magic) Or Not (readSequence = BinaryIo.Sequence) Then
            Throw New InvalidOperationException(StringResolver.Lookup(-2108130956))
        End If
        BinaryIo.Sequence = (BinaryIo.Sequence + 1) And 65535

        BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
        count = BitConverter.ToInt64(BinaryIo.Buffer, 0)
        ' Each stored run is re-added through AddRange; a stored count of 0 reads no runs and
        ' leaves the set empty.
        For i As Long = 0 To count - 1
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            start = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            BinaryIo.ReadExact(BinaryIo.Buffer, 0, 8)
            length = BitConverter.ToInt64(BinaryIo.Buffer, 0)
            Me.AddRange(start, length)
        Next
    End Sub

    ''' <summary>
    ''' Thrown whenever the marks around an operation form a pattern that disjoint, non-touching
    ''' runs cannot produce.
    ''' </summary>
    Friend NotInheritable Class SetCorruptException
        Inherits Exception

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Turns the ordered marks of the owner's map into Interval values, one per run.
    ''' </summary>
    Friend NotInheritable Class IntervalEnumerator
        Implements IEnumerator(Of Interval)

        Private _current As Interval
        Private ReadOnly _inner As AvlMap(Of RunMark).AvlMapEnumerator

        Friend Sub New(owner As IntervalSet)
            _current = Nothing
            ' The map's enumerator is cast to its concrete type so its Current key and value can
            ' be read directly.
            _inner = DirectCast(owner.State.GetEnumerator(), AvlMap(Of RunMark).AvlMapEnumerator)
        End Sub

        Public ReadOnly Property Current As Interval Implements IEnumerator(Of Interval).Current
            Get
                Return _current
            End Get
        End Property

        Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
            Get
                Return _current
            End Get
        End Property

        Public Sub Reset() Implements IEnumerator.Reset
            ' Restarts the inner walk, so the next MoveNext yields the lowest run again.
            _inner.Reset()
            _current = Nothing
        End Sub

        ''' <summary>
        ''' Reads one mark; a Start consumes the next mark as its End, so each call yields exactly
        ''' one run and no End is left for the next call.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            If Not _inner.MoveNext() Then
                _current = Nothing
                Return False
            End If

            Dim key As Long = _inner.Current.Key
            Dim mark As RunMark = _inner.Current.Value

            If mark = RunMark.Start Then
                ' a run is its start mark followed by its end mark
                If Not _inner.MoveNext() Then
                    Throw New SetCorruptException()
                End If
                ' The run spans from the Start key to the End key, both inclusive.
                _current = New Interval(key, _inner.Current.Key - key + 1)
            ElseIf mark = RunMark.Single Then
                _current = New Interval(key, 1)
            Else
                ' An End reached here has no Start before it.
                Throw New SetCorruptException()
            End If
            Return True
        End Function

        Protected Sub DisposeCore(disposing As Boolean)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            DisposeCore(True)
            ' There is nothing of its own to release; finalization is suppressed since no
            ' finalizer work is needed.
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Compares an IntervalSet against a Boolean array model under a random generator with a fixed
    ''' seed, so every run uses the same sequence of positions.
    ''' </summary>
    Friend NotInheritable Class IntervalSetTests

        Private Shared ReadOnly Rng As New Random(1)

        ''' <summary>
        ''' Checks the map's search first, then a few fixed cases, then randomized Add, AddRange,
        ''' Remove and RemoveRange sequences, each compared point by point against the model array
        ''' of size flags.
        ''' </summary>
        Private Shared Sub RunChecks(size As Long, iterations As Integer)
            Dim map As New AvlMap(Of Long)()
            map.Add(1, 1)
            map.Add(3, 3)
            map.Add(5, 5)

            Dim foundKey As Long = 0
            Dim foundValue As Long = 0
            Dim rangeStart As Long = 0
            Dim rangeLength As Long = 0

            ' TryGetNextKey must return the smallest key at or above its argument, including an
            ' exact match; every query in IntervalSet relies on this.
            Trace.Assert(map.TryGetNextKey(0, foundKey, foundValue))
            Trace.Assert(foundKey = 1)
            Trace.Assert(map.TryGetNextKey(1, foundKey, foundValue))
            Trace.Assert(foundKey = 1)
            Trace.Assert(map.TryGetNextKey(2, foundKey, foundValue))
            Trace.Assert(foundKey = 3)
            Trace.Assert(map.TryGetNextKey(3, foundKey, foundValue))
            Trace.Assert(foundKey = 3)
            Trace.Assert(map.TryGetNextKey(4, foundKey, foundValue))
            Trace.Assert(foundKey = 5)
            Trace.Assert(map.TryGetNextKey(5, foundKey, foundValue))
            Trace.Assert(foundKey = 5)

            ' Adding 0 through 9 one at a time must merge into one run, which the following range
            ' removals then trim at both ends.
            Dim target As New IntervalSet()
            For i As Long = 0 To 9
                target.Add(i)
            Next
            target.RemoveRange(0, 2)
            Trace.Assert(Not target.Contains(0))
            Trace.Assert(Not target.Contains(1))
            Trace.Assert(target.Contains(2))
            target.RemoveRange(8, 2)
            Trace.Assert(target.Contains(7))
            Trace.Assert(Not target.Contains(8))
            Trace.Assert(Not target.Contains(9))

            target.Clear()
            target.AddRange(1, 1)
            Trace.Assert(target.GetElementCount() = 1)
            target.AddRange(2, 1)
            Trace.Assert(target.GetElementCount() = 2)
            target.RemoveRange(0, 10)
            Trace.Assert(target.GetElementCount() = 0)

            target.Clear()
            target.AddRange(1, 3)
            Trace.Assert(target.CountInRange(0, 5) = 3)

            target.Clear()
            target.AddRange(2, 2)
            Trace.Assert(target.CountInRange(2, 1) = 1)

            ' bits is the model: bits(i) is True exactly when i should be in the set.
            Dim bits(CInt(size - 1)) As Boolean

            ' pairs of points
            target.Clear()
            For i As Integer = 0 To iterations - 1
                ' Positions go up to size-2 so that position+1 stays inside the array.
                Dim position As Long = Rng.Next(CInt(size - 1))
                target.AddRange(position, 2)
                bits(CInt(position)) = True
                bits(CInt(position + 1)) = True
                ' The run count is compared after every step, so a wrong merge is caught where it
                ' happens.
                Trace.Assert(target.GetRangeCount() = CountRuns(bits))
            Next
            For i As Integer = 0 To bits.Length - 1
                Trace.Assert(bits(i) = target.Contains(i))
            Next

            ' single points
            Array.Clear(bits, 0, bits.Length)
            target.Clear()
            For i As Integer = 0 To iterations - 1
                Dim position As Long = Rng.Next(CInt(size))
                bits(CInt(position)) = True
                target.Add(position)
                Trace.Assert(target.GetRangeCount() = CountRuns(bits))
            Next
            For i As Integer = 0 To bits.Length - 1
                Trace.Assert(bits(i) = target.Contains(i))
            Next

            ' single holes in a full set
            target.Clear()
            ' Starts from one run covering the whole array and punches holes into it.
            target.AddRange(0, bits.Length)
            For i As Integer = 0 To bits.Length - 1
                bits(i) = True
            Next
            For i As Integer = 0 To iterations - 1
                Dim position As Long = Rng.Next(CInt(size))
                bits(CInt(position)) = False
                target.Remove(position)
                Trace.Assert(target.GetRangeCount() = CountRuns(bits))
            Next
            For i As Integer = 0 To bits.Length - 1
                Trace.Assert(bits(i) = target.Contains(i))
            Next

            ' double holes in a full set
            target.AddRange(0, bits.Length)
            ' The set was refilled without Clear; AddRange over the whole array merges all
            ' remaining runs back into one.
            For i As Integer = 0 To bits.Length - 1
                bits(i) = True
            Next
            For i As Integer = 0 To iterations - 1
                Dim position As Long = Rng.Next(CInt(size - 1))
                bits(CInt(position + 0)) = False
                bits(CInt(position + 1)) = False
                target.RemoveRange(position, 2)
                Trace.Assert(target.GetRangeCount() = CountRuns(bits))
            Next
            For i As Integer = 0 To bits.Length - 1
                Trace.Assert(bits(i) = target.Contains(i))
            Next

            FillRandom(size, iterations, bits, target)

            Dim expected As New List(Of Interval)()
            Dim seen(CInt(size - 1)) As Boolean
            ' Every point of every run must map back to that same run through
            ' GetIntervalContaining, and seen must cover exactly the model's points.
            For Each item As Interval In target
                expected.Add(item)
                For j As Integer = 0 To CInt(item.Length - 1)
                    Dim position As Long = item.Start() + j
                    seen(CInt(position)) = True
                    Dim found As Interval = target.GetIntervalContaining(position)
                    Trace.Assert(found.Start() = item.Start())
                    Trace.Assert(found.Length = item.Length)
                Next
            Next
            For i As Integer = 0 To bits.Length - 1
                Trace.Assert(seen(i) = bits(i))
            Next

            ' Copies are built through UnionWith and must enumerate the same runs in the same
            ' order as the source.
            Dim copy As New IntervalSet()
            copy.UnionWith(target)
            Dim secondCopy As New IntervalSet()
            secondCopy.Clear()
            secondCopy.UnionWith(copy)

            Dim firstList As New List(Of Interval)()
            Dim secondList As New List(Of Interval)()
            For Each item As Interval In copy
                firstList.Add(item)
                secondList.Add(item)
            Next
            Trace.Assert(expected.Count = firstList.Count)
            Trace.Assert(expected.Count = secondList.Count)
            For i As Integer = 0 To expected.Count - 1
                Trace.Assert(expected(i).Start() = firstList(i).Start())
                Trace.Assert(expected(i).Length = firstList(i).Length)
                Trace.Assert(expected(i).Start() = secondList(i).Start())
                Trace.Assert(expected(i).Length = secondList(i).Length)
            Next
            Trace.Assert(expected.Count = CountRuns(bits))

            For i As Integer = 0 To expected.Count - 1
                ' Taking the first run repeatedly must yield the runs in ascending order and leave
                ' the set empty.
                Trace.Assert(target.TryTakeFirstRange(rangeStart, rangeLength))
                Trace.Assert(rangeStart = expected(i).Start())
                Trace.Assert(rangeLength = expected(i).Length)
            Next
            Trace.Assert(target.IsEmpty())

            FillRandom(size, iterations, bits, target)
            For i As Integer = 0 To bits.Length - 1
                If bits(i) Then
                    ' PopMin must return the set points in ascending order.
                    Trace.Assert(target.PopMin() = i)
                End If
            Next
            Trace.Assert(target.IsEmpty())

            FillRandom(size, iterations, bits, target)
            For i As Integer = 0 To bits.Length - 1
                Dim nextAbsent As Long = target.GetNextAbsent(i)
                Dim expectedAbsent As Long = i
                ' The expected answer is found by scanning the model upward from i to the first
                ' clear flag or the array's end.
                Do While expectedAbsent < bits.Length AndAlso bits(CInt(expectedAbsent))
                    expectedAbsent += 1
                Loop
                Trace.Assert(nextAbsent = expectedAbsent)
            Next

            Dim total As Long = CountSet(bits)
            ' A range starting at -1 begins below every point and must still count them all.
            Trace.Assert(target.CountInRange(-1, bits.Length + 1) = total)
            Trace.Assert(target.CountInRange(0, bits.Length) = total)

            For i As Integer = 0 To iterations - 1
                Dim first As Long = Rng.Next(bits.Length)
                ' count may be 0, which must give 0.
                Dim count As Long = Rng.Next(bits.Length)
                total = 0
                For j As Integer = CInt(first) To CInt(first + count - 1)
                    If j >= 0 AndAlso j < bits.Length AndAlso bits(j) Then
                        total += 1
                    End If
                Next
                Dim actual As Long = target.CountInRange(first, count)
                Trace.Assert(total = actual)
            Next

            For i As Integer = 0 To iterations - 1
                Dim first As Long = Rng.Next(bits.Length)
                ' count is at least 1; any point outside the model array counts as absent, so such
                ' a range can never be fully contained.
                Dim count As Long = Rng.Next(bits.Length) + 1
                Dim allSet As Boolean = True
                For j As Integer = CInt(first) To CInt(first + count - 1)
                    If j >= 0 AndAlso j < bits.Length Then
                        allSet = allSet And bits(j)
                    Else
                        allSet = False
                    End If
                Next
                Dim actual As Boolean = target.ContainsRange(first, count)
                Trace.Assert(allSet = actual)
            Next
        End Sub

        ''' <summary>
        ''' Rebuilds target and bits from empty with random point and range additions and removals,
        ''' checking count, run count and both extremes after each one.
        ''' </summary>
        Private Shared Sub FillRandom(size As Long, iterations As Integer, bits As Boolean(), target As IntervalSet)
            target.Clear()
            Array.Clear(bits, 0, bits.Length)

            For i As Integer = 0 To iterations - 1
                Dim position As Long
                Dim length As Long

                ' Positions go up to size-2 and lengths are clipped so each range ends no later
                ' than size-2, keeping every index inside the array.
                position = Rng.Next(CInt(size - 1))
                target.Add(position)
                bits(CInt(position)) = True
                Trace.Assert(target.GetElementCount() = CountSet(bits))
                Trace.Assert(target.GetRangeCount() = CountRuns(bits))
                ' GetMin is compared with the highest set index and GetMax with the lowest,
                ' matching the map keys each one reads.
                Trace.Assert(target.GetMin() = IndexOfLast(bits))
                Trace.Assert(target.GetMax() = IndexOfFirst(bits))

                position = Rng.Next(CInt(size - 1))
                length = Rng.Next(100) + 1
                length = Math.Min(length, size - position - 1)
                Trace.Assert(length > 0)
                target.AddRange(position, length)
                For j As Integer = CInt(position) To CInt(position + length - 1)
                    bits(j) = True
                Next
                Trace.Assert(target.GetElementCount() = CountSet(bits))
                Trace.Assert(target.GetRangeCount() = CountRuns(bits))
                Trace.Assert(target.GetMin() = IndexOfLast(bits))
                Trace.Assert(target.GetMax() = IndexOfFirst(bits))

                position = Rng.Next(CInt(size - 1))
                target.Remove(position)
                bits(CInt(position)) = False
                Trace.Assert(target.GetElementCount() = CountSet(bits))
                Trace.Assert(target.GetRangeCount() = CountRuns(bits))
                Trace.Assert(target.GetMin() = IndexOfLast(bits))
                Trace.Assert(target.GetMax() = IndexOfFirst(bits))

                position = Rng.Next(CInt(size - 1))
                length = Rng.Next(100) + 1
                length = Math.Min(length, size - position - 1)
                Trace.Assert(length > 0)
                target.RemoveRange(position, length)
                For j As Integer = CInt(position) To CInt(position + length - 1)
                    bits(j) = False
                Next
                Trace.Assert(target.GetElementCount() = CountSet(bits))
                Trace.Assert(target.GetRangeCount() = CountRuns(bits))
                Trace.Assert(target.GetMin() = IndexOfLast(bits))
                Trace.Assert(target.GetMax() = IndexOfFirst(bits))
            Next
        End Sub

        ''' <summary>
        ''' Counts the runs of set flags.
        ''' </summary>
        Private Shared Function CountRuns(bits As Boolean()) As Integer
            ' Counts a run at each set flag whose next flag is clear, plus one when the final flag
            ' is set. Parallel.For stops before bits.Length-1, so bits(i+1) is always in range;
            ' each worker keeps its own subtotal and merges it with Interlocked.Add.
            Dim count As Integer = 0
            Parallel.For(Of Integer)(0, bits.Length - 1,
                Function() 0,
                Function(i As Integer, loopState As ParallelLoopState, local As Integer)
                    If bits(i) And Not bits(i + 1) Then
                        Return local + 1
                    Else
                        Return local
                    End If
                End Function,
                Sub(local As Integer) Interlocked.Add(count, local))
            ' The final flag has no successor, so a run ending there is counted here.
            If bits(bits.Length - 1) Then
                count += 1
            End If
            Return count
        End Function

        Private Shared Function CountSet(bits As Boolean()) As Integer
            Dim count As Integer = 0
            For i As Integer = 0 To bits.Length - 1
                If bits(i) Then
                    count += 1
                End If
            Next
            Return count
        End Function

        Private Shared Function IndexOfLast(bits As Boolean()) As Integer
            For i As Integer = bits.Length - 1 To 0 Step -1
                If bits(i) Then
                    Return i
                End If
            Next
            ' 0 is returned when no flag is set, matching what GetMin gives for an empty set.
            Return 0
        End Function

        Private Shared Function IndexOfFirst(bits As Boolean()) As Integer
            For i As Integer = 0 To bits.Length - 1
                If bits(i) Then
                    Return i
                End If
            Next
            ' 0 is returned when no flag is set, matching what GetMax gives for an empty set.
            Return 0
        End Function

        Friend Shared Sub RunAllChecks(size As Long)
            ' Runs the checks with a few small iteration counts, then counts scaled to size; for
            ' sizes below 100 the first scaled count is 0 and that pass makes no random changes.
            RunChecks(size, 1)
            RunChecks(size, 2)
            RunChecks(size, 3)
            RunChecks(size, 4)
            RunChecks(size, 5)
            RunChecks(size, CInt(size \ 100))
            RunChecks(size, CInt(size \ 10))
            RunChecks(size, CInt(size \ 5))
            RunChecks(size, CInt(size \ 2))
        End Sub
    End Class

    ''' <summary>
    ''' One run held by its first and last points, both inclusive.
    ''' </summary>
    Friend NotInheritable Class Interval
        Private _start As Long
        Private _end As Long

        Friend Sub New(start As Long, length As Long)
            _start = start
            ' The stored end is inclusive, so Interval(5, 3) covers 5, 6 and 7.
            _end = start + length - 1
        End Sub

        Friend Function Start() As Long
            Return _start
        End Function

        Friend Function [End]() As Long
            Return _end
        End Function

        Friend ReadOnly Property Length As Long
            Get
                ' Derived from the inclusive bounds, giving back the length passed to the
                ' constructor.
                Return Me.[End]() - Me.Start() + 1
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Passes the start, the length and the point just past the run to the looked-up
            ' format.
            Return String.Format(StringResolver.Lookup(-2108061261), Me.Start(), Me.Length, Me.Start() + Me.Length)
        End Function
    End Class
End Class
