Imports System.Text
Namespace CW1

''' <summary>
''' Tests the trailing-pause handling and the silence decode of FormDecoding.
''' The tests feed keyed event streams into a real FormDecoding, the same way
''' the raw data and the tick timer do, and check what ends up in the text.
''' </summary>
Module TestDecoderTrailingSilence

    Private Const Flags As System.Reflection.BindingFlags =
        System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance

    Public Function RunTests() As String
        ' LicenseManager.UsageMode follows this context, so the forms built below see design time.
        ' The Finally restores the old context even when a check throws.
        Dim oldContext = System.ComponentModel.LicenseManager.CurrentContext
        Try
            System.ComponentModel.LicenseManager.CurrentContext =
                New System.ComponentModel.Design.DesigntimeLicenseContext()
            Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
            Return Run()
        Finally
            System.ComponentModel.LicenseManager.CurrentContext = oldContext
        End Try
    End Function

    Private Function Run() As String
        Dim passed As Integer = 0
        Dim log As New StringBuilder()
        ' The first failed check throws. Run therefore never returns a partial log, and the
        ' closing line can only ever report 0 failed.
        Dim check As Action(Of Boolean, String) = Sub(ok, name)
                                                      If Not ok Then
                                                          Throw New InvalidOperationException(name)
                                                      End If
                                                      passed += 1
                                                      log.AppendLine("PASS " & name)
                                                  End Sub

        ' Scenario 1, silence decode: the real pause arrives on another thread
        ' while the silence decoder decodes. The receive path must not add a pause there.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 34800, 106000)
            ' Dah, dah and dit with 36000 µs element gaps make a G with no pause after it.
            session.Receive("0 106000", "1 36000", "0 106000", "1 36000", "0 34800")
            session.Tick()
            Dim pendingReceive As Task = Nothing
            Dim receiveCompleted As Boolean
            session.DecodeOnSilence(112.0, Sub()
                                               ' The real pause of G ends during the silence decode.
                                               pendingReceive = session.ReceiveOnOtherThread("1 111980")
                                               ' Waits inside the decode callback. If the receive
                                               ' path could add the pause while the silence decoder
                                               ' is decoding, the task would finish within 300 ms
                                               ' and receiveCompleted would turn True. The callback
                                               ' runs once per decoded character, and here only G
                                               ' is decoded.
                                               receiveCompleted = pendingReceive.Wait(300)
                                           End Sub)
            ' A task that is still Nothing means the callback never ran, so no character was
            ' decoded during the silence decode.
            check(pendingReceive IsNot Nothing AndAlso pendingReceive.Wait(3000),
                  "The real pause is received after the silence decode")
            check(Not receiveCompleted,
                  "The receive path cannot add a pause while the silence decoder decodes")
            session.Tick()
            check(session.Text.ToString() = "G",
                  $"G is decoded once when its real pause arrives during the silence decode (got '{session.Text}')")
            Dim paused As List(Of ClassTiming) = session.PausesAfterLastMark()
            ' The merged pause carries sequence number 6 because the five lines of G took numbers
            ' 1 to 5 and the late pause took 6.
            check(paused.Count = 1 AndAlso paused(0).SequenceNumber = 6 AndAlso
                      paused(0).DecodedSign = "G" AndAlso Not paused(0).IsVirtual,
                  "The real pause merges into the virtual pause and keeps the decoded G")
            ' TX timing measurements match the decoded text.
            check(ClassTxQuality.Measure(session.Text.ToString(), New Integer(0) {},
                  box.GetLocalTimingSnapshot()).TimingAvailable,
                  "TX timing measurements match the decoded text")
        End Using

        ' Scenario 2, the received pause already arrived: the silence decode
        ' leaves the character alone.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 34800, 106000)
            session.Receive("0 106000", "1 36000", "0 106000", "1 36000", "0 34800", "1 111980")
            check(session.DecodeOnSilence(112.0) = "",
                  "The silence decoder leaves a character with a received pause alone")
            session.Tick()   ' scores the G once
            check(session.Text.ToString() = "G" AndAlso session.PausesAfterLastMark().Count = 1,
                  "The received pause decodes the character once")
        End Using

        ' Scenario 3, a gap in the middle of a character that is not classified yet:
        ' the silence decoder waits for the next tick instead of decoding half a character.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 24000, 73700)
            ' A (dit, dah) and its 107700 µs character gap, then the four elements of F with no
            ' gap after them.
            session.Receive("0 24000", "1 25600", "0 73700", "1 107700", "0 24000",
                            "1 25600", "0 24000", "1 24800", "0 73700", "1 25500", "0 24000")
            session.Tick()   ' A decodes at its character gap
            check(session.Text.ToString() = "A", "A is decoded at its character gap")
            ' The 130700 µs gap after F arrives after the tick, so it has no pause type yet when
            ' the silence decoder runs.
            session.Receive("1 130700", "0 24000", "1 27500", "0 23900")
            check(session.DecodeOnSilence(60.0) = "",
                  "The silence decoder waits while a gap in the character is not classified")
            session.Tick()   ' classifies the gaps, full F is there
            check(session.Text.ToString() = "AF", "The next tick classifies the gap and decodes F")
            check(session.DecodeOnSilence(60.0) = "I", "The silence decoder then decodes I on its own")
            check(session.Text.ToString() = "AFI",
                  $"Characters are decoded in sending order (got '{session.Text}')")
            ' TX timing measurements match the decoded text and stay in order.
            check(ClassTxQuality.Measure(session.Text.ToString(), New Integer(2) {0, 1, 2},
                  box.GetLocalTimingSnapshot()).TimingAvailable,
                  "TX timing measurements match the decoded text in order")
        End Using

        ' Scenario 4, unknown symbol split: K and L 38.5 ms apart do not form a
        ' known symbol, so they are split into two characters.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 26500, 80400)
            session.Receive(Keyed("QOVSY 4V.", 26500, 80400, 27300, 85000, 180000).ToArray())
            ' 38503 µs is about 1.4 times the 27300 µs element gap and under half the 80400 µs
            ' dash. By length alone, K and L read as one run of seven elements.
            session.Receive(Keyed("K", 26500, 80400, 27300, 38503, 0).ToArray())
            session.Receive(Keyed("L", 26500, 80400, 27300, 120121, 0).ToArray())
            session.Tick()
            check(session.Text.ToString() = "QOVSY4V.KL",
                  $"K and L 38.5 ms apart: the unknown K+L splits into two characters (got '{session.Text}')")
        End Using

        ' Scenario 5, known symbol keeps: N and T 38.5 ms apart form a valid K,
        ' which is not split.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 26500, 80400)
            session.Receive(Keyed("QOVSY 4V.", 26500, 80400, 27300, 85000, 180000).ToArray())
            session.Receive(Keyed("N", 26500, 80400, 27300, 38503, 0).ToArray())
            session.Receive(Keyed("T", 26500, 80400, 27300, 120121, 0).ToArray())
            session.Tick()
            check(session.Text.ToString() = "QOVSY4V.K",
                  $"N and T 38.5 ms apart form a valid K and stay K (got '{session.Text}')")
        End Using

        ' Scenario 6, a visible gap between D and H splits them before the
        ' error-signal reading.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 28300, 87400)
            session.Receive(Keyed("D", 28300, 87400, 30300, 38500, 0).ToArray())
            session.Receive(Keyed("H", 28300, 87400, 30300, 121270, 0).ToArray())
            session.Tick()
            check(session.Text.ToString() = "DH",
                  $"A visible gap splits D+H before the error-signal reading (got '{session.Text}')")
        End Using

        ' Scenario 7, the split gap stays a decoded character gap on the next tick.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 26500, 80400)
            session.Receive(Keyed("K", 26500, 80400, 27300, 38503, 0).ToArray())
            session.Receive(Keyed("L", 26500, 80400, 27300, 120121, 0).ToArray())
            session.Tick()
            check(session.Text.ToString() = "KL",
                  $"An unknown K+L splits at its longest gap (got '{session.Text}')")
            ' 38503 µs occurs only once in this list, so First picks the gap between K and L.
            Dim kGap As ClassTiming = box.GetLocalTimingSnapshot().
                First(Function(item) item.TimingType = EnumPauseTypes.CharGap AndAlso
                          item.TimingMicroSeconds = 38503)
            session.Tick()
            check(kGap.PauseType = EnumPauseTypes.CharGapHistoric AndAlso kGap.DecodedSign = "K" AndAlso
                      session.Text.ToString() = "KL",
                  "The split gap stays a decoded character gap on the next tick")
        End Using

        ' Scenario 8, unknown symbol at the end: the silence decode splits K+L too.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 26500, 80400)
            session.Receive(Keyed("K", 26500, 80400, 27300, 38503, 0).ToArray())
            session.Receive(Keyed("L", 26500, 80400, 27300, 0, 0).ToArray())
            session.Tick()
            check(session.DecodeOnSilence(200.0) = "KL",
                  $"An unknown K+L at the end splits on silence too (got '{session.Text}')")
        End Using

        ' Scenario 9, an extra dah with even gaps must not be split into characters.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 15300, 46500)
            ' A dit and five dahs, with every element gap 16300 µs. A split at any gap would give
            ' a 1 followed by a T, which the check rules out.
            session.Receive("0 15300", "1 16300", "0 46500", "1 16300", "0 46500", "1 16300",
                            "0 46500", "1 16300", "0 46500", "1 16300", "0 46500", "1 46700")
            session.Tick()
            check(Not session.Text.ToString().Contains("1") AndAlso
                      Not session.Text.ToString().Contains("T"),
                  $"An extra dah with even gaps is not split into characters (got '{session.Text}')")
        End Using

        ' Scenario 10, error signal: a run of dits after the T is read as an
        ' error signal.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 28300, 87400)
            session.Receive(Keyed("D", 28300, 87400, 30300, 0, 0).ToArray())
            session.Receive("1 172168")
            session.Receive(Keyed("8", 28300, 87400, 30300, 134736, 0).ToArray())
            session.Receive(Keyed("T", 28300, 87400, 30300, 0, 0).ToArray())
            ' Each pair is an element gap and then a dit, so the dah of the T runs straight into
            ' eleven dits with no character gap between them.
            For i As Integer = 1 To 11
                session.Receive("1 30300", "0 28300")   ' error-signal dits
            Next
            session.Receive("1 121270")
            session.Receive(Keyed("B", 28300, 87400, 30300, 151044, 0).ToArray())
            session.Tick()
            check(session.Text.ToString() = "D8T<ERR>B",
                  $"An error signal run into the dah before it is a correction (got '{session.Text}')")
        End Using

        ' Scenario 11, a 6 (dah and four dits) is not broken up.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 28300, 87400)
            session.Receive(Keyed("6", 28300, 87400, 30300, 121270, 0).ToArray())
            session.Tick()
            check(session.Text.ToString() = "6",
                  $"A 6 (dah and four dits) stays a 6 (got '{session.Text}')")
        End Using

        ' Scenario 12, end of a timed run: the last Y is only decided once the
        ' silence decode closes it, and then it counts.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 48600, 147000)
            box.StartCompetitionTimer()
            session.Receive(Keyed("NCGI", 48600, 147000, 49800, 160000, 0).ToArray())
            session.Receive(Keyed("Y", 48600, 147000, 49800, 0, 0).ToArray())
            Dim runTime As TimeSpan = session.RunTime()
            ' The limit is the stopwatch time just read, and the 30 ms sleep puts everything
            ' received afterwards past it.
            Threading.Thread.Sleep(30)
            session.Tick()
            check(Not box.IsRunEndDecided(runTime),
                  "At the limit the last Y is not decided before its gap shows")
            check(session.DecodeOnSilence(200.0) = "Y" AndAlso box.IsRunEndDecided(runTime),
                  "The silence decode after the limit decides the Y")
            Dim summary As String = box.FinishRunAt(runTime)
            Dim cosTimings As List(Of ClassTiming) = box.GetLocalTimingSnapshot()
            check(cosTimings.Last().DecodedSign.Trim() = "Y" AndAlso summary.Contains("complete"),
                  $"A Y complete at the limit counts ({summary})")
        End Using

        ' Scenario 13, a character still being keyed at the limit is dropped.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 48600, 147000)
            box.StartCompetitionTimer()
            session.Receive(Keyed("NCGI", 48600, 147000, 49800, 160000, 0).ToArray())
            ' Only the dah and dit of a Y, with no gap after them yet. The rest of the Y arrives
            ' after the limit.
            session.Receive("0 147000", "1 49800", "0 48600")
            Dim runTime As TimeSpan = session.RunTime()
            Threading.Thread.Sleep(30)
            session.Receive("1 49800", "0 147000", "1 49800", "0 147000", "1 160000")
            session.Tick()
            check(box.IsRunEndDecided(runTime), "An element gap after the limit decides the character")
            Dim summary As String = box.FinishRunAt(runTime)
            Dim cosTimings As List(Of ClassTiming) = box.GetLocalTimingSnapshot()
            check(cosTimings.Last().TimingType = EnumPauseTypes.CharGap AndAlso
                      cosTimings.Last().DecodedSign = "I" AndAlso
                      summary.Contains("still being keyed") AndAlso
                      summary.Contains("removed text 'Y'"),
                  $"A Y still being keyed at the limit is dropped ({summary})")
        End Using

        ' Scenario 14, the last Y is decided and counts, the A keyed after the
        ' limit is left out of the summary.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 48600, 147000)
            box.StartCompetitionTimer()
            session.Receive(Keyed("NCGI", 48600, 147000, 49800, 160000, 0).ToArray())
            session.Receive(Keyed("Y", 48600, 147000, 49800, 0, 0).ToArray())
            Dim runTime As TimeSpan = session.RunTime()
            Threading.Thread.Sleep(30)
            ' The 160000 µs gap closes the Y after the limit. Then an A (dit, dah) and its
            ' character gap follow.
            session.Receive("1 160000", "0 48600", "1 49800", "0 147000", "1 160000")
            session.Tick()
            check(box.IsRunEndDecided(runTime) AndAlso session.Text.ToString().EndsWith("YA"),
                  "The gap after Y decides it; A follows after the limit")
            Dim summary As String = box.FinishRunAt(runTime)
            Dim cosTimings As List(Of ClassTiming) = box.GetLocalTimingSnapshot()
            check(cosTimings.Last().DecodedSign = "Y" AndAlso
                      summary.Contains("removed text 'A'"),
                  $"Y counts, the A keyed after the limit does not ({summary})")
        End Using

        ' Scenario 15, straight key mode: when the operator stops, the silence
        ' closes the last character for the batch decoder.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 48600, 147000)
            box.StraightKeyMode = True
            box.StartCompetitionTimer()
            session.Receive(Keyed("NCGI", 48600, 147000, 49800, 160000, 0).ToArray())
            session.Receive(Keyed("Y", 48600, 147000, 49800, 0, 0).ToArray())
            Dim runTime As TimeSpan = session.RunTime()
            Threading.Thread.Sleep(30)
            ' No Tick runs in this scenario, and the Y has no gap yet, so it stays undecided until
            ' FinishRunAt.
            check(Not box.IsRunEndDecided(runTime),
                  "Straight key: the last character waits for its gap")
            Dim summary As String = box.FinishRunAt(runTime)
            Dim cosTimings As List(Of ClassTiming) = box.GetLocalTimingSnapshot()
            Dim closingPause As ClassTiming = cosTimings.Last()
            check(closingPause.TimingType = EnumPauseTypes.CharGap AndAlso
                      closingPause.TimingMicroSeconds >= 20000 AndAlso
                      summary.Contains("silence"),
                  $"Straight key: when the operator stopped, the silence closes the last character for the batch decoder ({summary})")
        End Using

        ' Scenario 16, keying before the start: the unstamped warm-up timings of
        ' the last 30 s are copied as new timings with the same sequence numbers.
        Using box As New FormDecoding()
            Dim session As New BoxSession(box, 500000, 1500000)
            ' At 0.5 s per unit, PARIS with its word gap takes 25 s and the second PARIS with a
            ' character gap takes 23 s. That is 48 s in all, so a 30 s window cannot hold every
            ' entry.
            session.Receive(Keyed("PARIS PARIS", 500000, 1500000, 500000, 1500000, 3500000).ToArray())
            Dim lists As List(Of ClassTiming) = box.GetLocalTimingSnapshot()
            Dim copied = box.SnapshotRecentTimings(TimeSpan.FromSeconds(30))
            ' Virtual pauses are left out of the keying sum.
            Dim copiedKeying As Long = copied.Item1.Where(Function(item) Not item.IsVirtual).Sum(Function(item) item.TimingMicroSeconds)
            ' Without the oldest copied entry the total must drop under 30 s. The copy reaches
            ' back just far enough to cover 30 s and no further.
            Dim elementsKeying As Long = copiedKeying - copied.Item1(0).TimingMicroSeconds
            check(lists.All(Function(item) item.TimeStamp = TimeSpan.Zero) AndAlso
                      copied.Item1.Count < lists.Count AndAlso
                      copiedKeying >= 30000000 AndAlso elementsKeying < 30000000 AndAlso
                      copied.Item1.Last().[GetType]() Is GetType(ClassTiming) AndAlso
                      copied.Item1.Last() IsNot lists.Last() AndAlso
                      copied.Item1.Last().SequenceNumber = lists.Last().SequenceNumber,
                  $"Before the start: the last 30 s of unstamped warm-up keying are copied ({copied.Item1.Count} of {lists.Count} entries, {copiedKeying / 1000000:F1} s)")
        End Using

        log.AppendLine($"{passed} passed, 0 failed.")
        Return log.ToString()
    End Function

    ''' <summary>
    ''' The events the board sends for a text: a mark for every element, an
    ''' element gap between the elements of a character, and the character or
    ''' word gap after each character. A gap of 0 is left out.
    ''' </summary>
    Private Function Keyed(text As String, dotUs As Long, dashUs As Long,
                           gapUs As Long, charGapUs As Long, wordGapUs As Long) As List(Of String)
        ' Marks are written as "0 <µs>" and pauses as "1 <µs>". For K the list is: 0 dash, 1 gap,
        ' 0 dot, 1 gap, 0 dash, 1 charGap.
        Dim events As New List(Of String)()
        For position As Integer = 0 To text.Length - 1
            Dim ch As Char = text.Chars(position)
            ' A space adds no events. It only makes the preceding character end with wordGapUs
            ' instead of charGapUs.
            If ch = " "c Then
                Continue For
            End If
            Dim pattern As String = ClassCwMorseCode.PatternForChar(ch.ToString())
            For element As Integer = 0 To pattern.Length - 1
                If element > 0 Then
                    events.Add($"1 {gapUs}")
                End If
                ' Any pattern sign other than "-" is keyed as a dot.
                events.Add($"0 {If(pattern.Chars(element) = "-"c, dashUs, dotUs)}")
            Next
            Dim followingGap As Long = If(position + 1 < text.Length AndAlso text.Chars(position + 1) = " "c,
                                        wordGapUs, charGapUs)
            ' A gap of 0 leaves the last character open, which the scenarios that end on a silence
            ' decode rely on.
            If followingGap > 0 Then
                events.Add($"1 {followingGap}")
            End If
        Next
        Return events
    End Function

    ''' <summary>
    ''' A keying session on one FormDecoding, fed with raw data lines and driven
    ''' with the same decoder calls as the tick timer.
    ''' </summary>
    Private NotInheritable Class BoxSession
        Private ReadOnly _box As FormDecoding
        Private ReadOnly _list As List(Of ClassTiming)
        Private ReadOnly _lock As Object
        Private ReadOnly _decoder As MorseDecoder
        Private ReadOnly _means As List(Of Double)
        Private ReadOnly _dotUs As Long
        Private ReadOnly _dashUs As Long
        Private _sequence As Long
        Public ReadOnly Text As New StringBuilder()

        Public Sub New(box As FormDecoding, dotUs As Long, dashUs As Long)
            _box = box
            _dotUs = dotUs
            _dashUs = dashUs
            Dim boxType As Type = GetType(FormDecoding)
            ' GetField returns Nothing when a field is renamed, and that shows up here as a
            ' NullReferenceException before any check runs.
            _list = CType(boxType.GetField("LocalTimingList", Flags).GetValue(box), List(Of ClassTiming))
            _lock = boxType.GetField("LocalTimingLock", Flags).GetValue(box)
            _decoder = CType(boxType.GetField("decoder", Flags).GetValue(box), MorseDecoder)
            ' The form and its timing analyzer each hold dot and dash lengths, and both are set to
            ' the session speed.
            boxType.GetField("LastDotLength", Flags).SetValue(box, dotUs)
            boxType.GetField("LastDashLength", Flags).SetValue(box, dashUs)
            Dim analyzer As MorseTimingAnalyzer = CType(boxType.GetField("timingAnalyzer", Flags).GetValue(box), MorseTimingAnalyzer)
            analyzer.LastDotLength = dotUs
            analyzer.LastDashLength = dashUs
            ' The tick needs at least 3 means.
            _means = New List(Of Double) From {dotUs, dotUs * 1.5, dotUs * 5.0}
        End Sub

        ''' <summary>
        ''' Sends the given event lines to the box, each with the next sequence number.
        ''' </summary>
        Public Sub Receive(ParamArray lines() As String)
            For Each line As String In lines
                _box.InjectRawData(NextLine(line))
            Next
        End Sub

        ''' <summary>
        ''' Sends one event line to the box on another thread.
        ''' </summary>
        Public Function ReceiveOnOtherThread(line As String) As Task
            ' The sequence number is taken on the calling thread before the task starts, so it
            ' follows call order no matter when the task runs.
            line = NextLine(line)
            Return Task.Run(Sub() _box.InjectRawData(line))
        End Function

        ''' <summary>
        ''' One tick: assign dots and dashes and pause types, then append the
        ''' decoded characters.
        ''' </summary>
        Public Sub Tick()
            _decoder.AssignDotDash(_list, _lock, _dotUs, _dashUs)
            _decoder.AssignPauseTypes(_list, _lock, _means, _dotUs, _dashUs)
            ' Spaces are stripped, so word gaps never show in Text. "QOVSY 4V." is checked as
            ' "QOVSY4V.".
            Text.Append(String.Concat(_decoder.DecodePauseCharacters(_list, _lock, AddressOf Decode)).Replace(" ", ""))
        End Sub

        ''' <summary>
        ''' The silence path: decodes the trailing signals after the given
        ''' silence. duringDecode runs each time a character is decoded.
        ''' </summary>
        Public Function DecodeOnSilence(silentMs As Double, Optional duringDecode As Action = Nothing) As String
            ' The cut-off lies silentMs before now, for example 200 ms back for
            ' DecodeOnSilence(200.0).
            Dim sendBackBefore As DateTime = DateTime.UtcNow.AddMilliseconds(-silentMs)
            Dim decodeElements As Func(Of List(Of Integer), String) =
                Function(elements As List(Of Integer))
                    ' Runs before the elements are looked up, so scenario 1 injects its pause
                    ' while the silence decode is still under way.
                    duringDecode?.Invoke()
                    Return Decode(elements)
                End Function
            Dim decodedText As String = String.Concat(
                _decoder.DecodeTrailingSignalsOnSilence(_list, _lock, sendBackBefore, Nothing, _means,
                                                        decodeElements,
                                                        500000, 1.5, 5.0, 2.2, True)).Replace(" ", "")
            Text.Append(decodedText)
            Return decodedText
        End Function

        ''' <summary>
        ''' The elapsed time of the box's local stopwatch.
        ''' </summary>
        Public Function RunTime() As TimeSpan
            Return CType(GetType(FormDecoding).GetField("_localStopwatch",
                System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).
                GetValue(_box), Stopwatch).Elapsed
        End Function

        ''' <summary>
        ''' The timings after the last mark.
        ''' </summary>
        Public Function PausesAfterLastMark() As List(Of ClassTiming)
            Dim lists As List(Of ClassTiming) = _box.GetLocalTimingSnapshot()
            ' With no mark, FindLastIndex gives -1 and the whole snapshot is returned.
            Dim lastMark As Integer = lists.FindLastIndex(Function(item) item.TimingType = EnumPauseTypes.Mark)
            Return lists.Skip(lastMark + 1).ToList()
        End Function

        Private Function NextLine(line As String) As String
            _sequence += 1
            ' Numbers start at 1 and are shared by Receive and ReceiveOnOtherThread.
            Return $"TX:{_sequence} {line}{vbLf}"
        End Function

        Private Shared Function Decode(elements As List(Of Integer)) As String
            ' A new table for each call, so no elements carry over from one character to the next.
            Dim table As New MorseTable()
            For Each element As Integer In elements
                ' Every element that is not a dit is recorded as a dah.
                If element = EnumMorseElement.Dit Then
                    table.RecordDit()
                Else
                    table.RecordDah()
                End If
            Next
            Return table.RetrieveSymbol()
        End Function
    End Class

End Module
End Namespace
