''' <summary>
''' Turns a board of cells, supplied by a subclass through GetShape, into a storage device built
''' over Items, using GetDimension as the array block size and GetBlockSize as a per-member offset.
''' BuildArray chooses by the board's GetSpare value: 0 tries a RAID 0 volume and 1 tries a RAID 5
''' array. When the board does not fit that pattern, it falls back to a generic striped volume.
''' Every builder passes a column order to AddMembers, which maps columns to Items through
''' ItemIndices. ShowResult runs the build, registers the result as a page and then selects a tab on
''' the UI dispatcher.
''' </summary>
Public MustInherit Class ShapeResolver
    Inherits RemoteControlBase

    Public Items As List(Of StorageDevice2)
    ''' <summary>
    ''' Maps a column to a position in Items. A negative entry makes AddMembers build a
    ''' ParityStripeSet over all Items for that column instead.
    ''' </summary>
    Public ItemIndices As List(Of Integer)

    Public MustOverride Function GetShape() As Views.ArrowBoard

    Protected MustOverride Function GetDimension() As Long

    Protected MustOverride Function GetBlockSize() As Long

    Protected Sub New()
        Items = New List(Of StorageDevice2)

        ItemIndices = New List(Of Integer)
    End Sub

    Protected Function GetItem(ByVal a As Integer) As StorageDevice2
        Return Me.Items(Me.ItemIndices(a))
    End Function

    Public Overrides Sub CollectItems(ByVal a As HashSet(Of StorageDevice2))
        For e As Integer = 0 To Me.Items.Count - 1
            Me.Items(e).CollectOwners(a)
        Next
    End Sub

    Private Function BuildRaid0() As StorageDevice2
        Dim column As Integer
        Dim row As Integer
        Dim k As Integer
        ' order ends up holding the column indices sorted by the first row's cell values, which
        ' becomes the member order of the volume.
        Dim order(CInt(Me.GetShape().GetColumns() - 1)) As Integer
        Dim keys As Integer()
        Dim volume As New Raid0Volume()

        volume.SetBlockSize(Me.GetDimension())

        Dim board As Views.ArrowBoard = Me.GetShape()

        ReDim keys(CInt(board.GetColumns() - 1))
        Dim rowOrder(CInt(board.GetColumns() - 1)) As Integer

        For column = 0 To CInt(board.GetColumns() - 1)
            order(column) = column
            keys(column) = CInt(board.GetCell(0, column))
        Next

        ' Sorting keys with order as the companion array yields the column permutation: row 0
        ' values {2, 0, 1} give order {1, 2, 0}, so column 1 becomes the first member.
        Array.Sort(keys, order)

        Dim mismatch As Boolean = False

        ' Every later row must sort its columns into the same permutation. One differing row sets
        ' mismatch, and Or keeps it set for the rest of the scan.
        For row = 1 To CInt(board.Rows - 1)
            For column = 0 To CInt(board.GetColumns() - 1)
                rowOrder(column) = column
                keys(column) = CInt(board.GetCell(row, column))
            Next

            Array.Sort(keys, rowOrder)

            For k = 0 To CInt(board.GetColumns() - 1)
                mismatch = mismatch Or rowOrder(k) <> order(k)
            Next
        Next

        ' A mismatch means the board is not plain RAID 0, and Nothing tells BuildArray to fall
        ' back to a striped volume.
        If mismatch Then
            Return Nothing
        Else
            board = Nothing

            Me.AddMembers(order, volume)

            Return volume
        End If

    End Function

    Private Sub AddMembers(ByVal a As Integer(), ByVal e As RaidArray)
        For i As Integer = 0 To CInt(Me.GetShape().GetColumns() - 1)
            Dim member As StorageDevice2

            If Me.ItemIndices(a(i)) < 0 Then
                member = New ParityStripeSet(Me.Items)
            Else
                member = Me.GetItem(a(i))
            End If

            ' A non-zero GetBlockSize wraps each member in a partition that skips that many units
            ' at its start. The length is clamped at zero: size 1000 with block size 64 gives
            ' length 936, while size 32 gives 0.
            If Me.GetBlockSize() <> 0 Then
                Dim partition As New CombinedPartition()
                partition.Members.Add(member)
                partition.Offset = Me.GetBlockSize()
                partition.Length = Math.Max(member.GetSize() - Me.GetBlockSize(), 0L)
                member = partition
            End If

            e.Members.Add(member)
        Next
    End Sub

    Private Function BuildRaid5() As StorageDevice2
        Dim count As Integer = CInt(Me.GetShape().Rows)
        Dim raid As Raid5Array
        Dim board As Views.ArrowBoard
        Dim row As Integer
        Dim asymmetric As Boolean
        Dim result As StorageDevice2
        Dim order(count - 1) As Integer

        raid = Nothing
        board = Me.GetShape()

        ' RAID 5 detection needs a square board, with one row per member; any other shape returns
        ' Nothing, which triggers the striped fallback.
        If board.GetColumns() <> board.Rows Then
            result = Nothing
        Else
            Dim symmetric As Boolean
            Dim baseIndex As Integer
            Dim reversed As Boolean
            Dim parityColumn As Integer

            For i As Integer = 0 To count - 1
                order(i) = i
            Next

            Trace.Assert(board.GetSpare() = 1)

            reversed = True

            ' reversed holds when the board's default indexer yields count-1-i at every i. That
            ' selects the layout whose parity starts in the last column and moves one column left
            ' per row.
            For i As Integer = 0 To count - 1
                If board(i) <> count - 1 - i Then reversed = False
            Next

            If reversed Then
                symmetric = True
                asymmetric = True

                ' In row r, parity sits in column count-1-r, and the row's count-1 data cells are
                ' numbered from r*(count-1); with count 4, row 2 has parity in column 1 and data
                ' starting at 6.
                For row = 0 To count - 1
                    parityColumn = count - row - 1
                    baseIndex = row * (count - 1)

                    ' Asymmetric numbering runs left to right, skipping the parity column.
                    For column As Integer = 0 To parityColumn - 1
                        If CInt(board.GetCell(row, column)) <> baseIndex + column Then asymmetric = False
                    Next

                    For column As Integer = parityColumn + 1 To count - 1
                        If CInt(board.GetCell(row, column)) <> baseIndex + column - 1 Then asymmetric = False
                    Next

                    ' Symmetric numbering starts just right of the parity column and wraps past
                    ' the last column. With count 3, row 1 expects 2 in column 2 and 3 in column
                    ' 0, where asymmetric expects 2 in column 0 and 3 in column 2.
                    For column As Integer = parityColumn + 1 To parityColumn + count - 1
                        Dim wrapped As Integer = column Mod count
                        If CInt(board.GetCell(row, wrapped)) <> baseIndex + column - parityColumn - 1 Then symmetric = False
                    Next
                Next

                ' Exactly one pattern must match. With count 2 both checks accept the same board,
                ' so that case also returns Nothing and falls back to striping.
                If Not (symmetric Xor asymmetric) Then
                    result = Nothing
                Else
                    raid = New Raid5Array()
                    raid.SetBlockSize(Me.GetDimension())
                    raid.ParityLayout = If(symmetric, Layouts.ParityMode.Symmetric, Layouts.ParityMode.Asymmetric)
                    Me.AddMembers(order, raid)
                    ' Parity starts at the last member, and a step of count-1 equals one member to
                    ' the left modulo count, matching the layout detected above.
                    raid.ParityStart = count - 1
                    raid.ParityStep = count - 1
                    result = raid
                End If
            Else
                ' Otherwise the indexer must yield i at every i, the layout whose parity starts in
                ' column 0 and moves right. Any other board returns Nothing at once.
                For i As Integer = 0 To count - 1
                    If board(i) <> i Then
                        Return Nothing
                    End If
                Next

                asymmetric = True

                ' Here parity sits in column r of row r, and only the asymmetric numbering is
                ' accepted.
                For row = 0 To count - 1
                    parityColumn = row
                    baseIndex = row * (count - 1)

                    For column As Integer = 0 To parityColumn - 1
                        If CInt(board.GetCell(row, column)) <> baseIndex + column Then asymmetric = False
                    Next

                    For column As Integer = parityColumn + 1 To count - 1
                        If CInt(board.GetCell(row, column)) <> baseIndex + column - 1 Then asymmetric = False
                    Next
                Next

                If Not asymmetric Then
                    result = Nothing
                Else
                    raid = New Raid5Array()
                    raid.SetBlockSize(Me.GetDimension())
                    raid.ParityLayout = Layouts.ParityMode.Asymmetric
                    raid.ParityStart = 0
                    raid.ParityStep = 1
                    board = Nothing
                    Me.AddMembers(order, raid)
                    result = raid
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' This fallback accepts any board. Members keep column order, and each cell becomes a stripe
    ''' unit keyed by its row-major index row*columns+column.
    ''' </summary>
    Private Function BuildStripedVolume() As StorageDevice2
        Dim volume As New StripedVolume()
        Dim order(CInt(Me.GetShape().GetColumns() - 1)) As Integer

        For i As Integer = 0 To CInt(Me.GetShape().GetColumns() - 1)
            order(i) = i
        Next

        Me.AddMembers(order, volume)

        Dim blockSize As Long = Me.GetDimension()
        Dim board As Views.ArrowBoard = Me.GetShape()
        Dim units As List(Of StripedVolume.StripeUnit)
        Dim usedCount As Integer
        Dim unit As StripedVolume.StripeUnit
        Dim hasMarked As Boolean

        volume.SetBlockSize(blockSize)

        units = New List(Of StripedVolume.StripeUnit)()
        usedCount = 0
        For row As Long = 0 To board.Rows - 1
            For column As Long = 0 To board.GetColumns() - 1
                Dim index As Long = row * board.GetColumns() + column
                unit = New StripedVolume.StripeUnit(board.GetCell(row, column), index)
                units.Add(unit)
                ' A cell with a non-negative value is a data stripe, and that value is its slot in
                ' volume.Stripes.
                If CInt(unit.Handle) >= 0 Then usedCount += 1
            Next
        Next

        volume.TotalSize = units.Count

        ' Pre-filling with Nothing lets units be stored by slot rather than appended. The
        ' non-negative values must be exactly 0 to usedCount-1, each once: a larger value makes
        ' the List indexer throw, and a duplicate leaves an empty slot that the assertion reports.
        For i As Integer = 0 To usedCount - 1
            volume.Stripes.Add(Nothing)
        Next

        For i As Integer = 0 To units.Count - 1
            Dim handle As Integer = CInt(units(i).Handle)

            If handle >= 0 Then volume.Stripes(handle) = units(i)
        Next

        For i As Integer = 0 To volume.Stripes.Count - 1
            Trace.Assert(volume.Stripes(i) IsNot Nothing)
        Next

        ' In each row holding a Marked cell, every non-Marked cell records the flat indices of all
        ' other cells in that row; with 3 columns, cell (1,0) gets 4 and 5.
        For row As Long = 0 To board.Rows - 1
            hasMarked = False
            For column As Long = 0 To board.GetColumns() - 1
                hasMarked = hasMarked Or board.GetCell(row, column) = Views.ArrowBoard.CellState.Marked
            Next

            If hasMarked Then
                For column As Long = 0 To board.GetColumns() - 1
                    Dim flatIndex As Long = row * board.GetColumns() + column

                    If board.GetCell(row, column) <> Views.ArrowBoard.CellState.Marked Then
                        Dim target As StripedVolume.StripeUnit = units(CInt(flatIndex))
                        For other As Long = 0 To board.GetColumns() - 1
                            If other <> column Then
                                Dim otherIndex As Long = row * board.GetColumns() + other
                                target.MemberOffsets.Add(otherIndex)
                            End If
                        Next
                    End If
                Next
            End If
        Next

        Return volume
    End Function

    ''' <summary>
    ''' Spare values 0 and 1 try a specific RAID layout and fall back to a striped volume when it
    ''' returns Nothing. A value of 2 is not implemented, and any other value throws
    ''' EngineException.
    ''' </summary>
    Private Function BuildArray() As StorageDevice2
        Select Case Me.GetShape().GetSpare()
            Case 0
                Dim raid0 = Me.BuildRaid0()

                If raid0 Is Nothing Then
                    Return Me.BuildStripedVolume()
                Else
                    Return raid0
                End If

            Case 1
                Dim raid5 = Me.BuildRaid5()

                If raid5 Is Nothing Then
                    Return Me.BuildStripedVolume()
                Else
                    Return raid5
                End If

            Case 2
                Throw New NotImplementedException()
        End Select

        Throw New Helpers.EngineException()
    End Function

    ''' <summary>
    ''' Builds the device and registers it as a page. On success, selecting the current device's
    ''' partition page is queued asynchronously on the UI dispatcher. If no tab holds that page, the
    ''' selection stays unchanged.
    ''' </summary>
    Friend Sub ShowResult()
        Dim result = Me.BuildArray()

        Trace.Assert(result IsNot Nothing, StringResolver.Lookup(-2108149205))

        If PageGroups.TryAddPage(result, StringResolver.Lookup(-2108149186)) Then
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                       Dim mainWindow As Views.MainWindow2 = DisplayHelpers._currentDevice
                                                       Dim page As RemoteControlBase = DisplayHelpers._currentDevice._partitionPage
                                                       Dim index As Integer = -1
                                                       For i As Integer = 0 To mainWindow.GetPageTabs().Items.Count - 1
                                                           If DirectCast(DirectCast(mainWindow.GetPageTabs().Items(i), TabEntry).Content, RemoteControlBase).Equals(page) Then
                                                               index = i
                                                               Exit For
                                                           End If
                                                       Next
                                                       If index >= 0 Then
                                                           mainWindow.GetPageTabs().SelectedIndex = index
                                                       End If
                                                   End Sub), New Object() {})
        Else
            Dialogs.CreateMessage(StringResolver.Lookup(-2108149218), StringResolver.Lookup(-2108149043), System.Windows.MessageBoxImage.Exclamation)
        End If
    End Sub

End Class
