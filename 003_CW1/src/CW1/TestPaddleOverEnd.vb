Imports System.ComponentModel
Imports CW1

Namespace CW1
''' <summary>
''' Checks when the decoder ends an over while the sender is keying: an over must not end in
''' the pause inside a call, but must end soon after the last element. The keying is fed to a
''' real decoder through <c>InjectRawData</c>.
''' </summary>
Module TestPaddleOverEnd
    ''' <summary>
    ''' Used to reach the decoder's private instance timer handler.
    ''' </summary>
    Private Const Flags As Reflection.BindingFlags =
        Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic

    <Runtime.InteropServices.DllImport("winmm.dll")>
    Private Function timeBeginPeriod(ms As UInteger) As UInteger
    End Function

    <Runtime.InteropServices.DllImport("winmm.dll")>
    Private Function timeEndPeriod(ms As UInteger) As UInteger
    End Function

    Private Class RunResult
        Public ReadOnly Overs As New List(Of String)
        Public ReadOnly EndDelaysMs As New List(Of Double)
        Public Starts As Integer
        Public Ends As Integer
        Public LiveWpm As Integer
    End Class

    Public Function RunTests() As String
        Dim report As String
        ' Restored in Finally so the design-time context does not outlive this run.
        Dim savedLicense = LicenseManager.CurrentContext
        ' Raise the Windows timer resolution to 1 ms for the whole run.
        timeBeginPeriod(1)
        Try
            LicenseManager.CurrentContext = New System.ComponentModel.Design.DesigntimeLicenseContext
            ' This thread sleeps instead of pumping messages, so nothing may be posted back to a
            ' UI context.
            Threading.SynchronizationContext.SetSynchronizationContext(Nothing)

            Dim log As New System.Text.StringBuilder
            Dim pass = 0, fail = 0
            Dim ok As Action(Of Boolean, String) = Sub(v As Boolean, name As String)
                                                       If v Then pass += 1 Else fail += 1
                                                       log.AppendLine(If(v, "PASS ", "FAIL ") & name)
                                                   End Sub

            ' The receiver must be back within 8 dot-lengths (at least 200 ms) of the last element.
            For Each wpm In {20, 30, 40}
                ' One dot in milliseconds: 60 at 20 WPM, 40 at 30, 30 at 40; so the expected delay
                ' is 480, 320 and 240 ms, above the 200 ms floor.
                Dim unit = 1200 / wpm
                Dim delay = Math.Max(200, 8 * unit)

                ' The 7-dot word gap is an over's own interior pause, so the whole text is one over.
                Dim fullOver = KeyOvers("DN2LC 5NN", wpm, 7)
                ok(fullOver.Overs.Count = 1 AndAlso fullOver.Overs(0) = "DN2LC 5NN",
                   $"{wpm} WPM: 'DN2LC 5NN' with a 7-dot word gap is one over, every character decoded before it ends (got {Describe(fullOver.Overs)})")
                ' NaN when no end arrived; every comparison with NaN is false, so the check fails
                ' instead of throwing.
                Dim pause = If(fullOver.EndDelaysMs.Count > 0, fullOver.EndDelaysMs(0), Double.NaN)
                ok(pause >= delay - 5 AndAlso pause <= delay + 40,
                   $"{wpm} WPM: the receiver is back {pause:0} ms after the last element ({pause / unit:0.0} dot-lengths; AUTO = 8 = {delay:0} ms, live speed {fullOver.LiveWpm} WPM)")
                ok(fullOver.Starts = 1 AndAlso fullOver.Ends = 1,
                   $"{wpm} WPM: one keying start and one end, none after the over (starts {fullOver.Starts}, ends {fullOver.Ends})")
            Next

            ' A 12-dot pause between the two words ends the first over; the second word is the next one.
            Dim overs30 = KeyOvers("DN2LC 5NN", 30, 12)
            ok(overs30.Overs.Count = 2 AndAlso overs30.Overs(0) = "DN2LC" AndAlso overs30.Overs(1) = "5NN",
               $"30 WPM: a 12-dot pause ends the over, '5NN' is the next one (got {Describe(overs30.Overs)})")
            ok(overs30.Starts = 2 AndAlso overs30.Ends = 2,
               $"30 WPM, 12-dot pause: two starts and two ends (starts {overs30.Starts}, ends {overs30.Ends})")

            ' With 400 ms of TX delay the receiver is back within 440 ms of the last element.
            Dim oversTxDelay = KeyOvers("DN2LC 5NN", 30, 7, txDelayMs:=400)
            Dim pauseTxDelay = If(oversTxDelay.EndDelaysMs.Count > 0, oversTxDelay.EndDelaysMs(0), Double.NaN)
            ok(oversTxDelay.Overs.Count = 1 AndAlso pauseTxDelay >= 395 AndAlso pauseTxDelay <= 440,
               $"30 WPM, TX DELAY 400 ms: one over, the receiver back {pauseTxDelay:0} ms after the last element (got {Describe(oversTxDelay.Overs)})")

            ' The header goes first but needs the final counts, so it is inserted last.
            log.Insert(0, $"Paddle over end: {pass} passed, {fail} failed.{vbCrLf}")
            report = log.ToString()
        Finally
            ' Must match the earlier timeBeginPeriod value.
            timeEndPeriod(1)
            LicenseManager.CurrentContext = savedLicense
        End Try
        Return report
    End Function

    Private Function Describe(overs As List(Of String)) As String
        If overs.Count = 0 Then Return "no over"
        Return String.Join(" | ", overs.Select(Function(o) $"'{o}'"))
    End Function

    ''' <summary>
    ''' Keys <paramref name="text"/> as Morse at <paramref name="wpm"/> into a decoder through its
    ''' raw data input and reports the overs, the keying starts and ends, and how long after the
    ''' last element each end came.
    ''' </summary>
    Private Function KeyOvers(text As String, wpm As Integer, wordGapDots As Double,
                              Optional txDelayMs As Integer = 0) As RunResult
        Dim result As New RunResult
        ' Guards result, since the monitor's handlers and this thread may run on different
        ' threads.
        Dim sync = New Object
        Dim sw = Stopwatch.StartNew
        Dim segments = KeySegments(text, wpm, wordGapDots)
        ' Time of the last element handed to the decoder.
        Dim modelMs = 0.0
        Dim idle As New Threading.ManualResetEventSlim(False)

        Dim decoding = New FormDecoding
        Try
            decoding.StartCompetitionTimer()

            Dim monitor As New ClassQsoPaddleMonitor With {
            .FallbackWpm = wpm,
            .TxDelayOverrideMs = txDelayMs,
            .MinimumIdleGapMs = 450,
            .IdleGapMs = 2000
        }

            Using monitor
                AddHandler monitor.KeyingActivityChanged,
                    New ClassQsoPaddleMonitor.KeyingActivityChangedEventHandler(
                    Sub(active As Boolean)
                        Dim ms = sw.Elapsed.TotalMilliseconds
                        SyncLock sync
                            If active Then
                                result.Starts += 1
                            Else
                                result.Ends += 1
                                ' Delay from the moment the last element was handed to the
                                ' decoder; modelMs is written by the keying thread.
                                result.EndDelaysMs.Add(ms - Threading.Volatile.Read(modelMs))
                            End If
                        End SyncLock
                    End Sub)
                AddHandler monitor.OverCompleted,
                    New ClassQsoPaddleMonitor.OverCompletedEventHandler(
                    Sub(tokens As List(Of CwToken), raw As String, hadError As Boolean)
                        SyncLock sync
                            result.Overs.Add(raw)
                        End SyncLock
                    End Sub)
                monitor.AttachDecoder(decoding)

                ' The keyer line must precede every TX line.
                decoding.InjectRawData($"<KEYER PADDLE=2 WPM={wpm}>" & vbCrLf)
                ' Keying runs on its own thread while this one drives the decoder's timer.
                Dim worker As New Threading.Thread(
                Sub()
                    ' The first line is injected 300 ms after the worker starts.
                    Dim target = sw.Elapsed.TotalMilliseconds + 300
                    Dim counter As Long = 0
                    Dim send As Action(Of Boolean, Double) =
                        Sub(keyDown As Boolean, ms As Double)
                            ' Wait until the element is due: sleep while more than 3 ms remain,
                            ' then spin.
                            Do While sw.Elapsed.TotalMilliseconds < target
                                If target - sw.Elapsed.TotalMilliseconds > 3 Then
                                    Threading.Thread.Sleep(1)
                                Else
                                    Threading.Thread.SpinWait(50)
                                End If
                            Loop
                            counter += 1
                            ' Line format: counter, 0 for key down or 1 for key up, duration in
                            ' microseconds (40 ms gives 40000).
                            decoding.InjectRawData($"TX:{counter} {If(keyDown, 0, 1)} {CLng(ms * 1000)}" & vbCrLf)
                            ' Written after injection so the handler's read marks the end of the
                            ' last element.
                            Threading.Volatile.Write(modelMs, sw.Elapsed.TotalMilliseconds)
                        End Sub
                    ' A key-up of 1.5 s before the first element.
                    send(False, 1500)
                    For Each seg In segments
                        ' Each line is injected once its segment has elapsed, so it reports a
                        ' finished element.
                        target += seg.Item2
                        send(seg.Item1, seg.Item2)
                    Next
                    ' Set only after the last segment, which lets the tick loop start its 1.5 s
                    ' run-out.
                    idle.Set()
                End Sub) With {.IsBackground = True}
                worker.Start()

                Dim timerTick = GetType(FormDecoding).GetMethod("TimerLocalTimingDetect_Tick", Flags)
                ' Drive the decoder's timing timer by hand for at most 30 s, and stop 1.5 s
                ' after the keying has ended.
                Dim idleAt = Double.NaN
                Do While sw.Elapsed.TotalSeconds < 30
                    timerTick.Invoke(decoding, {Nothing, EventArgs.Empty})
                    If idle.IsSet AndAlso Double.IsNaN(idleAt) Then idleAt = sw.Elapsed.TotalMilliseconds
                    If Not Double.IsNaN(idleAt) AndAlso sw.Elapsed.TotalMilliseconds - idleAt > 1500 Then Exit Do
                    Threading.Thread.Sleep(50)
                Loop
                ' The worker is a background thread, so a timeout here cannot keep the process
                ' alive.
                worker.Join(2000)
                ' Read before detaching the decoder.
                result.LiveWpm = monitor.LiveWpm
                monitor.DetachDecoder()
            End Using
        Finally
            decoding.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' An over as a sequence of (key down, duration in milliseconds): the elements of a
    ''' Morse text and, between words, the word gap of <paramref name="wordGapDots"/> dot-lengths.
    ''' </summary>
    Private Function KeySegments(text As String, wpm As Integer, wordGapDots As Double) _
        As List(Of (Boolean, Double))
        ' Covers only the characters the tests key; any other character throws at the lookup.
        Dim morse As New Dictionary(Of Char, String) From {
        {"D"c, "-.."}, {"L"c, ".-.."}, {"2"c, "..---"}, {"C"c, "-.-."}, {"5"c, "....."},
        {"N"c, "-."}
    }
        Dim u = 1200 / wpm
        Dim seg As New List(Of (Boolean, Double))
        Dim liveChar = False
        For Each c In text
            If c = " "c Then
                ' The word gap replaces the 3-dot letter gap, and the reset stops a letter gap
                ' before the next word.
                seg.Add((False, wordGapDots * u))
                liveChar = False
                Continue For
            End If
            If liveChar Then seg.Add((False, 3 * u))
            Dim code = morse(c)
            For i = 0 To code.Length - 1
                seg.Add((True, If(code(i) = "."c, 1, 3) * u))
                ' No gap after the last element, so the segments end on key down unless the text
                ' ends with a space.
                If i < code.Length - 1 Then seg.Add((False, u))
            Next
            liveChar = True
        Next
        Return seg
    End Function
End Module
End Namespace
