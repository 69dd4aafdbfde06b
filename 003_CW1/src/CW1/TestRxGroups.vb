' Checks the receive-groups trainer end to end and returns a pass/fail summary: the message
' generator, the one-minute timing, the rendered PCM, the scorer, the typed copy sheet and the
' result exporter are each run through fixed cases. Every case goes through the local Check
' lambda, which shares one pass counter and one failure buffer for the whole run. Later cases
' reuse earlier results such as transmission, appendix, four and empty. Audio is rendered into the
' private RxCaptureOutput, which the player receives through its PlaybackFactory, so the samples
' can be read back without a sound device.
Imports System.Text
Imports NAudio.Wave

Namespace CW1
Public Module TestRxGroups

    ''' <summary>
    ''' Runs every check for the Receiver groups programs.
    ''' </summary>
    ''' <returns>A summary and the details of every failed check.</returns>
    Public Function RunTests() As String
        Dim passed As Integer = 0
        ' Holds one FAIL line per failed check; its line count becomes the failed total at the
        ' end.
        Dim failures As New StringBuilder()
        ' Records one outcome: true raises the pass count, false appends the name. Check never
        ' throws, so every later case still runs after a failure.
        Dim Check As Action(Of Boolean, String) = Sub(ok As Boolean, name As String)
                                                      If ok Then
                                                          passed += 1
                                                      Else
                                                          failures.AppendLine("FAIL: " & name)
                                                      End If
                                                  End Sub
        ' The tolerance is inclusive: a difference exactly equal to it passes.
        Dim AlmostEqual As Func(Of Double, Double, Double, Boolean) = Function(value As Double, expected As Double, tolerance As Double) _
            Math.Abs(value - expected) <= tolerance

        ' --- group counts and the random message -------------------------------------------------
        Check(ClassRxGroupsText.GroupCount(80) = 16 AndAlso ClassRxGroupsText.GroupCount(300) = 60 AndAlso
              ClassRxGroupsText.GroupCount(50) = 10, "group count is speed / 5")
        ' The fixed seed keeps the run repeatable. The generator is shared by the following calls,
        ' so each message continues the same random sequence, and only the shape of each message
        ' is checked.
        Dim generator As New Random(42)
        Dim letters As String = ClassRxGroupsText.GenerateMessage("Letters", 100, generator)
        Dim letterGroups = letters.Split(" "c)
        ' At 100 CpM a letters message carries 36 five-letter groups, which is 180 marks.
        Check(letterGroups.Length = 36 AndAlso letterGroups.All(Function(g) g.Length = 5),
              "letters candidate: 36 groups of 5 (more than a minute at 100 CpM)")
        ' Spaces are removed first, so only group characters are tested against A to Z.
        Check(letters.Replace(" ", "").All(Function(c) c >= "A"c AndAlso c <= "Z"c), "letters message uses A-Z only")
        Dim figures As String = ClassRxGroupsText.GenerateMessage("Figures", 150, generator)
        Check(figures.Split(" "c).Length = 52 AndAlso figures.Replace(" ", "").All(Function(c) Char.IsDigit(c)),
              "figures candidate: 52 groups of digits")
        Dim mixed As String = ClassRxGroupsText.GenerateMessage("Mixed", 200, generator)
        ' The set string doubles as the allowed alphabet: IndexOf tests each mark for membership.
        Dim mixedSet As String = ClassRxGroupsText.CharacterSet("Mixed")
        Check(mixed.Split(" "c).Length = 68 AndAlso mixed.Replace(" ", "").All(Function(c) mixedSet.IndexOf(c) >= 0),
              "mixed candidate: 68 groups from the mixed set")
        Check(mixedSet.Contains(","c) AndAlso mixedSet.Contains("="c) AndAlso mixedSet.Contains("/"c) AndAlso
              mixedSet.Contains("?"c) AndAlso mixedSet.Contains("."c),
              "mixed set has . , ? / = like TX")
        ' Twenty figure messages at 400 CpM are scanned with their spaces removed. A run of three
        ' equal digits across a group boundary therefore also fails.
        Dim noTripleRepeat = True
        For attempt = 1 To 20
            Dim squeezed = ClassRxGroupsText.GenerateMessage("Figures", 400, generator).Replace(" ", "")
            ' Starting at 2 makes i - 2 the first index; a string shorter than three skips the
            ' loop.
            For i = 2 To squeezed.Length - 1
                If squeezed(i) = squeezed(i - 1) AndAlso squeezed(i) = squeezed(i - 2) Then noTripleRepeat = False
            Next
        Next
        Check(noTripleRepeat, "no character three times in a row")
        ' Lower-case input maps to the canonical name, and an unknown name falls back to Letters.
        Check(ClassRxGroupsText.NormalizeCategory("figures") = "Figures" AndAlso
              ClassRxGroupsText.NormalizeCategory("x") = "Letters", "category normalisation")

        ' --- transmission timing ---------------------------------------------------------------
        Dim transmission = ClassRxGroupsTiming.Build(String.Join(" ", Enumerable.Repeat("EEEEE", 40)), 100, 100, 60000)
        ' Forty EEEEE groups are keyed with a 100 ms dot and a 60000 ms minute. The groups must
        ' begin 8950 ms in, after the lead-in and the VVV = opening.
        Check(AlmostEqual(transmission.MessageStartMs, 8950, 0.001), $"groups start after lead-in and VVV = ({transmission.MessageStartMs} ms)")
        ' In standard Morse units, E is one unit, so a group is 5 + 4 × 3 = 17 units, with 7 units
        ' between groups. Twenty-five groups take 25 × 17 + 24 × 7 = 593 units, which is 59.3 s. A
        ' 26th group would end at 61.7 s, so only 25 groups and 125 marks are sent.
        Check(transmission.SentMarks = 125 AndAlso transmission.Message = String.Join(" ", Enumerable.Repeat("EEEEE", 25)),
              $"minute holds 25 E groups ({transmission.SentMarks} marks)")
        Check(AlmostEqual(transmission.MessageSeconds, 59.3, 0.0001), $"last E ends at 59.3 s ({transmission.MessageSeconds} s)")
        ' The minute is anchored at the first group character, not at the start of the lead-in.
        Check(AlmostEqual(transmission.MinuteEndMs, transmission.MessageStartMs + 60000, 0.001), "the minute ends 60 s after the first character")
        ' keyed text: VVV =, the groups, the silence to 60 s, then AR
        Check(transmission.Text = "VVV   =   " & transmission.Message & "    +", "keyed text: VVV   =   , the groups, the silence to 60 s as one space, three spaces, AR")
        ' AR follows the minute after three spaces
        Check(AlmostEqual(transmission.ArStartMs, transmission.MinuteEndMs + 2100, 0.001), $"AR starts three spaces after the minute ({transmission.ArStartMs - transmission.MinuteEndMs} ms)")
        ' AR (.-.-.) is 1+3+1+3+1 units plus four one-unit gaps, which is 13 units or 1300 ms; the
        ' further 100 ms is the tail. The segment durations must add up to TotalMs, so no time is
        ' lost between groups, silence, spaces and AR.
        Check(AlmostEqual(transmission.Segments.Sum(Function(seg) seg.DurationMs), transmission.TotalMs, 0.001) AndAlso
              AlmostEqual(transmission.TotalMs, transmission.ArStartMs + 1300 + 100, 0.001),
              "segments add up to the schedule (groups, silence, three spaces, AR, tail)")
        ' a message that does not fill the minute: the partial group is still sent and scored
        Dim partialRun = ClassRxGroupsTiming.Build(String.Join(" ", Enumerable.Repeat("TTTTT", 40)), 100, 100, 60000)
        ' T is three units, so a group is 5 × 3 + 4 × 3 = 27 units, and g groups need 34g − 7
        ' units. Seventeen groups end at 571 units. After a 7-unit gap, four T's take 4 × 3 + 3 ×
        ' 3 = 21 units and end at 599 units (59.9 s), while a fifth would pass 600. That gives 17
        ' × 5 + 4 = 89 marks ending in TTTT.
        Check(partialRun.SentMarks = 89 AndAlso partialRun.Message.EndsWith(" TTTT") AndAlso AlmostEqual(partialRun.MessageSeconds, 59.9, 0.0001),
              $"a partial last group is sent and scored ({partialRun.SentMarks} marks, {partialRun.MessageSeconds} s)")
        ' AR still follows the full minute by three spaces
        Check(AlmostEqual(partialRun.ArStartMs, partialRun.MinuteEndMs + 600 + 2100, 0.001), $"AR after a nearly full minute ({partialRun.ArStartMs - partialRun.MinuteEndMs} ms)")
        ' AR always follows the full minute by three spaces (+ less than one space of rounding)
        Dim gapChecksOk = True
        ' Three categories at different speeds, five seeds each. The same dot is passed for
        ' characters and gaps, so Farnsworth spacing is off here.
        For Each entry In {("Letters", 100), ("Figures", 250), ("Mixed", 380)}
            For attempt = 1 To 5
                Dim dotMs = ClassRxGroupsText.DotMilliseconds(entry.Item1, entry.Item2)
                ' New Random(attempt) gives each attempt a fixed but different message.
                Dim timing = ClassRxGroupsTiming.Build(ClassRxGroupsText.GenerateMessage(entry.Item1, entry.Item2, New Random(attempt)),
                                                       dotMs, dotMs, 60000)
                Dim gapMs As Double = timing.ArStartMs - timing.MinuteEndMs
                ' Three word spaces are 21 dots, e.g. 2100 ms at a 100 ms dot. The gap may exceed
                ' that by less than one more 7-dot space, so it must lie in [21, 28) dots, and the
                ' message must not end after the minute.
                If gapMs < 21 * dotMs - 0.001 OrElse gapMs >= 28 * dotMs OrElse timing.MessageEndMs > timing.MinuteEndMs + 0.001 Then gapChecksOk = False
            Next
        Next
        Check(gapChecksOk, "AR always follows the full minute by three spaces (plus less than one space of rounding)")
        ' One player element per timing segment, with the last element placed at TotalMs and the
        ' first one a silence.
        Dim playerSchedule = ClassRxGroupsTiming.ToPlayerSchedule(transmission)
        Check(playerSchedule.Elements.Count = transmission.Segments.Count AndAlso
              AlmostEqual(playerSchedule.Elements.Last().AtMs, transmission.TotalMs, 0.001) AndAlso
              playerSchedule.Elements.First().Timing.TimingType = ClassMorseSymbolRenderer.TimingType.Silence,
              "player schedule mirrors the segments, starting with silence")

        ' --- speed and WPM -----------------------------------------------------------------------
        Dim everythingOk = True
        ' Collects category, speed and sent count for each run out of range, so the failure name
        ' shows which runs missed.
        Dim noteStringBuilder As New StringBuilder()
        For Each entry In {("Letters", 100), ("Figures", 150), ("Mixed", 200), ("Letters", 300)}
            For attempt = 1 To 6
                Dim itemTiming = ClassRxGroupsTiming.Build(ClassRxGroupsText.GenerateMessage(entry.Item1, entry.Item2, New Random(attempt)),
                                                           ClassRxGroupsText.DotMilliseconds(entry.Item1, entry.Item2),
                                                           ClassRxGroupsText.DotMilliseconds(entry.Item1, entry.Item2), 60000)
                ' The allowed spread is 8 % of the speed: at 100 CpM the minute must send 92 to
                ' 108 marks, and at 300 CpM 276 to 324.
                If Math.Abs(itemTiming.SentMarks - entry.Item2) > entry.Item2 * 0.08 Then
                    everythingOk = False
                    noteStringBuilder.Append($"{entry.Item1} {entry.Item2}: {itemTiming.SentMarks}; ")
                End If
            Next
        Next
        Check(everythingOk, "one minute holds the speed in characters within 8 % " & noteStringBuilder.ToString())

        ' --- Farnsworth spacing and playback -----------------------------------------------------
        Dim farnsworthDotMs As Double? = ClassRxGroupsTiming.FarnsworthSpaceDotMs("Letters", 100, 60)
        ' A Farnsworth speed of 60, below the 100 CpM character speed, gives a space dot longer
        ' than the 49.9 ms character dot, so only the gaps stretch.
        Check(farnsworthDotMs.HasValue AndAlso farnsworthDotMs.Value > ClassRxGroupsText.DotMilliseconds("Letters", 100),
              "Farnsworth 60 CpM below 100 CpM stretches the gaps")
        ' At or above the character speed, no value is returned, which is how Farnsworth is
        ' switched off.
        Check(Not ClassRxGroupsTiming.FarnsworthSpaceDotMs("Letters", 100, 100).HasValue AndAlso
              Not ClassRxGroupsTiming.FarnsworthSpaceDotMs("Letters", 100, 120).HasValue,
              "Farnsworth at or above the speed is off")
        Dim farnsworthOk = True
        For attempt = 1 To 6
            ' Characters keep the 100 CpM dot while the gaps use the stretched one; the minute
            ' must then hold 60 ± 6 marks.
            If Math.Abs(ClassRxGroupsTiming.Build(ClassRxGroupsText.GenerateMessage("Letters", 100, New Random(attempt)),
                                                  ClassRxGroupsText.DotMilliseconds("Letters", 100), farnsworthDotMs.Value, 60000).SentMarks - 60) > 6 Then
                farnsworthOk = False
            End If
        Next
        Check(farnsworthOk, "Farnsworth 60 CpM sends about 60 characters in the minute")
        ' Three groups at a 60 ms dot with a 2500 ms minute keep the rendered audio short.
        Dim playTiming = ClassRxGroupsTiming.Build("ABCDE FGHIJ KLMNO", 60, 60, 2500)
        Dim capture As New RxCaptureOutput()
        ' The factory hands back the capture object, so the schedule is rendered into
        ' RxCaptureOutput. Volume 1.0 keeps the tone peaks well above the 0.2 threshold used
        ' below.
        Dim playback As Task = (New ClassMorsePlayer() With {.Frequency = 700, .Volume = 1.0F, .PlaybackFactory = Function() capture}).PlayChatScheduleAsync(ClassRxGroupsTiming.ToPlayerSchedule(playTiming), False)
        ' Started completes when the player calls Play; the wait allows five seconds.
        Dim started As Boolean = capture.Started.Task.Wait(5000)
        ' Samples are drained only once playback has started; otherwise the array stays empty and
        ' the PCM checks are skipped.
        Dim samples As Single() = If(started, capture.ReadAll(), Array.Empty(Of Single)())
        ' PlaybackStopped is raised only after ReadAll has taken the PCM. The player's task is
        ' then given five seconds to complete.
        capture.Finish()
        Dim ended As Boolean = playback.Wait(5000)
        Check(started AndAlso ended, "schedule playback starts and ends on the capture output")
        If started AndAlso samples.Length > 0 Then
            Dim sampleRate As Integer = capture.Format.SampleRate
            ' Max(1, …) keeps the frame division below from dividing by zero.
            Dim channels As Integer = Math.Max(1, capture.Format.Channels)
            Dim frames As Integer = samples.Length \ channels
            ' The expected length is the schedule converted to frames, e.g. a 5000 ms schedule at
            ' 48000 Hz is 240000 frames; one frame of rounding either way passes.
            Dim expectedFrames As Integer = CInt(playTiming.TotalMs * sampleRate / 1000)
            Check(Math.Abs(frames - expectedFrames) <= 1, String.Format("PCM is as long as the schedule ({0} vs {1} frames)", frames, expectedFrames))
            ' Returns the peak absolute value of the first channel in a 25-frame window centred on
            ' the given time, clipped at both buffer ends.
            Dim PeakAt As Func(Of Double, Double) = Function(ms As Double)
                                                        Dim centre As Integer = CInt(ms * sampleRate / 1000)
                                                        Dim peak As Double = 0
                                                        For i As Integer = Math.Max(0, centre - 12) To Math.Min(frames - 1, centre + 12)
                                                            ' Samples are interleaved, so frame i's first
                                                            ' channel sits at index i × channels.
                                                            peak = Math.Max(peak, Math.Abs(samples(i * channels)))
                                                        Next
                                                        Return peak
                                                    End Function
            ' 30 ms into A falls inside its first element, a 60 ms dot, so a tone is expected.
            Check(PeakAt(playTiming.MessageStartMs + 30) > 0.2, String.Format("tone at the first group character ({0:0.000})", PeakAt(playTiming.MessageStartMs + 30)))
            ' 90 ms before the groups is one and a half dots back, inside the gap before the first
            ' group, so the level must be near zero.
            Check(PeakAt(playTiming.MessageStartMs - 90) < 0.05, String.Format("silence in the gap before the groups ({0:0.000})", PeakAt(playTiming.MessageStartMs - 90)))
        End If

        ' These are average units per mark per category. PARIS WPM below is CpM × units ÷ 50,
        ' since the PARIS word is 50 units.
        Check(AlmostEqual(ClassRxGroupsText.UnitsPerMark("Letters"), 12.03, 0.02) AndAlso
              AlmostEqual(ClassRxGroupsText.UnitsPerMark("Figures"), 17.8, 0.02) AndAlso
              AlmostEqual(ClassRxGroupsText.UnitsPerMark("Mixed"), 14.31, 0.05), "units per mark as in TX")
        ' 100 × 12.03 ÷ 50 = 24.06 WPM.
        Check(AlmostEqual(ClassRxGroupsText.ParisWpm("Letters", 100), 24.06, 0.05), "letters 100 CpM = 24.1 WPM")
        ' 100 × 17.8 ÷ 50 = 35.6 WPM; mixed gives 100 × 14.31 ÷ 50 ≈ 28.6.
        Check(AlmostEqual(ClassRxGroupsText.ParisWpm("Figures", 100), 35.6, 0.05), "figures 100 CpM = 35.6 WPM")
        Check(AlmostEqual(ClassRxGroupsText.ParisWpm("Mixed", 100), 28.6, 0.1), "mixed 100 CpM = 28.6 WPM")
        ' PARIS CpM counts five characters per word: 24.06 × 5 = 120.3.
        Check(AlmostEqual(ClassRxGroupsText.ParisCpm("Letters", 100), 120.3, 0.3), "letters 100 CpM = 120 CpM")
        ' The dot follows 1200 ÷ WPM: 1200 ÷ 24.06 ≈ 49.9 ms.
        Check(AlmostEqual(ClassRxGroupsText.DotMilliseconds("Letters", 100), 49.9, 0.1), "letters 100 CpM dot is 49.9 ms")
        ' MarksPerMinute turns a PARIS WPM back into CpM, so the round trip returns 150.
        Check(AlmostEqual(ClassRxGroupsText.MarksPerMinute("Letters", ClassRxGroupsText.ParisWpm("Letters", 150)), 150, 0.001), "marks per minute inverts PARIS WPM")
        ' BoxWpm gives a whole WPM: 24.06 becomes 24, and 400 CpM (96.24 WPM) becomes 96. Figures
        ' at 300 CpM would need about 107 WPM, so no value is returned.
        Check(ClassRxGroupsText.BoxWpm("Letters", 100).HasValue AndAlso ClassRxGroupsText.BoxWpm("Letters", 100).Value = 24,
              "box plays letters 100 at 24 WPM")
        Check(Not ClassRxGroupsText.BoxWpm("Figures", 300).HasValue, "box cannot play figures 300 (107 WPM)")
        Check(ClassRxGroupsText.BoxWpm("Letters", 400).HasValue AndAlso ClassRxGroupsText.BoxWpm("Letters", 400).Value = 96,
              "box plays letters 400 at 96 WPM")
        ' Speeds clamp to 50–400 and snap to multiples of 10. 73 drops to 70 while 85 goes up to
        ' 90, so a halfway value is not rounded to even.
        Check(ClassRxGroupsText.ClampSpeed(73) = 70 AndAlso ClassRxGroupsText.ClampSpeed(10) = 50 AndAlso
              ClassRxGroupsText.ClampSpeed(999) = 400 AndAlso ClassRxGroupsText.ClampSpeed(85) = 90,
              "speed clamps to the 10-step range")
        ' The label uses a plain CpM ÷ 5 for WPM, unlike ParisWpm: 100 CpM shows 20 WPM, not 24.1.
        Check(ClassRxGroupsText.SpeedLabel(100) = "100 CpM   20 WPM" AndAlso ClassRxGroupsText.SpeedLabel(250) = "250 CpM   50 WPM",
              "speed label: real CpM and WPM = CpM / 5")
        Check(ClassRxGroupsText.FarnsworthLabel(60) = "60 CpM / 12 WPM", "Farnsworth label in CpM and WPM")

        ' --- scoring -----------------------------------------------------------------------------
        ' Appendix D example: figures 100 CpM, sent 12345 67890 34789 25371.
        Dim appendix = ClassRxGroupsScoring.Score("Figures", 100, "12345 67890 34789 25371", "12245 678390 37489 531")
        ' In group 1, 3→2 is wrong; group 2 has an extra 3; group 3 swaps 4 and 7, giving two
        ' wrong; group 4's copy 531 drops the 2 and the 7, giving two missed. That makes 3 wrong +
        ' 2 missed + 1 extra = 6 errors.
        Check(appendix.Errors = 6 AndAlso appendix.Wrong = 3 AndAlso appendix.Missed = 2 AndAlso appendix.Extra = 1,
              "Appendix D example: 6 errors (3 wrong, 2 missed, 1 additional)")
        ' More than five errors makes the run invalid, and its score is 0.
        Check(Not appendix.Valid AndAlso appendix.Score = 0, "six errors: not scored")
        Check(appendix.GroupErrors.SequenceEqual(New Integer() {1, 1, 2, 2}), "Appendix D errors per group 1,1,2,2")
        ' Correct counts only sent marks copied right: 20 − 3 − 2 = 15. The extra mark does not
        ' reduce it.
        Check(appendix.SentMarks = 20 AndAlso appendix.Correct = 15, "Appendix D sent 20, 15 correct")
        ' A dropped character is placed where the copy diverges
        Dim dropped = ClassRxGroupsScoring.Score("Mixed", 100, "VJXR?", "U0R?")
        ' Alignment pairs V with U and J with 0, then matches R?, so X at column index 2 is the
        ' missed one.
        Check(dropped.Wrong = 2 AndAlso dropped.Missed = 1 AndAlso dropped.Columns(2).State = ClassTrainerCopyDiff.CopyDiffState.Missed,
              "a dropped character is placed where the copy diverges (V>U, J>0, X missed)")
        ' Nine errors are not scored.
        Dim mostlyWrong = ClassRxGroupsScoring.Score("Letters", 120, "ABCDE FGHIJ KLMNO PQRST", "ABCDX FGHIX KLMNX PQRSX UVWXX")
        ' Four wrong last letters plus the five extra marks of UVWXX make 9.
        Check(mostlyWrong.Errors = 9 AndAlso Not mostlyWrong.Valid, "nine errors invalid")
        ' Four wrong marks are four errors: the run is valid, the score = speed minus errors.
        Dim four = ClassRxGroupsScoring.Score("Letters", 120, "ABCDE FGHIJ KLMNO PQRST", "ABCDX FGHIX KLMNX PQRSX")
        ' The score is speed minus errors: 120 − 4 = 116.
        Check(four.Errors = 4 AndAlso four.Valid AndAlso four.Score = 116, "four wrong marks: valid, score 116")
        Dim perfect = ClassRxGroupsScoring.Score("Letters", 120, "ABCDE FGHIJ", "abcde fghij")
        ' The comparison ignores case, so a lower-case copy is perfect: the score equals the speed
        ' and the accuracy is 100 %.
        Check(perfect.Errors = 0 AndAlso perfect.Valid AndAlso perfect.Score = 120 AndAlso AlmostEqual(perfect.AccuracyPercent, 100, 0.001),
              "perfect copy scores the speed")
        ' Additional marks count as errors: one wrong mark and five additional ones are six.
        Dim wrongGroupCount = ClassRxGroupsScoring.Score("Letters", 100, "ABCDE FGHIJ KLMNO", "ABCDE FGHIJ KLMNX QRSTU")
        ' One wrong mark plus five extra marks is 6, one above the limit. With the four-letter
        ' extra group below it is 5, still valid, giving 100 − 5 = 95.
        Check(wrongGroupCount.Errors = 6 AndAlso Not wrongGroupCount.Valid, "six errors are one too many")
        Dim wrongGroupCount2 = ClassRxGroupsScoring.Score("Letters", 100, "ABCDE FGHIJ KLMNO", "ABCDE FGHIJ KLMNX QRST")
        Check(wrongGroupCount2.Errors = 5 AndAlso wrongGroupCount2.Valid AndAlso wrongGroupCount2.Score = 95, "five errors still score")
        ' An omitted group costs five misses, not cascade through the rest of the message.
        Dim omitted = ClassRxGroupsScoring.Score("Letters", 100, "ABCDE FGHIJ KLMNO PQRST", "ABCDE KLMNO PQRST")
        ' Alignment skips the absent FGHIJ as five misses and then matches KLMNO and PQRST, so
        ' correct is 20 − 5 = 15.
        Check(omitted.Errors = 5 AndAlso omitted.Missed = 5 AndAlso omitted.Correct = 15 AndAlso omitted.Valid AndAlso omitted.Score = 95,
              "omitted group costs five misses, no cascade")
        ' All five misses are charged to group 2, the omitted one.
        Check(omitted.GroupErrors.SequenceEqual(New Integer() {0, 5, 0, 0}), "omitted group errors land in group 2")
        ' A blank placeholder stands for a missed mark and costs nothing beyond it.
        Dim blankPlaceholder = ClassRxGroupsScoring.Score("Letters", 100, "ABCDE FGHIJ", "ABD_E FGHIJ")
        ' The underscore in ABD_E is dropped before alignment, leaving ABDE, so only C is missed
        ' and the blank is not an extra mark.
        Check(blankPlaceholder.Errors = 1 AndAlso blankPlaceholder.Missed = 1, "blank placeholder costs nothing beyond the missed mark")
        Dim paddedGroupAfterExtra = ClassRxGroupsScoring.Score("Letters", 100, "ABCDE GHIJK", "ABCDE F____ GHIJK")
        ' The stray F followed by four blanks strips down to one extra mark; GHIJK then aligns
        ' with the second sent group.
        Check(paddedGroupAfterExtra.Errors = 1 AndAlso paddedGroupAfterExtra.Extra = 1,
              "padded group after an extra mark costs only the extra mark")
        ' The extra F is charged to group 1, the group it followed.
        Check(paddedGroupAfterExtra.GroupErrors.SequenceEqual(New Integer() {1, 0}), "extra mark counts in the group it followed")
        ' Two swapped marks are two errors.
        Dim inverted = ClassRxGroupsScoring.Score("Figures", 100, "34789", "37489")
        ' The swapped 4 and 7 count as two substitutions, not as one transposition.
        Check(inverted.Errors = 2 AndAlso inverted.Wrong = 2, "inversion of adjacent marks is two errors")
        ' Stripping upper-cases the text and drops spaces and underscores.
        Check(ClassRxGroupsScoring.StripForScoring("ab_ d e ") = "ABDE", "strip removes spaces and blanks")
        ' Result lines.
        Check(ClassRxGroupsScoring.ResultLine(four) = "Letters 120 CpM: 4 errors, score 116 CpM", "result line for a valid run")
        Check(ClassRxGroupsScoring.ResultLine(appendix) = "Figures 100 CpM: 6 errors, not scored (more than 5)", "result line for an invalid run")
        ' Hints per column.
        Dim columnFor As Func(Of ClassTrainerCopyDiff.CopyDiffState, ClassTrainerCopyDiff.CopyDiffColumn) =
            Function(state As ClassTrainerCopyDiff.CopyDiffState) appendix.Columns.First(Function(c) c.State = state)
        ' columnFor takes the first appendix column in the given state, and the group number is
        ' passed in by the caller. From the trace above, these are 3→2 in group 1, the extra 3 in
        ' group 2 and the missed 2 in group 4.
        Check(ClassRxGroupsScoring.ColumnHint(columnFor(ClassTrainerCopyDiff.CopyDiffState.Substituted), 1) = "Group 1: sent 3, you typed 2 (wrong)", "hint for a wrong mark")
        Check(ClassRxGroupsScoring.ColumnHint(columnFor(ClassTrainerCopyDiff.CopyDiffState.Extra), 2) = "Group 2: you typed 3, not sent (extra)", "hint for an extra mark")
        Check(ClassRxGroupsScoring.ColumnHint(columnFor(ClassTrainerCopyDiff.CopyDiffState.Missed), 4) = "Group 4: sent 2, nothing typed (missed)", "hint for a missed mark")
        Check(ClassRxGroupsScoring.ColumnHint(columnFor(ClassTrainerCopyDiff.CopyDiffState.Correct), 1) = "Group 1: 1, correct", "hint for a correct mark")
        Dim empty = ClassRxGroupsScoring.Score("Letters", 100, "ABCDE FGHIJ", "")
        ' An empty copy is all misses: 10 sent marks, 10 errors, invalid.
        Check(empty.Errors = 10 AndAlso empty.Missed = 10 AndAlso Not empty.Valid, "empty copy misses everything")
        ' A long run lists ten groups with their error counts and counts the rest.
        Dim detail = ClassRxGroupsScoring.DetailLines(ClassRxGroupsScoring.Score("Letters", 100, String.Join(" ", Enumerable.Repeat("ABCDE", 20)), ""))
        ' Twenty fully missed groups have five errors each. The detail lists groups 1 to 10 with
        ' their counts, then "10 more" for the rest, in three lines.
        Check(detail.Contains("Groups with errors: 1 (5), 2 (5)") AndAlso
              detail.Contains("10 (5) and 10 more") AndAlso detail.Split(New String() {Environment.NewLine}, StringSplitOptions.None).Length = 3,
              "detail lines list ten groups and count the rest" & vbLf & detail)

        ' --- the typed copy ----------------------------------------------------------------------
        Dim sheet As New ClassRxGroupsCopy() With {.CharacterSet = ClassRxGroupsText.CharacterSet("Mixed")}
        ' Characters are upper-cased before the set check, and each one advances the caret one
        ' cell.
        For Each letter As Char In "abcde" : sheet.TypeCharacter(letter) : Next
        Check(sheet.Text = "ABCDE" AndAlso sheet.Caret = 5, "typing upper-cases and advances the caret")
        ' Space at a group boundary does nothing.
        sheet.TypeSpace()
        ' Caret 5 is a group boundary, so the space adds nothing.
        Check(sheet.Text = "ABCDE" AndAlso sheet.Caret = 5, "space at a group boundary does nothing")
        ' A group can be finished with a space and fills with blanks to five marks.
        For Each letter As Char In "fgh" : sheet.TypeCharacter(letter) : Next
        ' Caret 8 lies inside the second group, so two blanks fill it up to 10.
        sheet.TypeSpace()
        Check(sheet.Text = "ABCDEFGH__" AndAlso sheet.Caret = 10, "space inside a group pads it with blanks")
        ' GroupedText puts a space after every five cells and keeps the blanks; ScoringText drops
        ' the blanks.
        Check(sheet.GroupedText() = "ABCDE FGH__" AndAlso sheet.ScoringText = "ABCDEFGH", "grouped and scoring texts")
        ' Minus is typed as =, hash as / and the blank with a star.
        Check(sheet.TypeCharacter("-"c) AndAlso sheet.Text.EndsWith("="), "minus is taken as =")
        Check(sheet.TypeCharacter("#"c) AndAlso sheet.Text.EndsWith("/"), "hash is taken as /")
        Check(sheet.TypeCharacter("*"c) AndAlso sheet.Text.EndsWith("_"), "star inserts a blank")
        Check(Not sheet.TypeCharacter("!"c), "characters outside the set are refused")
        sheet.Clear()
        Dim letterLine As New ClassRxGroupsCopy() With {.CharacterSet = ClassRxGroupsText.CharacterSet("Letters")}
        ' The set decides what is taken: a letters sheet refuses figures and =, but takes q.
        Check(Not letterLine.TypeCharacter("1"c) AndAlso Not letterLine.TypeCharacter("="c) AndAlso letterLine.TypeCharacter("q"c),
              "letters sheet refuses figures and punctuation")
        ' Insert, backspace, delete and undo shift the cells after the caret.
        sheet.Load("ABCDE FGHIJ")
        ' Load drops the space, leaving ten cells; the caret is then moved to 2 for an insert.
        sheet.Caret = 2
        ' Typing at the caret inserts and shifts the following cells right instead of overwriting.
        sheet.TypeCharacter("x"c)
        Check(sheet.Text = "ABXCDEFGHIJ" AndAlso sheet.Caret = 3, "insert shifts the rest")
        ' Removes X, the cell just before caret 3.
        sheet.Backspace()
        Check(sheet.Text = "ABCDEFGHIJ" AndAlso sheet.Caret = 2, "backspace removes the cell before the caret")
        ' Removes C at the caret; the caret stays at 2.
        sheet.Delete()
        Check(sheet.Text = "ABDEFGHIJ" AndAlso sheet.Caret = 2, "delete removes the cell at the caret")
        ' Undo runs newest first: the delete comes back, then the backspace, and each restores the
        ' caret it had.
        sheet.Undo()
        Check(sheet.Text = "ABCDEFGHIJ" AndAlso sheet.Caret = 2, "undo restores the deleted cell")
        sheet.Undo()
        Check(sheet.Text = "ABXCDEFGHIJ" AndAlso sheet.Caret = 3, "undo restores the backspaced cell")
        ' Loading ignores spaces but keeps the blanks.
        sheet.Load("ab cd_e")
        ' Load puts the caret after the last cell.
        Check(sheet.Text = "ABCD_E" AndAlso sheet.Caret = 6, "load ignores spaces and keeps blanks")

        ' Rows are five groups of five cells; the caret moves by cell or by row.
        Dim rowSheet As New ClassRxGroupsCopy() With {.CharacterSet = ClassRxGroupsText.CharacterSet("Letters")}
        ' Sixty cells fill rows 0–24 and 25–49 fully and 50–59 in part.
        rowSheet.Load(New String("A"c, 60))
        rowSheet.Caret = 30
        ' 30 − 25 = 5.
        rowSheet.MoveUp()
        Check(rowSheet.Caret = 5, "up moves one row of 25 cells")
        rowSheet.MoveDown()
        ' 5 → 30 → 55.
        rowSheet.MoveDown()
        Check(rowSheet.Caret = 55, "down moves one row of 25 cells")
        rowSheet.MoveRowStart()
        Check(rowSheet.Caret = 50, "row start")
        ' The row would end at 75, but the caret is limited to the cell count of 60.
        rowSheet.MoveRowEnd()
        Check(rowSheet.Caret = 60, "row end stops at the sheet end")
        rowSheet.MoveSheetStart()
        ' Caret moves stop at 0 and at Count; they do not wrap.
        rowSheet.MoveLeft()
        Check(rowSheet.Caret = 0, "left at the start stays")
        rowSheet.MoveSheetEnd()
        rowSheet.MoveRight()
        Check(rowSheet.Caret = 60, "right at the end stays")
        ' a space in the middle of the sheet inserts blanks and shifts on
        rowSheet.Caret = 3
        rowSheet.TypeSpace()
        ' At caret 3 the group needs two blanks to reach 5. They are inserted, not written over,
        ' so Count grows from 60 to 62 and the later cells shift.
        Check(rowSheet.Count = 62 AndAlso rowSheet.Caret = 5 AndAlso rowSheet.Text.Substring(3, 2) = "__", "padding inserts blanks mid-sheet")

        ' --- saving results ----------------------------------------------------------------------
        Dim info = New ClassRxGroupsResultExporter.RunInfo With {
            .Timestamp = New Date(2026, 10, 28, 14, 30, 0), .AudioSource = "Computer",
            .FrequencyHz = 700, .PlayedMarks = 100, .DotMs = 33.7, .LastCharacterSeconds = 59.8, .Comment = "first try"}
        ' The rows come from the appendix score. The sent row opens a gap in 67890 where the copy
        ' has the extra 3, and the copy row shows missed marks as blanks.
        Dim sheetText = ClassRxGroupsResultExporter.RenderSheet(appendix)
        Check(sheetText.Contains("SENT  12345 678 90 34789 25371") AndAlso
              sheetText.Contains("COPY  12245 678390 37489 _53_1"),
              "sheet rows show the sent text, the copy with blanks for missed marks and the extra mark" & vbLf & sheetText)
        ' The marker under each column is . for correct, x for wrong, + for extra and _ for
        ' missed.
        Check(sheetText.Contains("      ..x.. ...+.. .xx.. _.._."),
              "marker row shows . x + and _" & vbLf & sheetText)

        Dim resultText = ClassRxGroupsResultExporter.BuildResultText(info, appendix)
        ' An invalid run has no numeric score, and the errors line splits the total into wrong,
        ' missed and additional.
        Check(resultText.Contains("  Comment:       first try") AndAlso
              resultText.Contains("  Score:         not scored") AndAlso
              resultText.Contains("  Errors:        6 (wrong 3, missed 2, additional 1)"),
              "result text header lines")
        Dim validInfo = ClassRxGroupsResultExporter.BuildResultText(info, four)
        ' Speed shows 120 CpM with WPM = CpM ÷ 5; Played shows PlayedMarks with one decimal, then
        ' the dot and the audio source.
        Check(validInfo.Contains("  Score:         116 CpM (speed - errors)") AndAlso
              validInfo.Contains("  Minute:        60 s from the first character; the last character ends at 59.8 s") AndAlso
              validInfo.Contains("  Speed:         120 CpM   24 WPM") AndAlso
              validInfo.Contains("  Played:        100.0 CpM, dot 33.7 ms (Computer)"), "result text score and duration")
        Dim csv = ClassRxGroupsResultExporter.BuildCsvLine(info, four, "x.txt")
        ' The line is semicolon-separated; only its field count is compared with the 22 header
        ' fields.
        Check(csv.Split(";"c).Length = "Date;Time;Callsign;Attempt;Category;SpeedCpm;Score;Valid;Errors;Wrong;Missed;Additional;SentMarks;Accuracy;PlayedCpm;FarnsworthCpm;Audio;Frequency;LastCharacterEnd;StoppedAt;Comment;File".Split(";"c).Length,
              "csv line has the header's field count")
        ' A stopped run names the time it was stopped, also in the overview column StoppedAt.
        Dim stoppedInfo = New ClassRxGroupsResultExporter.RunInfo With {.Timestamp = New Date(2026, 10, 28, 15, 0, 0),
            .PlayedMarks = 100, .DotMs = 49.9, .LastCharacterSeconds = 59.5, .StoppedAtSeconds = 23.4}
        ' StoppedAtSeconds adds a Stopped line; resultText, built without it, must have none.
        Check(ClassRxGroupsResultExporter.BuildResultText(stoppedInfo, empty).Contains("  Stopped:       at 23.4 s; the rest of the minute counts as missed") AndAlso
              Not resultText.Contains("Stopped:"), "result text names the stop time only for a stopped run")
        Dim stoppedCsv = ClassRxGroupsResultExporter.BuildCsvLine(stoppedInfo, empty, "s.txt").Split(";"c)
        ' The column index is looked up by name in the header, so the check follows the header
        ' order.
        Dim stampColumn As Integer = Array.IndexOf("Date;Time;Callsign;Attempt;Category;SpeedCpm;Score;Valid;Errors;Wrong;Missed;Additional;SentMarks;Accuracy;PlayedCpm;FarnsworthCpm;Audio;Frequency;LastCharacterEnd;StoppedAt;Comment;File".Split(";"c), "StoppedAt")
        ' The stopped run writes 23.4 there, and the unstopped line leaves it empty. The expected
        ' line start also shows valid as 1 and an accuracy of 80.0, which is 16 correct of 20
        ' sent, with callsign and attempt left empty.
        Check(stampColumn > 0 AndAlso stoppedCsv(stampColumn) = "23.4" AndAlso csv.Split(";"c)(stampColumn) = "", "overview column StoppedAt")
        ' The fields follow the header: date, time, callsign, attempt, category, CpM, score, valid,
        ' errors, wrong, missed, additional, sent marks, accuracy, played, Farnsworth CpM, audio,
        ' frequency, last character end, stopped at, comment, file.
        Check(csv.StartsWith("2026-10-28;14:30:00;;;Letters;120;116;1;4;4;0;0;20;80.0;"), "csv line values" & vbLf & csv)
        ' The name is the RXG prefix, the category, the speed, then the timestamp with dashes in
        ' the time.
        Check(ClassRxGroupsResultExporter.BuildFileName(info, four) = "RXG_Letters_120_2026-10-28_14-30-00.txt", "file name")
        ' Sixty groups open twelve sheet rows.
        Dim longRun = ClassRxGroupsScoring.Score("Letters", 300, String.Join(" ", Enumerable.Repeat("ABCDE", 60)),
                                                 String.Join(" ", Enumerable.Repeat("ABCDE", 60)))
        ' Each Groups row holds five groups: 60 ÷ 5 = 12 rows.
        Check(ClassRxGroupsResultExporter.RenderSheet(longRun).Split(New String() {vbLf}, StringSplitOptions.None).Count(
              Function(l) l.StartsWith("Groups ")) = 12, "sixty groups make twelve sheet rows")

        ' Counts the non-empty lines of the failure text; splitting on LF also covers CRLF
        ' endings.
        Dim failedCount As Integer = failures.ToString().Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries).Length
        ' The summary comes first; the failure lines follow only when there are any.
        Return String.Format("{0} passed, {1} failed.", passed, failedCount) & If(failedCount > 0, Environment.NewLine & failures.ToString(), "")
    End Function

    ''' <summary>A wave output that consumes the audio without an audio device.</summary>
    Private Class RxCaptureOutput
        Implements IWavePlayer

        ''' <summary>
        ''' Set by Play. RunContinuationsAsynchronously keeps continuations from running inside Play
        ''' on the player's thread.
        ''' </summary>
        Friend ReadOnly Started As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ''' <summary>
        ''' Set by Init. OutputWaveFormat, Format and ReadAll all read it, so they work only after
        ''' Init.
        ''' </summary>
        Private _source As IWaveProvider
        Public Property Volume As Single Implements IWavePlayer.Volume
        Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
            Get
                Return _source.WaveFormat
            End Get
        End Property
        Friend ReadOnly Property Format As WaveFormat
            Get
                Return _source.WaveFormat
            End Get
        End Property
        ''' <summary>
        ''' A read-only auto property; the methods below write its backing field _PlaybackState
        ''' directly.
        ''' </summary>
        Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped
        ''' <summary>
        ''' Only stores the provider; nothing is pulled until ReadAll.
        ''' </summary>
        Public Sub Init(provider As IWaveProvider) Implements IWavePlayer.Init
            _source = provider
        End Sub
        Public Sub Play() Implements IWavePlayer.Play
            _PlaybackState = NAudio.Wave.PlaybackState.Playing
            ' TrySetResult lets a repeated Play pass without throwing.
            Started.TrySetResult(True)
        End Sub
        Public Sub Pause() Implements IWavePlayer.Pause
            _PlaybackState = NAudio.Wave.PlaybackState.Paused
        End Sub
        Public Sub [Stop]() Implements IWavePlayer.Stop
            ' Stop and Finish share one path: the state becomes Stopped, and PlaybackStopped is
            ' raised with no exception, meaning a normal end.
            Finish()
        End Sub
        Friend Sub Finish()
            _PlaybackState = NAudio.Wave.PlaybackState.Stopped
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs(Nothing))
        End Sub
        ''' <summary>Reads the rendered PCM.</summary>
        Friend Function ReadAll() As Single()
            ' Wraps the provider as float samples and reads 1024-sample chunks until Read returns
            ' 0; Take(read) keeps a short final chunk from adding stale values.
            Dim sampleSource = _source.ToSampleProvider()
            Dim collected As New List(Of Single)
            Dim scratch(1023) As Single
            Dim read As Integer = sampleSource.Read(scratch, 0, scratch.Length)
            While read > 0
                collected.AddRange(scratch.Take(read))
                read = sampleSource.Read(scratch, 0, scratch.Length)
            End While
            Return collected.ToArray()
        End Function
        ''' <summary>
        ''' There is nothing to release, because no device or buffer is owned.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Module
End Namespace
