' Draws the job's two live views and ties the window to its pair of devices. A grid map gives each
' 4-pixel cell a share of row_size bytes of the device. Ranges reported through the zzz_dog
' methods are recorded both in four whole-device PositionSets and in the per-cell sets of
' MapSquare, so a resize can rebuild the grid by replaying the whole-device sets. A strip records,
' per slice, how long the read took relative to its timeout and how it ended. The worker only
' accumulates these samples under a lock, and a rate-limited dispatcher call draws them.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Namespace App.DiskBenchmark
    Partial Public NotInheritable Class nw_overview
        Inherits nf

        ''' <summary>
        ''' Dirty region of one map cell. It is passed by value to paint, which sets its X and Y for
        ''' each cell.
        ''' </summary>
        Private bmpsquare As New Int32Rect With {.Height = 4, .Width = 4}
        ''' <summary>
        ''' Whole-device records of what the map shows, kept so if_zajobqueue_canvas_SizeChanged can
        ''' replay them into a new grid; they are only touched on the UI thread.
        ''' </summary>
        Private queue_bytes As New PositionSet
        Private queue_input As New PositionSet
        Private queue_output As New PositionSet
        Private queue_bad As New PositionSet
        ''' <summary>
        ''' One MapSquare per grid cell, in row order; bytetotal is the cell count and row_size the
        ''' bytes each cell covers.
        ''' </summary>
        Private zzz_col As MapSquare() = New MapSquare() {}
        Private bytetotal As Integer = 0
        Private boxwidth As Integer = 0
        Private boxheight As Integer = 0
        Private byterows As Integer = 0
        Private bytecols As Integer = 0
        Private row_size As Long = 0
        Private zzz_bitmap As WriteableBitmap = Nothing
        ''' <summary>
        ''' Largest state and largest bar count seen since the last strip flush. oh_gameout writes
        ''' them on the worker, and BitsRecovering_FlushOutput reads and resets them, both under
        ''' BitsRecovering_lock.
        ''' </summary>
        Private mychunkstate As anx = anx.Blank
        Private my_errorcount As Integer = 1
        ''' <summary>
        ''' Last queued flush; a new one is queued only after it completes.
        ''' </summary>
        Private BitsRecovering_dispop As DispatcherOperation
        Private BitsRecoveringStopwatch As New Stopwatch
        Private BitsRecoveringimg As WriteableBitmap
        Private BitsRecoveringImgHeight As Integer
        Private BitsRecoveringImgWidth As Integer
        ''' <summary>
        ''' Dirty region covering the whole strip, replaced in oh_game whenever the strip is
        ''' rebuilt.
        ''' </summary>
        Private BitsRecovering_rangedirty As New Int32Rect(0, 0, 1, 1)
        Private bar_random As New Random
        Private ReadOnly BitsRecovering_lock As New Object

        ''' <summary>
        ''' instance becomes Job_Overview, the device that is read and mapped, and job becomes
        ''' Job_Bad, the device that oh_byte36 passes each slice to. The order of steps matters: the
        ''' queues and the first pass must exist before the worker starts.
        ''' </summary>
        Public Sub New(instance As Object, job As Object)
            InitializeComponent()

            Job_Overview = DirectCast(instance, DiskDevice)
            Job_Bad = DirectCast(job, DiskDevice)

            ' All five queues are created before queue 0 is seeded from 0 over the device size,
            ' and jobsize(0) is set to match, so the fast pass starts at 0 of that size.
            For i = 0 To mysectormarkqueues.Length - 1
                mysectormarkqueues(i) = New PositionSet
            Next
            mysectormarkqueues(0).fcs(0, Job_Overview.__n7f453eda0c096ec900dd834d())
            jobsize(0) = Job_Overview.__n7f453eda0c096ec900dd834d()
            ' The retry pass's slice limit comes from the device: the larger of hyg and hyh.
            slicemaxbytes(3) = Math.Max(Job_Overview.hyg(), Job_Overview.hyh())

            DriveName.Text = ResourceStrings.dyq(727025977) & Job_Overview.DisplayName
            DriveBad.Text = ResourceStrings.dyq(727025925) & Job_Bad.DisplayName

            ' Runs the tick once so the rows are filled before the first timer interval.
            oh_time_tick(Nothing, Nothing)

            oh_time_mgr.Start()

            gy.cvk(my_save.__nf4ff11196d72d20dc33531b1(), slicemaxbytes(0))
            gy.cvk(my_save.__nf31d9ef54fc7883e84182807(), slicemaxbytes(1))
            gy.cvk(my_save.__n47460616f80f8edc9080e0fd(), slicetimeouts(0))
            gy.cvk(my_save.__ne81421149ffd7aefa52a65eb(), slicetimeouts(1))
            gy.cvk(my_save.__nad7b82cd169242220b0b7f2f(), slicetimeouts(2))
            ' The checkbox starts out matching Thread_Canfill, which is True, so the worker starts
            ' paused.
            my_save.__n8f74fc8f2c9b960362ceebc2().IsChecked = Thread_Canfill
            my_save.__nb5d53c7324f994e821bd29d4().Tag = ResourceStrings.dyq(727025939)
            ' A strip 62 pixels wide fits exactly the 2 fixed pixels plus the 30 two-pixel bars
            ' drawn by BitsRecovering_FlushOutput.
            BitsRecoveringGrid.Width = 64
            BitsRecovering.Width = 62
            zzz_image_resize()
            zzz_game_resize()

            ' Started last, after every structure the worker touches exists.
            zajobthread_im.Start()

        End Sub

        ''' <summary>
        ''' Evaluated once per process, so shift_held then applies to every window of this class.
        ''' </summary>
        Shared Sub New()
            If pl.evp(ResourceStrings.dyq(727026145)) Then
                shift_held = True
            End If
        End Sub

        Private Sub zzz_image_resize()
            if_zajobqueue_canvas_SizeChanged(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Paints cells firstrow to lastrow-1 inside one Lock/Unlock pair; does nothing when the
        ''' grid has no bitmap.
        ''' </summary>
        Private Sub zzz_bmp_colorblock(firstrow As Integer, lastrow As Integer)

            If zzz_bitmap Is Nothing Then
                Return
            End If
            zzz_bitmap.Lock()
            For myrow2 = firstrow To (lastrow - 1)
                zzz_col(myrow2).paint(zzz_bitmap, bmpsquare)
            Next
            zzz_bitmap.Unlock()
        End Sub

        ''' <summary>
        ''' Records a range in the whole-device sets (fcs on queue_bytes, fct on queue_input and
        ''' queue_output) and does the same in each cell the range spans. startrow is the cell
        ''' holding byte_position, and lastrow is one past the cell holding the last byte. Example
        ''' with row_size 1000, position 2500 and size 1800: cell 2 gets 500 bytes from offset 500,
        ''' cell 3 gets 1000 from 0, and cell 4 gets 300 from 0.
        ''' </summary>
        Private Sub zzz_markmap_linear(byte_position As Long, byte_size As Long, ByRef startrow As Integer, ByRef lastrow As Integer)
            queue_bytes.fcs(byte_position, byte_size)
            queue_input.fct(byte_position, byte_size)
            queue_output.fct(byte_position, byte_size)
            ' With no grid only the whole-device record is kept, and startrow and lastrow are left
            ' as the caller had them.
            If bytetotal = 0 Then
                Return
            End If

            Dim bytepos_rowstart As Long = SizeFormatter.AlignDown(byte_position, row_size)
            startrow = CInt(bytepos_rowstart \ row_size)
            lastrow = CInt(SizeFormatter.AlignUp(byte_position + byte_size, row_size) \ row_size)

            For current_row = startrow To (lastrow - 1)
                Dim current_col As MapSquare = zzz_col(current_row)
                Dim col_startpos As Long = byte_position - bytepos_rowstart
                ' A cell gets at most what remains of it past col_startpos; only the first cell
                ' can have a non-zero start.
                Dim col_size As Long = Math.Min(byte_size, row_size - col_startpos)

                current_col.zzy_queue_bytes.fcs(col_startpos, col_size)
                current_col.zzy_queue_input.fct(col_startpos, col_size)
                current_col.zzy_queue_output.fct(col_startpos, col_size)
                bytepos_rowstart += row_size
                byte_position += col_size
                byte_size -= col_size
            Next
        End Sub

        ''' <summary>
        ''' Same walk as zzz_markmap_linear, but calling only fcs, on the input sets.
        ''' </summary>
        Private Sub zzz_markmap_input(byte_position As Long, byte_size As Long, ByRef startrow As Integer, ByRef lastrow As Integer)
            queue_input.fcs(byte_position, byte_size)
            If bytetotal = 0 Then
                Return
            End If

            Dim bytepos_rowstart As Long = SizeFormatter.AlignDown(byte_position, row_size)
            startrow = CInt(bytepos_rowstart \ row_size)
            lastrow = CInt(SizeFormatter.AlignUp(byte_position + byte_size, row_size) \ row_size)

            For current_row = startrow To (lastrow - 1)
                Dim current_col As MapSquare = zzz_col(current_row)
                Dim col_startpos As Long = byte_position - bytepos_rowstart
                Dim col_size As Long = Math.Min(byte_size, row_size - col_startpos)

                current_col.zzy_queue_input.fcs(col_startpos, col_size)
                bytepos_rowstart += row_size
                byte_position += col_size
                byte_size -= col_size
            Next
        End Sub

        ''' <summary>
        ''' Same walk, calling fcs on the output sets and fct on the input sets.
        ''' </summary>
        Private Sub zzz_markmap_output(byte_position As Long, byte_size As Long, ByRef startrow As Integer, ByRef lastrow As Integer)
            queue_output.fcs(byte_position, byte_size)
            queue_input.fct(byte_position, byte_size)
            If bytetotal = 0 Then
                Return
            End If
            Dim bytepos_rowstart As Long = SizeFormatter.AlignDown(byte_position, row_size)
            startrow = CInt(bytepos_rowstart \ row_size)
            lastrow = CInt(SizeFormatter.AlignUp(byte_position + byte_size, row_size) \ row_size)

            For current_row = startrow To (lastrow - 1)
                Dim current_col As MapSquare = zzz_col(current_row)
                Dim col_startpos As Long = byte_position - bytepos_rowstart
                Dim col_size As Long = Math.Min(byte_size, row_size - col_startpos)

                current_col.zzy_queue_output.fcs(col_startpos, col_size)
                bytepos_rowstart += row_size
                byte_position += col_size
                byte_size -= col_size
            Next
        End Sub

        ''' <summary>
        ''' Same walk, calling fcs on the bad sets and fct on both the input and output sets.
        ''' </summary>
        Private Sub zzz_markmap_bad(byte_position As Long, byte_size As Long, ByRef startrow As Integer, ByRef lastrow As Integer)
            queue_bad.fcs(byte_position, byte_size)
            queue_input.fct(byte_position, byte_size)
            queue_output.fct(byte_position, byte_size)
            If bytetotal = 0 Then
                Return
            End If
            Dim bytepos_rowstart As Long = SizeFormatter.AlignDown(byte_position, row_size)
            startrow = CInt(bytepos_rowstart \ row_size)
            lastrow = CInt(SizeFormatter.AlignUp(byte_position + byte_size, row_size) \ row_size)

            For current_row = startrow To (lastrow - 1)
                Dim current_col As MapSquare = zzz_col(current_row)
                Dim col_startpos As Long = byte_position - bytepos_rowstart
                Dim col_size As Long = Math.Min(byte_size, row_size - col_startpos)

                current_col.zzy_queue_output.fct(col_startpos, col_size)
                current_col.zzy_queue_input.fct(col_startpos, col_size)
                current_col.zzy_queue_bad.fcs(col_startpos, col_size)
                bytepos_rowstart += row_size
                byte_position += col_size
                byte_size -= col_size
            Next
        End Sub

        ''' <summary>
        ''' Used for readable ranges that hold data. Like the other three zzz_dog methods, it
        ''' marshals onto the UI thread with a blocking Invoke, so the worker waits until the cells
        ''' are recorded and repainted.
        ''' </summary>
        Private Sub zzz_dogoutput(byte_position As Long, byte_size As Long)
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Dim start_row As Integer
                                                      Dim last_row As Integer
                                                      zzz_markmap_linear(byte_position, byte_size, start_row, last_row)
                                                      zzz_bmp_colorblock(start_row, last_row)
                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Used for failed reads in the fast and slow passes.
        ''' </summary>
        Private Sub zzz_dograde(byte_position As Long, byte_size As Long)
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Dim start_row As Integer
                                                      Dim last_row As Integer
                                                      zzz_markmap_input(byte_position, byte_size, start_row, last_row)
                                                      zzz_bmp_colorblock(start_row, last_row)
                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Used for failed reads in the sector pass and the retries.
        ''' </summary>
        Private Sub zzz_dogmark(byte_position As Long, byte_size As Long)
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Dim start_row As Integer
                                                      Dim last_row As Integer
                                                      zzz_markmap_output(byte_position, byte_size, start_row, last_row)
                                                      zzz_bmp_colorblock(start_row, last_row)
                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Used for ranges that checkifzeros found uniform, which arrive through im_yielddrive's
        ''' second queue.
        ''' </summary>
        Private Sub zzz_dogbad(byte_position As Long, byte_size As Long)
            Application.Current.Dispatcher.Invoke(Sub()
                                                      Dim start_row As Integer
                                                      Dim last_row As Integer
                                                      zzz_markmap_bad(byte_position, byte_size, start_row, last_row)
                                                      zzz_bmp_colorblock(start_row, last_row)
                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Rebuilds the grid for the canvas size. boxwidth comes from ActualHeight and boxheight
        ''' from ActualWidth, each less one and rounded down to 4; each then becomes its cell count
        ''' times 4, plus 2 for a border. Example: a canvas 101 wide and 61 high gives 15 rows, 25
        ''' columns, 375 cells and a bitmap 102 by 62. row_size is the device size rounded up to a
        ''' multiple of 375, then divided by 375.
        ''' </summary>
        Private Sub if_zajobqueue_canvas_SizeChanged(sender As Object, e As SizeChangedEventArgs)
            ' Skipped until a device with a non-zero size is set; the constructor calls this once
            ' directly.
            If Job_Overview Is Nothing OrElse Job_Overview.__n7f453eda0c096ec900dd834d() = 0 Then
                Return
            End If
            boxwidth = CInt(SizeFormatter.AlignDown(CLng(if_zajobqueue_canvas.ActualHeight - 1), 4))
            boxheight = CInt(SizeFormatter.AlignDown(CLng(if_zajobqueue_canvas.ActualWidth - 1), 4))
            byterows = boxwidth \ 4
            bytecols = boxheight \ 4
            boxwidth = byterows * 4 + 2
            boxheight = bytecols * 4 + 2
            bytetotal = byterows * bytecols
            ReDim zzz_col(bytetotal - 1)
            ' Too small for even one cell: the map is dropped, and the mark methods keep only the
            ' whole-device sets.
            If (bytetotal = 0) Then
                zzz_bitmap = Nothing
                nw_thumbframe.Source = Nothing
                Return
            End If
            row_size = SizeFormatter.AlignUp(Job_Overview.__n7f453eda0c096ec900dd834d(), bytetotal) \ bytetotal
            Dim dpix As Double
            Dim dpiy As Double
            ' Screen DPI, read from a Graphics created for the desktop window (handle zero).
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                dpix = g.DpiX
                dpiy = g.DpiY
            End Using
            zzz_bitmap = New WriteableBitmap(boxheight, boxwidth, dpix, dpiy, PixelFormats.Bgr32, Nothing)

            nw_thumbframe.Source = zzz_bitmap
            nw_thumbframe.Height = boxwidth
            nw_thumbframe.Width = boxheight
            ' Cells are created row by row, so index i equals r * bytecols + column.
            Dim i As Integer = 0
            For r = 0 To byterows - 1
                For bcby = 0 To bytecols - 1
                    Dim squarex As New MapSquare(bcby, r, bytecols)
                    zzz_col(i) = squarex
                    i += 1
                Next

            Next

            Dim start_row As Integer
            Dim last_row As Integer

            ' Replayed in the order bytes, input, output, bad, so the later sets' fct calls run
            ' after the earlier sets' fcs calls.
            For Each myrange As PositionSet.qg In queue_bytes

                zzz_markmap_linear(myrange.fdn(), myrange.mfh, start_row, last_row)
            Next

            For Each myrange As PositionSet.qg In queue_input

                zzz_markmap_input(myrange.fdn(), myrange.mfh, start_row, last_row)
            Next
            For Each myrange As PositionSet.qg In queue_output

                zzz_markmap_output(myrange.fdn(), myrange.mfh, start_row, last_row)
            Next
            For Each myrange As PositionSet.qg In queue_bad

                zzz_markmap_bad(myrange.fdn(), myrange.mfh, start_row, last_row)
            Next
            zzz_bmp_colorblock(0, bytetotal)
        End Sub

        Private Sub zzz_game_resize()
            oh_game(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Called from the worker for each slice. The elapsed time is clamped below the timeout and
        ''' scaled to 1..29 bars: 250 ms of 500 gives 15, 0 ms gives 1, and 600 ms of 500 gives 29.
        ''' Under the lock, the larger count and the larger anx value since the last flush are kept.
        ''' A flush is queued only when none is pending and more than 100 ms have passed since the
        ''' last one.
        ''' </summary>
        Private Sub oh_gameout(state As anx, elapsed_ms As Integer, timeout_ms As Integer)
            If elapsed_ms >= timeout_ms Then
                elapsed_ms = timeout_ms - 1
            End If
            Dim err As Integer = (elapsed_ms * 30) \ timeout_ms
            If err = 0 Then
                err = 1
            End If
            SyncLock BitsRecovering_lock
                my_errorcount = Math.Max(my_errorcount, err)
                mychunkstate = CType(Math.Max(CInt(mychunkstate), CInt(state)), anx)
            End SyncLock

            'rate limit
            If BitsRecovering_dispop Is Nothing OrElse BitsRecovering_dispop.Status = DispatcherOperationStatus.Completed Then
                If BitsRecoveringStopwatch.ElapsedMilliseconds > 100 Then
                    BitsRecovering_dispop = Application.Current.Dispatcher.BeginInvoke(Sub() BitsRecovering_FlushOutput())
                    BitsRecoveringStopwatch.Restart()
                End If

            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the strip bitmap at the grid's size and fills every 32-bit value of the back
        ''' buffer (stride times height / 4 values) with one background value; it stops early with
        ''' no bitmap when either size is 0. Restarting the stopwatch starts the 100 ms gap that
        ''' oh_gameout checks.
        ''' </summary>
        Private Sub oh_game(sender As Object, e As SizeChangedEventArgs)
            If Job_Overview Is Nothing OrElse Job_Overview.__n7f453eda0c096ec900dd834d() = 0 Then
                Return
            End If

            BitsRecoveringImgHeight = CInt(BitsRecoveringGrid.ActualHeight - 1)
            BitsRecoveringImgWidth = CInt(BitsRecoveringGrid.ActualWidth)
            If BitsRecoveringImgWidth = 0 Or BitsRecoveringImgHeight = 0 Then
                BitsRecoveringimg = Nothing
                BitsRecovering.Source = Nothing
                Return
            End If

            BitsRecovering_rangedirty = New Int32Rect(0, 0, BitsRecoveringImgWidth, BitsRecoveringImgHeight)

            Dim dpix As Double
            Dim dpiy As Double

            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                dpix = g.DpiX
                dpiy = g.DpiY
            End Using
            BitsRecoveringimg = New WriteableBitmap(BitsRecoveringImgWidth, BitsRecoveringImgHeight, dpix, dpiy, PixelFormats.Bgr32, Nothing)

            BitsRecovering.Source = BitsRecoveringimg
            BitsRecovering.Height = BitsRecoveringImgHeight
            BitsRecovering.Width = BitsRecoveringImgWidth

            BitsRecoveringimg.Lock()
            Dim Data As IntPtr = BitsRecoveringimg.BackBuffer
            For i = 0 To (BitsRecoveringimg.BackBufferStride * BitsRecoveringImgHeight \ 4) - 1
                Marshal.WriteInt32(Data, i * 4, 14540253)

            Next
            BitsRecoveringimg.AddDirtyRect(BitsRecovering_rangedirty)
            BitsRecoveringimg.Unlock()
            BitsRecoveringStopwatch.Restart()


        End Sub

        ''' <summary>
        ''' Runs on the dispatcher. eqb is given the row-2 pointer, the buffer start and height-2
        ''' rows of bytes. The newest sample is then drawn into rows 0 and 1: two fixed pixels at
        ''' the left, then 30 two-pixel bars, of which the first flushcount take the state's value
        ''' and the rest the background. Example: a count of 15 fills pixel columns 2 to 31 and
        ''' clears columns 32 to 61.
        ''' </summary>
        Private Sub BitsRecovering_FlushOutput()
            Dim bmp As WriteableBitmap = BitsRecoveringimg
            If bmp Is Nothing Then
                Return
            End If
            bmp.Lock()
            Dim buffer As IntPtr = bmp.BackBuffer
            Dim nextrows As IntPtr = IntPtr.Add(buffer, bmp.BackBufferStride * 2)
            Dim bars As Integer
            Dim color As Integer
            Dim flushstate As anx
            Dim flushcount As Integer
            ' Read and reset together so the next sample reflects only slices read after this
            ' flush. oh_gameout raises the count back to at least 1.
            SyncLock BitsRecovering_lock
                flushstate = mychunkstate
                flushcount = my_errorcount
                mychunkstate = anx.Blank
                my_errorcount = 0
            End SyncLock
            Dim movesize As Integer = (BitsRecoveringImgHeight - 2) * bmp.BackBufferStride
            NativeMemory.eqb(nextrows, buffer, New IntPtr(movesize))

            ' Only the three anx values that oh_gameout reports are drawn; any other state throws.
            Select Case flushstate
                Case anx.Failed
                    color = 15539236
                Case anx.Data
                    color = 3203120
                Case anx.Blank
                    color = 6316272
                Case Else
                    Throw New BenchmarkEngine.EngineException()
            End Select

            Marshal.WriteInt32(IntPtr.Add(buffer, 0), 16777215)
            Marshal.WriteInt32(IntPtr.Add(buffer, 4), 16777215)

            ' Below 10 bars a small random addition applies: of the 32 possible draws, 1 or 2 add
            ' one bar and 3 adds two.
            bars = flushcount
            If bars < 10 Then
                Select Case bar_random.Next(32)
                    Case 1, 2
                        bars += 1
                    Case 3
                        bars += 2
                End Select
            End If

            For x = 0 To 29
                For y = 0 To 1
                    For px = 0 To 1
                        If x < bars Then
                            Marshal.WriteInt32(IntPtr.Add(buffer, y * bmp.BackBufferStride + (x * 2 + px + 2) * 4), color)
                        Else
                            Marshal.WriteInt32(IntPtr.Add(buffer, y * bmp.BackBufferStride + (x * 2 + px + 2) * 4), 14540253)
                        End If
                    Next
                Next
            Next

            bmp.AddDirtyRect(BitsRecovering_rangedirty)
            bmp.Unlock()
        End Sub

        ''' <summary>
        ''' Returns the same my_save object that the window uses for its controls.
        ''' </summary>
        Public Overrides Function __n0f2df351a3b6539e64b37c86() As dje_z2PKGFZQPPULJ3ZY9G98BB4YTADC8V4VFNA_ejd
            Return my_save
        End Function

        ''' <summary>
        ''' Stop request: clears the pause flag and sets markrally, so every worker loop ends at its
        ''' next check and the tick no longer disables its controls; then calls my_save.lnb.
        ''' </summary>
        Public Overrides Sub __ncd5274a22d38c9cf7c3a34f7()
            If Thread_Canfill Then
                Thread_Canfill = False
            End If
            markrally = True
            my_save.lnb()
        End Sub

        ''' <summary>
        ''' One grid cell at pixel (col*4+1, row*4+1), painted as a 3 by 3 block so a one-pixel gap
        ''' stays between cells. Its four PositionSets hold offsets within the cell. Example: col 2,
        ''' row 3 paints from x 9 (byte offset 36 in a Bgr32 row) and y 13.
        ''' </summary>
        Private NotInheritable Class MapSquare
            Private square_x As Integer
            Private square_y As Integer
            Private square_byteoffset As Integer
            Private square_cols As Integer = 0
            Friend zzy_queue_bytes As New PositionSet
            Friend zzy_queue_input As New PositionSet
            Friend zzy_queue_output As New PositionSet
            Friend zzy_queue_bad As New PositionSet

            Public Sub New(col As Integer, row As Integer, cols As Integer)
                square_x = col * 4 + 1
                square_byteoffset = square_x * 4
                square_y = row * 4 + 1
                square_cols = cols
            End Sub

            ''' <summary>
            ''' Picks the first non-empty of output, input, bytes and bad, and the background value
            ''' when all are empty. It then writes nine pixels over rows square_y to square_y+2 and
            ''' marks a 4 by 4 dirty rect; the caller must hold the bitmap lock, as
            ''' zzz_bmp_colorblock does.
            ''' </summary>
            Friend Sub paint(bmp As WriteableBitmap, rect As Int32Rect)
                Dim color As Long
                If zzy_queue_output.mff > 0 Then
                    color = 15539236
                ElseIf zzy_queue_input.mff > 0 Then
                    color = 16773632
                ElseIf zzy_queue_bytes.mff > 0 Then
                    color = 3203120
                ElseIf zzy_queue_bad.mff > 0 Then
                    color = 6316272
                Else
                    color = 14540253
                End If
                Dim row0 As IntPtr
                Dim row1 As IntPtr
                Dim offset0 As Integer = (square_y + 0) * bmp.BackBufferStride
                Dim offset1 As Integer = (square_y + 1) * bmp.BackBufferStride
                Dim offset2 As Integer = (square_y + 2) * bmp.BackBufferStride
                row0 = IntPtr.Add(bmp.BackBuffer, offset0 + square_byteoffset)
                row1 = IntPtr.Add(bmp.BackBuffer, offset1 + square_byteoffset)
                Dim row2 As IntPtr = IntPtr.Add(bmp.BackBuffer, offset2 + square_byteoffset)
                Marshal.WriteInt32(row0 + 0, CInt(color))
                Marshal.WriteInt32(row0 + 4, CInt(color))
                Marshal.WriteInt32(row0 + 8, CInt(color))
                Marshal.WriteInt32(row1 + 0, CInt(color))
                Marshal.WriteInt32(row1 + 4, CInt(color))
                Marshal.WriteInt32(row1 + 8, CInt(color))
                Marshal.WriteInt32(row2 + 0, CInt(color))
                Marshal.WriteInt32(row2 + 4, CInt(color))
                Marshal.WriteInt32(row2 + 8, CInt(color))
                rect.X = square_x
                rect.Y = square_y
                bmp.AddDirtyRect(rect)
            End Sub
        End Class

    End Class

End Namespace
