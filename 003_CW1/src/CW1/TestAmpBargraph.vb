' Tests the amp page's bargraph, peak-hold and payload code without a host by calling that code
' directly and checking each result through one shared Ok callback. Ok counts passes and failures
' into a single text report. RunTests runs the groups in a fixed order: the pure-logic groups
' first, then the form groups, which build real WinForms forms, compare control bounds and write
' PNG renders to a temp folder. Timing is tested by giving each bar or hold a clock lambda over a
' local DateTime that the test moves by hand. Private adapter state is reached by reflection with
' the shared Flags, so a renamed member shows up as an exception rather than a failed check.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports CW1

Namespace CW1
''' <summary>Tests for the amp PEAK hold and the PWR and SWR bars on the amp page of
''' FormRemoteConnectAuxDevice. No host connection is needed: the adapters and the
''' form are fed status frames and payloads directly. The 10-second hold is checked
''' against a fake clock.</summary>
Module TestAmpBargraph
    ''' <summary>
    ''' Static is included so the same flags also find shared members such as the rating table read
    ''' in RunAdapterRatingTests. Public lets each lookup work whatever the member's access level
    ''' is.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or
                                          BindingFlags.Static Or BindingFlags.Public
    ''' <summary>
    ''' Start time for every fake clock. The tests only use offsets from it, so its own value has no
    ''' effect on any result.
    ''' </summary>
    Private ReadOnly T0 As DateTime = New DateTime(2026, 11, 19, 12, 0, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' Returns the whole report with the pass and fail counts placed in front. A failed check never
    ''' throws, so the caller only ever gets text back.
    ''' </summary>
    Function RunTests() As String
        Dim passed As Integer = 0
        Dim failed As Integer = 0
        Dim report As New StringBuilder()
        ' Closure over passed, failed and report. Every check in every group goes through this one
        ' callback, so the counts in the header always match the PASS and FAIL lines.
        Dim Ok As Action(Of Boolean, String) = Sub(condition As Boolean, name As String)
                                                   If condition Then
                                                       passed += 1
                                                       report.AppendLine("PASS " & name)
                                                   Else
                                                       failed += 1
                                                       report.AppendLine("FAIL " & name)
                                                   End If
                                               End Sub

        ' Creating WinForms controls can install a WindowsFormsSynchronizationContext on the
        ' current thread. The caller's context is saved here and put back in Finally, so the form
        ' tests leave no context behind.
        Dim previousContext = SynchronizationContext.Current
        Try
            ' An exception in any group jumps to the Catch, counts as one failure and skips every
            ' group after it. A reflection lookup that finds nothing therefore stops the rest of
            ' the run.
            RunPeakHoldTests(Ok)
            RunScaleTests(Ok)
            RunPowerBarTests(Ok)
            RunSwrBarTests(Ok)
            RunReadoutFitTests(Ok)
            RunPayloadTests(Ok)
            RunAdapterRatingTests(Ok)
            RunHostCurrentPowerTests(Ok)
            RunFormLayoutTests(Ok, report)
            RenderSpeWindow(Ok, report)
        Catch ex As Exception
            failed += 1
            report.AppendLine("FAIL exception: " & ex.ToString())
        Finally
            SynchronizationContext.SetSynchronizationContext(previousContext)
        End Try

        ' The header is inserted at position 0 after the run, so it can carry the final counts
        ' while the detail lines stay in run order.
        report.Insert(0, $"Amp bargraph tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return report.ToString()
    End Function

    ' ---- PEAK hold ----------------------------------------------------------

    Private Sub RunPeakHoldTests(ByVal Ok As Action(Of Boolean, String))
        Dim hold As New ClassAmpPeakHold()
        Ok(Not hold.IsHolding AndAlso hold.Peak = 0, "peak hold: nothing held at the start")

        ' A 0 W reading never starts a hold: Peak stays 0 and IsHolding stays False.
        hold.Update(0, T0)
        Ok(Not hold.IsHolding AndAlso hold.Peak = 0, "peak hold: 0 W never holds")

        ' There is no earlier reading to replace, so 1000 W is both Current and Peak. As these
        ' checks show, IsHolding is only True while a replaced value sits above the current one.
        hold.Update(1000, T0)
        Ok(hold.Peak = 1000 AndAlso
           Not hold.IsHolding, "peak hold: the current reading is the peak, nothing held above it")

        ' Timeline in seconds after T0. A reading that gets replaced stays a candidate until 10 s
        ' after the moment it was replaced. Peak is the highest of the current reading and the
        ' candidates still inside their window.
        hold.Update(1500, T0.AddSeconds(2))
        Ok(hold.Peak = 1500 AndAlso Not hold.IsHolding, "peak hold: a higher reading is the peak at once")

        ' 1500 W was replaced at 4 s, so its window ends at 4 + 10 = 14 s, and HoldUntil must
        ' report that.
        hold.Update(800, T0.AddSeconds(4))
        Ok(hold.Peak = 1500 AndAlso hold.Current = 800 AndAlso
           hold.HoldUntil = T0.AddSeconds(14),
           "peak hold: the replaced 1500 counts until 10 s after it was replaced (4 s -> 14 s)")

        ' 1200 W at 5 s, replaced by 0 W at 6 s.
        hold.Update(1200, T0.AddSeconds(5))
        ' The candidates are now 800 W replaced at 5 s (window to 15 s) and 1200 W replaced at 6 s
        ' (window to 16 s). Current is 0 W.
        hold.Update(0, T0.AddSeconds(6))

        ' Until 1500 leaves the window it is the timer value.
        hold.Tick(T0.AddSeconds(13.9))
        ' At 13.9 s the 1500 W window (to 14 s) is still open, so 1500 W beats both 1200 W and 800
        ' W.
        Ok(hold.Peak = 1500 AndAlso hold.IsHolding,
           "peak hold: still 1500 at 9.9 s after it was replaced, power at 0")

        ' When 1500 has left, the highest of the REMAINING window takes over -
        ' the 1200 W replaced at 6 s - and not the current reading of 0 W.
        Ok(hold.Tick(T0.AddSeconds(14)) AndAlso hold.Peak = 1200 AndAlso
           hold.HoldUntil = T0.AddSeconds(16),
           "peak hold: when 1500 leaves the window the highest of the last 10 s (1200, replaced at 6 s) takes over, not the current 0 W")

        ' The 800 W from before the 1200 W never shows: it was replaced.
        hold.Tick(T0.AddSeconds(15))
        ' 800 W can never be the peak: until its window ends at 15 s, the 1200 W candidate is
        ' higher and its window ends later.
        Ok(hold.Peak = 1200, "peak hold: the 800 W from before the 1200 W never shows (not higher than a later reading)")

        ' 10 s after the last reading above 0 the peak is 0: "---".
        Ok(hold.Tick(T0.AddSeconds(16)) AndAlso hold.Peak = 0 AndAlso Not hold.IsHolding,
           "peak hold: 10 s after the last reading above 0 the peak is 0 (---)")

        ' A steady carrier without new status frames: the peak stays the
        ' current reading and nothing is held.
        hold.Update(700, T0.AddSeconds(20))
        ' Tick never retires the current reading, however long it stands. Only a new Update moves
        ' it into the window.
        hold.Tick(T0.AddSeconds(40))
        Ok(hold.Peak = 700 AndAlso Not hold.IsHolding,
           "peak hold: a steady carrier (no new status for 20 s) stays the peak")

        ' Only when power drops to 0 does the carrier reading's window start.
        hold.Update(0, T0.AddSeconds(40))
        ' The 700 W is replaced at 40 s, so its window runs to 40 + 10 = 50 s, even though it was
        ' first seen at 20 s.
        Ok(hold.Peak = 700 AndAlso hold.HoldUntil = T0.AddSeconds(50),
           "peak hold: after key-up the steady 700 W counts 10 s more")
        ' At exactly 50 s the value is gone: the window end is exclusive, the same edge the 14 s
        ' and 16 s checks use.
        hold.Tick(T0.AddSeconds(50))
        Ok(hold.Peak = 0 AndAlso Not hold.IsHolding, "peak hold: ... and is gone after them")

        hold.Update(900, T0.AddSeconds(60))
        ' Reset is called right after a fresh 900 W reading, so it has to clear Current as well as
        ' the window.
        hold.Reset()
        Ok(hold.Peak = 0 AndAlso hold.Current = 0 AndAlso Not hold.IsHolding,
           "peak hold: Reset forgets everything")

        ' Every 10 s expectation above follows from this shared constant.
        Ok(ClassAmpPeakHold.HoldTime = TimeSpan.FromSeconds(10), "peak hold: the window is 10 s")
    End Sub

    ' ---- power scale --------------------------------------------------------

    Private Sub RunScaleTests(ByVal Ok As Action(Of Boolean, String))
        ' NiceCeiling rounds up to the next value of the form step × 10^n, with steps 1, 1.5, 2,
        ' 2.5, 3, 4, 5, 6 and 7.5. For example 625 → 750, 1875 → 2000 and 8000 → 10000, while a
        ' value already on a step, such as 750 or 5000, stays as it is.
        Dim ceil As Func(Of Double, Integer) = AddressOf ClassRemoteControlV2AmpBargraph.NiceCeiling
        Ok(ceil(625) = 750 AndAlso ceil(750) = 750 AndAlso ceil(1250) = 1500 AndAlso
           ceil(1875) = 2000 AndAlso ceil(2500) = 2500 AndAlso ceil(101) = 150 AndAlso
           ceil(100) = 100 AndAlso ceil(5000) = 5000 AndAlso ceil(8000) = 10000,
           "scale: round steps 1 / 1.5 / 2 / 2.5 / 3 / 4 / 5 / 6 / 7.5")

        ' The arguments are the rating, the highest reading seen and the scale already shown. With
        ' a rating, the expected results match NiceCeiling(1.25 × rating): 1000 → 1250 → 1500,
        ' 2000 → 2500, 4000 → 5000.
        Dim scale As Func(Of Integer, Double, Integer, Integer) = AddressOf ClassRemoteControlV2AmpBargraph.PowerFullScale
        Ok(scale(500, 0, 0) = 750 AndAlso scale(600, 0, 0) = 750 AndAlso
           scale(1000, 0, 0) = 1500 AndAlso scale(1300, 0, 0) = 2000 AndAlso
           scale(1500, 0, 0) = 2000 AndAlso scale(1800, 0, 0) = 2500 AndAlso
           scale(2000, 0, 0) = 2500 AndAlso scale(4000, 0, 0) = 5000,
           "scale: KPA500 750, PA600 750, PA1000 1500, 1.3K 2000, 1.5 kW 2000, 2020S 2500, 2K 2500, 4 kW 5000")
        ' 2200 W still fits inside the 2500 W scale that comes from the rating, so the reading
        ' does not raise the scale.
        Ok(scale(2000, 2200, 0) = 2500,
           "scale: an SPE 2K-FA reading 2200 W at H stays on the 2500 W scale")
        ' 2600 W is above the current 2500 W scale, so the result is the next step above the
        ' reading, 3000 W.
        Ok(scale(2000, 2600, 2500) = 3000,
           "scale: a reading above full scale grows it to the next step")
        ' With a rating of 0, the highest reading takes its place: 1.25 × 1400 = 1750, rounded up
        ' to 2000. The lower earlier scale of 100 is dropped.
        Ok(scale(0, 1400, 100) = 2000,
           "scale: without a rating 1.25 x the highest reading (1400 W -> 2000 W)")
        ' 100 W is the floor when there is no rating, no reading and no earlier scale.
        Ok(scale(0, 0, 0) = 100, "scale: never below 100 W")
        ' The third argument is a lower bound. A 500 W rating alone would give 750, but the
        ' earlier 2500 W scale is kept.
        Ok(scale(500, 0, 2500) = 2500, "scale: never shrinks while the page is open")
    End Sub

    ' ---- PWR bar --------------------------------------------------------------

    Private Sub RunPowerBarTests(ByVal Ok As Action(Of Boolean, String))
        ' Each bar's Clock lambda captures this local, so assigning it before a call is how these
        ' tests move time.
        Dim clockValue As DateTime = T0

        Using bar As New ClassRemoteControlV2AmpBargraph()
            ' Replacing Clock lets the hold be checked at exact instants without any waiting.
            bar.Clock = Function() clockValue
            Ok(bar.ValueText = "---" AndAlso bar.PeakText = "---" AndAlso bar.LitSegmentCount = 0,
               "power bar: --- before the first reading")
            Ok(bar.Kind = AmpBargraphKind.Power, "power bar: Power is the default kind")

            ' SetPower takes the reading and the rating. A 2000 W rating gives 1.25 × 2000 = 2500
            ' W.
            bar.SetPower(1480, 2000)
            Ok(bar.FullScale = 2500, "power bar: rated 2000 W gives a 2500 W scale")
            Ok(bar.ValueText = "1480 W" AndAlso bar.PeakText = "1480 W", "power bar: 1480 W shown as reading and peak")
            ' The lit counts in these tests fit ceil(watts / full scale × 30), for example 1480 /
            ' 2500 × 30 = 17.76 → 18. PeakSegmentIndex is -1 while the peak falls inside the lit
            ' run.
            Ok(bar.LitSegmentCount = 18 AndAlso bar.PeakSegmentIndex = -1,
               "power bar: 1480 of 2500 W lights 18 of 30 segments, no lone peak segment")
            ' The labels are one fifth of the full scale apart: 2500 / 5 = 500.
            Ok(String.Join(",", bar.ScaleLabels()) = "0,500,1000,1500,2000,2500",
               "power bar: scale 0 500 1000 1500 2000 2500")

            ' Peak is held for 10 s after it is replaced. The clock moves with
            ' each status frame.
            clockValue = T0.AddSeconds(1)
            ' 1620 W at 1 s replaces 1480 W (window to 11 s). Then 900 W at 3 s replaces 1620 W
            ' (window to 13 s).
            bar.SetPower(1620, 2000)
            clockValue = T0.AddSeconds(3)
            bar.SetPower(900, 2000)
            Ok(bar.ValueText = "900 W" AndAlso bar.PeakText = "1620 W",
               "power bar: drops to 900 W, PEAK keeps 1620 W")
            ' 900 / 2500 × 30 = 10.8 → 11 lit. 1620 / 2500 × 30 = 19.44 → 20, so the lone peak
            ' segment is zero-based index 19.
            Ok(bar.LitSegmentCount = 11 AndAlso bar.PeakSegmentIndex = 19,
               "power bar: 11 segments lit, the peak segment 20 stays lit alone")

            ' Power back at 0 (RX): the number shows 0, the peak is still up and
            ' STILL ONLY HELD for 10 s after the 1620 W was replaced.
            clockValue = T0.AddSeconds(4)
            ' 0 W at 4 s replaces 900 W, whose window runs to 14 s.
            bar.SetPower(0, 2000)
            Ok(bar.ValueText = "0 W" AndAlso bar.PeakText = "1620 W" AndAlso bar.IsHolding,
               "power bar: back in RX (0 W) the peak still shows")
            clockValue = T0.AddSeconds(12.9)
            ' No status frames arrive at 0 W, so ApplyClockTick re-evaluates the hold with only
            ' the clock moved.
            bar.ApplyClockTick()
            Ok(bar.PeakText = "1620 W", "power bar: 9.9 s after the 1620 W was replaced the peak is still up")
            clockValue = T0.AddSeconds(13)
            bar.ApplyClockTick()
            ' At 13 s the 1620 W window has ended, but 900 W stays in until 14 s. 900 W sits in
            ' zero-based segment 10.
            Ok(bar.PeakText = "900 W" AndAlso bar.PeakSegmentIndex = 10 AndAlso bar.IsHolding,
               "power bar: then the timer shows the highest of the last 10 s, the 900 W (segment 11)")

            ' 10 s after the 900 W was replaced nothing above 0 is left in the
            ' window: the peak is 0 and the timer clears it.
            clockValue = T0.AddSeconds(14)
            ' At 14 s every window is over and the current reading is 0, so the peak readout falls
            ' back to ---.
            bar.ApplyClockTick()
            Ok(bar.PeakText = "---" AndAlso bar.PeakSegmentIndex = -1 AndAlso Not bar.IsHolding,
               "power bar: 10 s after the last reading above 0 the timer clears it (no status arrives at 0 W)")
        End Using

        ' Red zone: from RedFromWatts up to the scale ceiling.
        Using bar As New ClassRemoteControlV2AmpBargraph()
            ' This fresh bar checks colors. clockValue still holds 14 s from the block above and
            ' only serves as a fixed time.
            bar.Clock = Function() clockValue
            ' SegmentColors(i) pairs the lit color (Item1) with the unlit color (Item2) of
            ' zero-based segment i.
            Dim onColor As Func(Of Integer, Drawing.Color) = Function(i As Integer) bar.SegmentColors(i).Item1
            Dim offColor As Func(Of Integer, Drawing.Color) = Function(i As Integer) bar.SegmentColors(i).Item2
            ' A 0 W reading with a 2000 W rating sets the 2500 W scale that the segment indices
            ' below assume.
            bar.SetPower(0, 2000)
            Ok(onColor(29) = ClassRemoteControlV2Theme.LedGreenOn,
               "power bar: without RedFromWatts every segment is green")
            ' On 2500 W each segment covers 2500 / 30 ≈ 83.3 W. Index 17 therefore ends exactly at
            ' 1500 W, and index 18 is the first red segment.
            bar.RedFromWatts = 1500
            Ok(onColor(17) = ClassRemoteControlV2Theme.LedGreenOn AndAlso
               onColor(18) = ClassRemoteControlV2Theme.LedRedOn AndAlso
               onColor(29) = ClassRemoteControlV2Theme.LedRedOn AndAlso
               offColor(18) = ClassRemoteControlV2Theme.LedRedOff,
               "power bar: RedFromWatts 1500 on the 2500 W scale: segments 1-18 (to 1500 W) green, 19-30 red, unlit ones dark red")
            ' 1500 / 2500 × 30 = 18.0 exactly, so no red segment lights. 1501 W gives 18.01 → 19
            ' lit.
            bar.SetPower(1500, 2000)
            Ok(bar.LitSegmentCount = 18, "power bar: 1500 W lights only the green segments")
            bar.SetPower(1501, 2000)
            Ok(bar.LitSegmentCount = 19 AndAlso onColor(18) = ClassRemoteControlV2Theme.LedRedOn,
               "power bar: 1501 W lights the first red segment")
            ' 3500 W is above the 2500 W scale, so the scale grows to 4000 W. Segments are then
            ' 133.3 W wide, and index 11 spans 1466.7 to 1600 W, the segment that contains 1500 W.
            bar.SetPower(3500, 2000)
            Ok(bar.FullScale = 4000 AndAlso onColor(10) = ClassRemoteControlV2Theme.LedGreenOn AndAlso
               onColor(11) = ClassRemoteControlV2Theme.LedRedOn,
               "power bar: on a 4000 W scale the segment holding 1500 W (1467-1600 W) is red, so any reading above 1500 W shows red")
            ' Setting RedFromWatts changes the colors at once, with no new reading needed.
            bar.RedFromWatts = 0
            Ok(onColor(29) = ClassRemoteControlV2Theme.LedGreenOn,
               "power bar: RedFromWatts 0 turns the red zone off")
        End Using

        ' No rating from the host: the scale follows the readings.
        Using bar As New ClassRemoteControlV2AmpBargraph()
            bar.Clock = Function() clockValue
            ' With no rating, 1.25 × 1400 = 1750 → 2000. The rating that arrives later gives 2500,
            ' which is higher, so the never-shrink rule does not hold it back.
            bar.SetPower(1400, 0)
            Ok(bar.FullScale = 2000, "power bar: no rating, 1400 W -> 2000 W scale")
            bar.SetPower(1400, 2000)
            Ok(bar.FullScale = 2500, "power bar: the rating arriving later sets 2500 W")
            ' A bar ignores pushes meant for the other kind, so the value text keeps the last
            ' power reading.
            bar.SetSwr(1.5F)
            Ok(bar.ValueText = "1400 W", "power bar: an SWR push is ignored by a power bar")
        End Using
    End Sub

    ' ---- SWR bar --------------------------------------------------------------

    Private Sub RunSwrBarTests(ByVal Ok As Action(Of Boolean, String))
        Dim clockValue As DateTime = T0
        ' Kind is set in the initializer, before any reading arrives.
        Using bar As New ClassRemoteControlV2AmpBargraph() With {.Kind = AmpBargraphKind.Swr}
            bar.Clock = Function() clockValue
            ' 0.0 counts as no reading. 1.0 is a real reading at the bottom of the 1 to 3 scale
            ' and lights nothing.
            bar.SetSwr(0F)
            Ok(bar.ValueText = "---" AndAlso bar.PeakText = "---" AndAlso bar.LitSegmentCount = 0,
               "SWR bar: 0.0 is no reading (---)")
            bar.SetSwr(1.0F)
            Ok(bar.ValueText = "1.0" AndAlso bar.LitSegmentCount = 0, "SWR bar: 1.0 shows, no segment lit")

            ' PEAK hold on SWR: the worst value of the last 10 s stays up with
            ' its own 10 s countdown. Replaced by 1.8 at 2 s, then by 1.2 at 3 s.
            bar.SetSwr(1.3F)
            ' The SWR scale runs from 1 to 3 over 30 segments, about 0.0667 each: (1.3 − 1) / 2 ×
            ' 30 = 4.5 → 5 lit.
            Ok(bar.ValueText = "1.3" AndAlso bar.LitSegmentCount = 5,
               "SWR bar: 1.3 lights 5 of 30 segments")
            clockValue = T0.AddSeconds(2)
            ' 1.8 at 2 s replaces 1.3 (window to 12 s). Then 1.2 at 3 s replaces 1.8 (window to 13
            ' s).
            bar.SetSwr(1.8F)
            clockValue = T0.AddSeconds(3)
            bar.SetSwr(1.2F)
            ' (1.8 − 1) / 2 × 30 = 12 segments, so the lone peak is at zero-based index 11.
            Ok(bar.ValueText = "1.2" AndAlso bar.PeakText = "1.8" AndAlso bar.PeakSegmentIndex = 11,
               "SWR bar: back to 1.2, PEAK 1.8 held (segment 12)")
            clockValue = T0.AddSeconds(12.9)
            bar.ApplyClockTick()
            Ok(bar.PeakText = "1.8", "SWR bar: 9.9 s after the 1.8 was replaced it is still the peak")
            clockValue = T0.AddSeconds(13)
            ' At 13 s the 1.8 window ends. The 1.3 already left at 12 s, so the current 1.2 is the
            ' peak.
            bar.ApplyClockTick()
            Ok(bar.PeakText = "1.2", "SWR bar: then the peak is the current 1.2 (nothing higher in the last 10 s)")

            ' 4.5 is past the top of the scale at 3, so all 30 segments light while the text still
            ' shows the real value.
            bar.SetSwr(4.5F)
            Ok(bar.LitSegmentCount = 30 AndAlso bar.ValueText = "4.5", "SWR bar: 4.5 fills the bar and shows 4.5")
            ' The labels step by 0.5 from 1 to 3, five in all, where the power scale has six.
            Ok(String.Join(",", bar.ScaleLabels()) = "1,1.5,2,2.5,3", "SWR bar: scale 1 1.5 2 2.5 3")

            bar.SetPower(1000, 1500)
            Ok(bar.ValueText = "4.5", "SWR bar: a power push is ignored by an SWR bar")

            ' Index 7 spans 1.467 to 1.533 and is still green. Index 8 is the first amber one.
            ' Index 14 ends at 2.0, and index 15 is the first red one.
            Dim onColor As Func(Of Integer, Drawing.Color) = Function(i As Integer) bar.SegmentColors(i).Item1
            Ok(onColor(0) = ClassRemoteControlV2Theme.LedGreenOn AndAlso
               onColor(7) = ClassRemoteControlV2Theme.LedGreenOn, "SWR bar: segments up to 1.5 are green")
            Ok(onColor(8) = ClassRemoteControlV2Theme.LedAmberOn AndAlso
               onColor(14) = ClassRemoteControlV2Theme.LedAmberOn, "SWR bar: 1.5 to 2.0 amber")
            Ok(onColor(15) = ClassRemoteControlV2Theme.LedRedOn AndAlso
               onColor(29) = ClassRemoteControlV2Theme.LedRedOn, "SWR bar: from 2.0 red")
        End Using

        ' A default power bar, with no reading and no RedFromWatts, is also green all the way.
        Using bar As New ClassRemoteControlV2AmpBargraph()
            Ok(bar.SegmentColors(29).Item1 = ClassRemoteControlV2Theme.LedGreenOn,
               "power bar: all segments green")
        End Using
    End Sub

    ' ---- readout position (pure GDI measure) ----------------------------------

    Private Sub RunReadoutFitTests(ByVal Ok As Action(Of Boolean, String))
        ' The column widths checked below assume readings in 14 pt, captions in 11 pt bold and
        ' scale labels in 10 pt Segoe UI.
        Using reading As New Drawing.Font("Segoe UI", 14, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)
            Using caption As New Drawing.Font("Segoe UI", 11, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
                Using scale As New Drawing.Font("Segoe UI", 10, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)
                    ' NoPadding with an empty proposed size measures one unwrapped line without
                    ' the side padding TextRenderer adds by default.
                    Dim measure As Func(Of String, Drawing.Font, Integer) =
                        Function(text, f) TextRenderer.MeasureText(
                            text,
                            f,
                            Drawing.Size.Empty,
                            TextFormatFlags.NoPadding).Width
                    ' Four nines give the longest reading text below 10000 W.
                    Ok(measure("9999 W", reading) <= 62, $"fit: '9999 W' ({measure("9999 W", reading)} px) fits the 62 px reading column")
                    ' The peak column holds the bold PEAK caption, a 5 px gap and the reading side
                    ' by side.
                    Dim peakWidth As Integer = measure("PEAK", caption) + 5 + measure("9999 W", reading)
                    Ok(peakWidth <= 96, $"fit: 'PEAK 9999 W' ({peakWidth} px) fits the 96 px peak column")
                    Ok(measure("PWR", caption) <= 32 AndAlso measure("SWR", caption) <= 32,
                       "fit: PWR / SWR captions fit 32 px")
                    ' Five digits under 40 px leaves a gap between neighbouring labels even on a
                    ' 10000 W scale.
                    Ok(measure("10000", scale) < 40, "fit: scale labels stay apart (5 digits under 40 px)")
                End Using
            End Using
        End Using
    End Sub

    ' ---- RATED wire: round trip and clone -------------------------------------

    Private Sub RunPayloadTests(ByVal Ok As Action(Of Boolean, String))
        ' This full amp model with a rating is serialized and parsed back, so the test sees
        ' whether RATED survives the wire.
        Dim amp As New AuxAmpModel() With {.ModelId = "AMP_3",
                                           .DeviceName = "KPA500", .OutputPower = 480, .RatedPower = 500, .StandingWaveRatio = 1.4F}
        Dim wire As String = ClassAuxDevicePayload.SerializeAmp(amp)
        ' The commas on both sides prove RATED is a field between others, not the first or last
        ' item of the payload.
        Ok(wire.Contains(",RATED=500,"), "payload: RATED=500 on the wire")
        Dim parsed = ClassAuxDevicePayload.ParseAmp(wire)
        Ok(parsed IsNot Nothing AndAlso parsed.RatedPower = 500 AndAlso parsed.OutputPower = 480,
           "payload: RATED parses back")
        ' A payload with no RATED field must still parse, with RatedPower left at 0 so the bar
        ' takes its scale from the readings.
        Dim noRating = ClassAuxDevicePayload.ParseAmp("AMP_3:STATUS:PWR=480,SWR=1.4,NAME=KPA500")
        Ok(noRating IsNot Nothing AndAlso noRating.RatedPower = 0,
           "payload: a host without RATED gives 0 (bar scales itself)")
        Dim copy As AuxAmpModel = amp.Clone()
        ' HasChangedFrom returns False for an unchanged clone. After only RatedPower is changed it
        ' returns True, so the rating is one of the compared fields.
        Ok(copy.RatedPower = 500 AndAlso Not copy.HasChangedFrom(amp), "payload: Clone keeps the rating")
        copy.RatedPower = 1500
        Ok(copy.HasChangedFrom(amp), "payload: a changed rating is a change (sent to the client)")
    End Sub

    ' ---- rating per adapter ---------------------------------------------------

    Private Function RatedOf(ByVal adapter As Object) As Integer
        ' Adapters keep their AuxAmpModel in a non-public field named either _ampModel or _model,
        ' tried in that order. If neither exists, modelField is Nothing and the next line throws,
        ' which ends the run in RunTests.
        Dim type As Type = adapter.GetType()
        Dim modelField As FieldInfo = type.GetField("_ampModel", Flags)
        If modelField Is Nothing Then modelField = type.GetField("_model", Flags)
        Dim model As AuxAmpModel = CType(modelField.GetValue(adapter), AuxAmpModel)
        Return model.RatedPower
    End Function

    Private Sub RunAdapterRatingTests(ByVal Ok As Action(Of Boolean, String))
        ' Each adapter is built from a default config and never connected, so the rating checked
        ' is the one set at construction.
        Ok(RatedOf(New ClassAuxDevElecraftKpa500(New Kpa500Config())) = 500, "rating: KPA500 500 W")
        Ok(RatedOf(New ClassAuxDevElecraftKpa1500(New Kpa1500Config())) = 1500, "rating: KPA1500 1500 W")
        Ok(RatedOf(New ClassAuxDevRf2ks(New Rf2ksConfig())) = 1500, "rating: RF2K-S 1500 W")
        Ok(RatedOf(New ClassAuxDevJumaAmplifier(New JumaConfig())) = 1000, "rating: JUMA PA1000 1000 W")
        ' The Model setting on the config picks the rating within the same adapter class.
        Ok(RatedOf(New ClassAuxDevJumaAmplifier(New JumaConfig() With {.Model = "PA600"})) = 600,
           "rating: JUMA PA600 600 W")
        Ok(RatedOf(New ClassAuxDevAcom2000A(New Acom2000AConfig())) = 2000, "rating: ACOM 2000A 2000 W")
        Ok(RatedOf(New ClassAuxDevAcomS(New AcomSConfig() With {.Model = "600S"})) = 600, "rating: ACOM 600S 600 W")
        ' RatedPowerForModel returns 0 for a model string its table does not hold, as the last
        ' entry shows.
        Ok(ClassAuxDevAcomS.RatedPowerForModel("500S") = 500 AndAlso
           ClassAuxDevAcomS.RatedPowerForModel("700S") = 700 AndAlso
           ClassAuxDevAcomS.RatedPowerForModel("1200S") = 1200 AndAlso
           ClassAuxDevAcomS.RatedPowerForModel("2020S") = 1800 AndAlso
           ClassAuxDevAcomS.RatedPowerForModel("1400S") = 0,
           "rating: ACOM S table (2020S 1800 W nominal, 1400S unknown)")
        ' This adapter starts with rating 0. RatedPowerFromModel is then checked directly with
        ' model strings.
        Ok(RatedOf(New ClassAuxDevOmPowerAmplifier(New OmPowerConfig())) = 0,
           "rating: OM Power unknown until its INFO reply")
        ' The expected values follow the digits in each model name, down to whole hundreds for the
        ' 2501 and 4001 names, and give 0 for a name with no digits.
        Ok(ClassAuxDevOmPowerAmplifier.RatedPowerFromModel("OM2000A+") = 2000 AndAlso
           ClassAuxDevOmPowerAmplifier.RatedPowerFromModel("OM1700A+") = 1700 AndAlso
           ClassAuxDevOmPowerAmplifier.RatedPowerFromModel("OM2501A") = 2500 AndAlso
           ClassAuxDevOmPowerAmplifier.RatedPowerFromModel("OM4001C") = 4000 AndAlso
           ClassAuxDevOmPowerAmplifier.RatedPowerFromModel("XPORT") = 0,
           "rating: OM Power from the model name (2501 -> 2500 W)")

        ' The static RatedPowerTable is read by reflection, with Nothing as the target. It is
        ' keyed by short codes such as the 20K that also appears in the status frames below.
        Dim speTable = CType(GetType(ClassAuxDevSpeAmplifier).GetField(
            "RatedPowerTable",
            Flags).GetValue(Nothing), Dictionary(Of String, Integer))
        Ok(speTable("20K") = 2000 AndAlso speTable("15K") = 1500 AndAlso speTable("13K") = 1300,
           "rating: SPE 2K-FA 2000, 1.5K-FA 1500, 1.3K-FA 1300 W")
        ' A fresh adapter has rating 0 until a status frame names its model.
        Ok(RatedOf(New ClassAuxDevSpeAmplifier(New SpeAmplifierConfig())) = 0,
           "rating: SPE unknown until the first status names the model")
    End Sub

    ' ---- host current power: every reading is pushed --------------------------

    Private Function PwrOf(ByVal adapter As Object) As Integer
        ' Same field lookup as RatedOf, but it returns the last OutputPower the adapter stored.
        Dim type As Type = adapter.GetType()
        Dim modelField As FieldInfo = type.GetField("_ampModel", Flags)
        If modelField Is Nothing Then modelField = type.GetField("_model", Flags)
        Return CType(modelField.GetValue(adapter), AuxAmpModel).OutputPower
    End Function

    ''' <summary>
    ''' Invokes a method by name, whatever its access level. An exception inside the method arrives
    ''' wrapped in a TargetInvocationException. A name that is not found makes GetMethod return
    ''' Nothing, so the Invoke call throws.
    ''' </summary>
    Private Sub CallPrivate(ByVal target As Object, ByVal name As String, ParamArray args() As Object)
        target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Sub

    Private Sub RunHostCurrentPowerTests(ByVal Ok As Action(Of Boolean, String))
        ' SPE: sums the two power modules and sends every reading, even 0 W.
        Dim spe = New ClassAuxDevSpeAmplifier(New SpeAmplifierConfig())
        ' Only the RX/TX flag and the power field change between frames. Every other field stays
        ' fixed.
        Dim status = Function(rxtx As String, pwr As String) _
            $"C,20K,O,{rxtx},x,1,00, 1a, 0r, H,{pwr}, 1.20, 1.30, 0.0, 0.0, 33, 0, 0,N,N,%^"
        ' Three frames in order: transmitting with a high reading, transmitting with a lower one,
        ' then receiving at zero. OutputPower is read after each, so every frame must update the
        ' model, the 0 W one included.
        CallPrivate(spe, "ParseStatusCsv", status("T", "2481"))
        Dim tx As Integer = PwrOf(spe)
        CallPrivate(spe, "ParseStatusCsv", status("T", "1000"))
        Dim held As Integer = PwrOf(spe)
        CallPrivate(spe, "ParseStatusCsv", status("R", "0000"))
        ' 2208 and 890 W are the values the adapter is expected to derive from the raw power
        ' fields 2481 and 1000 given above.
        Ok(tx = 2208 AndAlso held = 890 AndAlso PwrOf(spe) = 0,
           $"host power: SPE sends each reading (2208 -> 890 -> 0 W, got {tx} -> {held} -> {PwrOf(spe)})")

        ' KPA500 and KPA1500: every ^WS frame.
        For Each kpa As Object In New Object() {New ClassAuxDevElecraftKpa500(New Kpa500Config()),
                                                New ClassAuxDevElecraftKpa1500(New Kpa1500Config())}
            ' Tokens go straight to the token parser, and both adapter classes must accept the
            ' same ^WS token format.
            CallPrivate(kpa, "ParseResponseToken", "^WS480 013;")
            Dim a As Integer = PwrOf(kpa)
            CallPrivate(kpa, "ParseResponseToken", "^WS120 011;")
            Dim b As Integer = PwrOf(kpa)
            CallPrivate(kpa, "ParseResponseToken", "^WS000 010;")
            Ok(a = 480 AndAlso b = 120 AndAlso PwrOf(kpa) = 0,
               $"host power: {kpa.GetType().Name} sends each ^WS reading (480 -> 120 -> 0 W, got {a} -> {b} -> {PwrOf(kpa)})")
        Next

        ' JUMA: every status packet.
        Dim juma = New ClassAuxDevJumaAmplifier(New JumaConfig())
        ' Only the third byte differs between packets, set from the index passed in. The test
        ' expects index 12 to give 1000 W and index 4 to give 200 W.
        Dim juma_packet = Function(fwdIdx As Integer) As Byte()
                              Return New Byte() {&H51, &H34, CByte(fwdIdx), 12, 200, 30, 40}
                          End Function
        CallPrivate(juma, "ParseStatusPacket", juma_packet(12))
        Dim jFwd As Integer = PwrOf(juma)
        CallPrivate(juma, "ParseStatusPacket", juma_packet(4))
        Ok(jFwd = 1000 AndAlso PwrOf(juma) = 200,
           $"host power: JUMA sends each reading (1000 -> 200 W, got {jFwd} -> {PwrOf(juma)})")

        ' RF2K-S: every /power forward value.
        Dim rf = New ClassAuxDevRf2ks(New Rf2ksConfig())
        ' ApplyPowerJson takes a JSON body with forward.value and swr.value. Each call must
        ' overwrite OutputPower.
        rf.ApplyPowerJson("{""forward"":{""value"":1400},""swr"":{""value"":1.3}}")
        Dim rfFwd As Integer = PwrOf(rf)
        rf.ApplyPowerJson("{""forward"":{""value"":250},""swr"":{""value"":1.2}}")
        Ok(rfFwd = 1400 AndAlso PwrOf(rf) = 250,
           $"host power: RF2K-S sends each /power reading (1400 -> 250 W, got {rfFwd} -> {PwrOf(rf)})")

        ' OM Power throttles its pushes: it must forward the highest frame of
        ' a throttled round once the next round starts.
        Dim om = New ClassAuxDevOmPowerAmplifier(New OmPowerConfig())
        ' Every AmpModelUpdated event is recorded, so the list is exactly the sequence of pushes.
        Dim omPushes As New List(Of Integer)
        AddHandler om.AmpModelUpdated, Sub(sender, m) omPushes.Add(m.OutputPower)
        ' The watts go in as a little-endian 16-bit value in the second and third bytes. All other
        ' bytes are the same in every frame.
        Dim omFrame = Function(watts As Integer) As Byte()
                          Return New Byte() {&H3D, CByte(watts And &HFF), CByte(watts >> 8), 4,
                                             &H14, 0, &HD9, &H36, 10, &H3B}
                      End Function
        ' The throttle is steered by writing its last-publish time by reflection: MaxValue holds
        ' frames back, and MinValue lets the next frame publish, as the comments on the calls
        ' note.
        Dim lastPublish As FieldInfo = GetType(ClassAuxDevOmPowerAmplifier).GetField("_lastTxPublishUtc", Flags)
        CallPrivate(om, "OnTelemetryFrameReceived", omFrame(1000)) ' pushed, arms throttle
        lastPublish.SetValue(om, DateTime.MaxValue)
        CallPrivate(om, "OnTelemetryFrameReceived", omFrame(400)) ' suppressed
        CallPrivate(om, "OnTelemetryFrameReceived", omFrame(800)) ' suppressed: round peak
        CallPrivate(om, "OnTelemetryFrameReceived", omFrame(300)) ' suppressed
        ' While pushes are held back, the stored OutputPower keeps the round's highest reading,
        ' 800 W, not the latest 300 W.
        Dim omHeld As Integer = PwrOf(om)
        ' Next round: the throttle time is reached, the peak goes out.
        lastPublish.SetValue(om, DateTime.MinValue)
        ' This 200 W frame opens the next round. The push it triggers carries the held 800 W,
        ' which is why the list must read 1000,800.
        CallPrivate(om, "OnTelemetryFrameReceived", omFrame(200))
        ' Throttled again: this frame is not pushed.
        lastPublish.SetValue(om, DateTime.MaxValue)
        ' After that push the round starts afresh, so this 200 W frame is stored as it is and not
        ' pushed.
        CallPrivate(om, "OnTelemetryFrameReceived", omFrame(200))
        Ok(String.Join(",", omPushes) = "1000,800" AndAlso omHeld = 800 AndAlso PwrOf(om) = 200,
           $"host power: OM Power pushes the highest frame since the last push, then starts afresh (pushed {String.Join(",", omPushes)}, held {omHeld}, now {PwrOf(om)})")

        ' OM Power at key-up sets 0 W.
        CallPrivate(om, "OnTokenReceived", "PTTOFF")
        ' The PTTOFF token alone must set the stored power to 0.
        Ok(PwrOf(om) = 0, "host power: OM Power PTTOFF sets 0 W")
    End Sub

    ' ---- form layout and overlap over all tab pages ---------------------------

    Private Function AmpPayload(ByVal name As String, ByVal pwr As Integer,
                                ByVal rated As Integer, ByVal swr As Single) As String
        ' Many optional fields are filled, fault text and standby among them, so the layout checks
        ' run with those fields set.
        Dim amp As New AuxAmpModel() With {
            .ModelId = "AMP_0", .DeviceName = name,
            .OutputPower = pwr, .RatedPower = rated, .StandingWaveRatio = swr, .Band = "160M", .Temp = 55,
            .Fault = "OVERHEATING", .Standby = True, .AntActive = 2, .AntCount = 3,
            .PowerLevel = "H", .PaVoltage = 52.5F, .PaCurrent = 48.5F, .IsTransmitting = True,
            .InputChannel = 2, .FrequencyKhz = 14025, .CanTune = True}
        Return ClassAuxDevicePayload.SerializeAmp(amp)
    End Function

    Private Function TunerPayload(ByVal name As String) As String
        ' Pages with a tuner get this payload before the amp payloads.
        Dim tuner As New AuxTunerModel() With {.ModelId = "TUNER_0",
                                               .DeviceName = name, .StandingWaveRatio = 1.2F, .AntActive = 1, .AntCount = 3}
        Return ClassAuxDevicePayload.SerializeTuner(tuner)
    End Function

    ' A control's own Visible setting, whether or not its parents are shown.
    Private Function IsSetVisible(ByVal c As Control) As Boolean
        ' Control.Visible reads False whenever a parent is not shown, and these forms are never
        ' shown during the layout checks. The non-public GetState(States.Visible) returns the
        ' control's own flag instead.
        Dim statesType As Type = GetType(Control).GetNestedType("States", BindingFlags.NonPublic)
        Return CBool(GetType(Control).GetMethod("GetState", BindingFlags.Instance Or BindingFlags.NonPublic,
                                                Nothing, New Type() {statesType}, Nothing).Invoke(
                                                    c, New Object() {[Enum].Parse(statesType, "Visible")}))
    End Function

    ''' <summary>
    ''' Each listed page gets a fresh form, an optional tuner payload and two amp payloads. Its
    ''' selected tab is then checked for bars, readings, scale, red zone and layout, and a PNG of it
    ''' is written.
    ''' </summary>
    Private Sub RunFormLayoutTests(ByVal Ok As Action(Of Boolean, String), ByVal output As StringBuilder)
        ' Page name, amp name, rating, tuner name ("" = no tuner).
        Dim pages() As (Amp As String, Unit As String, Rated As Integer, Tuner As String) = {
            ("spe", "Expert2K", 2000, "Expert2K"),
            ("kpa-kat", "KPA500", 500, "KAT500"),
            ("kpa-only", "KPA500", 500, ""),
            ("kpa1500", "KPA1500", 1500, "KPA1500"),
            ("rf2k-s", "RF2K S", 1500, "RF2K S"),
            ("juma", "JUMA PA1000", 1000, ""),
            ("om-power", "OM2501A", 2500, ""),
            ("acom", "ACOM 1200S", 1200, ""),
            ("acom-2000a", "ACOM 2000A", 2000, "")}

        ' A label with AutoSize carries its Size measured in the designer;
        ' check the live bounds with Text in the font. Other controls use
        ' their Bounds.
        Dim liveBounds As Func(Of Control, Rectangle) =
            Function(c As Control) As Rectangle
                ' AutoSize labels are measured from their text and font, so the check sees the
                ' space the text takes. This measure includes TextRenderer's default padding.
                If TypeOf c Is Label AndAlso CType(c, Label).AutoSize Then
                    Return New Rectangle(c.Location,
                                         TextRenderer.MeasureText(c.Text, c.Font))
                Else
                    Return c.Bounds
                End If
            End Function

        For Each page In pages
            Using form As New FormRemoteConnectAuxDevice()
                ' After the payloads, the form's selected tab is taken as the page for this unit.
                If page.Tuner.Length > 0 Then form.UpdateFromPayload(TunerPayload(page.Tuner))
                ' 1620 W at SWR 1.8, then 900 W at SWR 1.2. These bars run on the real clock, and
                ' the checks follow at once, well inside the 10 s hold.
                form.UpdateFromPayload(AmpPayload(page.Unit, 1620, page.Rated, 1.8F))
                form.UpdateFromPayload(AmpPayload(page.Unit, 900, page.Rated, 1.2F))

                Dim sheet As TabPage = form.tabControl1.SelectedTab
                Ok(sheet IsNot Nothing, $"{page.Amp}: a page is shown")
                ' The later checks need the sheet, so the page is skipped once this failure is
                ' counted.
                If sheet Is Nothing Then Continue For

                ' Cards are the top-level children of the tab page whose own Visible flag is set.
                Dim cards As List(Of Control) =
                    (From c As Control In sheet.Controls Where IsSetVisible(c)).ToList()
                ' Bars are looked for one level down, directly inside the cards. Exactly one bar
                ' of each kind is expected.
                Dim bars As List(Of ClassRemoteControlV2AmpBargraph) =
                    cards.SelectMany(Function(c) c.Controls.OfType(Of ClassRemoteControlV2AmpBargraph)()).ToList()
                Dim power As ClassRemoteControlV2AmpBargraph =
                    bars.FirstOrDefault(Function(b) b.Kind = AmpBargraphKind.Power)
                Dim swr As ClassRemoteControlV2AmpBargraph =
                    bars.FirstOrDefault(Function(b) b.Kind = AmpBargraphKind.Swr)
                Ok(bars.Count = 2 AndAlso power IsNot Nothing AndAlso swr IsNot Nothing,
                   $"{page.Amp}: one PWR and one SWR bar ({sheet.Name})")
                If power Is Nothing OrElse swr Is Nothing Then Continue For

                ' A reading of every page: pushed 1620 W, then 900 W - PEAK holds
                ' 1620 W from the status before.
                Ok(power.ValueText = "900 W" AndAlso power.PeakText = "1620 W",
                   $"{page.Amp}: PWR 900 W, PEAK 1620 W held from the status before")
                Ok(swr.ValueText = "1.2" AndAlso swr.PeakText = "1.8",
                   $"{page.Amp}: SWR 1.2, PEAK 1.8")

                ' Scale: from the unit rating and maxSeen 1620; the red zone only
                ' for the ACOM 2000A.
                Ok(power.FullScale = ClassRemoteControlV2AmpBargraph.PowerFullScale(page.Rated, 1620, 0),
                   $"{page.Amp}: PWR scale {power.FullScale} W from the {page.Rated} W rating")
                ' Only one unit in the list is expected to set a red zone, at 1500 W. Every other
                ' page must leave RedFromWatts at 0.
                Dim expectedRed As Integer = If(page.Unit = "ACOM 2000A", 1500, 0)
                Ok(power.RedFromWatts = expectedRed,
                   $"{page.Amp}: PWR red from {power.RedFromWatts} W (only the ACOM 2000A: 1500 W)")

                ' Every visible control must stay inside its card; in the card
                ' of the power bar no two visible controls may overlap, and no
                ' two cards may overlap.
                Dim overlaps As New List(Of String)
                Dim outOfCard As New List(Of String)
                For Each card As Control In cards
                    Dim flat As List(Of Control) =
                        (From c As Control In card.Controls Where IsSetVisible(c)).ToList()
                    ' Overlap between controls is only tested in the card that holds the power
                    ' bar. Every card still gets the edge check.
                    Dim rim As Boolean = card Is power.Parent
                    For i As Integer = 0 To flat.Count - 1
                        Dim r1 As Rectangle = liveBounds(flat(i))
                        ' Only the right and bottom edges are checked, against a 4 px inner margin
                        ' of the card.
                        If r1.Right > card.Width - 4 OrElse r1.Bottom > card.Height - 4 Then
                            outOfCard.Add($"{flat(i).Name} {r1} in {card.Name} {card.Size}")
                        End If
                        If rim Then
                            ' j starts after i, so each pair is tested once.
                            For j As Integer = i + 1 To flat.Count - 1
                                If r1.IntersectsWith(liveBounds(flat(j))) Then
                                    overlaps.Add($"{flat(i).Name} {r1} / {flat(j).Name} {liveBounds(flat(j))}")
                                End If
                            Next
                        End If
                    Next
                Next
                ' The cards themselves are also compared pairwise by their Bounds on the page.
                For i As Integer = 0 To cards.Count - 1
                    For j As Integer = i + 1 To cards.Count - 1
                        If cards(i).Bounds.IntersectsWith(cards(j).Bounds) Then
                            overlaps.Add($"card {cards(i).Name} / {cards(j).Name}")
                        End If
                    Next
                Next
                ' A failing message lists every overlapping pair with its rectangles, so the
                ' report shows what to move.
                Ok(overlaps.Count = 0, $"{page.Amp}: no two controls overlap" & If(overlaps.Count = 0, "", " - " & String.Join("; ", overlaps)))
                Ok(outOfCard.Count = 0, $"{page.Amp}: every control ends inside its card" & If(outOfCard.Count = 0, "", " - " & String.Join("; ", outOfCard)))
                ' Passes if the cards fit inside the tab page, or else if the form's client area
                ' reaches from the tab control's top down to the lowest card.
                Ok(cards.Max(Function(c) c.Bottom) <= sheet.Height OrElse
                   form.ClientSize.Height >= form.tabControl1.Top + cards.Max(Function(c) c.Bottom),
                   $"{page.Amp}: the form is tall enough for the page ({form.ClientSize.Height} px)")

                ' The render uses the same cards list, so the image shows exactly what was
                ' checked.
                RenderPage(form, sheet, cards, page.Amp, output)
            End Using
        Next
    End Sub

    Private Sub RenderSpeWindow(ByVal Ok As Action(Of Boolean, String), ByVal output As StringBuilder)
        ' Shows the form off-screen with an SPE amp and tuner and saves an
        ' image of the whole window.
        Using form As New FormRemoteConnectAuxDevice()
            ' A manual start position and a large negative location keep the shown form off the
            ' visible screen. ShowInTaskbar False keeps it out of the taskbar.
            form.StartPosition = FormStartPosition.Manual
            form.Location = New Point(-4000, -4000)
            form.ShowInTaskbar = False
            ' The tuner goes first, then two amp readings, 1620 W and then 1480 W, so PEAK holds
            ' 1620 W when the window is drawn.
            form.UpdateFromPayload(ClassAuxDevicePayload.SerializeTuner(
                New AuxTunerModel() With {.ModelId = "TUNER_0",
                                          .DeviceName = "Expert2K", .StandingWaveRatio = 1.3F, .AntActive = 3,
                                          .AntCount = 6}))
            Dim spe As Func(Of Integer, Single, String) =
                Function(pwr As Integer, swr As Single) _
                    ClassAuxDevicePayload.SerializeAmp(
                        New AuxAmpModel() With {.ModelId = "AMP_0",
                                                .DeviceName = "Expert2K", .OutputPower = pwr, .RatedPower = 2000,
                                                .StandingWaveRatio = swr, .Band = "20M", .Temp = 38, .Fault = "OK",
                                                .Standby = False, .AntActive = 3, .AntCount = 6,
                                                .PowerLevel = "H", .IsTransmitting = True, .InputChannel = 1,
                                                .SupportedBands = "160;80;60;40;30;20;17;15;12;10;6"})
            form.UpdateFromPayload(spe(1620, 1.6F))
            form.UpdateFromPayload(spe(1480, 1.3F))

            ' Show creates the window. The DoEvents loop lets it process queued layout and paint
            ' messages before the check and the capture.
            form.Show()
            For tick As Integer = 1 To 5
                Application.DoEvents()
            Next
            ' barSpePwr and cardBandPanel are reached directly on the form, so this test depends
            ' on those control names.
            Ok(form.barSpePwr.PeakText = "1620 W" AndAlso form.barSpePwr.ValueText = "1480 W",
               "spe window: shown with PWR 1480 W, PEAK 1620 W")

            ' Both renderers write into the same temp subfolder. CreateDirectory does nothing if
            ' the folder already exists.
            Dim folder As String = Path.Combine(Path.GetTempPath(), "OpenShack-AmpBargraph")
            Directory.CreateDirectory(folder)
            ' Draw the window, then the band card over it.
            Using bmp As New Bitmap(form.Width, form.Height)
                ' The whole form is captured first. The band card, when visible, is then drawn on
                ' its own and placed over the capture at its Location.
                form.DrawToBitmap(bmp, New Rectangle(0, 0, form.Width, form.Height))
                Dim band As Control = form.cardBandPanel
                If band.Visible Then
                    Using panelBmp As New Bitmap(band.Width, band.Height)
                        Using gfx As Graphics = Graphics.FromImage(bmp)
                            band.DrawToBitmap(panelBmp, New Rectangle(0, 0, band.Width, band.Height))
                            gfx.DrawImage(panelBmp, band.Location)
                        End Using
                    End Using
                End If
                Dim fileName As String = Path.Combine(folder, "window-spe.png")
                bmp.Save(fileName, ImageFormat.Png)
                output.AppendLine($"  rendered {fileName} ({form.Width} x {form.Height})")
            End Using
            form.Hide()
        End Using
    End Sub

    ' Draws the cards at their places on the page - each card fully and with all
    ' its visible controls.
    Private Sub RenderPage(ByVal form As Form, ByVal page As TabPage, ByVal cards As List(Of Control),
                           ByVal name As String, ByVal output As StringBuilder)
        ' The file is named after the page, so each run overwrites the last image of that page.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "OpenShack-AmpBargraph")
        Directory.CreateDirectory(folder)
        ' The image is as tall as the lowest card plus an 8 px margin, which need not match the
        ' tab page's own height.
        Dim pageHeight As Integer = cards.Max(Function(c) c.Bottom) + 8
        Using bmp As New Bitmap(page.Width, pageHeight)
            Using gfx As Graphics = Graphics.FromImage(bmp)
                ' The background uses the theme's panel color, so the gaps between cards look as
                ' they do on the form.
                gfx.Clear(ClassRemoteControlV2Theme.PanelBase)
                For Each card As Control In cards
                    Using cardBmp As New Bitmap(card.Width, card.Height)
                        ' Each card is drawn whole, then each of its visible children is drawn
                        ' again on top at the card's position plus the child's position.
                        card.DrawToBitmap(cardBmp, New Rectangle(0, 0, card.Width, card.Height))
                        gfx.DrawImage(cardBmp, card.Location)
                    End Using
                    For Each c As Control In card.Controls
                        ' Zero-sized controls are skipped, because a Bitmap cannot have a width or
                        ' height of 0.
                        If IsSetVisible(c) AndAlso c.Width > 0 AndAlso c.Height > 0 Then
                            Using ctrlBmp As New Bitmap(c.Width, c.Height)
                                c.DrawToBitmap(ctrlBmp, New Rectangle(0, 0, c.Width, c.Height))
                                gfx.DrawImage(ctrlBmp, card.Left + c.Left, card.Top + c.Top)
                            End Using
                        End If
                    Next
                Next
            End Using
            Dim fileName As String = Path.Combine(folder, name & ".png")
            bmp.Save(fileName, ImageFormat.Png)
            output.AppendLine($"  rendered {fileName}")
        End Using
    End Sub

End Module
End Namespace
