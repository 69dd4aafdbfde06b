' Self-tests of the serial keying, run in a fixed order by RunTests, each reporting through one
' shared check action that counts results and appends a PASS or FAIL line. KeyPeriods turns a text
' into the expected Morse mark and gap lengths. For the offline checks, Arrivals turns those
' lengths into timed edges, Simulate steps a replay through the edges, and Compare measures the
' recorded key changes against what was sent. The real-time and port checks reuse the same period
' lists but record changes through replay hooks or through a thread polling the observer end of a
' serial pair. A port check writes a SKIP line and returns when its pair, rigctld or a port is not
' available.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace CW1

''' <summary>
''' Self-tests of the serial keying: the replay timeline offline, the
''' replay on its real thread and clock, and the Box on a virtual serial
''' pair, alone, on a port shared with the CAT pass-through, and beside a
''' real rigctld.
''' </summary>
Module TestSerialKeying

    ''' <summary>
    ''' The two ends of a virtual serial pair. The Box opens RadioPort, and its DTR and RTS outputs
    ''' are read on ObserverPort as DSR and CTS.
    ''' </summary>
    Private Const RadioPort As String = "COM25"
    Private Const ObserverPort As String = "COM26"

    ''' <summary>
    ''' Morse for the texts the tests send.
    ''' </summary>
    Private ReadOnly Morse As New Dictionary(Of Char, String) From {
        {"P"c, ".--."}, {"A"c, ".-"}, {"R"c, ".-."}, {"I"c, ".."},
        {"S"c, "..."}, {"V"c, "...-"}, {"E"c, "."}, {"T"c, "-"}}

    ''' <summary>
    ''' Runs the checks and returns the results text, one PASS or FAIL
    ''' line per check, with a count line on top.
    ''' </summary>
    Public Function RunTests() As String
        ' These counters and the builder are captured by the lambda below, so every check call
        ' updates these same locals.
        Dim passed = 0, failed = 0
        Dim sb As New StringBuilder
        Dim checkAction As Action(Of Boolean, String) =
            Sub(ok, name)
                If ok Then passed += 1 Else failed += 1
                sb.AppendLine(If(ok, "PASS ", "FAIL ") & name)
            End Sub
        ' The offline timeline checks run first. Each port check decides on its own whether to
        ' skip, so a missing pair does not stop the rest.
        RunTimelineChecks(checkAction)
        RunRealTimeChecks(checkAction, sb)
        RunBoxOnVirtualPair(checkAction, sb)
        RunSharedPortCwOnRts(checkAction, sb)
        RunRigctldThroughPassThrough(checkAction, sb)
        RunRigctldConfigChecks(checkAction)
        ' The count line goes in front only at the end, because the totals are known only after
        ' every check has run.
        sb.Insert(0, $"Serial keying: {passed} passed, {failed} failed.{vbCrLf}")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Key down and key up periods in microseconds: dot 1.2 s divided by
    ''' the WPM, dash three dots, gap one dot, between the characters
    ''' three dots, and seven dots in place of a space.
    ''' </summary>
    Private Function KeyPeriods(text As String, wpm As Integer) As List(Of (Boolean, Long))
        ' Dot length in microseconds. At 28 WPM, 1,200,000 / 28 = 42857.14, which CLng rounds to
        ' 42857 us, so a dash is 128571 us.
        Dim dotUs = CLng(1200000 / wpm)
        Dim periods As New List(Of (Boolean, Long))
        ' gapUs holds the gap still owed before the next mark. It starts at zero, so no gap comes
        ' first. A gap is emitted only when a mark follows it, so the list never ends with a gap.
        Dim gapUs As Long = 0
        For Each ch In text
            If ch = " "c Then
                ' A space replaces the three-dot gap between characters with seven dots rather
                ' than adding to it. Several spaces in a row still give a single seven-dot gap.
                gapUs = 7 * dotUs
            Else
                ' The Dictionary indexer throws KeyNotFoundException for any character missing
                ' from the table, so only letters in Morse can be used in test texts.
                Dim code = Morse(ch)
                For i = 0 To code.Length - 1
                    ' For "PA" this gives mark 1, gap 1, mark 3, gap 1, mark 3, gap 1, mark 1 (all
                    ' in dots), then gap 3 before the dot of A.
                    If gapUs > 0 Then periods.Add((False, gapUs))
                    periods.Add((True, If(code(i) = "-"c, 3 * dotUs, dotUs)))
                    ' The one-dot gap between elements is overwritten with three dots once the
                    ' character ends.
                    gapUs = dotUs
                Next
                gapUs = 3 * dotUs
            End If
        Next
        Return periods
    End Function

    ''' <summary>
    ''' A replay without key and PTT hooks, for the offline timeline checks.
    ''' </summary>
    Private Function NewReplay() As ClassSerialKeyingReplay
        ' The offline checks read key and PTT state from EvaluateLocked, so no hooks are needed,
        ' and the text callback discards its input.
        Return New ClassSerialKeyingReplay(Nothing, Nothing, Sub(text)
                                                             End Sub)
    End Function

    ''' <summary>
    ''' Feeds the arrivals into the timeline at their times, steps it to
    ''' each next due time and records the key changes, and the PTT
    ''' changes when a list is given.
    ''' </summary>
    Private Function Simulate(replay As ClassSerialKeyingReplay,
                              arrivalList As List(Of (Long, Integer, Long)),
                              untilUs As Long,
                              Optional ptt As List(Of (Long, Boolean)) = Nothing) _
        As List(Of (Long, Boolean))
        ' keyLog records only changes, as (time, new key state).
        Dim keyLog As New List(Of (Long, Boolean))
        ' The simulated clock starts at the first arrival. With no arrivals it starts at 0.
        Dim nowUs As Long = If(arrivalList.Count > 0, arrivalList(0).Item1, 0)
        Dim ai As Integer = 0
        Dim lastKey = False, lastPtt = False
        Do
            ' Every arrival due at or before now is enqueued with now as its arrival time, so
            ' edges that share a time enter together before the state is read.
            Do While ai < arrivalList.Count AndAlso arrivalList(ai).Item1 <= nowUs
                replay.EnqueueLocked(nowUs, arrivalList(ai).Item2, arrivalList(ai).Item3)
                ai += 1
            Loop
            Dim key = False, pttNow = False, led = 0L
            Dim nextDue As Long
            Dim steps = 0
            ' The replay is evaluated again while its next due time is not in the future, so
            ' events due at the same instant settle before the key is sampled. The 1000-step cap
            ' ends the loop if the due time never moves past now.
            Do
                replay.EvaluateLocked(nowUs, key, pttNow, led)
                nextDue = replay.ComputeNextDueLocked(nowUs)
                steps += 1
            Loop While nextDue <= nowUs AndAlso steps < 1000
            ' The key starts released and only changes are logged, so the log alternates and
            ' begins with a key-down. Compare relies on even indexes being key-downs.
            If key <> lastKey Then
                keyLog.Add((nowUs, key))
                lastKey = key
            End If
            If pttNow <> lastPtt Then
                ' The PTT log is optional. The null-conditional call skips it when no list is
                ' given.
                ptt?.Add((nowUs, pttNow))
                lastPtt = pttNow
            End If
            ' The clock jumps to whichever comes first: the replay's next due time or the next
            ' arrival. Long.MaxValue from both means nothing is left to happen.
            Dim nextArrival = If(ai < arrivalList.Count, arrivalList(ai).Item1, Long.MaxValue)
            Dim nextEvent = Math.Min(nextDue, nextArrival)
            ' untilUs bounds the run, so a replay that keeps scheduling work cannot loop forever.
            If nextEvent = Long.MaxValue OrElse nextEvent > untilUs Then Exit Do
            nowUs = nextEvent
        Loop
        Return keyLog
    End Function

    ''' <summary>
    ''' Arrival times of the edges of a period list: the running offset,
    ''' optionally the end of each period, the latency, random jitter and
    ''' a stall from <c>stallFromIndex</c> on, never earlier than the
    ''' arrival before. Edge 0 is key down, 1 key up.
    ''' </summary>
    Private Function Arrivals(periods As List(Of (Boolean, Long)),
                              baseUs As Long, atEnd As Boolean, latencyUs As Long,
                              jitterUs As Integer, rnd As Random,
                              Optional stallFromIndex As Integer = Integer.MaxValue,
                              Optional stallUs As Long = 0) As List(Of (Long, Integer, Long))
        Dim ret As New List(Of (Long, Integer, Long))
        ' intraOff is the sender's own time at the start of period i, the sum of all earlier
        ' period lengths. lastArr keeps the arrivals in order.
        Dim intraOff As Long = 0, lastArr As Long = 0
        For i = 0 To periods.Count - 1
            Dim key = periods(i)
            ' With atEnd the edge leaves only when its period is over, as a live key that learns a
            ' length only at the end. Example: a 42857 us first mark, base 10,000,000, latency
            ' 40,000 and no jitter arrives at 10,082,857. Random.Next(0, jitterUs) adds between 0
            ' and jitterUs - 1.
            Dim arr = baseUs + intraOff + If(atEnd, key.Item2, 0) + latencyUs +
                      If(jitterUs > 0, rnd.Next(0, jitterUs), 0) +
                      If(i >= stallFromIndex, stallUs, 0)
            ' Jitter could place an edge before the one sent earlier; clamping to the previous
            ' arrival keeps the list in time order.
            arr = Math.Max(arr, lastArr)
            lastArr = arr
            ' Edge type 0 is a mark (key down) and 1 a gap (key up), each carrying its period
            ' length.
            ret.Add((arr, If(key.Item1, 0, 1), key.Item2))
            intraOff += key.Item2
        Next
        Return ret
    End Function

    ''' <summary>
    ''' The key times beside what was sent: the largest mark error, how
    ''' much a gap shrank at most, the total gap growth, and the largest
    ''' error of the gaps shorter than two dots. Gaps before the first
    ''' mark are not judged.
    ''' </summary>
    Private Sub Compare(periods As List(Of (Boolean, Long)), keyLog As List(Of (Long, Boolean)),
                        ByRef marksOk As Boolean, ByRef maxMarkErr As Long,
                        ByRef maxGapShrink As Long, ByRef gapGrowth As Long,
                        ByRef maxElementGapErr As Long)
        ' samples holds the gaps after the first mark. A leading silence, such as the 1.5 s one
        ' inserted in a later check, is never judged. Gap i-1 lies between mark i-1 and mark i.
        Dim marks = periods.Where(Function(p) p.Item1).ToList()
        Dim firstMark = periods.FindIndex(Function(p) p.Item1)
        Dim samples = periods.Skip(firstMark).Where(Function(p) Not p.Item1).ToList()
        ' The shortest mark is taken as the dot. Enumerable.Min throws on a list without marks.
        Dim dotUs = marks.Min(Function(m) m.Item2)
        maxMarkErr = 0
        maxGapShrink = 0
        gapGrowth = 0
        maxElementGapErr = 0
        ' Only the count is tested first. When it differs, the four errors stay 0 and marksOk is
        ' False, so every caller combines the errors with ok.
        marksOk = keyLog.Count = 2 * marks.Count
        If marksOk Then
            For i = 0 To marks.Count - 1
                ' A mark's played length is its key-up time minus its key-down time, keyLog(2i+1)
                ' minus keyLog(2i).
                maxMarkErr = Math.Max(maxMarkErr,
                                      Math.Abs(keyLog(2 * i + 1).Item1 - keyLog(2 * i).Item1 - marks(i).Item2))
                If i > 0 Then
                    Dim gapUs = keyLog(2 * i).Item1 - keyLog(2 * i - 1).Item1
                    Dim sent = samples(i - 1).Item2
                    ' sent - gapUs is positive when a gap played shorter than sent. Because the
                    ' maximum starts at 0, gaps that played longer never lower it.
                    maxGapShrink = Math.Max(maxGapShrink, sent - gapUs)
                    ' Growth adds up only the gaps that played longer. Shrinking gaps do not
                    ' offset it.
                    gapGrowth += Math.Max(0L, gapUs - sent)
                    ' Gaps under two dots are the one-dot gaps inside a character. Character gaps
                    ' (3 dots) and word gaps (7 dots) are left out of this error.
                    If sent < 2 * dotUs Then
                        maxElementGapErr = Math.Max(maxElementGapErr, Math.Abs(gapUs - sent))
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The offline timeline checks: the TX:SHOW line, jittered, slow and
    ''' lagging streams, a new over after silence, the stuck-key
    ''' watchdog, PTT lead-in and tail, the playback buffer limit and
    ''' SEND text.
    ''' </summary>
    Private Sub RunTimelineChecks(check As Action(Of Boolean, String))
        Dim ok As Boolean
        Dim marksErr As Long, sent As Long, grown As Long, elementGapErr As Long

        Dim r As ClassSerialKeyingReplay = NewReplay()
        ' An idle replay at 10 s must produce this line exactly, character for character. Its
        ' JB=300ms is the buffer the next checks expect.
        check(r.DescribeShowLocked(10000000) =
              "<TX state=idle JB=300ms dep=- dep_max=- dep_avg=- thin=0 drift=- diluted=0ms dilN=0 ff=0 ff_max=0ms slip=0ms slip_max=0ms slipN=0 rtt=0ms>",
              "TX:SHOW prints the firmware's fields in the firmware's order")
        r.Dispose()

        ' In this method, sent receives the largest gap shrink and grown the total gap growth from
        ' Compare.
        Dim periods = KeyPeriods("PARIS PARIS", 28)
        Dim jitter = 20000
        r = NewReplay()
        ' Edges are sent at the start of each period (atEnd False), with 30 ms latency and up to
        ' 20 ms jitter. The fixed seed 7 makes every run the same.
        Dim arrivalList = Arrivals(periods, 10000000, False, 30000, jitter, New Random(7))
        Dim keyLog = Simulate(r, arrivalList, 30000000)
        Compare(periods, keyLog, ok, marksErr, sent, grown, elementGapErr)
        ' With the default buffer the first key-down comes exactly 300,000 us after the first edge
        ' arrived.
        check(ok AndAlso keyLog(0).Item1 = arrivalList(0).Item1 + 300000,
              "Box Emulator stream: the first mark starts one buffer (300 ms) after it arrived")
        ' 20 ms of jitter fits inside the 300 ms buffer, so the check expects zero error on every
        ' mark and gap, and no slips or fast-forwards.
        check(ok AndAlso marksErr = 0 AndAlso sent = 0 AndAlso grown = 0 AndAlso
              r.SlipCount = 0 AndAlso r.FastForwardCount = 0,
              "Box Emulator stream, 20 ms jitter: every mark and gap exactly as sent, nothing slipped or skipped")
        r.Dispose()

        periods = KeyPeriods("PARIS PARIS", 28)
        ' A 1.5 s silence is put in front, so the first mark's edge arrives 1.5 s after the base.
        ' Compare skips this leading gap.
        periods.Insert(0, (False, 1500000L))
        r = NewReplay()
        ' Edges are sent at the end of each period, with 40 ms latency and up to 60 ms jitter
        ' (seed 11). Slips and gap growth are allowed here and only reported in the message.
        arrivalList = Arrivals(periods, 10000000, True, 40000, 60000, New Random(11))
        keyLog = Simulate(r, arrivalList, 40000000)
        Compare(periods, keyLog, ok, marksErr, sent, grown, elementGapErr)
        check(ok AndAlso marksErr = 0 AndAlso r.FastForwardCount = 0,
              $"Box stream 28 WPM, 60 ms jitter: every mark played in full, nothing skipped (slips {r.SlipCount}, gaps longer by {grown \ 1000} ms in total)")
        ' Gaps may shrink by at most 2000 us.
        check(ok AndAlso sent <= 2000,
              $"Box stream: no gap shorter than sent by more than the 2 ms deadband ({sent} us)")
        r.Dispose()

        ' At 12 WPM a dot is 100,000 us and a dash 300,000 us. That is three times the 100 ms
        ' buffer, and with atEnd each edge arrives only after its period is over. The check
        ' expects at least one slip, no fast-forward and every mark at full length.
        periods = KeyPeriods("PARIS", 12)
        r = NewReplay()
        r.CacheMs = 100
        arrivalList = Arrivals(periods, 10000000, True, 40000, 0, New Random(1))
        keyLog = Simulate(r, arrivalList, 40000000)
        Compare(periods, keyLog, ok, marksErr, sent, grown, elementGapErr)
        check(ok AndAlso marksErr = 0 AndAlso r.SlipCount >= 1 AndAlso r.FastForwardCount = 0,
              $"Slow Box stream (12 WPM, buffer 100 ms): late dashes are rescued by slipping ({r.SlipCount} slips, {r.SlipUs \ 1000} ms), every mark in full")
        r.Dispose()

        periods = KeyPeriods("PARIS PARIS PARIS", 40)
        r = NewReplay()
        ' At 40 WPM the dot is 30,000 us. Period 12 is the first mark of R in the first PARIS.
        ' From there every edge arrives 225 ms later, which still fits inside the 300 ms buffer.
        arrivalList = Arrivals(periods, 10000000, True, 30000, 0, New Random(3),
                               stallFromIndex:=12, stallUs:=225000)
        keyLog = Simulate(r, arrivalList, 40000000)
        Compare(periods, keyLog, ok, marksErr, sent, grown, elementGapErr)
        ' Dilution is read as (number of gaps stretched, total microseconds added), as the
        ' messages below print it.
        Dim dil = r.Dilution
        check(ok AndAlso marksErr = 0 AndAlso dil.Item1 >= 1,
              $"Stream falling 225 ms behind (40 WPM, buffer 300 ms): character and word gaps are stretched ({dil.Item1} gaps, {dil.Item2 \ 1000} ms), every mark exact")
        ' The stretching must leave the one-dot gaps inside a character within 2000 us.
        check(ok AndAlso elementGapErr <= 2000,
              $"Stream falling behind: no gap inside a character is changed beyond the 2 ms deadband ({elementGapErr} us)")
        Dim dotUs = CLng(1200000 / 40)
        ' The bound is on the total: count of stretched gaps times three dots (90,000 us each at
        ' 40 WPM).
        check(dil.Item1 > 0 AndAlso dil.Item2 <= dil.Item1 * 3 * dotUs,
              "Stream falling behind: no gap grows by more than three dots")
        r.Dispose()

        r = NewReplay()
        ' Two 60 ms marks arrive 3 s apart, with silence between them.
        Dim quiet As New List(Of (Long, Integer, Long)) From {
            (10000000L, 0, 60000L), (13000000L, 0, 60000L)}
        keyLog = Simulate(r, quiet, 20000000)
        ' Each mark must start 300 ms after its own arrival, at 10.3 s and 13.3 s. So after the
        ' silence the buffer delay applies again in full instead of carrying on from the first
        ' mark.
        check(keyLog.Count = 4 AndAlso keyLog(0).Item1 = 10300000 AndAlso keyLog(2).Item1 = 13300000,
              "After 2 s of silence the next over starts with a full buffer again")
        r.Dispose()

        r = NewReplay()
        Dim pttLog As New List(Of (Long, Boolean))
        ' One key-down edge claims a 60 s mark. The run lasts to 80 s so the release falls inside
        ' it.
        keyLog = Simulate(r, New List(Of (Long, Integer, Long)) From {
                          (10000000L, 0, 60000000L)}, 80000000, pttLog)
        ' The key must come up 3,000,000 us after it went down, and PTT must drop at that same
        ' simulated instant.
        check(keyLog.Count = 2 AndAlso keyLog(1).Item1 - keyLog(0).Item1 = 3000000 AndAlso
              pttLog.Count = 2 AndAlso pttLog(1).Item1 = keyLog(1).Item1,
              "Stuck-key watchdog: a key-down without end is released after 3 s, PTT with it")
        r.Dispose()

        ' Lead-ins of 0 and 50 ms. Edges go at period starts with no latency or jitter, so only
        ' the lead and the 240,000 us tail move the PTT times.
        For Each tt In {0, 50}
            r = NewReplay()
            r.PttLeadMs = tt
            pttLog = New List(Of (Long, Boolean))
            periods = KeyPeriods("PARIS", 28)
            keyLog = Simulate(r, Arrivals(periods, 10000000, False, 0, 0, New Random(1)), 30000000, pttLog)
            Compare(periods, keyLog, ok, marksErr, sent, grown, elementGapErr)
            check(ok AndAlso marksErr = 0 AndAlso pttLog.Count = 2 AndAlso
                  keyLog(0).Item1 - pttLog(0).Item1 = tt * CLng(1000) AndAlso
                  pttLog(1).Item1 - keyLog(keyLog.Count - 1).Item1 = CLng(240000),
                  $"PTT lead-in {tt} ms: PTT up {tt} ms before the first mark, down 240 ms after the last, every mark in full")
            r.Dispose()
        Next

        r = NewReplay()
        Dim accepted = 0
        ' 300 edges, all at the same time, alternating types and 1 ms long. EnqueueLocked reports
        ' whether it took each one, and exactly 255 must be accepted.
        For i = 0 To 299
            If r.EnqueueLocked(10000000, i Mod 2, 1000) Then accepted += 1
        Next
        check(accepted = 255, $"Playback buffer: 255 edges are taken, the rest refused ({accepted})")
        r.Dispose()

        ' Text periods go straight into the replay at 10 s, with no arrivals. The loop below steps
        ' the replay by hand as Simulate does.
        periods = KeyPeriods("PARIS", 30)
        r = NewReplay()
        keyLog = New List(Of (Long, Boolean))
        Dim keyedUs As Long = 10000000
        Dim lastKey As Boolean = False
        For Each p In periods
            r.AddTextPeriodLocked(10000000, p.Item1, p.Item2)
        Next
        Do
            Dim key = False, pttNow = False, led = 0L
            r.EvaluateLocked(keyedUs, key, pttNow, led)
            If key <> lastKey Then
                keyLog.Add((keyedUs, key))
                lastKey = key
            End If
            Dim nextDue = r.ComputeNextDueLocked(keyedUs)
            If nextDue = Long.MaxValue OrElse nextDue > 20000000 Then Exit Do
            ' The clock moves at least 1 us per pass, so a due time at or before now cannot hold
            ' the loop in place.
            keyedUs = Math.Max(nextDue, keyedUs + 1)
        Loop
        Compare(periods, keyLog, ok, marksErr, sent, grown, elementGapErr)
        ' Keying must start at 10 s with no buffer delay. Marks and shrink may be off by 1 us, and
        ' total growth may reach 14 us.
        check(ok AndAlso keyLog(0).Item1 = 10000000 AndAlso
              marksErr <= 1 AndAlso sent <= 1 AndAlso grown <= 14,
              "SEND text: keyed at once, without the buffer, every mark and gap as announced")
        r.Dispose()
    End Sub

    ''' <summary>
    ''' The replay on its real thread and clock, with hooks that record
    ''' the key and PTT changes: text playback, TUNE, KEYOUT:OFF,
    ''' TX:CLEAR and PTT:SET.
    ''' </summary>
    Private Sub RunRealTimeChecks(check As Action(Of Boolean, String), output As StringBuilder)
        Dim keyedLog As New List(Of (Long, Boolean))
        Dim pttLog As New List(Of (Long, Boolean))
        ' Each hook stamps the change with NowUs at the moment the replay calls it, so these lists
        ' carry real times for Compare.
        Dim replay As New ClassSerialKeyingReplay(
            Sub(state) keyedLog.Add((ClassSerialKeyingReplay.NowUs(), state)),
            Sub(state) pttLog.Add((ClassSerialKeyingReplay.NowUs(), state)),
            Sub(text)
            End Sub)
        ' A 100 ms buffer, then Start runs the replay on its own thread and clock.
        replay.CacheMs = 100
        replay.Start()
        Try
            Dim periods = KeyPeriods("PARIS PARIS", 30)
            Dim totalUs As Long = 0
            For Each p In periods
                ' The whole text is enqueued at once, not paced: edge 0 for each mark and 1 for
                ' each gap.
                replay.EnqueueEdge(If(p.Item1, 0, 1), p.Item2)
                totalUs += p.Item2
            Next
            ' At 30 WPM a dot is 40,000 us. PARIS PARIS is 43 + 7 + 43 = 93 dots = 3,720,000 us.
            ' The sleep is that plus the 100 ms buffer, the 240 ms PTT tail and a 200 ms margin:
            ' 4260 ms.
            Thread.Sleep(CInt(totalUs \ 1000) + 100 + 240 + 200)
            Dim marksOk As Boolean, marksErr As Long, sent As Long, grown As Long, elementGapErr As Long
            Compare(periods, keyedLog, marksOk, marksErr, sent, grown, elementGapErr)
            output.AppendLine($"INFO real-time playback, 30 WPM: largest mark error {marksErr} us, gaps shorter by at most {sent} us, longer by {grown} us in total; {replay.DescribeTiming()}")
            output.AppendLine("INFO " & replay.DescribeShow())
            check(marksOk,
                  $"Real time: {periods.Where(Function(p) p.Item1).Count()} marks keyed ({keyedLog.Count \ 2})")
            ' Real time allows under 2000 us on each mark and on gap shrink, and under 4000 us of
            ' total gap growth.
            check(marksOk AndAlso marksErr < 2000 AndAlso sent < 2000 AndAlso grown < 4000,
                  "Real time: every mark and gap within 2 ms of its length")
            ' Four PTT changes are expected. The 7-dot word gap at 30 WPM is 280 ms, longer than
            ' the 240 ms tail, so PTT drops and rises again between the words.
            Dim pttOk = pttLog.Count = 4 AndAlso keyedLog.Count > 0 AndAlso
                pttLog(0).Item2 AndAlso Not pttLog(pttLog.Count - 1).Item2
            ' The lead is measured from the PTT rise to the first key-down, and must be under 2
            ' ms. The fall is measured from the last key-up to the PTT drop.
            Dim pttUp = If(pttOk, keyedLog(0).Item1 - pttLog(0).Item1, 0L)
            Dim pttDown = If(pttOk, pttLog(pttLog.Count - 1).Item1 - keyedLog(keyedLog.Count - 1).Item1, 0L)
            check(pttOk AndAlso pttUp >= 0 AndAlso pttUp < 2000,
                  $"Real time: PTT goes up with the first mark and before the key ({pttUp} us); it drops in the 280 ms word gap as on the Box")
            check(pttOk AndAlso Math.Abs(pttDown - 240000) < 5000,
                  $"Real time: PTT drops {240} ms after the last mark ({pttDown \ 1000} ms)")

            keyedLog.Clear()
            pttLog.Clear()
            ' TUNE must raise key and PTT once within 150 ms. SetTune(0) must then bring both down
            ' within 400 ms.
            replay.SetTune(5)
            Thread.Sleep(150)
            Dim tuneUp = keyedLog.Count = 1 AndAlso keyedLog(0).Item2 AndAlso
                pttLog.Count = 1 AndAlso pttLog(0).Item2
            replay.SetTune(0)
            Thread.Sleep(400)
            check(tuneUp AndAlso keyedLog.Count = 2 AndAlso Not keyedLog(1).Item2 AndAlso
                  pttLog.Count = 2 AndAlso Not pttLog(1).Item2,
                  "TUNE holds key and PTT, TUNE:OFF releases both")
            ' The pause is longer than the 2 s of silence after which the timeline checks expect a
            ' fresh over, so the next step starts from idle.
            Thread.Sleep(2100)

            keyedLog.Clear()
            pttLog.Clear()
            ' With key output disabled, a 60 ms mark must not change the key at all. Output is
            ' enabled again and the replay is left idle before the next step.
            replay.SetKeyOutEnabled(False)
            replay.EnqueueEdge(0, 60000)
            Thread.Sleep(400)
            check(keyedLog.Count = 0, "KEYOUT:OFF: no key change")
            replay.SetKeyOutEnabled(True)
            Thread.Sleep(2400)

            keyedLog.Clear()
            pttLog.Clear()
            ' A 2 s mark is started. After 350 ms it is past the 100 ms buffer and keying, and
            ' ClearPlayback cuts it short.
            replay.EnqueueEdge(0, 2000000)
            Thread.Sleep(350)
            Dim cleared = ClassSerialKeyingReplay.NowUs()
            replay.ClearPlayback()
            Thread.Sleep(50)
            ' The key-up must land within 5000 us of the moment the clear was requested, with PTT
            ' down as well.
            check(keyedLog.Count = 2 AndAlso Not keyedLog(1).Item2 AndAlso
                  keyedLog(1).Item1 - cleared < 5000 AndAlso
                  pttLog.Count = 2 AndAlso Not pttLog(1).Item2,
                  "TX:CLEAR in the middle of a mark: key and PTT down within 5 ms")

            keyedLog.Clear()
            pttLog.Clear()
            ' PttSetOn and PttSetOff must toggle PTT alone. keyedLog must stay empty.
            replay.PttSetOn()
            Thread.Sleep(100)
            Dim pttSetUp = pttLog.Count = 1 AndAlso pttLog(0).Item2
            replay.PttSetOff()
            Thread.Sleep(100)
            check(pttSetUp AndAlso pttLog.Count = 2 AndAlso Not pttLog(1).Item2 AndAlso
                  keyedLog.Count = 0, "PTT:SET:ON holds PTT alone, PTT:SET:OFF releases it")
        Finally
            ' Dispose sits in Finally, so it runs on every way out of the checks.
            replay.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The Box on <see cref="RadioPort"/>, CW on DTR and PTT on RTS,
    ''' read on <see cref="ObserverPort"/> through DSR and CTS: commands,
    ''' CAT pass-through, keying with CAT traffic, TX: edges, PTT:SET,
    ''' the debug log, STOP:ALL and Stop. Skips where the pair is missing.
    ''' </summary>
    Private Sub RunBoxOnVirtualPair(check As Action(Of Boolean, String), output As StringBuilder)
        ' Port names are compared in upper case, so a pair listed with different case still counts
        ' as present.
        Dim names = SerialPort.GetPortNames().Select(Function(n) n.ToUpperInvariant()).ToList()
        If Not names.Contains(RadioPort) OrElse Not names.Contains(ObserverPort) Then
            output.AppendLine($"SKIP Box on a virtual pair: {RadioPort}/{ObserverPort} not present")
            Return
        End If
        ' observer stays Nothing until it opens, so the Finally close only touches a port that was
        ' created.
        Dim observer As SerialPort = Nothing
        ' The Box may log from its own threads. Its lines go into output under the same lock the
        ' test takes when it reads output for the debug log check.
        Dim box As New ClassSerialKeyingBox(
            Sub(text)
                SyncLock output
                    output.AppendLine("LOG  " & text)
                End SyncLock
            End Sub)
        Dim answers As New StringBuilder
        ' Bytes the Box sends back are collected under a lock. The test reads and clears them
        ' under the same lock.
        AddHandler box.DataReceived,
            Sub(data)
                SyncLock answers
                    answers.Append(Encoding.ASCII.GetString(data))
                End SyncLock
            End Sub
        ' runAlive ends the polling thread. The Finally block clears it before joining the thread.
        Dim runAlive As Boolean = True
        Dim dsrLog As New List(Of (Long, Boolean))
        Dim ctsLog As New List(Of (Long, Boolean))
        Dim pinsThread As Thread = Nothing
        Try
            Try
                ' The observer holds its own DTR and RTS low, so it drives nothing back into the
                ' Box's inputs.
                observer = New SerialPort(ObserverPort, 19200) With {
                    .DtrEnable = False, .RtsEnable = False, .ReadTimeout = 1000}
                observer.Open()
            Catch ex As Exception
                output.AppendLine($"SKIP Box on a virtual pair: {ObserverPort} cannot be opened ({ex.Message})")
                Return
            End Try
            Dim settings As New ClassSerialKeyingBox.SerialSettings() With {.BaudRate = 19200}
            ' CW goes on DTR and PTT on RTS. At the observer they appear as DSR and CTS.
            If Not box.Start(RadioPort, ClassSerialKeyingBox.KeyLine.Dtr,
                             ClassSerialKeyingBox.KeyLine.Rts, True, settings) Then
                output.AppendLine($"SKIP Box on a virtual pair: {RadioPort} cannot be opened")
                Return
            End If
            ' The thread polls without sleeping, at raised priority, and stamps each DSR (CW) and
            ' CTS (PTT) change at the first poll that sees it.
            pinsThread = New Thread(
                Sub()
                    Dim lastDsr = False, lastCts = False
                    Do While runAlive
                        Dim dsr = observer.DsrHolding
                        Dim cts = observer.CtsHolding
                        If dsr <> lastDsr Then
                            lastDsr = dsr
                            SyncLock dsrLog
                                dsrLog.Add((ClassSerialKeyingReplay.NowUs(), dsr))
                            End SyncLock
                        End If
                        If cts <> lastCts Then
                            lastCts = cts
                            SyncLock ctsLog
                                ctsLog.Add((ClassSerialKeyingReplay.NowUs(), cts))
                            End SyncLock
                        End If
                    Loop
                End Sub) With {.IsBackground = True, .Priority = ThreadPriority.AboveNormal}
            pinsThread.Start()
            Thread.Sleep(100)
            ' 100 ms after the port opens, neither line may have moved.
            check(dsrLog.Count = 0 AndAlso ctsLog.Count = 0, "Port open: DTR and RTS stay low")

            ' Three commands in one write, each ended by a line feed. Each must get its answer in
            ' the collected text.
            box.Write(Encoding.ASCII.GetBytes("PING:12345" & vbLf & "TX:CACHE:120" & vbLf & "STARTPING:NOW" & vbLf))
            Thread.Sleep(200)
            Dim text As String
            SyncLock answers
                text = answers.ToString()
            End SyncLock
            check(text.Contains("PONG:12345"), "PING:<ts> is answered with PONG:<ts>")
            check(text.Contains("<TX cache set to 120ms>"), "TX:CACHE:<n> is acknowledged")
            check(text.Contains("PING:"), "STARTPING:NOW sends a PING")

            SyncLock answers
                answers.Clear()
            End SyncLock
            ' "TX:1 2" has only two fields, unlike the three-field TX: lines used later, and is
            ' the malformed line whose answer is checked.
            box.Write(Encoding.ASCII.GetBytes("TX:SHOW" & vbLf & "TX:STATS:RESET" & vbLf & "PONG:1" & vbLf & "TX:1 2" & vbLf))
            Thread.Sleep(200)
            SyncLock answers
                text = answers.ToString()
            End SyncLock
            check(text.Contains("<TX state=idle JB=120ms ") AndAlso text.Contains(" slipN=0 rtt="),
                  "TX:SHOW answers with the <TX state=...> line the host's box statistics read")
            check(text.Contains("<TX stats reset>") AndAlso text.Contains("<TX: invalid format>"),
                  "TX:STATS:RESET and a malformed TX: line are answered as the firmware answers them")

            Using client As New TcpClient()
                client.NoDelay = True
                ' The Box offers CAT over a TCP port on loopback. This client plays the rigctld
                ' side.
                client.Connect("127.0.0.1", box.CatLoopbackPort)
                Thread.Sleep(150)
                Dim stream = client.GetStream()
                ' A lone ";" is sent first. After a wait the observer drops whatever reached it,
                ' so the read below sees only the "FA;" that follows.
                stream.WriteByte(CByte(AscW(";"c)))
                Thread.Sleep(250)
                observer.DiscardInBuffer()
                Dim toRadio = Encoding.ASCII.GetBytes("FA;")
                stream.Write(toRadio, 0, toRadio.Length)
                Dim radioBuffer(2) As Byte
                Dim radioLen = 0
                Dim watchFa = Stopwatch.StartNew()
                ' The three bytes are read as they come in, for up to 1.5 s.
                Do While radioLen < 3 AndAlso watchFa.ElapsedMilliseconds < 1500
                    If observer.BytesToRead > 0 Then
                        radioLen += observer.Read(radioBuffer, radioLen, 3 - radioLen)
                    Else
                        Thread.Sleep(2)
                    End If
                Loop
                check(radioLen = 3 AndAlso Encoding.ASCII.GetString(radioBuffer) = "FA;",
                      $"CAT pass-through: rigctld side to radio ({watchFa.ElapsedMilliseconds} ms, got {BitConverter.ToString(radioBuffer, 0, radioLen)})")
                Dim toDisplay = Encoding.ASCII.GetBytes("FA00014025000;")
                ' A radio reply written on the observer end must come out whole on the TCP client.
                observer.Write(toDisplay, 0, toDisplay.Length)
                Dim displayBuffer(toDisplay.Length - 1) As Byte
                client.ReceiveTimeout = 1500
                radioLen = 0
                watchFa.Restart()
                ' A receive timeout makes Read throw. The catch ends the wait, and the check then
                ' reports the short count.
                Try
                    Do While radioLen < displayBuffer.Length
                        Dim got = stream.Read(displayBuffer, radioLen, displayBuffer.Length - radioLen)
                        If got <= 0 Then Exit Do
                        radioLen += got
                    Loop
                Catch
                End Try
                check(radioLen = displayBuffer.Length AndAlso
                      Encoding.ASCII.GetString(displayBuffer) = "FA00014025000;",
                      $"CAT pass-through: radio to rigctld side ({watchFa.ElapsedMilliseconds} ms)")

                ' The logs are cleared so only this text's line changes are counted.
                SyncLock dsrLog
                    dsrLog.Clear()
                End SyncLock
                SyncLock ctsLog
                    ctsLog.Clear()
                End SyncLock

                ' PARIS at 30 WPM is 43 dots, 1.72 s. For 2.6 s, CAT traffic flows both ways every
                ' 20 ms, so keying and CAT share the port the whole time.
                box.Write(Encoding.ASCII.GetBytes("SENDNTWPM:30:PARIS" & vbLf))
                Dim twoSeconds = Stopwatch.StartNew()
                Do While twoSeconds.ElapsedMilliseconds < 2600
                    stream.Write(toRadio, 0, toRadio.Length)
                    observer.Write(toDisplay, 0, toDisplay.Length)
                    Thread.Sleep(20)
                Loop
            End Using

            ' The comparison is done inline. Here sent holds the largest absolute gap error, both
            ' longer and shorter, not only shrink as in Compare.
            Dim marksOk As Boolean, marksErr As Long, sent As Long
            Dim played = KeyPeriods("PARIS", 30)
            Dim marks = played.Where(Function(p) p.Item1).ToList()
            ' Gap i-1 of this list is the gap sent before mark i.
            Dim gapsAtSender = KeyPeriods("PARIS", 30).Where(Function(p) Not p.Item1).ToList()
            Dim keyedLog As List(Of (Long, Boolean))
            SyncLock dsrLog
                keyedLog = dsrLog.ToList()
            End SyncLock
            Dim pttLog As List(Of (Long, Boolean))
            SyncLock ctsLog
                pttLog = ctsLog.ToList()
            End SyncLock

            marksErr = 0 : sent = 0
            marksOk = keyedLog.Count = 2 * marks.Count
            If marksOk Then
                For i = 0 To marks.Count - 1
                    marksErr = Math.Max(marksErr,
                                        Math.Abs(keyedLog(2 * i + 1).Item1 - keyedLog(2 * i).Item1 - marks(i).Item2))
                    If i > 0 Then
                        sent = Math.Max(sent, Math.Abs(keyedLog(2 * i).Item1 - keyedLog(2 * i - 1).Item1 - gapsAtSender(i - 1).Item2))
                    End If
                Next
            End If
            output.AppendLine($"INFO PARIS at 30 WPM on {RadioPort} seen on {ObserverPort} with CAT traffic: {keyedLog.Count \ 2} marks, largest mark error {marksErr} us, largest gap error {sent} us")
            check(marksOk, $"SEND text: PARIS keys {marks.Count} marks on the CW line ({keyedLog.Count \ 2})")
            check(marksOk AndAlso marksErr < 3000 AndAlso sent < 3000,
                  "SEND text: every mark and gap within 3 ms on the far end of the pair")
            ' Exactly two CTS changes are expected: up at or before the first key-down and down
            ' after the last key-up.
            check(pttLog.Count = 2 AndAlso keyedLog.Count > 0 AndAlso pttLog(0).Item2 AndAlso
                  pttLog(0).Item1 <= keyedLog(0).Item1 AndAlso Not pttLog(1).Item2 AndAlso
                  pttLog(1).Item1 > keyedLog(keyedLog.Count - 1).Item1,
                  "SEND text: PTT line up before the first mark, down after the last")

            SyncLock dsrLog
                dsrLog.Clear()
            End SyncLock
            ' Three TX: lines, with first fields 1, 2, 3: a 60 ms mark (type 0), a 60 ms gap (type
            ' 1) and a 180 ms mark. The four DSR changes must keep those lengths within 3000 us.
            box.Write(Encoding.ASCII.GetBytes("TX:1 0 60000" & vbLf & "TX:2 1 60000" & vbLf & "TX:3 0 180000" & vbLf))
            Thread.Sleep(900)
            SyncLock dsrLog
                keyedLog = dsrLog.ToList()
            End SyncLock
            Dim edgesOk = keyedLog.Count = 4 AndAlso Math.Abs(keyedLog(1).Item1 - keyedLog(0).Item1 - 60000) < 3000 AndAlso
                      Math.Abs(keyedLog(2).Item1 - keyedLog(1).Item1 - 60000) < 3000 AndAlso
                      Math.Abs(keyedLog(3).Item1 - keyedLog(2).Item1 - 180000) < 3000
            check(edgesOk,
                  "TX: edges: 60 ms mark, 60 ms gap, 180 ms mark replayed within 3 ms")

            ' The pause lets the PTT tail of the TX: edges end before the PTT test starts.
            Thread.Sleep(500)
            SyncLock dsrLog
                dsrLog.Clear()
            End SyncLock
            SyncLock answers
                answers.Clear()
            End SyncLock
            box.Write(Encoding.ASCII.GetBytes("PTT:SET:ON" & vbLf))
            Thread.Sleep(150)
            ' While PTT:SET:ON holds, CTS must be high and DSR low.
            Dim pttUp = observer.CtsHolding AndAlso Not observer.DsrHolding
            box.Write(Encoding.ASCII.GetBytes("PTT:SET:OFF" & vbLf))
            Thread.Sleep(150)
            SyncLock dsrLog
                keyedLog = dsrLog.ToList()
            End SyncLock
            SyncLock answers
                text = answers.ToString()
            End SyncLock
            check(pttUp AndAlso Not observer.CtsHolding AndAlso keyedLog.Count = 0,
                  "PTT:SET:ON holds the PTT line alone, PTT:SET:OFF releases it")
            check(text.Contains("<PTT set=ON>") AndAlso text.Contains("<PTT set=OFF>"),
                  "PTT:SET is acknowledged with <PTT set=ON|OFF>, the line the host's PTT state follows")
            ' A short wait lets the last log lines arrive. They are then read under the lock the
            ' Box's log callback uses.
            Thread.Sleep(100)
            Dim log As String
            SyncLock output
                log = output.ToString()
            End SyncLock
            ' PARIS has 4 + 2 + 3 + 2 + 3 = 14 marks. The PTT:SET test keyed none.
            check(log.Contains("TX start: PTT RTS up.") AndAlso
                  log.Contains("TX end: PTT RTS down after") AndAlso
                  log.Contains("; 14 CW marks on DTR, key down ") AndAlso
                  log.Contains("; no CW marks."),
                  "Debug log: each transmission's PTT time and CW marks (PARIS = 14 marks; the PTT test = no CW marks)")

            Thread.Sleep(500)
            SyncLock dsrLog
                dsrLog.Clear()
            End SyncLock
            ' Eight T at 20 WPM is 8 dashes and 7 character gaps of three 60 ms dots each: 45
            ' dots, 2.7 s. STOP:ALL comes 0.5 s in, in the middle of the text.
            box.Write(Encoding.ASCII.GetBytes("SENDNTWPM:20:TTTTTTTT" & vbLf))
            Thread.Sleep(500)
            Dim stoppedAt = ClassSerialKeyingReplay.NowUs()
            box.Write(Encoding.ASCII.GetBytes("STOP:ALL" & vbLf))
            Thread.Sleep(600)
            SyncLock dsrLog
                keyedLog = dsrLog.ToList()
            End SyncLock
            Dim last = If(keyedLog.Count > 0, keyedLog(keyedLog.Count - 1), (0L, True))
            ' The last change must be a key-up within 20,000 us of the stop request, and both
            ' lines must be low 600 ms later.
            check(keyedLog.Count > 0 AndAlso Not last.Item2 AndAlso last.Item1 - stoppedAt < 20000 AndAlso
                  Not observer.DsrHolding AndAlso Not observer.CtsHolding,
                  "STOP:ALL in the middle of text: key and PTT down within 20 ms, nothing keyed afterwards")
            output.AppendLine("INFO " & box.DescribeStatistics())

            box.Stop()
            Thread.Sleep(100)
            ' After Stop both lines must be low and CatLoopbackPort must read 0.
            check(Not observer.DsrHolding AndAlso Not observer.CtsHolding AndAlso
                  box.CatLoopbackPort = 0,
                  "Stop: both lines low, CAT loopback port closed")
            Dim reopened = False
            Try
                ' Opening RadioPort again proves the Box let go of it. Any exception leaves
                ' reopened False.
                Using probe As New SerialPort(RadioPort, 19200)
                    probe.DtrEnable = False
                    probe.RtsEnable = False
                    probe.Open()
                    reopened = True
                End Using
            Catch
            End Try
            check(reopened, $"Stop: {RadioPort} can be opened by another owner again")
        Finally
            ' The polling thread is stopped and joined, for up to 500 ms, before the port it polls
            ' is closed.
            runAlive = False
            pinsThread?.Join(500)
            box.Dispose()
            Try
                observer?.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The Box on a port shared with the CAT pass-through, CW on RTS and
    ''' PTT on DTR, read on the observer end as CTS and DSR: text keying,
    ''' the PTT hold, PTT:SET, and the port staying open after the Box
    ''' stops.
    ''' </summary>
    Private Sub RunSharedPortCwOnRts(check As Action(Of Boolean, String), output As StringBuilder)
        Dim names = SerialPort.GetPortNames().Select(Function(n) n.ToUpperInvariant()).ToList()
        If Not names.Contains(RadioPort) OrElse Not names.Contains(ObserverPort) Then
            output.AppendLine($"SKIP Shared port, CW on RTS: {RadioPort}/{ObserverPort} not present")
            Return
        End If
        Dim logLine As Action(Of String) =
            Sub(text)
                SyncLock output
                    output.AppendLine("LOG  " & text)
                End SyncLock
            End Sub
        ' The pass-through opens and owns the port. StartOnShare attaches the Box to that open
        ' port instead of opening the port itself.
        Dim cat As New ClassRigPortPassThrough(logLine)
        Dim box As New ClassSerialKeyingBox(logLine)
        Dim observer As SerialPort = Nothing
        Dim runAlive As Boolean = True
        Dim pinsThread As Thread = Nothing
        Dim dtrLog As New List(Of (Long, Boolean))
        Dim rtsLog As New List(Of (Long, Boolean))
        Try
            Try
                observer = New SerialPort(ObserverPort, 115200) With {.DtrEnable = False, .RtsEnable = False}
                observer.Open()
            Catch ex As Exception
                output.AppendLine($"SKIP Shared port, CW on RTS: {ObserverPort} cannot be opened ({ex.Message})")
                Return
            End Try
            Dim settings As New ClassSerialKeyingBox.SerialSettings() With {.BaudRate = 115200}
            Dim errorText As String = ""
            ' On failure, errorText carries the reason that the SKIP line prints.
            If Not cat.Open(RadioPort, settings, True, True, True, errorText) Then
                output.AppendLine($"SKIP Shared port, CW on RTS: {errorText}")
                Return
            End If
            check(box.StartOnShare(cat, ClassSerialKeyingBox.KeyLine.Rts,
                                   ClassSerialKeyingBox.KeyLine.Dtr, settings),
                  "Shared port: the Box takes RTS for CW and DTR for PTT")
            pinsThread = New Thread(
                Sub()
                    Dim lastDtr = False, lastRts = False
                    Do While runAlive
                        ' Named after the radio-side lines: observer DSR follows the radio's DTR
                        ' (now PTT), and CTS follows its RTS (now CW).
                        Dim dtr = observer.DsrHolding
                        Dim rts = observer.CtsHolding
                        If dtr <> lastDtr Then
                            lastDtr = dtr
                            SyncLock dtrLog
                                dtrLog.Add((ClassSerialKeyingReplay.NowUs(), dtr))
                            End SyncLock
                        End If
                        If rts <> lastRts Then
                            lastRts = rts
                            SyncLock rtsLog
                                rtsLog.Add((ClassSerialKeyingReplay.NowUs(), rts))
                            End SyncLock
                        End If
                    Loop
                End Sub) With {.IsBackground = True, .Priority = ThreadPriority.AboveNormal}
            pinsThread.Start()
            Thread.Sleep(100)

            ' V is three dots and a dash, 9 dots with its gaps. VVV is 27 + 6 = 33 dots of 60 ms,
            ' 1.98 s, and the 240 ms tail ends inside the 2.8 s sleep.
            box.Write(Encoding.ASCII.GetBytes("SENDNTWPM:20:VVV" & vbLf))
            Thread.Sleep(2800)
            Dim rtsChanges As List(Of (Long, Boolean))
            SyncLock rtsLog
                rtsChanges = rtsLog.ToList()
            End SyncLock
            Dim dtrChanges As List(Of (Long, Boolean))
            SyncLock dtrLog
                dtrChanges = dtrLog.ToList()
            End SyncLock
            Dim played = KeyPeriods("VVV", 20)
            Dim marks = played.Where(Function(p) p.Item1).ToList()
            Dim gaps = KeyPeriods("VVV", 20).Where(Function(p) Not p.Item1).ToList()
            Dim marksOk = rtsChanges.Count = 2 * marks.Count
            Dim markErr As Long = 0, gapErr As Long = 0
            If marksOk Then
                For i = 0 To marks.Count - 1
                    markErr = Math.Max(markErr, Math.Abs(rtsChanges(2 * i + 1).Item1 - rtsChanges(2 * i).Item1 - marks(i).Item2))
                    If i > 0 Then gapErr = Math.Max(gapErr, Math.Abs(rtsChanges(2 * i).Item1 - rtsChanges(2 * i - 1).Item1 - gaps(i - 1).Item2))
                Next
            End If
            output.AppendLine($"INFO VVV at 20 WPM, CW on RTS of a shared {RadioPort}: {rtsChanges.Count \ 2} marks, largest mark error {markErr} us, largest gap error {gapErr} us; DTR changes {dtrChanges.Count}")
            check(marksOk AndAlso markErr < 3000 AndAlso gapErr < 3000,
                  $"Shared port, CW on RTS: VVV keys {marks.Count} marks on RTS ({rtsChanges.Count \ 2}), each mark and gap within 3 ms")
            ' pttMs is -1 unless there were exactly two DTR changes. It is used only in the
            ' message.
            Dim pttMs = If(dtrChanges.Count = 2, (dtrChanges(1).Item1 - dtrChanges(0).Item1) \ 1000, -1L)
            ' PTT must rise at or before the first RTS change and fall 240 ms after the last,
            ' within 5 ms after whole-millisecond division.
            check(dtrChanges.Count = 2 AndAlso dtrChanges(0).Item2 AndAlso Not dtrChanges(1).Item2 AndAlso
                  rtsChanges.Count > 0 AndAlso dtrChanges(0).Item1 <= rtsChanges(0).Item1 AndAlso
                  Math.Abs((dtrChanges(1).Item1 - rtsChanges(rtsChanges.Count - 1).Item1) \ 1000 - 240) <= 5,
                  $"Shared port, PTT on DTR: up with the first mark, down 240 ms after the last (held {pttMs} ms)")

            ' Only rtsLog is cleared. PTT:SET must move DTR alone and leave no RTS change.
            SyncLock rtsLog
                rtsLog.Clear()
            End SyncLock
            box.Write(Encoding.ASCII.GetBytes("PTT:SET:ON" & vbLf))
            Thread.Sleep(150)
            Dim pttUp = observer.DsrHolding AndAlso Not observer.CtsHolding
            box.Write(Encoding.ASCII.GetBytes("PTT:SET:OFF" & vbLf))
            Thread.Sleep(150)
            check(pttUp AndAlso Not observer.DsrHolding AndAlso rtsLog.Count = 0,
                  "Shared port, PTT test: DTR alone, released")
            box.Stop()
            Thread.Sleep(100)
            ' After the Box stops, the pass-through must still report the port open.
            check(cat.IsOpen AndAlso Not observer.DsrHolding AndAlso Not observer.CtsHolding,
                  "Shared port: after the Box stops both lines are low and the port stays open for rigctld")
        Finally
            runAlive = False
            pinsThread?.Join(500)
            ' The Box is disposed before the pass-through whose port it shared.
            box.Dispose()
            cat.Dispose()
            Try
                observer?.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' A real rigctld on the Box's CAT loopback port while the Box keys
    ''' a text on DTR. The observer end answers the CAT commands as a
    ''' radio and counts the DSR changes. Skips where rigctld.exe or the
    ''' test pair is missing.
    ''' </summary>
    Private Sub RunRigctldThroughPassThrough(check As Action(Of Boolean, String), output As StringBuilder)
        ' rigctld is looked up where the program finds Hamlib, and the test skips without it.
        Dim rigctld = ClassRigctldProcessManager.HamlibToolPath("rigctld")
        ' The test skips unless rigctld, ObserverPort and RadioPort are all present.
        Dim names = SerialPort.GetPortNames().Select(Function(n) n.ToUpperInvariant()).ToList()
        If Not File.Exists(rigctld) OrElse
           Not names.Contains(RadioPort) OrElse Not names.Contains(ObserverPort) Then
            output.AppendLine("SKIP rigctld through the pass-through: rigctld.exe or the virtual pair is missing")
            Return
        End If
        Dim observer As SerialPort = Nothing
        Dim box As New ClassSerialKeyingBox(
            Sub(text)
                output.AppendLine("LOG  " & text)
            End Sub)
        Dim rigProcess As Process = Nothing
        Dim runAlive As Boolean = True
        Dim pinsThread As Thread = Nothing
        ' Counts every DSR change, rising and falling, so each mark adds two. The polling thread
        ' increments it with Interlocked and the test reads it with Volatile.Read.
        Dim dtrRises = 0
        Try
            Try
                observer = New SerialPort(ObserverPort, 57600) With {.DtrEnable = False, .RtsEnable = False, .ReadTimeout = 200}
                observer.Open()
            Catch ex As Exception
                output.AppendLine($"SKIP rigctld through the pass-through: {ObserverPort} cannot be opened ({ex.Message})")
                Return
            End Try
            If Not box.Start(RadioPort, ClassSerialKeyingBox.KeyLine.Dtr, ClassSerialKeyingBox.KeyLine.Rts, True,
                             New ClassSerialKeyingBox.SerialSettings() With {.BaudRate = 57600}) Then
                output.AppendLine($"SKIP rigctld through the pass-through: {RadioPort} cannot be opened")
                Return
            End If
            ' The thread counts DSR changes and also acts as the radio. It buffers incoming text,
            ' cuts it at each ";" and writes back a fixed answer for each command it knows.
            pinsThread = New Thread(
                Sub()
                    Dim received As New StringBuilder
                    Dim lastDtr = False
                    Do While runAlive
                        Dim dtr = observer.DsrHolding
                        If dtr <> lastDtr Then
                            lastDtr = dtr
                            Interlocked.Increment(dtrRises)
                        End If
                        If observer.BytesToRead = 0 Then
                            ' Sleeping 1 ms only while no bytes are waiting keeps DSR polled often
                            ' without spinning.
                            Thread.Sleep(1)
                        Else
                            received.Append(observer.ReadExisting())
                            Dim pending = received.ToString()
                            Dim semicolon = pending.IndexOf(";"c)
                            Do While semicolon >= 0
                                Dim command = pending.Substring(0, semicolon).Trim()
                                pending = pending.Substring(semicolon + 1)
                                Dim answer As String = Nothing
                                Select Case command
                                    Case "ID"
                                        answer = "ID019;"
                                    Case "AI"
                                        answer = "AI0;"
                                    Case "PS"
                                        answer = "PS1;"
                                    Case "FA"
                                        answer = "FA00014025000;"
                                    Case "FB"
                                        answer = "FB00014025000;"
                                    Case "IF"
                                        answer = "IF00014025000    +00000000000030000000;"
                                    Case Else
                                        ' An unknown two-letter command gets "?;". Any other
                                        ' length gets no answer.
                                        If command.Length = 2 Then answer = "?;"
                                End Select
                                If answer IsNot Nothing Then observer.Write(answer)
                                semicolon = pending.IndexOf(";"c)
                            Loop
                            ' Text after the last ";" is kept for the next read, so a command
                            ' split across reads still parses.
                            received.Clear()
                            received.Append(pending)
                        End If
                    Loop
                End Sub) With {.IsBackground = True}
            pinsThread.Start()
            ' The listen port for rigctld is picked with FreeTcpPort.
            Dim port = FreeTcpPort()
            rigProcess = New Process()
            ' -r points rigctld at the Box's CAT loopback endpoint at 57600 baud. -t and -T set
            ' the port and address it listens on.
            rigProcess.StartInfo = New ProcessStartInfo(rigctld,
                $"-m 2014 -r 127.0.0.1:{box.CatLoopbackPort} -s 57600 -t {port} -T 127.0.0.1") With {
                .UseShellExecute = False, .CreateNoWindow = True,
                .WorkingDirectory = Path.GetDirectoryName(rigctld)}
            rigProcess.Start()

            ' PARIS PARIS at 30 WPM lasts 3.72 s after the 100 ms buffer. It keys while rigctld
            ' starts and polls the radio.
            box.Write(Encoding.ASCII.GetBytes("TX:CACHE:100" & vbLf & "SENDNTWPM:30:PARIS PARIS" & vbLf))
            Dim frequency = ""
            Dim frequencyWatch = Stopwatch.StartNew()
            ' Connecting fails until rigctld listens. Each failure waits 250 ms and tries again,
            ' for up to 12 s or until the process exits. "f" asks rigctld for the frequency, which
            ' must come from the FA answer above.
            Do While frequencyWatch.ElapsedMilliseconds < 12000 AndAlso
                     frequency.Length = 0 AndAlso Not rigProcess.HasExited
                Try
                    Using client As New TcpClient()
                        client.Connect("127.0.0.1", port)
                        client.ReceiveTimeout = 4000
                        Dim query = Encoding.ASCII.GetBytes("f" & vbLf)
                        client.GetStream().Write(query, 0, query.Length)
                        Dim buffer(255) As Byte
                        Dim got = client.GetStream().Read(buffer, 0, buffer.Length)
                        If got > 0 Then frequency = Encoding.ASCII.GetString(buffer, 0, got).Trim()
                    End Using
                Catch
                    Thread.Sleep(250)
                End Try
            Loop
            check(frequency = "14025000", $"A real rigctld reads the frequency through the pass-through ({frequency}, {frequencyWatch.ElapsedMilliseconds} ms after its start)")

            ' The wait runs until 4.3 s after the text was sent, covering 3.72 s of text plus the
            ' buffer, before the changes are counted.
            Thread.Sleep(Math.Max(0, 4300 - CInt(frequencyWatch.ElapsedMilliseconds)))
            ' Two PARIS of 14 marks each give 28 marks, which is 56 DSR changes.
            check(Volatile.Read(dtrRises) = 56, $"Text keyed on the same port while rigctld runs: 28 marks ({Volatile.Read(dtrRises) \ 2})")
            output.AppendLine("INFO " & box.DescribeStatistics())
        Finally
            runAlive = False
            Try
                ' rigctld is killed, and up to 2 s allowed for it to exit, before the Box and
                ' observer are closed.
                If rigProcess IsNot Nothing AndAlso Not rigProcess.HasExited Then
                    rigProcess.Kill()
                    rigProcess.WaitForExit(2000)
                End If
            Catch
            End Try
            rigProcess?.Dispose()
            pinsThread?.Join(500)
            box.Dispose()
            Try
                observer?.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the system pick a free loopback port. The number is read and the
    ''' listener stopped, so rigctld can bind that port itself.
    ''' </summary>
    Private Function FreeTcpPort() As Integer
        Dim tcpListener As New TcpListener(Net.IPAddress.Loopback, 0)
        tcpListener.Start()
        Dim ret = CType(tcpListener.LocalEndpoint, Net.IPEndPoint).Port
        tcpListener.Stop()
        Return ret
    End Function

    ''' <summary>
    ''' The parser of rigctld -L, offline against saved text lines: the
    ''' token and the effective value, an empty value stays empty, no
    ''' output gives no settings.
    ''' </summary>
    Private Sub RunRigctldConfigChecks(check As Action(Of Boolean, String))
        ' Sample rigctld -L output: a token line with a quoted description, then tab-indented
        ' lines. The value after "Value:" is the effective one, and rig_pathname has an empty
        ' value.
        Dim config = ClassRigctldProcessManager.ParseEffectiveConfig(
            "rig_pathname: ""Path name to the device file of the rig""" & vbLf &
            vbTab & "Default: /dev/rig, Value: " & vbLf &
            vbTab & "String." & vbLf &
            "serial_speed: ""Serial port baud rate""" & vbLf &
            vbTab & "Default: 0, Value: 38400" & vbLf &
            vbTab & "Range: 300..115200, step 1.0" & vbLf &
            "stop_bits: ""Serial port stop bits""" & vbLf &
            vbTab & "Default: 1, Value: 2" & vbLf &
            "serial_handshake: ""Serial port handshake""" & vbLf &
            vbTab & "Default: None, Value: Hardware" & vbLf &
            vbTab & "Combo: None, XONXOFF, Hardware" & vbLf)
        ' Exactly four settings are expected. rig_pathname maps to an empty string rather than its
        ' default.
        check(config.Count = 4 AndAlso config("serial_speed") = "38400" AndAlso
                  config("stop_bits") = "2" AndAlso config("serial_handshake") = "Hardware" AndAlso
                  config("rig_pathname") = "",
              "rigctld -L: token and effective value are read, an empty value stays empty")
        ' Empty input must give an empty set of settings.
        check(ClassRigctldProcessManager.ParseEffectiveConfig("").Count = 0,
              "rigctld -L: no output gives no settings")
    End Sub

End Module

End Namespace
