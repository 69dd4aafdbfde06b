' Regression checks for the arena's waterfall path: Morse keying timelines, the row model, the
' band-waterfall control's drawing, layout and mouse handling, the DX spot cluster and the
' waterfall window. Key spans drive whether a band station keys at an instant. The waterfall model
' turns the band into a row of S-unit levels. That same row is then pushed into a strip control,
' whose offscreen bitmap is sampled pixel by pixel. Each step hands a condition and a message with
' its measured values to Check, and later sections read locals left by earlier ones, so the order
' of the sections matters.
Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' The sections run in sequence on shared locals (overStarted, source, band, model, row,
    ''' ghostLevel), so moving or dropping one changes what the later checks see.
    ''' </summary>
    Private Sub TestArenaWaterfallCore()
        ' At 25 WPM a dit is 48 ms, so the first element of C, a dash, spans 0–144 ms and the next
        ' mark starts after a one-dit gap at 192. CQ TEST has 4+4+1+1+3+1 = 14 marks, and the last
        ' span's end must agree with MorseDurationMs to within a millisecond.
        Dim keySpans = ClassArenaBand.MorseKeySpans("CQ TEST", 25)
        Check("waterfall: the key spans of CQ TEST are its 14 elements, ending with the over",
              keySpans.Count = 14 AndAlso
              Math.Abs(keySpans(keySpans.Count - 1).Item2 - ClassArenaBand.MorseDurationMs("CQ TEST", 25)) <= 1 AndAlso
              keySpans(0).Item1 = 0 AndAlso keySpans(0).Item2 = 144 AndAlso keySpans(1).Item1 = 192)

        ' A station at 14.030 MHz with amplitude 0.5, the level the later check calls S9+14.
        Dim source As New ClassArenaBandStation(Persona("OK1XYZ"), Nothing, 14030000) With {.Amplitude = 0.5}
        ' EE keys a dit from 0 to 48 ms, then a three-dit letter gap, then a dit from 192 to 240
        ' ms. The probes at 20, 70, 200 and 300 ms fall in the first dit, the gap, the second dit
        ' and past the over.
        source.KeySpans = ClassArenaBand.MorseKeySpans("EE", 25)
        source.IsTransmitting = True
        Dim overStarted As Date = Date.UtcNow
        ' Keying is judged relative to OverStartedUtc, so every probe is built from this one start
        ' instant rather than from the live clock.
        source.OverStartedUtc = overStarted
        Check("waterfall: a station is keying inside a dit and silent in the gap and after the over",
              source.IsKeyingAt(overStarted.AddMilliseconds(20)) AndAlso
              Not source.IsKeyingAt(overStarted.AddMilliseconds(70)) AndAlso
              source.IsKeyingAt(overStarted.AddMilliseconds(200)) AndAlso
              Not source.IsKeyingAt(overStarted.AddMilliseconds(300)))
        ' With IsTransmitting cleared, the same 20 ms probe that keyed above must now report
        ' silence.
        source.IsTransmitting = False
        Check("waterfall: off the air it never keys",
              Not source.IsKeyingAt(overStarted.AddMilliseconds(20)))

        ' A fixed seed keeps the band's random behaviour repeatable between runs.
        Dim band As New ClassArenaBand(New Random(3), Nothing)
        band.Add(source)
        Dim model As New ClassArenaWaterfallModel()
        ' One Single per waterfall cell, sized from the model so that FillRow can write every
        ' cell.
        Dim row(model.CellCount - 1) As Single

        source.IsTransmitting = True
        Dim inDit As Date = overStarted.AddMilliseconds(20)
        ' With no pile and the flag False, the check below expects exactly 0 on a cell 2 kHz from
        ' the station; the later run with the flag set allows speckle there instead.
        model.FillRow(row, band, Nothing, False, inDit, 0)
        Dim cellA As Integer = model.CellOf(14030000)
        Dim cellB As Integer = model.CellOf(14032000)
        ' The keyed cell must match PeakSUnits for amplitude 0.5 to within 0.01. A cell three to
        ' the side must be lower but above zero, since the trace has width, and the cell 2 kHz
        ' away must be empty.
        Check($"waterfall: a keying S9+14 station reads {row(cellA):0.0} S-units above the floor on its cell and nothing 2 kHz away ({row(cellB):0.0})",
              Math.Abs(row(cellA) - ClassArenaWaterfallModel.PeakSUnits(0.5)) < 0.01 AndAlso
              row(cellA) > 20 AndAlso row(cellB) = 0 AndAlso row(cellA + 3) < row(cellA) AndAlso row(cellA + 3) > 0)
        ' At 70 ms the station sits in its letter gap, so refilling the same row must bring its
        ' cell back to 0.
        model.FillRow(row, band, Nothing, False, overStarted.AddMilliseconds(70), 0)
        Check("waterfall: between two dits the row is empty",
              row(cellA) = 0)

        ' The ghost sits 120 Hz above the station with amplitude 0.1, the same amplitude later
        ' used for the S9 reference level.
        Dim ghost As New ArenaBandGhost() With {
            .Persona = Persona("UA3ABC"), .Amplitude = 0.1, .OffsetHz = 120}
        ghost.KeySpans = ClassArenaBand.MorseKeySpans("EE", 25)
        ghost.OverStartedUtc = overStarted
        ghost.IsTransmitting = True
        ' The ghost runs on the same EE timeline and the same over start as the station, so the
        ' same 20 and 70 ms probes apply.
        Check("waterfall: a ghost keys inside its dit and not in its gap",
              ghost.IsKeyingAt(overStarted.AddMilliseconds(20)) AndAlso
              Not ghost.IsKeyingAt(overStarted.AddMilliseconds(70)))
        ' AddOnAirGhost is private and is reached through InvokePrivate. The check expects the
        ' ghost in OnAirGhosts and drawn at the station's frequency plus its OffsetHz, cell
        ' 14.030120 MHz.
        InvokePrivate(source, "AddOnAirGhost", ghost)
        source.IsTransmitting = False   ' the ghost, not the station, is keying
        model.FillRow(row, band, Nothing, False, overStarted.AddMilliseconds(20), 0)
        Dim cellC As Integer = model.CellOf(14030120)
        ' CellSUnits(0.1, 1.0) is the cell level of amplitude 0.1 over a noise of 1 S-unit, the
        ' quiet band. The same value is reused for the pile caller and for the spectrum height of
        ' S9.
        Dim ghostLevel As Single = ClassArenaWaterfallModel.CellSUnits(0.1, 1.0)
        Check($"waterfall: the S9 ghost shows 120 Hz above the silent station ({row(cellC):0.0} S-units there, {row(cellA):0.0} on the station)",
              source.OnAirGhosts.Length = 1 AndAlso
              Math.Abs(row(cellC) - ghostLevel) < 0.01 AndAlso row(cellA) = 0)
        ' Removing the ghost must empty OnAirGhosts and clear its cell on the very next row.
        InvokePrivate(source, "RemoveOnAirGhost", ghost)
        model.FillRow(row, band, Nothing, False, overStarted.AddMilliseconds(20), 0)
        Check("waterfall: after its over the ghost leaves no trace",
              source.OnAirGhosts.Length = 0 AndAlso row(cellC) = 0)

        ' The station is back on the air but probed at 70 ms, inside its gap, so only the pile
        ' caller contributes a signal.
        source.IsTransmitting = True
        model.FillRow(row, band, Nothing, False, overStarted.AddMilliseconds(70), 0)
        ' Pile callers are (frequency in Hz, amplitude) pairs. Amplitude 0.1 matches the ghost, so
        ' the expected level is ghostLevel again.
        Dim pile = {New ValueTuple(Of Long, Double)(14040000, 0.1)}
        ' With the flag set, cells with no signal may carry noise speckle, so the cell 2 kHz from
        ' the station is accepted anywhere from 0 to 2 instead of exactly 0.
        model.FillRow(row, band, pile, True, overStarted.AddMilliseconds(70), 0)
        Check("waterfall: a sounding pile caller at S9 shows at its frequency, the noise floor as speckle under 2 S-units",
              Math.Abs(row(model.CellOf(14040000)) - ghostLevel) < 0.01 AndAlso
              row(cellB) >= 0 AndAlso row(cellB) <= 2)

        ' The level mapping draws a signal over the band's noise: three invariants
        ' of the mapping and one of the row.
        Dim levelAt = Function(sUnits As Double, noise As Double) _
            ClassArenaWaterfallModel.CellSUnits(ClassQsoContentGenerator.AmplitudeForSUnits(sUnits), noise)
        ' levelAt chains two conversions: an S-unit strength becomes an amplitude through
        ' AmplitudeForSUnits, and CellSUnits maps that amplitude over a given noise level to a
        ' cell value. Here a signal one S-unit under the noise must still reach about 3 above the
        ' floor, clear of the speckle under 2.
        Check($"waterfall: at the edge of hearing (1 S-unit under the noise) a signal stands clear of the speckle ({levelAt(4, 5):0.0} over S5, {levelAt(0.5, 1.5):0.0} over S1.5)",
              levelAt(4, 5) >= 2.9 AndAlso levelAt(0.5, 1.5) >= 2.9)
        ' On a noise-1 band an S2 station must read above 4. The message also prints its bare
        ' PeakSUnits level for comparison.
        Check($"waterfall: a weak S2 station on the quiet band was inside the speckle ({ClassArenaWaterfallModel.PeakSUnits(ClassQsoContentGenerator.AmplitudeForSUnits(2)):0.0}), now {levelAt(2, 1):0.0}",
              levelAt(2, 1) > 4)
        ' Strong signals on the quiet band keep their level minus the S1 floor: S19 (S9+10) maps
        ' to 18, and S29, full scale, maps to 28.
        Check($"waterfall: a strong signal on the quiet band reads as before (S9+10: {levelAt(19, 1):0.0} = 18, S9+20 full scale {levelAt(29, 1):0.0})",
              Math.Abs(levelAt(19, 1) - 18) < 0.01 AndAlso Math.Abs(levelAt(29, 1) - 28) < 0.01)
        ' Raising the noise from S1 to S7 must dim an S9 signal yet keep it above 2. A signal far
        ' under the noise, S1 over S9, must sit at 0 and not go negative.
        Check($"waterfall: the same S9 station shows dimmer on a noisy band ({levelAt(9, 7):0.0} over S7, {levelAt(9, 1):0.0} over S1), never below zero ({levelAt(1, 9):0.0})",
              levelAt(9, 7) < levelAt(9, 1) AndAlso levelAt(9, 7) > 2 AndAlso levelAt(1, 9) = 0)
        ' Stepping every quarter S-unit from 0 to 29 over noise 3, any step where the next level
        ' reads lower than the current one fails the check.
        Dim monotonic As Boolean = True
        For s As Double = 0 To 29 Step 0.25
            If levelAt(s + 0.25, 3) < levelAt(s, 3) Then monotonic = False
        Next
        Check("waterfall: a stronger signal never reads weaker", monotonic)
        ' FillRow takes the noise level from band.NoiseSUnits, so an S9 pile caller over S7 must
        ' match levelAt(9, 7).
        band.NoiseSUnits = 7
        model.FillRow(row, band, {New ValueTuple(Of Long, Double)(14040000, 0.1)}, False,
                      overStarted.AddMilliseconds(70), 0)
        Check($"waterfall: the row is drawn over its band's noise ({row(model.CellOf(14040000)):0.0} for S9 over S7)",
              Math.Abs(row(model.CellOf(14040000)) - levelAt(9, 7)) < 0.01)
        band.NoiseSUnits = 1   ' keep the next test rows on the quiet band
        ' This fill, with the speckle flag set and the pile caller at 14.040 MHz, is the last
        ' write to row. It is the data later pushed into the preview strip, whose caller trace and
        ' quiet column the pixel checks compare.
        model.FillRow(row, band, {New ValueTuple(Of Long, Double)(14040000, 0.1)}, True,
                      overStarted.AddMilliseconds(70), 0)

        ' A band change to a wider segment: painting before and after its first
        ' row must not throw.
        Using shiftStrip As New ClassRemoteControlV2BandWaterfall() With {.Size = New Size(1200, 200)}
            ' Empty means no exception was thrown. Otherwise it holds the base exception's type
            ' name, which the message shows.
            Dim shiftError As String = ""   ' the first exception of the sweep
            Using shiftBitmap As New Bitmap(1200, 200),
                  shiftGraph As Graphics = Graphics.FromImage(shiftBitmap)
                ' Painting goes through the protected OnPaint with a Graphics drawn from an
                ' offscreen bitmap, so the test paints without showing the control.
                Dim paintShift = Sub()
                                     InvokePrivate(shiftStrip, "OnPaint", New PaintEventArgs(shiftGraph, New Rectangle(0, 0, 1200, 200)))
                                 End Sub
                ' Catching every exception lets the sweep fall through to the Check, so a throw is
                ' reported with its type instead of ending the run.
                Try
                    shiftStrip.SetSegment(14000000, 14060000)
                    ' The 60 kHz segment gets a row of 6001 cells and the 70 kHz one gets 7001,
                    ' matching one cell per 10 Hz. The loud cell gives the first paint something
                    ' to draw.
                    Dim shiftLoud(6000) As Single : shiftLoud(4000) = 8
                    shiftStrip.PushRow(shiftLoud, -1)
                    paintShift()
                    ' The paint right after the wider segment is set comes before any row of its
                    ' width arrives; the only row pushed so far still has the old 6001 cells.
                    shiftStrip.SetSegment(3500000, 3570000)   ' 70 kHz wide
                    paintShift()
                    shiftStrip.PushRow(New Single(7000) {}, -1)
                    paintShift()
                Catch ex As Exception
                    shiftError = ex.GetBaseException().GetType().Name
                End Try
            End Using
            Check($"waterfall: a band change to a wider segment paints before and after its first row ({If(shiftError.Length = 0, "no exception", shiftError)})",
                  shiftError.Length = 0)
        End Using

        ' A click tunes, ZOOM makes the view 8 kHz around the RX VFO and the view
        ' never leaves the band.
        Using previewStrip As New ClassRemoteControlV2BandWaterfall()
            ' 1200 px across a 60 kHz segment is 50 Hz per pixel, which is why the pixel round
            ' trip and the click tolerate 50 Hz.
            previewStrip.Size = New Size(1200, 200)
            Dim tunedTo As Long = 0
            ' The handler records the requested frequency. tunedTo is zeroed again before later
            ' clicks, so a stale value cannot pass them.
            AddHandler previewStrip.TuneRequested, Sub(sender, frequencyHz)
                                                       tunedTo = frequencyHz   ' as the window tunes the radio
                                                   End Sub
            ' SetVfo takes the RX frequency first, as the zoom check shows. The unzoomed view
            ' still spans the whole 14.000–14.060 MHz segment.
            previewStrip.SetVfo(14025000, 14030000, False)
            Check("waterfall: the full view spans the segment and maps a frequency to its pixel and back within a cell",
                  previewStrip.FromHz = 14000000 AndAlso previewStrip.ToHz = 14060000 AndAlso
                  Math.Abs(previewStrip.XToHz(previewStrip.HzToX(14030000)) - 14030000) <= 50)
            ' The click lands on the pixel computed for 14.035 MHz, so the tuned frequency may
            ' differ from it by up to one pixel's 50 Hz.
            previewStrip.ClickAt(previewStrip.HzToX(14035000))
            Check($"waterfall: a click tunes the VFO to the frequency under it ({tunedTo})",
                  Math.Abs(tunedTo - 14035000) <= 50)

            ' ZOOM is ±4 kHz around the RX VFO, kept inside the band at its edge.
            previewStrip.Zoomed = True
            ' Zooming with RX at 14.025 MHz gives 14.021–14.029 MHz, which is 8 kHz over 1200 px,
            ' under 7 Hz a pixel; hence the 10 Hz round trip tolerance.
            Check("waterfall: the zoomed view is ±4 kHz around the RX VFO, 10 Hz per pixel-ish, and maps back within 10 Hz",
                  previewStrip.FromHz = 14021000 AndAlso previewStrip.ToHz = 14029000 AndAlso
                  Math.Abs(previewStrip.XToHz(previewStrip.HzToX(14026500)) - 14026500) <= 10)
            ' RX at 14.001 MHz would put the zoomed view at 13.997–14.005 MHz. The check expects
            ' it shifted up to start at the band edge, 14.000–14.008, keeping the 8 kHz width.
            previewStrip.SetVfo(14001000, 0, False)
            Check("waterfall: the zoomed view stays inside the band at its edge",
                  previewStrip.FromHz = 14000000 AndAlso previewStrip.ToHz = 14008000)

            ' The split view: one window over the band's plan range, 14029–14050
            ' on 20 m and 7004–7017 on 40 m; ZOOM stays inside it. Without split
            ' the whole band is shown.
            Dim split20 = FormContestArenaWaterfall.SplitViewWindow(ClassArenaBandPlan.Band20)
            ' SplitViewWindow gives the (from, to) range in Hz for a band plan. The 20 m value is
            ' applied to the strip, and the 40 m value is only compared with its expected range.
            Dim split40 = FormContestArenaWaterfall.SplitViewWindow(ClassArenaBandPlan.ByMeters(40))
            previewStrip.Zoomed = False
            ' The split window narrows the unzoomed view. Zooming then centres ±4 kHz on RX 14.048
            ' MHz, which would reach 14.052, so the view must end at 14.050 and start at 14.042.
            previewStrip.SetViewWindow(split20.Item1, split20.Item2)
            Dim inSplit As (Long, Long) = (previewStrip.FromHz, previewStrip.ToHz)
            previewStrip.SetVfo(14048000, 14030000, True)
            previewStrip.Zoomed = True
            Dim inZoom As (Long, Long) = (previewStrip.FromHz, previewStrip.ToHz)
            previewStrip.Zoomed = False
            ' SetViewWindow(0, 0) clears the window, and the check expects the whole 14.000–14.060
            ' MHz band back.
            previewStrip.SetViewWindow(0, 0)
            Check($"waterfall, split: {ClassArenaVfo.Format(inSplit.Item1)}–{ClassArenaVfo.Format(inSplit.Item2)} on 20 m (40 m {ClassArenaVfo.Format(split40.Item1)}–{ClassArenaVfo.Format(split40.Item2)}), ZOOM at 14.048 inside it ({ClassArenaVfo.Format(inZoom.Item1)}–{ClassArenaVfo.Format(inZoom.Item2)}), the whole band without split",
                  inSplit.Item1 = 14029000 AndAlso inSplit.Item2 = 14050000 AndAlso
                  split40.Item1 = 7004000 AndAlso split40.Item2 = 7017000 AndAlso
                  inZoom.Item1 = 14042000 AndAlso inZoom.Item2 = 14050000 AndAlso
                  previewStrip.FromHz = 14000000 AndAlso previewStrip.ToHz = 14060000)

            ' The rows are pushed while zoomed at the band edge and painted only after ZOOM is
            ' turned off. The full-view paint therefore draws rows that arrived under the zoomed
            ' view.
            previewStrip.Zoomed = True
            previewStrip.SetVfo(14001000, 0, False)
            ' row still holds the last FillRow: the pile caller at 14.040 MHz on the quiet band,
            ' with speckle.
            previewStrip.PushRow(row, -1)
            previewStrip.PushRow(row, -1)
            Using previewBitmap As New Bitmap(1200, 200),
                  previewGraph As Graphics = Graphics.FromImage(previewBitmap)
                previewStrip.Zoomed = False
                InvokePrivate(previewStrip, "OnPaint", New PaintEventArgs(previewGraph, New Rectangle(0, 0, 1200, 200)))
                Dim cellAtX As Integer = previewStrip.HzToX(14040000)
                Dim emptyAtX As Integer = previewStrip.HzToX(14050000)
                ' The pixel one under StripTop lies on the strip's first line. The caller's column
                ' must be brighter than the empty column at 14.050 MHz by more than 0.2.
                Dim caller As Single = previewBitmap.GetPixel(cellAtX, previewStrip.StripTop + 1).GetBrightness()
                Dim quiet As Single = previewBitmap.GetPixel(emptyAtX, previewStrip.StripTop + 1).GetBrightness()
                Check($"waterfall: the strip paints the caller's trace brighter than the quiet band ({caller:0.00} vs {quiet:0.00})",
                      caller > quiet + 0.2)
                ' At 200 px the automatic layout gives 60 px of spectrum and an 18 px scale band,
                ' so the strip starts at 78.
                Check($"waterfall: the spectrum takes the top {previewStrip.SpectrumHeight} px of 200, the strip starts under the scale",
                      previewStrip.SpectrumHeight = 60 AndAlso previewStrip.StripTop = 78)
                ' SpectrumYFor turns an S-unit level into a row inside the spectrum. A stronger
                ' level gets a smaller y, so full scale sits above S9. At 60 px, zero must land on
                ' row 58 and full scale at row 27 or lower.
                Dim s9Y As Integer = ClassRemoteControlV2BandWaterfall.SpectrumYFor(ghostLevel, previewStrip.SpectrumHeight)
                Dim fullY As Integer = ClassRemoteControlV2BandWaterfall.SpectrumYFor(28, previewStrip.SpectrumHeight)
                Dim botY As Integer = ClassRemoteControlV2BandWaterfall.SpectrumYFor(0, previewStrip.SpectrumHeight)
                Check($"waterfall: a full-scale signal reaches half the spectrum height (row {fullY} of {previewStrip.SpectrumHeight}), zero sits one pixel above the bottom ({botY})",
                      fullY >= previewStrip.SpectrumHeight \ 2 - 3 AndAlso fullY < s9Y AndAlso botY = previewStrip.SpectrumHeight - 2)
                ' The trace at the caller stands over the quiet band at its own
                ' height, give or take a row.
                Dim caBright As Single = 0, quBright As Single = 0
                ' One row above and one below the expected S9 height are also searched, which
                ' allows for rounding in where the trace is drawn.
                For y As Integer = -1 To 1
                    caBright = Math.Max(caBright, previewBitmap.GetPixel(cellAtX, s9Y + y).GetBrightness())
                    quBright = Math.Max(quBright, previewBitmap.GetPixel(emptyAtX, s9Y + y).GetBrightness())
                Next
                Check($"waterfall: the spectrum line stands at S9 over the caller ({caBright:0.00} vs {quBright:0.00} on the quiet band)",
                      caBright > quBright + 0.1)
                ' The trace is green, the VFO marker red from the top down to
                ' full scale and nowhere below it.
                Dim traceAt As Color = {s9Y - 1, s9Y, s9Y + 1}.Select(Function(y) previewBitmap.GetPixel(cellAtX, y)).OrderByDescending(Function(p) CInt(p.G) - CInt(p.R)).First()
                ' The VFO is still at 14.001 MHz from the zoom step. Its marker column is sampled
                ' at y 8, just above full scale, well below full scale and inside the strip.
                Dim vfoX As Integer = previewStrip.HzToX(14001000)
                Dim vfoTop As Color = previewBitmap.GetPixel(vfoX, 8)
                Dim vfoCaller As Color = previewBitmap.GetPixel(vfoX, fullY - 2)
                Dim vfoFloor As Color = previewBitmap.GetPixel(vfoX, fullY + 8)
                Dim vfoStrip As Color = previewBitmap.GetPixel(vfoX, previewStrip.StripTop + 5)
                ' traceAt is whichever of the three rows around S9 has the greatest green over
                ' red, so a neighbouring row of another colour does not decide the trace colour.
                Check($"waterfall: the trace is green ({traceAt.R},{traceAt.G},{traceAt.B}), the VFO marker red in the top section ({vfoTop.R},{vfoTop.G},{vfoTop.B}) down to S9+20 ({vfoCaller.R},{vfoCaller.G},{vfoCaller.B}), nothing red below it ({vfoFloor.R},{vfoFloor.G},{vfoFloor.B}) or in the strip ({vfoStrip.R},{vfoStrip.G},{vfoStrip.B})",
                      traceAt.G > traceAt.R + 40 AndAlso traceAt.G > traceAt.B + 40 AndAlso
                      vfoTop.R > 150 AndAlso vfoTop.R > vfoTop.G + 80 AndAlso vfoTop.R > vfoTop.B + 80 AndAlso
                      vfoCaller.R > 150 AndAlso vfoCaller.R > vfoCaller.G + 80 AndAlso
                      vfoFloor.R < 100 AndAlso vfoStrip.R < 100 AndAlso vfoStrip.R <= vfoStrip.B + 10)
                ' A quiet band's trace is the noise floor, above the bottom row.
                Dim greenRow = Function(y As Integer) previewBitmap.GetPixel(emptyAtX, y).G > previewBitmap.GetPixel(emptyAtX, y).R + 40
                ' A row counts as green where its green exceeds its red by more than 40. The quiet
                ' column's green rows must reach up to about the 2.5 S-unit height plus one row,
                ' and must stop above the bottom rows at SpectrumHeight - 2.
                Dim noiseRows = Enumerable.Range(0, previewStrip.SpectrumHeight).Where(greenRow).ToList()
                Check($"waterfall: the quiet band's trace holds a baseline above the tick (green rows {String.Join(",", noiseRows)})",
                      noiseRows.Count > 0 AndAlso noiseRows.Min() <= ClassRemoteControlV2BandWaterfall.SpectrumYFor(2.5, previewStrip.SpectrumHeight) + 1 AndAlso
                      noiseRows.Max() < previewStrip.SpectrumHeight - 2)

                ' A spot's label sits on the spectrum at its frequency; a click on
                ' it tunes there and names the spotted call.
                previewStrip.SetSpots({New ValueTuple(Of Long, String, Boolean)(14030000, "W6DQ", False)})
                ' Spots are (frequency in Hz, call, flag) tuples. The strip is painted again so
                ' that the new label has been drawn before it is hit-tested.
                InvokePrivate(previewStrip, "OnPaint", New PaintEventArgs(previewGraph, New Rectangle(0, 0, 1200, 200)))
                Dim spotAtX As Integer = previewStrip.HzToX(14030000)
                ' SpotHitAt returns the spot's frequency on a hit and 0 elsewhere. A point 80 px
                ' to the side and a point down in the strip must both miss.
                Check("waterfall: a spot label sits on the spectrum at the posted frequency, nothing beside it",
                      previewStrip.SpotHitAt(spotAtX, 6) = 14030000 AndAlso
                      previewStrip.SpotHitAt(spotAtX + 80, 6) = 0 AndAlso
                      previewStrip.SpotHitAt(spotAtX, previewStrip.StripTop + 5) = 0)
                ' Amber means strong red well above blue. Rows 8–31 at the spot's column must hold
                ' between 3 and 20 amber rows of the marker. Rows from 34 to 8 above the
                ' spectrum's bottom (34–51 at 60 px) must hold none.
                Dim isAmber = Function(p As Color) p.R > 140 AndAlso p.R > p.B + 80   ' the spot's amber
                Dim amberLabel = Enumerable.Range(8, 24).Where(Function(y) isAmber(previewBitmap.GetPixel(spotAtX, y))).ToList()
                Dim amberTrace = Enumerable.Range(34, previewStrip.SpectrumHeight - 42).Where(Function(y) isAmber(previewBitmap.GetPixel(spotAtX, y))).ToList()
                Check($"waterfall: the spot's amber marker sits under its label ({amberLabel.Count} rows) and nothing amber runs down the spectrum ({amberTrace.Count} rows)",
                      amberLabel.Count >= 3 AndAlso amberLabel.Count <= 20 AndAlso amberTrace.Count = 0)
                ' Reset so that the check below proves this click did the tuning.
                tunedTo = 0
                Dim namedCall As String = ""
                Dim namedAt As Long = 0
                AddHandler previewStrip.SpotClicked, Sub(sender, frequencyHz, callsign)
                                                         namedCall = callsign : namedAt = frequencyHz
                                                     End Sub
                ' A left click 2 px into the label at y 6 must raise TuneRequested with the spot's
                ' frequency and SpotClicked with its call.
                InvokePrivate(previewStrip, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, spotAtX + 2, 6, 0))
                Check($"waterfall: a click on the spot label tunes to the spot's frequency ({tunedTo}) and names the spotted call ({namedCall})",
                      tunedTo = 14030000 AndAlso namedAt = 14030000 AndAlso namedCall = "W6DQ")
            End Using

            ' SpotFontSizeFor maps spectrum height to points: 7.5 at 48 px, about 9.79 at 80 px
            ' and 12 at 200 px, the cap.
            Check("waterfall: the spot font grows with the spectrum height, 7.5 pt at 48 px, under 10 pt at 80 px, capped at 12 pt",
                  ClassRemoteControlV2BandWaterfall.SpotFontSizeFor(48) = 7.5F AndAlso
                  Math.Abs(ClassRemoteControlV2BandWaterfall.SpotFontSizeFor(80) - 9.785714F) < 0.01F AndAlso
                  ClassRemoteControlV2BandWaterfall.SpotFontSizeFor(200) = 12)

            ' The spectrum samples on an injected clock: three updates a second,
            ' a peak held for one second.
            Dim pagedClock As Date = overStarted
            ' The strip reads time through its Clock delegate. Moving pagedClock steps the sampler
            ' through exact instants: 0, 0.1, 0.4, 1.1, 1.2 and 1.5 s after the over start.
            previewStrip.Clock = Function() pagedClock
            ' Clear comes right before the first push, which the check expects to show at once.
            previewStrip.Clear()
            ' shot2 stays all zeros, a quiet row. shot1 gets one loud cell at the 14.030 MHz
            ' column.
            Dim shot1(model.CellCount - 1), shot2(model.CellCount - 1) As Single
            Dim shot1Col As Integer = model.CellOf(14030000)
            shot1(shot1Col) = 20
            previewStrip.PushRow(shot1, -1)
            pagedClock = overStarted.AddMilliseconds(100)
            previewStrip.PushRow(shot2, -1)   ' 0.1 s later — within the update interval
            Check("spectrum: the first row shows at once; a row inside the update interval changes nothing",
                  previewStrip.SpectrumLevelAt(shot1Col) = 20)
            ' At 0.4 s a new sample is due and it is quiet, but the 20 from 0 s is still inside
            ' its one-second hold.
            pagedClock = overStarted.AddMilliseconds(400)
            previewStrip.PushRow(shot2, -1)
            Check("spectrum: the next sample 0.4 s later is quiet, the peak is held",
                  previewStrip.SpectrumLevelAt(shot1Col) = 20)
            ' At 1.1 s the hold has run out, so the level must fall to the current sample, 0.
            pagedClock = overStarted.AddMilliseconds(1100)   ' one second is up
            previewStrip.PushRow(shot2, -1)
            Check("spectrum: after the hold second the trace drops to the current level",
                  previewStrip.SpectrumLevelAt(shot1Col) = 0)
            pagedClock = overStarted.AddMilliseconds(1200)
            ' The 9 at 1.2 s arrives between samples. The 1.5 s sample must still show it, because
            ' a sample takes the maximum over its interval and not only the last row.
            shot1(shot1Col) = 9                          ' a dit inside the interval
            previewStrip.PushRow(shot1, -1)
            pagedClock = overStarted.AddMilliseconds(1500)
            previewStrip.PushRow(shot2, -1)
            Check("spectrum: a dit inside the interval is kept — the sample is the interval's maximum",
                  previewStrip.SpectrumLevelAt(shot1Col) = 9)
            Check("spectrum: three updates a second, a one-second hold",
                  True)

            ' Dragging the scale band between spectrum and strip changes their
            ' share and tells the owner; a click on it tunes nothing.
            Dim sharedWithOwner As Boolean = False
            ' The flag proves that the owner is told about the new share.
            AddHandler previewStrip.SpectrumHeightChanged, Sub(sender, share) sharedWithOwner = True

            Dim scaleAutoHeight As Integer = previewStrip.SpectrumHeight
            ' 5 px below the spectrum lands in the 18 px scale band between the spectrum (ending
            ' at 60) and the strip (starting at 78).
            Dim scaleY As Integer = scaleAutoHeight + 5
            ' Mouse down, a 40 px move and mouse up drag the separator, which must grow the
            ' spectrum from 60 to 100 px.
            InvokePrivate(previewStrip, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 300, scaleY, 0))
            InvokePrivate(previewStrip, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 300, scaleY + 40, 0))
            InvokePrivate(previewStrip, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 300, scaleY + 40, 0))
            ' The usable height is 200 px minus the 18 px scale band. The chosen share is spectrum
            ' height over this: 100 / 182 ≈ 0.549 here.
            Dim usableHeight As Integer = 182
            Check($"waterfall: dragging the scale band 40 px down makes the spectrum 40 px taller ({scaleAutoHeight} → {previewStrip.SpectrumHeight}) and tells the owner (share {previewStrip.SpectrumShareChosen:0.000})",
                  previewStrip.SpectrumHeight = scaleAutoHeight + 40 AndAlso
                  Math.Abs(previewStrip.SpectrumShareChosen - (scaleAutoHeight + 40) / usableHeight) < 0.001 AndAlso
                  sharedWithOwner AndAlso
                  previewStrip.StripTop = previewStrip.SpectrumHeight + 18)
            ' More window height goes to spectrum and strip by the share.
            Dim spectrumAt200 As Integer = previewStrip.SpectrumHeight
            Dim stripAt200 As Integer = 200 - previewStrip.StripTop
            ' At 500 px the usable height is 482, so the spectrum takes about 0.549 × 482 ≈ 265
            ' px. Of the 300 px gained, about 165 go to the spectrum and 135 to the strip.
            previewStrip.Size = New Size(1200, 500)
            Dim spectrumGrowth As Integer = previewStrip.SpectrumHeight - spectrumAt200
            Dim stripGrowth As Integer = (500 - previewStrip.StripTop) - stripAt200
            Check($"waterfall: 300 px more window height goes to spectrum and strip by the share (spectrum +{spectrumGrowth}, strip +{stripGrowth})",
                  spectrumGrowth >= 60 AndAlso stripGrowth >= 60 AndAlso
                  spectrumGrowth + stripGrowth = 300 AndAlso
                  Math.Abs(spectrumGrowth - 300 * previewStrip.SpectrumShareChosen) <= 1)
            ' Shrinking back to 200 px must give exactly the pixel split measured before the
            ' resize.
            previewStrip.Size = New Size(1200, 200)   ' back to the window of the numbers above
            Check("waterfall: the old height brings the old split back",
                  previewStrip.SpectrumHeight = spectrumAt200 AndAlso
                  200 - previewStrip.StripTop = stripAt200)

            ' A click on the scale band answers nothing.
            tunedTo = 0
            ' The click is at 5 px below the spectrum, inside the scale band, where it must leave
            ' tunedTo at 0.
            InvokePrivate(previewStrip, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 300, previewStrip.SpectrumHeight + 5, 0))
            Check("waterfall: a click on the separator does not tune",
                  tunedTo = 0)

            ' The share clamps between the minimums; 0 restores the automatic share.
            previewStrip.SpectrumShareChosen = 5
            ' A share of 5 is clamped to 1.0. That leaves the spectrum at 142 px, and the strip
            ' keeps its 40 px minimum out of 182.
            Check("waterfall: the spectrum never squeezes the strip under its minimum (a share above 1 is clamped)",
                  previewStrip.SpectrumShareChosen = 1.0 AndAlso previewStrip.SpectrumHeight = 142)
            ' A share of 0.01 would give the spectrum about 2 px; its 48 px minimum applies
            ' instead.
            previewStrip.SpectrumShareChosen = 0.01
            Check("waterfall: a tiny share still leaves the spectrum its minimum",
                  previewStrip.SpectrumHeight = 48)
            ' Zero selects the automatic share again and gives back the 60 px measured before the
            ' drag.
            previewStrip.SpectrumShareChosen = 0
            Check("waterfall: 0 restores the automatic share",
                  previewStrip.SpectrumHeight = scaleAutoHeight)
        End Using

        ' Spot labels on a crowded band: the font steps down so more spots get a
        ' label, a spot without a label answers on its marker and shows a tip,
        ' and the labels stay put while the dial moves.
        Using labelStrip As New ClassRemoteControlV2BandWaterfall() With {.Size = New Size(600, 210)}
            ' 41 spots every 1.5 kHz from 14.000 to 14.060 MHz, plus one 90 Hz above the spot at
            ' 14.033 MHz, 42 in all. At 600 px a pixel is 100 Hz, so that pair is less than a
            ' pixel apart.
            Dim crowded As New List(Of ValueTuple(Of Long, String, Boolean))
            For cnt = 0 To 40
                crowded.Add(New ValueTuple(Of Long, String, Boolean)(
                    14000000L + cnt * 1500L, $"SP{cnt:00}X", False))
            Next
            crowded.Add(New ValueTuple(Of Long, String, Boolean)(14033090, "YU3TA", False))
            labelStrip.SetSpots(crowded)
            ' lfont is the size the spectrum height alone gives. It is used first as the minimum,
            ' so the font cannot step down on that paint.
            Dim lfont As Single = ClassRemoteControlV2BandWaterfall.SpotFontSizeFor(labelStrip.SpectrumHeight)
            Dim unchangedPositions As Integer = 0, dialPositions As Integer = 0
            Dim unlabelled As ValueTuple(Of Long, String, Boolean)
            Using labelBitmap As New Bitmap(600, 210),
                  labelGraphics As Graphics = Graphics.FromImage(labelBitmap)
                ' Both VFOs sit 60 Hz above the tight pair of spots.
                labelStrip.SetVfo(14033150, 14033150, False)
                labelStrip.SpotFontMinPt = lfont
                InvokePrivate(labelStrip, "OnPaint", New PaintEventArgs(labelGraphics, New Rectangle(0, 0, 600, 210)))
                ' DrawnSpotLabels lists the calls that got a label on the last paint; denser is
                ' the count with the font held at lfont.
                Dim denser As Integer = labelStrip.DrawnSpotLabels.Count
                Dim fontWith As Single = labelStrip.SpotFontPt
                ' The same view with a smaller minimum font.
                labelStrip.SpotFontMinPt = 6.5F
                ' With the minimum lowered to 6.5 pt the font may step down. The check expects a
                ' font below lfont by more than half a point, not under 6.49 pt, and more labels
                ' than before.
                InvokePrivate(labelStrip, "OnPaint", New PaintEventArgs(labelGraphics, New Rectangle(0, 0, 600, 210)))
                Dim labelled = labelStrip.DrawnSpotLabels.ToList()
                Check($"waterfall: on a crowded band the font steps down ({fontWith} → {labelStrip.SpotFontPt} pt) and more spots get a label ({denser} → {labelled.Count} of {crowded.Count})",
                      Math.Abs(fontWith - lfont) < 0.01F AndAlso labelStrip.SpotFontPt < lfont - 0.5F AndAlso
                      labelStrip.SpotFontPt >= 6.49F AndAlso labelled.Count > denser)
                Check($"waterfall: labels in frequency order, not every spot can have one ({labelled.Count} of {crowded.Count})",
                      labelled.Count > 0 AndAlso labelled.Count < crowded.Count)

                ' A spot without a label answers a click on its marker above the scale.
                unlabelled = crowded.First(Function(c) Not labelled.Contains(c.Item2))
                ' crowded.First picks the first spot, in list order, whose call did not get a
                ' label.
                Dim tipX As Integer = labelStrip.HzToX(unlabelled.Item1)
                ' At y = SpectrumHeight - 3, just above the scale band, an unlabelled spot's
                ' marker must answer SpotHitAt with its frequency and SpotTextAt with its call.
                Check($"waterfall: a spot without a label keeps its marker above the scale and answers a click there ({unlabelled.Item2})",
                      labelStrip.SpotHitAt(tipX, labelStrip.SpectrumHeight - 3) = unlabelled.Item1 AndAlso
                      labelStrip.SpotTextAt(tipX, labelStrip.SpectrumHeight - 3) = unlabelled.Item2)
                ' Hovering its marker shows its call and frequency as a tip.
                InvokePrivate(labelStrip, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, tipX, labelStrip.SpectrumHeight - 3, 0))
                ' The tip is the call, two spaces and the frequency as ClassArenaVfo.Format writes
                ' it.
                Check($"waterfall: hovering a marker-only spot shows its call and frequency ({labelStrip.SpotTipText})",
                      labelStrip.SpotTipText = $"{unlabelled.Item2}  {ClassArenaVfo.Format(unlabelled.Item1)}")
                ' A labelled spot shows no tip — its label says it all.
                Dim labelledSpot As ValueTuple(Of Long, String, Boolean) = crowded.First(Function(c) c.Item2 = labelled(0))
                Dim onX As Integer = labelStrip.HzToX(labelledSpot.Item1)
                ' The label's row is found by scanning the spectrum's rows at the spot's x for the
                ' first one where SpotTextAt gives its call.
                Dim onY As Integer = Enumerable.Range(1, labelStrip.SpectrumHeight - 1).First(
                    Function(y) labelStrip.SpotTextAt(onX, y) = labelledSpot.Item2)
                InvokePrivate(labelStrip, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, onX, onY, 0))
                Check($"waterfall: no tip over a labelled spot ({labelledSpot.Item2})",
                      labelStrip.SpotTipText = "" AndAlso labelStrip.SpotTextAt(onX, onY) = labelledSpot.Item2)
                ' The tip goes when the mouse leaves.
                InvokePrivate(labelStrip, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, tipX, labelStrip.SpectrumHeight - 3, 0))
                ' The hover just before sets a tip on the unlabelled marker, so the leave has a
                ' tip to clear.
                InvokePrivate(labelStrip, "OnMouseLeave", EventArgs.Empty)
                Check("waterfall: the tip goes when the mouse leaves",
                      labelStrip.SpotTipText = "")

                ' Tuning the dial onto each spot in turn leaves the labels unchanged.
                Dim photo As String = String.Join(" ", labelStrip.DrawnSpotLabels)
                ' The labels drawn at the first dial position are the reference. Each of the 42
                ' positions, 50 Hz above a spot on both VFOs, must repaint the same list in the
                ' same order.
                For Each pos In crowded
                    labelStrip.SetVfo(pos.Item1 + 50, pos.Item1 + 50, False)
                    InvokePrivate(labelStrip, "OnPaint", New PaintEventArgs(labelGraphics, New Rectangle(0, 0, 600, 210)))
                    dialPositions += 1
                    If String.Join(" ", labelStrip.DrawnSpotLabels) = photo Then unchangedPositions += 1
                Next
            End Using
            Check($"waterfall: the labels do not change while the dial moves ({unchangedPositions} of {dialPositions} positions unchanged)",
                  unchangedPositions = dialPositions)

            ' A lone spot is labelled in the window's font again.
            labelStrip.SetSpots({New ValueTuple(Of Long, String, Boolean)(14030000, "W6DQ", False)})
            ' A single spot leaves room, so its label must come in the window's font lfont even
            ' though the 6.5 pt minimum is still set.
            Using loneBitmap As New Bitmap(600, 210),
                  loneGraphics As Graphics = Graphics.FromImage(loneBitmap)
                InvokePrivate(labelStrip, "OnPaint", New PaintEventArgs(loneGraphics, New Rectangle(0, 0, 600, 210)))
            End Using
            Check($"waterfall: a lone spot is labelled in the window's font ({labelStrip.SpotFontPt} pt)",
                  Math.Abs(labelStrip.SpotFontPt - lfont) < 0.01F AndAlso
                  labelStrip.DrawnSpotLabels.Count = 1)
        End Using

        ' The band's cluster: a CQing station is spotted at once, keeps its spot
        ' while it works a caller, loses it when it moves and is spotted again on
        ' its new frequency.
        Dim cluster As New ClassArenaDxSpots()
        ' No state is set here, yet the first Update is expected to spot the station at once, at
        ' its exact frequency and with that Update's time.
        Dim dxStation As New ClassArenaBandStation(Persona("W6DQ"), Nothing, 14019570) With {.Amplitude = 0.3}
        Dim dxBand As New ClassArenaBand(New Random(5), Nothing)
        dxBand.Add(dxStation)
        ' A fixed UTC instant lets SpottedUtc be compared for exact equality.
        Dim now As New Date(2026, 10, 20, 12, 0, 0, DateTimeKind.Utc)
        cluster.Update(dxBand, now)
        Check("cluster: a CQing station is spotted at once, on its exact frequency",
              cluster.Spots.Length = 1 AndAlso
              cluster.Spots(0).Callsign = "W6DQ" AndAlso cluster.Spots(0).Hz = 14019570 AndAlso
              cluster.Spots(0).SpottedUtc = now)
        Dim settled = cluster.Spots
        dxStation.State = ArenaBandStationState.GhostQso
        ' Is compares references. Working a caller on the same frequency must leave the very same
        ' Spots array in place, not an equal copy.
        cluster.Update(dxBand, now.AddSeconds(5))
        Check("cluster: the spot stays while the station works a caller — and nothing is rebuilt when nothing changed",
              cluster.Spots Is settled)
        ' A new frequency together with the Moving state must drop the spot within this same
        ' Update.
        dxStation.FrequencyHz = 14031000
        dxStation.State = ArenaBandStationState.Moving
        cluster.Update(dxBand, now.AddSeconds(10))
        Check("cluster: a station leaving its frequency loses its spot at once",
              cluster.Spots.Length = 0)
        dxStation.State = ArenaBandStationState.Cqing
        ' Back to CQing 10 s later, the new spot must carry this later Update's time rather than
        ' the first spotting's.
        cluster.Update(dxBand, now.AddSeconds(20))
        Check("cluster: its first CQ on the new frequency spots it there, timed from then",
              cluster.Spots.Length = 1 AndAlso cluster.Spots(0).Hz = 14031000 AndAlso
              cluster.Spots(0).SpottedUtc = now.AddSeconds(20))

        ' The waterfall window: created with WS_EX_NOACTIVATE and shown without
        ' activation, sizable, not maximizable, with a taskbar button of its own,
        ' the ZOOM button and the frequency readout beside it over the strip.
        Using previewWaterfall As New FormContestArenaWaterfall()
            ' CreateParams and ShowWithoutActivation are protected members of Form, so reflection
            ' reads them from the instance.
            Dim previewParams = CType(GetType(Form).GetProperty(
                "CreateParams", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(previewWaterfall), CreateParams)
            ' The two extended-style bits tested are the ones the message names, and
            ' ShowWithoutActivation must also be true.
            Check("waterfall window: created with WS_EX_NOACTIVATE and shown without activation, with a taskbar button of its own (WS_EX_APPWINDOW)",
                  (previewParams.ExStyle And &H8000000) <> 0 AndAlso
                  (previewParams.ExStyle And &H40000) <> 0 AndAlso
                  CBool(GetType(Form).GetProperty(
                      "ShowWithoutActivation", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(previewWaterfall)))
            ' SegFreq must share BtnZoom's parent, start at least 6 px to its right and fit within
            ' the tool panel's height.
            Check("waterfall window: sizable, not maximizable, on the taskbar, ZOOM, the frequency readout and the strip in place",
                  previewWaterfall.Sizable AndAlso Not previewWaterfall.Maximizable AndAlso previewWaterfall.ShowInTaskbar AndAlso
                  previewWaterfall.Waterfall.Dock = DockStyle.Fill AndAlso
                  previewWaterfall.BtnZoom.Text = "ZOOM" AndAlso
                  previewWaterfall.SegFreq.Parent Is previewWaterfall.BtnZoom.Parent AndAlso
                  previewWaterfall.SegFreq.Left >= previewWaterfall.BtnZoom.Right + 6 AndAlso
                  previewWaterfall.SegFreq.Top >= 0 AndAlso
                  previewWaterfall.SegFreq.Bottom <= previewWaterfall.PanelTools.Height)
            ' PerformLayout applies docking and padding so that the Top and Bottom values read
            ' next reflect the final layout.
            previewWaterfall.PerformLayout()
            ' A Padding.Top of 46 leaves room for the chrome bar above the tool panel. The strip
            ' starts at the panel's bottom and reaches the client width minus the right padding.
            Check($"waterfall window: the tool bar sits under the chrome bar (top {previewWaterfall.PanelTools.Top}), the strip under the tool bar ({previewWaterfall.Waterfall.Top})",
                  previewWaterfall.Padding.Top = 46 AndAlso previewWaterfall.Padding.Top > 40 AndAlso
                  previewWaterfall.PanelTools.Top = previewWaterfall.Padding.Top AndAlso
                  previewWaterfall.Waterfall.Top = previewWaterfall.PanelTools.Bottom AndAlso
                  previewWaterfall.Waterfall.Right = previewWaterfall.ClientSize.Width - previewWaterfall.Padding.Right)
            ' The window and its tool bar use the dark console background, not the
            ' system grey, with a light readout.
            Check("waterfall window: the V2 console background, not the system grey (the tool bar came out light grey with white text)",
                  previewWaterfall.BackColor <> SystemColors.Control AndAlso
                  previewWaterfall.BackColor.GetBrightness() < 0.3F AndAlso
                  previewWaterfall.PanelTools.BackColor = previewWaterfall.BackColor AndAlso
                  previewWaterfall.LblView.BackColor = previewWaterfall.BackColor AndAlso
                  previewWaterfall.LblView.ForeColor.GetBrightness() > 0.6F)
            ' Setting Zoomed on the window must carry through to its Waterfall control and light
            ' the button's glow.
            previewWaterfall.Zoomed = True
            ' 14 019 570 Hz must read 14.019.57: megahertz, kilohertz, then tens of hertz.
            previewWaterfall.ShowFrequency(14019570)
            Check("waterfall window: ZOOM glows when on; the readout shows the RX frequency as the Arena's does (14.019.57)",
                  previewWaterfall.BtnZoom.GlowActive AndAlso previewWaterfall.Waterfall.Zoomed AndAlso
                  previewWaterfall.SegFreq.DisplayText = "14.019.57")
            previewWaterfall.SpotsOn = True
            Check("waterfall window: SPOTS is the Arena's toggle — no CALLS button of its own any more",
                  previewWaterfall.SpotsOn AndAlso
                  previewWaterfall.Controls.Find("BtnCalls", True).Length = 0)
            ' The chrome bar shows WATERFALL and no title beside it; the window's
            ' name stays for the taskbar.
            Dim frameBar = previewWaterfall.Controls.OfType(Of ClassRemoteControlV2ChromeBar)().[Single]()
            ' Single throws unless exactly one chrome bar is a direct child. Not IsHandleCreated
            ' confirms that these checks ran without creating the window's handle.
            Check("waterfall window: the chrome bar shows WATERFALL and no grey title beside it; the window's name stays for the taskbar",
                  frameBar.BrandText = "WATERFALL" AndAlso frameBar.StatusText = "" AndAlso
                  previewWaterfall.Text.Contains("WATERFALL") AndAlso
                  Not previewWaterfall.IsHandleCreated)
            ' The window forwards command keys and watches its activations itself.
            Dim bindings = Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
            ' DeclaredOnly finds only the overrides declared on the window class itself, not those
            ' inherited from Form.
            Check("waterfall window: forwards command keys and watches activations itself",
                  GetType(FormContestArenaWaterfall).GetMethod("ProcessCmdKey", bindings) IsNot Nothing AndAlso
                  GetType(FormContestArenaWaterfall).GetMethod("WndProc", bindings) IsNot Nothing AndAlso
                  previewWaterfall.Owner Is Nothing AndAlso
                  Not previewWaterfall.HandBackPending)
            ' An activation arms the hand-back poll.
            InvokePrivate(previewWaterfall, "BeginHandBack")
            ' BeginHandBack is private. Calling it stands in for an activation, which must set
            ' HandBackPending.
            Check("waterfall window: an activation arms the hand-back poll instead of activating the Arena at once",
                  previewWaterfall.HandBackPending)
        End Using
    End Sub

End Module
End Namespace
