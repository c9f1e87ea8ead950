' Runs a background recovery job over the whole of one device in up to four escalating passes, and
' shows progress and a final summary on a one-second UI timer. The worker thread (im_doit) calls
' im_disk_job once per pass; each call takes ranges from mysectormarkqueues(mypass), reads them in
' slices of at most slicemaxbytes(mypass) with timeout slicetimeouts(mypass), and adds every slice
' whose read fails to the queue of the next pass. Each slice's bytes, or the fill pattern if its
' read failed, are handed to oh_byte36 for Job_Bad, and offloadtothread lets only one hand-off be
' pending at a time. The worker and the timer share mypass, jobsize, BytesWritten and the retry
' counters. play_bytestofill pauses and resumes the worker through Thread_Canfill, and markrally
' stops it.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading

Namespace App.DiskBenchmark
    Partial Public NotInheritable Class nw_overview

        ''' <summary>
        ''' Built with this window; every control the code enables, disables or reads is reached
        ''' through its accessor methods, and __n0f2df351a3b6539e64b37c86 returns this same object.
        ''' </summary>
        Private my_save As New dje_zMQ2YVPRQ7GS7PQ2VGASPDRBKSB2Z84GKPA_ejd(Me)

        ''' <summary>
        ''' Current pass. Its integer value indexes jobsize, BytesWritten, mysectormarkqueues,
        ''' slicemaxbytes and slicetimeouts, so the enum order must match those arrays. The worker
        ''' writes it and the timer reads it.
        ''' </summary>
        Private mypass As RecoveryPass = RecoveryPass.FastPass
        ''' <summary>
        ''' While True the worker waits in oh_offload before every range and every slice. It starts
        ''' True, so nothing is read until play_bytestofill(False) builds a fill pattern and clears
        ''' it.
        ''' </summary>
        Friend Thread_Canfill As Boolean = True
        ''' <summary>
        ''' Set by the stop override. Every worker loop checks it; once it is set, the retry loop
        ''' keeps unread ranges and the end-of-run summary no longer disables the controls.
        ''' </summary>
        Friend markrally As Boolean = False
        ''' <summary>
        ''' Set by im_doit when all passes are over; from then on the tick drops the per-pass status
        ''' text and writes the elapsed-time summary instead.
        ''' </summary>
        Friend suppress_timerstring As Boolean = False
        Private Job_Overview As DiskDevice
        Private Job_Bad As DiskDevice
        ''' <summary>
        ''' Per-pass slice limits in bytes, indexed by mypass; entry 3 is replaced in the
        ''' constructor from the device. A slice must fit in the 2 MiB mytempbuffer, and a failed
        ''' slice must be a multiple of 512 for oh_sectorbuffer.
        ''' </summary>
        Friend slicemaxbytes As Long() = {262144, 32768, 512, 512}
        ''' <summary>
        ''' Per-pass read timeouts, passed to hxu and treated as milliseconds by oh_gameout. The
        ''' sector pass gets the shortest limit (100); the slow pass and the retries get the longest
        ''' (1000).
        ''' </summary>
        Friend slicetimeouts As Integer() = {500, 1000, 100, 1000}
        ''' <summary>
        ''' Indexed 0 to 4 like mysectormarkqueues. jobsize holds the byte total queued for each
        ''' pass, BytesWritten the bytes processed so far, and the tick shows their ratio for each
        ''' pass.
        ''' </summary>
        Private jobsize As Long() = New Long(4) {}
        Private BytesWritten As Long() = New Long(4) {}
        ''' <summary>
        ''' Retry limit compared with myzerofixed in im_doit: 0 skips the retries entirely, and
        ''' Unlimited removes the limit.
        ''' </summary>
        Friend retry_retrymax As anw = anw.None
        Friend job_flag As Boolean = False
        ''' <summary>
        ''' One range queue per pass, plus an extra at index 4. A failed slice in pass p goes to
        ''' queue p+1, so the retry pass (3) collects into queue 4.
        ''' </summary>
        Private mysectormarkqueues As PositionSet() = New PositionSet(4) {}
        ''' <summary>
        ''' Fires every second on the application dispatcher, so oh_time_tick runs on the UI thread.
        ''' It is started in the constructor and is disabled by the tick itself when the final
        ''' summary first appears after a normal end.
        ''' </summary>
        Private oh_time_mgr As New DispatcherTimer(New TimeSpan(0, 0, 1), DispatcherPriority.Normal, AddressOf oh_time_tick, Application.Current.Dispatcher)
        ''' <summary>
        ''' Buffer that hxu reads each slice into; 2 MiB covers the largest fixed slice limit of 256
        ''' KiB.
        ''' </summary>
        Private mytempbuffer As Byte() = New Byte(2097151) {}
        ''' <summary>
        ''' Write-side input read by oh_byte36. im_disk_job updates it through BenchmarkEngine.kjt
        ''' only after offloadtothread shows that the previous write has finished.
        ''' </summary>
        Private zajobnewmybytes As Byte() = New Byte(2097151) {}
        ''' <summary>
        ''' Address and size of the slice currently being read; shared by the read, the queue
        ''' updates and the hand-off in im_disk_job.
        ''' </summary>
        Private myjustread_addr As Long
        Private myjustread_size As Long
        Private zajobnewwriteaddr_absolute As Long
        Private zajobnewwritesize As Long
        ''' <summary>
        ''' One 512-byte sector of the fill pattern, built by play_bytestofill and copied over every
        ''' sector of a failed slice.
        ''' </summary>
        Private bytestofill As Byte() = New Byte(511) {}
        ''' <summary>
        ''' Worker thread running im_doit. It is started at the end of the constructor and set to
        ''' Nothing by im_doit when it ends, which __n74ed29c0799ce22a90c61233 reports as finished.
        ''' </summary>
        Private zajobthread_im As New Thread(AddressOf im_doit)
        Private zzz_lastclock As New Date(0)
        ''' <summary>
        ''' Starts signalled so the first WaitOne passes. oh_byte36 sets it after each write, and
        ''' im_disk_job waits on it before replacing the hand-off fields, so at most one write is
        ''' pending.
        ''' </summary>
        Private offloadtothread As New AutoResetEvent(True)
        ''' <summary>
        ''' Set once per process by the shared constructor. When True, oh_byte36 skips the write but
        ''' still signals offloadtothread, so reading carries on.
        ''' </summary>
        Private Shared shift_held As Boolean = False
        ''' <summary>
        ''' Sector number (address / 512) of the last slice read, shown by the tick; -1 until the
        ''' first read.
        ''' </summary>
        Private my_sectorcounter As Long = -1
        ''' <summary>
        ''' Start time of the job, recorded on the first play_bytestofill call; the final summary
        ''' and the last log line measure elapsed time from it.
        ''' </summary>
        Private myzzz_clock As New Date(0)
        ''' <summary>
        ''' myzerofixed counts consecutive retry rounds with my_delta_reads = 0, mysecondbadcounter
        ''' counts finished retry rounds, and my_delta_reads is the size difference of the last
        ''' round. All three are written by im_doit and shown by the tick.
        ''' </summary>
        Private myzerofixed As Integer = 0
        Private mysecondbadcounter As Integer = 0
        Private my_delta_reads As Long = 0

        ''' <summary>
        ''' Refreshes each pass's progress row and, after the run, the summary. Each row gets lwn in
        ''' thousandths of its jobsize done, lwo as lwn \ 10 with the status text appended, and is
        ''' pushed through lwq on the dispatcher. Example: 3 MiB done of 4 MiB gives lwn 750 and a
        ''' shown value of 75. A pass with an empty jobsize counts as done (1000), and rows for
        ''' passes not yet reached are built from 0 of 1, so they show 0.
        ''' </summary>
        Private Sub oh_time_tick(sender As Object, e As EventArgs)

            ' The status text starts with the sector counter. In retries, once a round has
            ' finished, it adds my_delta_reads formatted as a size, or, when that is 0, the
            ' myzerofixed streak.
            Dim oh_time_text As String = String.Format(ResourceStrings.dyq(727026119), my_sectorcounter)

            If mypass = RecoveryPass.Retries AndAlso mysecondbadcounter > 0 Then
                If my_delta_reads > 0 Then
                    oh_time_text &= String.Format(ResourceStrings.dyq(727026134), mysecondbadcounter, SizeFormatter.FormatSize(my_delta_reads))
                Else
                    oh_time_text &= String.Format(ResourceStrings.dyq(727026062), mysecondbadcounter, myzerofixed)
                End If

            End If

            If suppress_timerstring Then
                oh_time_text = Nothing
            End If

            'fastpass
            Dim fast As dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd = bitcounter_fastpass
            Dim fast_good As Long = BytesWritten(0)
            Dim fast_good_size As Long = jobsize(0)
            ' Only the row of the current pass carries the status text; the other rows show just
            ' their percentage.
            Dim fast_text As String = CStr(IIf(mypass = RecoveryPass.FastPass, oh_time_text, Nothing))

            Dim fast_perce As New dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd.ProgressState
            fast_perce.lwp = fast

            ' While BenchmarkEngine.kic is set, no row is updated, but the size labels below still
            ' are.
            If Not BenchmarkEngine.kic Then
                fast_perce.lwn = 0
                ' A finished or empty pass shows 1000. Otherwise the ratio is rounded by CInt and
                ' clamped to 0..1000; for example, 1 byte of 3 gives 333.33, so lwn is 333 and the
                ' shown value is 33.
                If fast_good >= fast_good_size Or fast_good_size = 0 Then
                    fast_perce.lwn = 1000
                Else
                    Dim fast_division As Double = fast_good / fast_good_size * 1000
                    fast_perce.lwn = Math.Min(Math.Max(CInt(fast_division), 0), 1000)
                End If

                fast_perce.lwo = String.Format(ResourceStrings.dyq(726951496), fast_perce.lwn \ 10)
                If Not String.IsNullOrWhiteSpace(fast_text) Then
                    fast_perce.lwo = fast_perce.lwo & ResourceStrings.dyq(726940507) & fast_text
                End If

                Application.Current.Dispatcher.Invoke(AddressOf fast_perce.lwq)
            End If

            ' Rows are nested in pass order, and a row uses its counters only once mypass has
            ' reached it. The Else branches further down draw unreached rows as 0 of 1, which is
            ' empty.
            If mypass > 0 Then
                'slowpass
                Dim slow As dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd = bitcounter_slowpass
                Dim slow_good As Long = BytesWritten(1)
                Dim slow_good_size As Long = jobsize(1)
                Dim slow_text As String = CStr(IIf(mypass = RecoveryPass.SlowPass, oh_time_text, Nothing))

                Dim slow_perce As New dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd.ProgressState
                slow_perce.lwp = slow

                If Not BenchmarkEngine.kic Then
                    slow_perce.lwn = 0
                    If slow_good >= slow_good_size Or slow_good_size = 0 Then
                        slow_perce.lwn = 1000
                    Else
                        Dim slow_division As Double = slow_good / slow_good_size * 1000
                        slow_perce.lwn = Math.Min(Math.Max(CInt(slow_division), 0), 1000)
                    End If

                    slow_perce.lwo = String.Format(ResourceStrings.dyq(726951496), slow_perce.lwn \ 10)
                    If Not String.IsNullOrWhiteSpace(slow_text) Then
                        slow_perce.lwo = slow_perce.lwo & ResourceStrings.dyq(726940507) & slow_text
                    End If

                    Application.Current.Dispatcher.Invoke(AddressOf slow_perce.lwq)
                End If

                If mypass > 1 Then
                    'sectorpass
                    Dim sector As dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd = bitcounter_sectorpass
                    Dim sector_good As Long = BytesWritten(2)
                    Dim sector_good_size As Long = jobsize(2)
                    Dim sector_text As String = CStr(IIf(mypass = RecoveryPass.SectorPass, oh_time_text, Nothing))

                    Dim sector_perce As New dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd.ProgressState
                    sector_perce.lwp = sector

                    If Not BenchmarkEngine.kic Then
                        sector_perce.lwn = 0
                        If sector_good >= sector_good_size Or sector_good_size = 0 Then
                            sector_perce.lwn = 1000
                        Else
                            Dim sector_division As Double = sector_good / sector_good_size * 1000
                            sector_perce.lwn = Math.Min(Math.Max(CInt(sector_division), 0), 1000)
                        End If

                        sector_perce.lwo = String.Format(ResourceStrings.dyq(726951496), sector_perce.lwn \ 10)
                        If Not String.IsNullOrWhiteSpace(sector_text) Then
                            sector_perce.lwo = sector_perce.lwo & ResourceStrings.dyq(726940507) & sector_text
                        End If

                        Application.Current.Dispatcher.Invoke(AddressOf sector_perce.lwq)
                    End If

                    ' At mypass Bad (4) every row takes this path with its real counters, and no
                    ' row gets the status text because none matches Bad.
                    If mypass > 2 Then
                        'retries
                        Dim retries As dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd = bitcounter_singlepass
                        Dim re_good As Long = BytesWritten(3)
                        Dim re_good_size As Long = jobsize(3)
                        Dim re_text As String = CStr(IIf(mypass = RecoveryPass.Retries, oh_time_text, Nothing))

                        Dim retries_perce As New dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd.ProgressState
                        retries_perce.lwp = retries

                        If Not BenchmarkEngine.kic Then
                            retries_perce.lwn = 0
                            If re_good >= re_good_size Or re_good_size = 0 Then
                                retries_perce.lwn = 1000
                            Else
                                Dim re_division As Double = re_good / re_good_size * 1000
                                retries_perce.lwn = Math.Min(Math.Max(CInt(re_division), 0), 1000)
                            End If

                            retries_perce.lwo = String.Format(ResourceStrings.dyq(726951496), retries_perce.lwn \ 10)
                            If Not String.IsNullOrWhiteSpace(re_text) Then
                                retries_perce.lwo = retries_perce.lwo & ResourceStrings.dyq(726940507) & re_text
                            End If

                            Application.Current.Dispatcher.Invoke(AddressOf retries_perce.lwq)
                        End If
                    Else

                        ' Unreached retries row: 0 of 1 yields lwn 0 and no text.
                        Dim retries_none As dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd = bitcounter_singlepass
                        Dim retries_nonegood As Long = 0
                        Dim retries_nonegoodsize As Long = 1
                        Dim retries_nonetext As String = Nothing

                        Dim retries_none_perce As New dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd.ProgressState
                        retries_none_perce.lwp = retries_none

                        If Not BenchmarkEngine.kic Then
                            retries_none_perce.lwn = 0
                            If retries_nonegood >= retries_nonegoodsize Or retries_nonegoodsize = 0 Then
                                retries_none_perce.lwn = 1000
                            Else
                                Dim retries_nonedivision As Double = retries_nonegood / retries_nonegoodsize * 1000
                                retries_none_perce.lwn = Math.Min(Math.Max(CInt(retries_nonedivision), 0), 1000)
                            End If

                            retries_none_perce.lwo = String.Format(ResourceStrings.dyq(726951496), retries_none_perce.lwn \ 10)
                            If Not String.IsNullOrWhiteSpace(retries_nonetext) Then
                                retries_none_perce.lwo = retries_none_perce.lwo & ResourceStrings.dyq(726940507) & retries_nonetext
                            End If

                            Application.Current.Dispatcher.Invoke(AddressOf retries_none_perce.lwq)
                        End If

                    End If
                Else

                    Dim sectornone As dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd = bitcounter_sectorpass
                    Dim sectornone_good As Long = 0
                    Dim sectornone_size As Long = 1
                    Dim sectornone_text As String = Nothing

                    Dim sectornone_perce As New dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd.ProgressState
                    sectornone_perce.lwp = sectornone

                    If Not BenchmarkEngine.kic Then
                        sectornone_perce.lwn = 0
                        If sectornone_good >= sectornone_size Or sectornone_size = 0 Then
                            sectornone_perce.lwn = 1000
                        Else
                            Dim sectornone_division As Double = sectornone_good / sectornone_size * 1000
                            sectornone_perce.lwn = Math.Min(Math.Max(CInt(sectornone_division), 0), 1000)
                        End If

                        sectornone_perce.lwo = String.Format(ResourceStrings.dyq(726951496), sectornone_perce.lwn \ 10)
                        If Not String.IsNullOrWhiteSpace(sectornone_text) Then
                            sectornone_perce.lwo = sectornone_perce.lwo & ResourceStrings.dyq(726940507) & sectornone_text
                        End If

                        Application.Current.Dispatcher.Invoke(AddressOf sectornone_perce.lwq)
                    End If

                End If
            Else

                ' Unreached slow row, drawn the same empty way during the fast pass.
                Dim slownone As dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd = bitcounter_slowpass
                Dim slownone_good As Long = 0
                Dim slownone_size As Long = 1
                Dim slownone_text As String = Nothing

                Dim slownone_perce As New dje_zWRAYWVQU9NALPGPKUJCA3T9SELEQ_ejd.ProgressState
                slownone_perce.lwp = slownone

                If Not BenchmarkEngine.kic Then
                    slownone_perce.lwn = 0
                    If slownone_good >= slownone_size Or slownone_size = 0 Then
                        slownone_perce.lwn = 1000
                    Else
                        Dim slownone_division As Double = slownone_good / slownone_size * 1000
                        slownone_perce.lwn = Math.Min(Math.Max(CInt(slownone_division), 0), 1000)
                    End If

                    slownone_perce.lwo = String.Format(ResourceStrings.dyq(726951496), slownone_perce.lwn \ 10)
                    If Not String.IsNullOrWhiteSpace(slownone_text) Then
                        slownone_perce.lwo = slownone_perce.lwo & ResourceStrings.dyq(726940507) & slownone_text
                    End If

                    Application.Current.Dispatcher.Invoke(AddressOf slownone_perce.lwq)
                End If

            End If

            ' Size labels show every pass's jobsize, including passes not yet started, whose
            ' totals grow as earlier passes add failed slices.
            BitsRecoveredOfGoodText_fastpass.Text = SizeFormatter.FormatSize(jobsize(0))
            BitsRecoveredOfGoodText_slowpass.Text = SizeFormatter.FormatSize(jobsize(1))
            BitsRecoveredOfGoodText_sectorpass.Text = SizeFormatter.FormatSize(jobsize(2))
            BitsRecoveredOfGoodText_singlepass.Text = SizeFormatter.FormatSize(jobsize(3))
            ' Final summary, shown once the run is over.
            If suppress_timerstring Then
                Dim time_since_startup As TimeSpan = Now.Subtract(myzzz_clock)
                ' Elapsed time is split into hours and minutes: for example, 125.4 total minutes
                ' rounds to 125, giving 2 hours and 5 minutes. The hour part is empty below one
                ' hour and uses its own singular form at exactly one; the minute part does the
                ' same at one.
                Dim my_minutes As Integer = CInt(time_since_startup.TotalMinutes)
                Dim my_hours As Integer = my_minutes \ 60

                my_minutes = my_minutes Mod 60

                Dim my_hour_string As String = String.Empty
                If my_hours = 1 Then
                    my_hour_string = ResourceStrings.dyq(727025762)
                ElseIf my_hours > 1 Then
                    my_hour_string = String.Format(ResourceStrings.dyq(727025782), my_hours)
                End If
                Dim my_minute_string As String = String.Format(ResourceStrings.dyq(727025735), my_minutes)

                If my_minutes = 1 Then my_minute_string = ResourceStrings.dyq(727025753)


                Dim my_time_string As String = String.Format(ResourceStrings.dyq(726963841), my_hour_string, my_minute_string)
                Dim oh_text As String

                ' While jobsize(3) is non-zero, the summary also gives that size and the mff of
                ' queue 3; otherwise it uses a shorter form with only the time.
                If jobsize(3) > 0 Then
                    oh_text = String.Format(ResourceStrings.dyq(727025709), my_time_string, SizeFormatter.FormatSize(jobsize(3)), mysectormarkqueues(3).mff)

                Else
                    oh_text = String.Format(ResourceStrings.dyq(727025682), my_time_string)
                End If

                ' Acting only when the text changes keeps the steps below from repeating every
                ' second. After a normal end they call aef.iib and disable two controls and the
                ' timer itself, so the summary is written once. After a stop, or with kic set, the
                ' timer keeps running and only the text is refreshed.
                If BitsRecovering_warningtext.Text <> oh_text Then
                    BitsRecovering_warningtext.Text = oh_text
                    If Not markrally AndAlso Not BenchmarkEngine.kic Then
                        aef.iib()


                        Application.Current.Dispatcher.Invoke(Sub()
                                                                  my_save.__n8f74fc8f2c9b960362ceebc2().IsEnabled = False
                                                                  my_save.__nb6881c5942544815fbef05bc().IsEnabled = False
                                                                  oh_time_mgr.IsEnabled = False

                                                              End Sub)


                    End If

                End If
            End If
        End Sub

        ''' <summary>
        ''' Write half of a slice hand-off. Unless shift_held is set, it passes the fields filled by
        ''' im_disk_job to Job_Bad's method, then signals offloadtothread so the worker may refill
        ''' them. The Set must run on every call, or the worker stays blocked in WaitOne.
        ''' </summary>
        Private Sub oh_byte36()
            If shift_held = False Then
                Job_Bad.__n4a6e255a6d4b4f61f5a6cc31(zajobnewwriteaddr_absolute, zajobnewmybytes, zajobnewwritesize, 0, 0)
            End If

            offloadtothread.Set()
        End Sub

        ''' <summary>
        ''' Pauses the worker (sender True) or resumes it (sender False). Resuming first rebuilds
        ''' bytestofill from whichever of the three fill options is checked. On invalid input it
        ''' shows an error and returns False without changing Thread_Canfill, so the worker stays
        ''' paused. The caption follows the new state, one control is enabled only while paused, and
        ''' the first call records the start time.
        ''' </summary>
        Friend Function play_bytestofill(sender As Boolean) As Boolean

            If sender = False Then
                Trace.Assert(bytestofill.Length = 512)
                If my_save.__n292cdc1454528a5376adae67().IsChecked Then
                    Array.Clear(bytestofill, 0, 512)
                ElseIf my_save.__n4b9e1e08a115d1b5b0047fc5().IsChecked Then
                    ' Text option: the text's ASCII bytes repeat across the 512-byte sector, so
                    ' "AB" gives ABAB and so on. Empty text is rejected because there would be no
                    ' bytes to repeat.
                    Dim fill_text As String = my_save.__n2990dd0b4c2213b2087812df().Text

                    If fill_text.Length = 0 Then
                        MessageBox.Show(ResourceStrings.dyq(727025919), ResourceStrings.dyq(726973857), MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End If
                    Dim fill_blockbytes As Byte() = System.Text.Encoding.ASCII.GetBytes(fill_text)
                    Dim myci As Integer = 0
                    For myb = 0 To (512 - 1)
                        bytestofill(myb) = fill_blockbytes(myci)
                        myci = (myci + 1) Mod fill_blockbytes.Length
                    Next


                ElseIf my_save.__nb21490ce6bb766cf150d7471().IsChecked Then
                    ' Byte option: the trimmed text must be exactly two characters and is
                    ' converted by CByte after a resource-string prefix. A different length or a
                    ' failed conversion is rejected with the same message.
                    Dim fill_text As String = my_save.__n3a9b7e0c8467ff55836ff7ba().Text.Trim
                    If fill_text.Length <> 2 Then
                        MessageBox.Show(ResourceStrings.dyq(727025838), ResourceStrings.dyq(726973857), MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End If
                    Dim fill_byte As Byte
                    Try
                        fill_byte = CByte(ResourceStrings.dyq(726981815) & fill_text)
                    Catch
                        MessageBox.Show(ResourceStrings.dyq(727025838), ResourceStrings.dyq(726973857), MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End Try

                    For myb = 0 To (512 - 1)
                        bytestofill(myb) = fill_byte
                    Next

                Else
                    ' No option checked is treated as an engine error.
                    Throw New BenchmarkEngine.EngineException()
                End If
            End If


            Thread_Canfill = sender
            If Thread_Canfill Then
                my_save.__nab7fa49f2bc5059739a62b4e().Text = ResourceStrings.dyq(727027556)


                my_save.__na413101d2a330de033cc1cc4().IsEnabled = True
            Else
                my_save.__nab7fa49f2bc5059739a62b4e().Text = ResourceStrings.dyq(727027540)
                my_save.__na413101d2a330de033cc1cc4().IsEnabled = False

            End If
            ' Date(0) marks the clock as unset, so only the first call records the start time.
            If myzzz_clock.Ticks = 0 Then
                myzzz_clock = Now
            End If
            Return True
        End Function

        ''' <summary>
        ''' Overwrites the first mybytes of the buffer with bytestofill, one 512-byte sector per
        ''' parallel iteration; mybytes must be a multiple of 512, and 32768, for example, gives 64
        ''' sectors. After a failed read this makes the bytes handed to oh_byte36 the fill pattern.
        ''' </summary>
        Private Sub oh_sectorbuffer(mybytebuffer As Byte(), mybytes As Integer)
            Trace.Assert((mybytes And 511) = 0)
            Dim totalsectors As Integer = mybytes \ 512
            Parallel.For(0, totalsectors, Sub(i) Array.Copy(bytestofill, 0, mybytebuffer, i * 512, 512))


        End Sub

        ''' <summary>
        ''' Blocks the worker in 100 ms sleeps while paused; a stop (markrally) or
        ''' BenchmarkEngine.kic also ends the wait.
        ''' </summary>
        Private Sub oh_offload()
            Do While Thread_Canfill AndAlso Not BenchmarkEngine.kic AndAlso Not markrally
                Thread.Sleep(100)
            Loop
        End Sub

        ''' <summary>
        ''' Sends buffered ranges to the map: queueA entries go through zzz_dogoutput and queueB
        ''' entries through zzz_dogbad, then both are emptied and the time is stamped. Unless sender
        ''' is True, it runs at most once per second, measured from mylasttickqueueA, which the
        ''' caller keeps across calls. im_disk_job forces a run after a failed read, before that
        ''' slice is marked, and at the end of each range.
        ''' </summary>
        Private Sub im_yielddrive(queueA As PositionSet, queueB As PositionSet, ByRef mylasttickqueueA As Date, ByVal sender As Boolean)
            If queueA.mff = 0 AndAlso queueB.mff = 0 Then
                Exit Sub
            End If

            If sender = False Then
                Dim timespagnostic As Date = Now()
                Dim mytimediff As TimeSpan = timespagnostic.Subtract(mylasttickqueueA)
                If mytimediff.TotalSeconds <= 1 Then
                    Exit Sub
                End If
            End If

            ' Each zzz_dog call blocks on the UI dispatcher, so a flush costs one UI round trip
            ' per buffered entry.
            For Each entera1 As PositionSet.qg In queueA
                zzz_dogoutput(entera1.fdn(), entera1.mfh)
            Next
            For Each entera1 As PositionSet.qg In queueB
                zzz_dogbad(entera1.fdn(), entera1.mfh)
            Next
            ' fcp and fco are reset directly, so the same PositionSet objects keep collecting for
            ' the rest of the pass.
            queueA.fcp = -1
            queueA.fco.Clear()
            queueB.fcp = -1
            queueB.fco.Clear()
            mylasttickqueueA = Now

        End Sub

        ''' <summary>
        ''' Returns True for count 0, and for count 1 when pz(0) is 0 or 255. Otherwise pz(0) must
        ''' be 0 or 255, and eqf, given the buffer and the buffer one byte further on over count-1
        ''' bytes, must return 0.
        ''' </summary>
        Private Shared Function checkifzeros(pz As Byte(), count As Integer) As Boolean

            If count = 0 Then
                Return True
            End If

            If (pz(0) <> 0) AndAlso (pz(0) <> 255) Then
                Return False
            End If

            If count = 1 Then
                Return True
            End If


            ' Pinned so the array cannot move while eqf works on its raw address; the handle is
            ' freed right after.
            Dim pinnn As GCHandle = GCHandle.Alloc(pz, GCHandleType.Pinned)
            Dim value2 As New IntPtr(pinnn.AddrOfPinnedObject().ToInt64())
            Dim myzx As Integer = 0
            myzx = NativeMemory.eqf(value2, New IntPtr(value2.ToInt64() + 1), New IntPtr(count - 1))
            pinnn.Free()
            Return (myzx = 0)
        End Function

        ''' <summary>
        ''' One pass over mysectormarkqueues(mypass). For each range that fdi supplies, the inner
        ''' loop reads slices of at most slicemaxbytes(mypass); a 1,000,000-byte range in the fast
        ''' pass becomes three 262,144-byte slices and one of 213,568. A readable slice is sorted by
        ''' checkifzeros into diskgood or originalqueue; a failed one is added to the next pass's
        ''' queue and jobsize. Either way the slice is counted, passed to fct on the current queue
        ''' and handed to oh_byte36.
        ''' </summary>
        Private Sub im_disk_job()
            Dim myGoodSW As New Stopwatch
            Dim originalqueue As New PositionSet
            Dim diskgood As New PositionSet

            Dim now_addr As Long
            Dim now_size As Long

            Dim disk_imya_now_tick As Date = Now


            ' Replaces the running total that the previous pass built up while adding failed
            ' slices with this queue's mfe.
            jobsize(mypass) = mysectormarkqueues(mypass).mfe
            Logger.eln(ResourceStrings.dyq(727027654), mypass, Job_Overview.DisplayName, SizeFormatter.FormatSize(jobsize(mypass)))
            ' Signals first so the first WaitOne of this pass does not wait for a write that was
            ' never started.
            offloadtothread.Set()
            Do While Not mysectormarkqueues(mypass).fcy() AndAlso Not BenchmarkEngine.kic AndAlso Not markrally
                oh_offload()


                ' fdi supplies now_addr and now_size for the next range.
                mysectormarkqueues(mypass).fdi(now_addr, now_size)

                'get slice
                Do While (now_size > 0) AndAlso Not BenchmarkEngine.kic AndAlso Not markrally
                    oh_offload()
                    Dim slice_size As Long = Math.Min(now_size, slicemaxbytes(mypass))

                    myjustread_addr = now_addr
                    myjustread_size = slice_size

                    ' Shifting by 9 divides by 512: address 1,048,576 shows as sector 2048.
                    my_sectorcounter = myjustread_addr >> 9


                    myGoodSW.Restart()
                    ' hxu gets the slice address, buffer, size and the pass's timeout; its result
                    ' decides how the slice is recorded.
                    If Job_Overview.hxu(myjustread_addr, mytempbuffer, myjustread_size, 0, slicetimeouts(mypass)) Then
                        myGoodSW.Stop()
                        If checkifzeros(mytempbuffer, CInt(myjustread_size)) Then
                            diskgood.fcs(myjustread_addr, myjustread_size)
                            oh_gameout(anx.Blank, CInt(myGoodSW.ElapsedMilliseconds), slicetimeouts(mypass))

                        Else
                            originalqueue.fcs(myjustread_addr, myjustread_size)
                            oh_gameout(anx.Data, CInt(myGoodSW.ElapsedMilliseconds), slicetimeouts(mypass))

                        End If
                        ' Rate-limited flush of the buffered readable ranges.
                        im_yielddrive(originalqueue, diskgood, disk_imya_now_tick, False)
                    Else
                        myGoodSW.Stop()
                        oh_gameout(anx.Failed, CInt(myGoodSW.ElapsedMilliseconds), slicetimeouts(mypass))

                        ' Forced flush, so ranges read before this failure reach the map before
                        ' the failure is marked.
                        im_yielddrive(originalqueue, diskgood, disk_imya_now_tick, True)

                        ' Queue mypass+1 exists for every pass run here (0 to 3), since the array
                        ' holds five queues.
                        mysectormarkqueues(mypass + 1).fcs(myjustread_addr, myjustread_size)

                        jobsize(mypass + 1) += myjustread_size

                        ' Failures in the fast and slow passes go through zzz_dograde; those in
                        ' the sector pass and the retries go through zzz_dogmark.
                        If mypass < 2 Then
                            zzz_dograde(myjustread_addr, myjustread_size)
                        Else
                            zzz_dogmark(myjustread_addr, myjustread_size)

                        End If

                        ' The buffer now holds the fill pattern, which the hand-off below passes
                        ' on for this slice.
                        oh_sectorbuffer(mytempbuffer, CInt(myjustread_size))

                    End If

                    now_addr += slice_size
                    now_size -= slice_size
                    ' Counted whether the read succeeded or failed, so a pass reaches its jobsize
                    ' even when every slice fails.
                    BytesWritten(mypass) += slice_size

                    mysectormarkqueues(mypass).fct(myjustread_addr, myjustread_size)

                    ' Waits until the previous slice's oh_byte36 has finished before its input
                    ' fields are replaced.
                    offloadtothread.WaitOne()


                    BenchmarkEngine.kjt(zajobnewwritesize, myjustread_size)
                    BenchmarkEngine.kjt(zajobnewwriteaddr_absolute, myjustread_addr)
                    BenchmarkEngine.kjt(mytempbuffer, zajobnewmybytes)
                    ' oh_byte36 sets offloadtothread when done, and the next WaitOne consumes that
                    ' signal.
                    ParallelRunner.gzy(ResourceStrings.dyq(727027637), AddressOf oh_byte36)

                Loop 'next slice
                ' Forced flush at the end of each range.
                im_yielddrive(originalqueue, diskgood, disk_imya_now_tick, True)

            Loop

            ' Waits for the last slice's write before the pass returns, which leaves the event
            ' unsignalled until the next pass sets it.
            offloadtothread.WaitOne()


        End Sub


        ''' <summary>
        ''' Worker thread body. It runs the fast, slow and sector passes in that order, leaving
        ''' early on a stop, then the retry rounds, then a wrap-up that runs even after a stop. The
        ''' wrap-up sets mypass to Bad, switches the tick to the summary, calls Job_Bad's method,
        ''' logs the total minutes and disables controls on the UI thread. Setting zajobthread_im to
        ''' Nothing last marks the job as finished.
        ''' </summary>
        Friend Sub im_doit()

            mypass = RecoveryPass.FastPass
            Do
                im_disk_job()
                If BenchmarkEngine.kic OrElse markrally Then
                    Exit Do
                End If
                ' CType is needed because mypass + 1 is an Integer.
                mypass = CType(mypass + 1, RecoveryPass)

            Loop While mypass <= 2

            mypass = RecoveryPass.Retries
            ' Each round reads what is in queue 3. What fails again is collected in queue 4, which
            ' then becomes queue 3. Rounds end when nothing is left, when retry_retrymax is zero,
            ' when myzerofixed reaches retry_retrymax, or on a stop, which keeps what is unread in
            ' queue 3.
            Do While Not retry_retrymax = 0 AndAlso mysectormarkqueues(3).mfe > 0 AndAlso Not BenchmarkEngine.kic AndAlso Not markrally
                Logger.eln(ResourceStrings.dyq(727027615), SizeFormatter.FormatSize(mysectormarkqueues(3).mfe))
                ' Each round restarts the retries progress row from 0.
                BytesWritten(3) = 0


                im_disk_job()
                If BenchmarkEngine.kic OrElse markrally Then
                    ' Besides the unread ranges, the ranges that failed again in the interrupted
                    ' round are merged back from queue 4, so nothing is lost from queue 3.
                    For Each entera1 As PositionSet.qg In mysectormarkqueues(4)
                        mysectormarkqueues(3).fcs(entera1.fdn(), entera1.mfh)
                    Next
                    jobsize(3) = mysectormarkqueues(3).mfe
                    Exit Do
                End If
                mysecondbadcounter += 1

                'retry statistics
                my_delta_reads = jobsize(3) - mysectormarkqueues(4).mfe
                If mypass = RecoveryPass.Retries AndAlso my_delta_reads = 0 Then
                    myzerofixed += 1
                Else
                    myzerofixed = 0
                End If
                Logger.eln(ResourceStrings.dyq(727027324), SizeFormatter.FormatSize(my_delta_reads), myzerofixed)

                ' Queue 4 becomes the next round's input and a fresh queue takes its place, so
                ' failures are never collected into the queue being read.
                mysectormarkqueues(3) = mysectormarkqueues(4)
                jobsize(3) = mysectormarkqueues(4).mfe
                mysectormarkqueues(4) = New PositionSet


                ' With retry_retrymax at value 3, for example, three rounds in a row with a
                ' difference of 0 end the retries.
                If Not retry_retrymax = anw.Unlimited AndAlso myzerofixed >= retry_retrymax Then
                    Logger.eln(ResourceStrings.dyq(727027255))
                    Exit Do

                End If
            Loop
            ' Bad is never used as an index by im_disk_job; the tick uses it to show all four rows
            ' with no current-pass text.
            mypass = RecoveryPass.Bad
            suppress_timerstring = True
            Job_Bad.__na23f68753d8de5fb4e991522()

            Logger.eln(ResourceStrings.dyq(727027225), Job_Overview.DisplayName, (Now.Subtract(myzzz_clock)).TotalMinutes)

            Me.Dispatcher.Invoke(Sub()
                                     my_save.__nfdad4136dfa1d1dd4de1bdfd().IsEnabled = False
                                     my_save.__n501e1ffb0871e335f30f10a0().DisableReason = ResourceStrings.dyq(727027342)
                                     my_save.__nab7fa49f2bc5059739a62b4e().DisableReason = ResourceStrings.dyq(727027065)
                                     my_save.__n2e64e6dae1a7faafe915d602().IsEnabled = False
                                     my_save.__na413101d2a330de033cc1cc4().IsEnabled = False
                                 End Sub)
            zajobthread_im = Nothing

        End Sub

        ''' <summary>
        ''' True once the worker has finished im_doit.
        ''' </summary>
        Public Overrides Function __n74ed29c0799ce22a90c61233() As Boolean
            Return (zajobthread_im Is Nothing)
        End Function

        Public Overrides Sub __ncba93aa76e9f68841f748203(devices As HashSet(Of DiskDevice))

            Job_Overview.__ndf5fd25d5b2145db23fdb41c(devices)


        End Sub

        ''' <summary>
        ''' Values 0 to 4, in this order, serve as array indices and in comparisons such as mypass
        ''' &gt; 1; Bad is set only when the worker is done.
        ''' </summary>
        Friend Enum RecoveryPass
            FastPass
            SlowPass
            SectorPass
            Retries
            Bad
        End Enum

    End Class
End Namespace
