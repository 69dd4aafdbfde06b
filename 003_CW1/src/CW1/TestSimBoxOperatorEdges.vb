' Runs self-checks of how a simulated keying box places operator key edges on a timeline, and of
' whether its decoder reads back text sent through it, and returns a PASS/FAIL report. The
' schedule checks build Morse segment lists with KeySegments and model when each edge would arrive
' over a jittered link with ArrivalsFromEmulator or ArrivalsFromBox. They pass those arrivals
' through ClassSimBox.ScheduleOperatorEdge via Schedule and measure silences inside characters
' with MaxIntraSilence. The decode checks turn a software keyer's segments into timed serial
' lines, which a feeder thread writes into ClassSimBox; its decoder output goes into a
' FormDecoding that is ticked by reflection. Every check reports through one shared closure that
' counts results.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Reflection
Imports System.Text
Imports System.Threading

Namespace CW1
Module TestSimBoxOperatorEdges

    ''' <summary>
    ''' Selects private instance members, so the form's timer tick handler can be found by
    ''' reflection.
    ''' </summary>
    Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    ''' <summary>
    ''' How far ahead of the keying line the program writes bytes.
    ''' </summary>
    Const LookaheadMs As Double = 100

    ''' <summary>
    ''' Runs the schedule checks and then the decode checks, and puts the totals line above the
    ''' individual PASS/FAIL lines.
    ''' </summary>
    Public Function RunTests() As String
        ' Restore the license context on every exit.
        Dim previous As LicenseContext = LicenseManager.CurrentContext
        Try
            ' Components created during the checks see a design-time license context.
            LicenseManager.CurrentContext = New DesigntimeLicenseContext

            ' The calling thread runs the checks without a synchronization context, and it is not
            ' put back afterwards.
            SynchronizationContext.SetSynchronizationContext(Nothing)
            Dim report As New StringBuilder
            Dim passed As Integer = 0
            Dim failed As Integer = 0

            ' All checks go through this closure, so the headline totals always equal the number
            ' of PASS and FAIL lines.
            Dim check As Action(Of Boolean, String) = Sub(ok As Boolean, name As String)
                                                          If ok Then passed += 1 Else failed += 1
                                                          report.AppendLine((If(ok, "PASS ", "FAIL ")) & name)
                                                      End Sub

            RunScheduleChecks(check)
            RunDecodeChecks(check)
            ' The totals line is inserted at index 0 only after both groups have run, because the
            ' counts are known only then.
            report.Insert(0, $"Virtual Box operator edges: {passed} passed, {failed} failed.{vbCrLf}")
            Return report.ToString()
        Finally
            LicenseManager.CurrentContext = previous
        End Try
    End Function

    Private Sub RunScheduleChecks(check As Action(Of Boolean, String))
        ' This is the silence, in dots, above which a gap after a mark is treated as closing the
        ' character.
        Dim MinRadioDotsBeforeKeyingSplit As Double = 2.2

        For Each wpm As Integer In New Integer() {28, 18, 8}
            ' The dot length follows 1200 / wpm: about 42.86 ms at 28 WPM and 150 ms at 8 WPM.
            Dim dotMs As Double = 1200 / wpm
            Dim segments As List(Of (KeyDown As Boolean, Milliseconds As Double)) = KeySegments("CQ TEST DL6TQ", wpm)
            ' The fixed seed makes the jittered arrivals repeat from run to run.
            Dim arrivals As List(Of Double) = ArrivalsFromEmulator(segments, New Random(7), 40, 20)
            Dim times As List(Of Double) = Schedule(segments, arrivals)
            Dim paced As Boolean = True
            For i As Integer = 1 To segments.Count - 1
                ' Each scheduled edge must come exactly its own segment's duration after the
                ' previous edge, so times(i) equals arrivals(0) plus the summed durations of
                ' segments 0 through i.
                If Math.Abs(times(i) - times(i - 1) - segments(i).Milliseconds) > 0.01 Then paced = False
            Next
            ' At 28 WPM the first segment is C's dash of 128.57 ms, so times(0) must be
            ' arrivals(0) plus 128.57 ms.
            check(Math.Abs(times(0) - arrivals(0) - segments(0).Milliseconds) < 0.01 AndAlso paced,
            $"Box Emulator {wpm} WPM, 20 ms jitter: every edge goes on one period after the edge before it (first mark at its end)")
            check(MaxIntraSilence(segments, times, dotMs) < 1.01,
            $"Box Emulator {wpm} WPM: the silence behind a mark inside a character is one dot")
            ' This is a control case: on raw arrivals, the gap after a dash arrives about one
            ' dash, roughly three dots, after the dash itself, so the value must exceed the
            ' threshold.
            check(MaxIntraSilence(segments, arrivals, dotMs) > MinRadioDotsBeforeKeyingSplit,
            $"Box Emulator {wpm} WPM decoded on arrival: a dash reads as {MaxIntraSilence(segments, arrivals, dotMs):0.0} dots of silence (the split before the fix)")
        Next

        Const ThinkingMs As Double = 1500
        Const LatencyMs As Double = 40
        ' About 42.86 ms, which matches the fixed 28 WPM given to every ClassSimBox here.
        Dim unitMs As Double = 1200 / 28
        Dim norm As List(Of (KeyDown As Boolean, Milliseconds As Double)) = KeySegments("CQ TEST DL6TQ", 28)
        ' A leading key-up pause stands in front of the text; ArrivalsFromBox never adds segment
        ' 0's length, so the pause arrives at latency plus jitter.
        norm.Insert(0, (False, ThinkingMs))
        Dim arrive As List(Of Double) = ArrivalsFromBox(norm, New Random(11), 40, 60)
        Dim rigTimes As List(Of Double) = Schedule(norm, arrive)
        Dim worst As Double = 0
        Dim played As Double = 0
        For i As Integer = 0 To norm.Count - 1
            ' played repeats ArrivalsFromBox's sum without jitter, so worst is how far a scheduled
            ' edge trails its jitter-free arrival.
            If i > 0 Then played += norm(i).Milliseconds
            worst = Math.Max(worst, rigTimes(i) - (played + LatencyMs))
        Next
        check(rigTimes(0) = arrive(0),
        "Box: the pause before the over goes on when it arrives")
        ' The bound is 3 × 42.86 + 60, about 188.6 ms.
        check(worst <= 3 * unitMs + 60 + 0.01,
        $"Box: no edge reaches the decoder later than one dash plus the jitter after its period ended ({worst:0} ms)")
        check(MaxIntraSilence(norm, rigTimes, unitMs) < MinRadioDotsBeforeKeyingSplit,
        $"Box with 60 ms jitter: no silence inside a character reaches the {MinRadioDotsBeforeKeyingSplit} dots that close it ({MaxIntraSilence(norm, rigTimes, unitMs):0.00} dots)")

        ' With the pause in front, the indices are 0 pause, 1 dot, 2 gap, 3 dash, 4 gap and 5 dot.
        Dim deadlines As List(Of (KeyDown As Boolean, Milliseconds As Double)) = KeySegments("R", 28)
        deadlines.Insert(0, (False, ThinkingMs))
        ' With zero jitter the arrivals are exact: 40, 82.9, 125.7, 254.3, 297.1 and 340 ms.
        Dim late As List(Of Double) = ArrivalsFromBox(deadlines, New Random(1), 40, 0)
        For i As Integer = 2 To deadlines.Count - 1
            ' Shifting every edge from the first gap on by 60 ms puts that gap at 185.7 ms. That
            ' is 102.9 ms, or 2.4 dots, after the dot, while the later gap stays one dot after its
            ' dash.
            late(i) += 60
        Next
        Dim lateRig As List(Of Double) = Schedule(deadlines, late)
        check(MaxIntraSilence(deadlines, late, unitMs) > MinRadioDotsBeforeKeyingSplit _
        AndAlso MaxIntraSilence(deadlines, lateRig, unitMs) < MinRadioDotsBeforeKeyingSplit,
        $"Box: a gap 60 ms late behind a dot splits R on arrival ({MaxIntraSilence(deadlines, late, unitMs):0.0} dots), not when held ({MaxIntraSilence(deadlines, lateRig, unitMs):0.0} dots)")

        ' With zero jitter the arrivals are 40, 3040, 3440, 3483, 5483 and 5526 ms, and each
        ' scheduled time is compared with its own arrival.
        Dim burst As New List(Of (KeyDown As Boolean, Milliseconds As Double)) From {
        (False, 1000), (True, 3000), (False, 400), (True, 43), (False, 2000), (True, 43)}
        Dim lateness As List(Of Double) = ArrivalsFromBox(burst, New Random(3), 40, 0)
        Dim bursting As List(Of Double) = Schedule(burst, lateness)
        ' After the 3 s mark, each following edge may trail its arrival by at most 750 ms.
        check(bursting(1) - lateness(1) <= 750.01 AndAlso bursting(3) - lateness(3) <= 750.01,
        $"Box: a 3 s mark holds the timeline no more than 750 ms ({bursting(1) - lateness(1):0} ms)")
        ' After the 2 s key-up, the gap must go on exactly at its arrival, and the 43 ms mark
        ' after it may trail by no more than its own length.
        check(bursting(4) = lateness(4) AndAlso bursting(5) - lateness(5) <= 43.01,
        "Box: the next over after a 2 s pause is held one element again")

        ' Abort removes the hold, the next key going on at once.
        Using sc As New ClassSimBox(Function() 28, Sub(s As String)
                                                   End Sub)
            ' A 129 ms key-down is scheduled at 1000 ms; after the abort, the gap that follows
            ' must return its own arrival time of 1010.
            sc.ScheduleOperatorEdge(1000, True, 129)
            sc.AbortText()
            check(sc.ScheduleOperatorEdge(1010, False, 43) = 1010,
            "An abort ends the hold: the next gap goes on at once")
        End Using
    End Sub

    ''' <summary>
    ''' Feeds every segment, in order, through one fresh ClassSimBox and collects the time each call
    ''' returns, so earlier lists cannot affect this one. The box always gets 28 WPM, whatever speed
    ''' the segments were built for.
    ''' </summary>
    Private Function Schedule(segments As List(Of (KeyDown As Boolean, Milliseconds As Double)), arrivals As List(Of Double)) As List(Of Double)
        Dim rig As New List(Of Double)
        Using sc As New ClassSimBox(Function() 28, Sub(s As String)
                                                   End Sub)
            For i As Integer = 0 To segments.Count - 1
                rig.Add(sc.ScheduleOperatorEdge(arrivals(i), segments(i).KeyDown, segments(i).Milliseconds))
            Next
        End Using
        Return rig
    End Function

    ''' <summary>
    ''' The longest silence, in units, between a mark and the next mark inside a character.
    ''' A gap longer on the keying line splits a letter into two (or more).
    ''' </summary>
    Private Function MaxIntraSilence(segments As List(Of (KeyDown As Boolean, Milliseconds As Double)), times As List(Of Double), unit As Double) As Double
        Dim longest As Double = 0
        For i As Integer = 0 To segments.Count - 2
            ' Only gaps of exactly one unit count, which picks out element gaps inside characters
            ' and skips the 3- and 7-dot gaps.
            If segments(i).KeyDown AndAlso Not segments(i + 1).KeyDown AndAlso Math.Abs(segments(i + 1).Milliseconds - unit) < 0.01 Then
                longest = Math.Max(longest, (times(i + 1) - times(i)) / unit)
            End If
        Next
        ' The result is 0 when no mark is followed by a one-unit gap.
        Return longest
    End Function

    ''' <summary>
    ''' Models edges written ahead of the keying line. Segment i is written about LookaheadMs before
    ''' its start in rig time, plus up to 15 ms, never before the previous write, and arrives after
    ''' latency plus up to jitterMs.
    ''' </summary>
    Private Function ArrivalsFromEmulator(segments As List(Of (KeyDown As Boolean, Milliseconds As Double)), rng As Random, latencyMs As Double, jitterMs As Double) As List(Of Double)
        Dim arrivals As New List(Of Double)
        Dim writeTime As Double = 0
        Dim rigAt As Double = 0
        Dim latest As Double = 0
        For Each segment In segments
            ' For the first segments rigAt - 100 is negative, so writeTime stays 0 and the first
            ' arrival is 40 ms plus jitter.
            writeTime = Math.Max(writeTime, rigAt - LookaheadMs + rng.NextDouble * 15)
            ' The running maximum keeps arrivals in order even when a later draw has less jitter.
            latest = Math.Max(latest, writeTime + latencyMs + rng.NextDouble * jitterMs)
            arrivals.Add(latest)
            rigAt += segment.Milliseconds
        Next
        Return arrivals
    End Function

    ''' <summary>
    ''' Models edges reported after they happen: edge i arrives at the summed durations of segments
    ''' 1 through i, plus latency and jitter.
    ''' </summary>
    Private Function ArrivalsFromBox(segments As List(Of (KeyDown As Boolean, Milliseconds As Double)), rng As Random, latencyMs As Double, jitterMs As Double) As List(Of Double)
        Dim arrivals As New List(Of Double)
        Dim plantedUs As Double = 0
        Dim latest As Double = 0
        For i As Integer = 0 To segments.Count - 1
            If i > 0 Then plantedUs += segments(i).Milliseconds
            latest = Math.Max(latest, plantedUs + latencyMs + rng.NextDouble * jitterMs)
            arrivals.Add(latest)
        Next
        Return arrivals
    End Function

    ''' <summary>
    ''' Alternates key-down and key-up segments using a 1200 / wpm dot, three-dot dashes, one-dot
    ''' element gaps, three-dot character gaps and seven-dot spaces, with no trailing gap. A
    ''' character missing from the table makes the lookup throw.
    ''' </summary>
    Private Function KeySegments(text As String, wpm As Integer) As List(Of (KeyDown As Boolean, Milliseconds As Double))
        Dim dit As New Dictionary(Of Char, String) From {
            {"C"c, "-.-."}, {"Q"c, "--.-"}, {"T"c, "-"}, {"E"c, "."}, {"S"c, "..."},
            {"D"c, "-.."}, {"L"c, ".-.."}, {"6"c, "-...."}, {"R"c, ".-."}, {"Y"c, "-.--"}}
        Dim dotMs As Double = 1200 / wpm
        Dim segments As New List(Of (KeyDown As Boolean, Milliseconds As Double))
        Dim sentChar As Boolean = False
        For Each c As Char In text
            If c = " "c Then
                segments.Add((False, 7 * dotMs))
                ' Resetting the flag keeps a three-dot gap from following a seven-dot word gap.
                sentChar = False
            Else
                If sentChar Then segments.Add((False, 3 * dotMs))
                Dim morse As String = dit(c)
                For i As Integer = 0 To morse.Length - 1
                    segments.Add((True, If(morse(i) = "."c, 1, 3) * dotMs))
                    If i < morse.Length - 1 Then segments.Add((False, dotMs))
                Next
                sentChar = True
            End If
        Next
        Return segments
    End Function

    Private Sub RunDecodeChecks(check As Action(Of Boolean, String))
        Dim text As String = "CQ TEST DL6TQ DL6TQ TEST"

        Dim heard As String = DecodeThroughVirtualBox(text, 28, True, 25)
        check(heard = text, $"Box Emulator 28 WPM: the virtual Box's decoder reads '{text}' (got '{heard}')")

        heard = DecodeThroughVirtualBox("CQ DL6TQ", 18, True, 25)
        check(heard = "CQ DL6TQ", $"Box Emulator 18 WPM: the decoder reads 'CQ DL6TQ' (got '{heard}')")

        ' Not announced: the edges go out on the Box timeline behind a 2 s pause, with 60 ms
        ' jitter.
        heard = DecodeThroughVirtualBox("CQ TEST DL6TQ", 28, False, 60)
        check(heard = "CQ TEST DL6TQ", $"Box 28 WPM with 60 ms jitter: the decoder reads 'CQ TEST DL6TQ' (got '{heard}')")
    End Sub

    Private Function DecodeThroughVirtualBox(text As String, wpm As Integer, announcedAtStart As Boolean, jitterMs As Double) As String
        Dim watch As Stopwatch = Stopwatch.StartNew
        Dim due As New BlockingCollection(Of (Milliseconds As Double, Line As String))
        ' The seed makes the jitter sequence repeat.
        Dim hold As New Random(5)
        Dim radioAt As Double = 0
        Dim radioSender As Long = 0
        Dim change As Double = Double.NaN
        Dim changedSoFar As Double = 0
        Dim confirmedChecker As Action(Of Double, Boolean, Double) =
            Sub(atMs As Double, keyDown As Boolean, ms As Double)
                radioSender += 1
                ' radioAt never decreases, so queued due times stay in order for the feeder.
                radioAt = Math.Max(radioAt, atMs + 40 + hold.NextDouble * jitterMs)
                ' Each line holds the counter, 0 for key-down or 1 for key-up, and the duration in
                ' microseconds; a 42.857 ms first mark becomes "TX:1 0 42857".
                due.Add((radioAt, $"TX:{radioSender} {If(keyDown, 0, 1)} {CLng(ms * 1000)}"))
            End Sub
        Dim decoded As String = ""

        Using emulator As New ClassSimBox(Function() wpm, Sub(s As String)
                                                          End Sub)

            Using form As New FormDecoding
                form.StartCompetitionTimer()
                ' Only the latest full decoded text is kept.
                AddHandler form.TextDecoded, Sub(all As String, sign As String) decoded = all
                ' Each decoder line is fed to the form with a CRLF terminator.
                AddHandler emulator.DecoderLine, Sub(line As String) form.InjectRawData(line & vbCrLf)
                emulator.ResetForSession(wpm)

                ' The serial feeder.
                Dim feeder As New Thread(Sub()
                                             ' The loop blocks until an item is queued, and ends
                                             ' once adding is completed and the queue is empty.
                                             For Each item In due.GetConsumingEnumerable
                                                 Dim wait As Double = (item.Milliseconds - watch.Elapsed.TotalMilliseconds)
                                                 ' The feeder sleeps until the item's due time on the
                                                 ' shared stopwatch, rounded up; overdue items are
                                                 ' written at once.
                                                 If wait > 0 Then Thread.Sleep(CInt(Math.Ceiling(wait)))
                                                 emulator.Write(Encoding.ASCII.GetBytes(item.Line & vbLf))
                                             Next
                                         End Sub) With {.IsBackground = True}
                ' As a background thread, a blocked feeder cannot keep the process alive.
                feeder.Start()

                Dim buffer As New ClassWinkeySendBuffer
                Dim keyer As New ClassSoftwareCwKeyer(buffer) With {.HostWpm = wpm}
                keyer.OnSegment = Sub(keyDown As Boolean, ms As Double)
                                      Dim now As Double = watch.Elapsed.TotalMilliseconds
                                      ' In announced mode each segment is sent at the moment the
                                      ' keyer reports it.
                                      If announcedAtStart Then
                                          confirmedChecker.Invoke(now, keyDown, ms)
                                          Return
                                      End If
                                      ' Otherwise the first segment fixes the timeline origin and
                                      ' sends a 2000 ms key-up there.
                                      If Double.IsNaN(change) Then
                                          change = now
                                          confirmedChecker.Invoke(now, False, 2000)
                                      End If
                                      ' Each segment is then placed at its end on that fixed
                                      ' timeline, as in ArrivalsFromBox, whatever the moment the
                                      ' keyer calls.
                                      changedSoFar += ms
                                      confirmedChecker.Invoke(change + changedSoFar, keyDown, ms)
                                  End Sub
                keyer.Start()

                For Each c As Char In text
                    buffer.AppendCharacter(c)
                Next
                keyer.SignalWork()

                ' The form's private tick handler is called directly every 50 ms.
                Dim waveCycle As MethodInfo = GetType(FormDecoding).GetMethod("TimerLocalTimingDetect_Tick", Flags)
                Dim quietSinceMs As Double = Double.NaN
                While watch.Elapsed.TotalSeconds < 60
                    waveCycle.Invoke(form, New Object() {Nothing, EventArgs.Empty})

                    ' due.Count drops to 0 as soon as the feeder takes the last item, which may
                    ' still be waiting for its due time. So the loop ends only after 2000 ms of
                    ' continuous quiet, or at 60 s.
                    Dim settled As Boolean = Not keyer.IsBusy AndAlso Not buffer.HasPending AndAlso due.Count = 0
                    If settled AndAlso Double.IsNaN(quietSinceMs) Then quietSinceMs = watch.Elapsed.TotalMilliseconds
                    If Not settled Then quietSinceMs = Double.NaN
                    If Not Double.IsNaN(quietSinceMs) AndAlso watch.Elapsed.TotalMilliseconds - quietSinceMs > 2000 Then Exit While
                    Thread.Sleep(50)
                End While

                keyer.Stop()
                ' This ends the feeder's loop, and Join then waits at most 2 s for the thread.
                due.CompleteAdding()
                feeder.Join(2000)
            End Using
        End Using

        ' Runs of spaces and line breaks collapse to single spaces, so "CQ  TEST" followed by CRLF
        ' compares as "CQ TEST".
        Return String.Join(" ", decoded.Split(New Char() {" "c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
    End Function
End Module
End Namespace
