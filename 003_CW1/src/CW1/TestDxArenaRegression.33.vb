' Checks the band support end to end and reports every result through Check with a label and a
' boolean. It starts with the static band plan measured against a table of allocations, then the
' VFO, band, waterfall and station-count models on their own, then one engine session on 80 m, and
' last the form's controls driven through private members. The engine is stopped in a Finally, so
' the readout check that follows always sees a stopped engine. The GUI part saves the current
' SynchronizationContext and restores it afterwards, because creating a WinForms form can install
' its own context.
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    '======================================================================
    ' BANDS case: the real amateur bands, a per-band run plan, the station
    ' counts per band, and the form's BANDS layout. The session run stops
    ' the engine right after the checks.
    '======================================================================
    Private Async Function TestHfBandsAsync() As Task
        '--- 9.1 The nine bands and the per-band run plan.
        Dim r1 As New Dictionary(Of Integer, (Long, Long)) From {
            {160, (1810000L, 2000000L)}, {80, (3500000L, 3800000L)}, {40, (7000000L, 7200000L)},
            {30, (10100000L, 10150000L)}, {20, (14000000L, 14350000L)}, {17, (18068000L, 18168000L)},
            {15, (21000000L, 21450000L)}, {12, (24890000L, 24990000L)}, {10, (28000000L, 29700000L)}}
        ' Zip with Skip(1) pairs each band with the next one, so requiring EndHz below the next
        ' StartHz proves the segments ascend and never overlap, in AllMeters order.
        Dim bandList = ClassArenaBandPlan.Bands
        Check("band plan: nine bands, low to high, 160 " & ChrW(&H2026) & " 10 m",
               bandList.Select(Function(b) b.Meters).SequenceEqual(ClassArenaBandPlan.AllMeters) AndAlso
               bandList.Zip(bandList.Skip(1), Function(a, b) a.EndHz < b.StartHz).All(Function(x) x))
        ' Indexing r1 by meters throws if the plan holds a band missing from the table. The run
        ' window is RunStartHz minus RunKeepClearHz up to RunStartHz plus RunSpanHz. The DX window
        ' is SplitTxHz minus the minimum offset up to SplitTxHz plus the maximum offset.
        Check("band plan: every segment inside its R1 allocation, the run start and its kept-clear window inside, the DX side window inside",
               bandList.All(Function(b) r1(b.Meters).Item1 <= b.StartHz AndAlso b.EndHz <= r1(b.Meters).Item2 AndAlso
                                         b.StartHz <= b.RunStartHz AndAlso
                                         b.RunStartHz - ClassArenaBandPlan.RunKeepClearHz >= b.StartHz AndAlso
                                         b.RunStartHz + b.RunSpanHz <= b.EndHz AndAlso
                                         b.StartHz <= b.SplitTxHz - b.SplitMinOffsetHz AndAlso
                                         b.SplitTxHz + b.SplitMaxOffsetHz <= b.EndHz))
        ' Where keeps the plan's order, so the WARC list must come out exactly as 30, 17, 12.
        Check("band plan: WARC = 30, 17, 12 m; the contest set has none of them",
               bandList.Where(Function(b) b.IsWarc).Select(Function(b) b.Meters).SequenceEqual({30, 17, 12}) AndAlso
               ClassArenaBandPlan.ContestMeters.All(Function(m) Not ClassArenaBandPlan.ByMeters(m).IsWarc))
        Dim b20 = ClassArenaBandPlan.Band20
        ' 14.100 MHz lies inside the 20 m allocation but above the 14.060 segment end, so
        ' ForFrequency returning Nothing shows that lookup uses the segment, not the allocation.
        Check("band plan: 20 m is today's band — 14.000–14.060, run 14.025, DX side 14.030 up 3…18, starting up 5",
               b20.Meters = 20 AndAlso b20.StartHz = 14000000 AndAlso b20.EndHz = 14060000 AndAlso
               b20.RunStartHz = 14025000 AndAlso b20.SplitTxHz = 14030000 AndAlso
               b20.SplitMinOffsetHz = 3000 AndAlso b20.SplitMaxOffsetHz = 18000 AndAlso
               b20.SplitStartOffsetHz = 5000 AndAlso
               ClassArenaBandPlan.ForFrequency(14025000) Is b20 AndAlso ClassArenaBandPlan.ForFrequency(14100000) Is Nothing)

        '--- 9.2 The VFO walks each band's segment.
        Dim b160 = ClassArenaBandPlan.ByMeters(160), b80 = ClassArenaBandPlan.ByMeters(80)
        ' On 80 m the segment is 3.500 to 3.570. Requests above it clamp to the end, which the VFO
        ' accepts as a valid RxHz, and requests below clamp to the start.
        Dim vfo As New ClassArenaVfo(3525000, b80) With {.StepHz = 500}
        vfo.SetRx(3600000)
        Dim clamped = vfo.RxHz
        vfo.SetRx(3000000)
        ' Format writes MHz, then three kHz digits, then two digits of tens of hertz, so 28025000
        ' becomes 28.025.00.
        Check($"VFO on 80 m: clamps to 3.500–3.570 ({ClassArenaVfo.Format(clamped)}), formats 1.825.00 and 28.025.00",
               clamped = 3570000 AndAlso vfo.RxHz = 3500000 AndAlso vfo.Segment Is b80 AndAlso
               ClassArenaVfo.Format(1825000) = "1.825.00" AndAlso ClassArenaVfo.Format(28025000) = "28.025.00")
        ' With no segment passed, the band comes from the frequency: 7.012 MHz resolves to 40 m
        ' and 14.025 MHz to 20 m.
        Dim vfo2 As New ClassArenaVfo(7012000, Nothing)
        Check("VFO: a frequency picks its band, anything else is 20 m",
               vfo2.Segment Is ClassArenaBandPlan.ByMeters(40) AndAlso
               (New ClassArenaVfo(14025000, Nothing)).Segment Is b20)
        ' Turning on split places VFO B 2 kHz above TX on 160 m. A later SetRx 20 kHz up moves B,
        ' but only to the 6 kHz maximum offset.
        Dim vfo3 As New ClassArenaVfo(b160.SplitTxHz, b160)
        vfo3.Split = True
        Dim off160 = vfo3.VfoBHz - vfo3.TxHz
        vfo3.SetRx(vfo3.TxHz + 20000)
        Check($"VFO split on 160 m: B starts up {off160 / 1000:0.0} and stays within up 1…6 kHz",
               off160 = 2000 AndAlso vfo3.VfoBHz - vfo3.TxHz = 6000)
        ' ChangeBand must clear the CQ marker set by MarkCq, put A on the given frequency and
        ' return to Run mode.
        Dim vfo4 As New ClassArenaVfo(14025000, Nothing)
        vfo4.MarkCq()
        vfo4.ChangeBand(b80, 3530000)
        Check("VFO band change: A on the new band, the CQ marker gone, Run",
               vfo4.Segment Is b80 AndAlso vfo4.RxHz = 3530000 AndAlso vfo4.CqMarkerHz = 0L AndAlso
               vfo4.Mode = ArenaOperatingMode.Run)

        '--- 9.3 A band is one crowded room: 40 calls on 160 m, none on the
        '    run frequency.
        Dim band160 As New ClassArenaBand(New Random(41), b160) With {.KeepClearHz = b160.RunStartHz}
        ' Each station picks its spot after the earlier ones are added. The seeded Random(41)
        ' makes the 40 picks the same on every run, and KeepClearHz keeps them away from 1.825.
        For i = 1 To 40
            band160.Add(New ClassArenaBandStation(Persona($"G{i}ABC"), Nothing,
                                                  band160.PickFrequencyForNewStation(False)))
        Next
        ' Stations must sit below EndHz and more than 700 Hz from the run start.
        Check("160 m band: 40 stations inside 1.810–1.838, none within 700 Hz of 1.825.00",
               band160.Stations.All(Function(s) s.FrequencyHz >= 1810000 AndAlso s.FrequencyHz < b160.EndHz AndAlso
                                                Math.Abs(s.FrequencyHz - b160.RunStartHz) > 700))
        ' The handler counts StationRemoved events, so ChangeSegment must raise one for each of
        ' the 40 stations.
        Dim removed = 0
        AddHandler band160.StationRemoved, Sub() removed += 1
        ' After the move, KeepClearHz must be back to 0. FindFreeSpot(250, 0L).Value would throw
        ' if the empty 80 m band returned no spot.
        band160.ChangeSegment(b80)
        Check("band change: every station leaves the registry, the segment moves, nothing kept clear",
               removed = 40 AndAlso band160.Count = 0 AndAlso band160.Segment Is b80 AndAlso
               band160.KeepClearHz = 0 AndAlso band160.FindFreeSpot(250, 0L).Value >= b80.StartHz)

        '--- 9.4 The waterfall honours the active segment.
        Dim wf As New ClassArenaWaterfallModel()
        ' A new model is sized for 20 m: 60 kHz in 10 Hz cells with both ends counted gives 6001.
        ' On 160 m, 28 kHz gives 2801 cells, (1825000 − 1810000) / 10 puts 1.825 in cell 1500, and
        ' 3.6 MHz clamps to the last cell, 2800.
        Dim cells20 = wf.CellCount
        wf.SetSegment(b160.StartHz, b160.EndHz)
        Check($"waterfall model per band: 20 m {cells20} cells, 160 m {wf.CellCount}, 1.825.00 in cell 1500",
               cells20 = 6001 AndAlso wf.CellCount = 2801 AndAlso
               wf.CellOf(1825000) = 1500 AndAlso wf.CellOf(3600000) = 2800)

        '--- 9.5 The station-count table and the DX-side pile per band.
        Dim cqww = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww")
        Dim dxpedC = ClassContestDefinition.Dxpedition()
        ' Every call uses CROWD 3 and ACTIVITY 9. With BANDS off, BandPlanEntry is 20 m whatever
        ' BandMeters says, which is why cnt(False, 80, cqww) gives the 20 m figure of 48.
        Dim cnt = Function(bands As Boolean, meters As Integer, contest As ClassContestDefinition)
                      Dim a As New ContestArenaSessionConfig With {.BandsEnabled = bands, .BandMeters = meters, .Crowd = 3,
                                                                   .Activity = 9, .Contest = contest}
                      Return ClassContestArenaEngine.BandStationCount(a, a.BandPlanEntry)
                  End Function
        Check("CROWD 3: today's 48 on 20 m without BANDS (ACTIVITY 9 plays no part), 50 on 80 m for a QSO style, 22 on 160 m in CQ WW, 12 on 30 m in a pile-up",
               cnt(False, 80, cqww) = 48 AndAlso cnt(True, 80, Nothing) = 50 AndAlso
               cnt(True, 160, cqww) = 22 AndAlso cnt(True, 30, dxpedC) = 12)
        ' The preset must override the ticked BANDS and CROWD 9, so BandPlanEntry falls back to 20
        ' m.
        Dim cfg As New ContestArenaSessionConfig With {.Mode = ContestArenaMode.Competition,
                                                       .BandsEnabled = True, .BandMeters = 80, .Crowd = 9, .Contest = cqww}
        cfg.ApplyCompetitionPreset()
        Check("Competition: BANDS off, 20 m, CROWD 3",
               Not cfg.BandsEnabled AndAlso cfg.BandPlanEntry Is b20 AndAlso cfg.Crowd = 3)
        ' The pile is ACTIVITY callers per kHz of DX window. On 20 m, 18 − 3 = 15 kHz times 3 is
        ' 45. On 160 m, 6 − 1 = 5 kHz times 3 is 15. Passing Nothing counts as 20 m.
        Check("DX side pile per band: ACTIVITY 3 is 45 callers over 20 m's 15 kHz, 15 over 160 m's 5 kHz",
              ClassContestArenaEngine.SplitPileSizeFor(3, Nothing) = 45 AndAlso
              ClassContestArenaEngine.SplitPileSizeFor(3, b160) = 15)

        '--- 9.6 Contest styles carry their band allocation; the Style selector
        '    takes its bands from there.
        Dim arenaContests = ClassContestDefinition.ArenaBuiltIns()
        ' A style that is not found, or that has no Bands, yields an empty array.
        Dim stylesOf = Function(id As String) If(arenaContests.FirstOrDefault(Function(c) c.Id = id)?.Bands, New Integer() {})
        ' Pile-up styles are left out of the WARC check because they carry all nine bands.
        Check("styles: no contest has a WARC band, both pile-ups have all nine, 80m CC 80, DARC 10m 10, XMAS 80/40, VHF none, CQ WW the six",
               arenaContests.Where(Function(c) Not c.IsPileUp).All(
                   Function(c) c.Bands.All(Function(m) Not ClassArenaBandPlan.ByMeters(m).IsWarc)) AndAlso
               stylesOf("dxped").SequenceEqual(ClassArenaBandPlan.AllMeters) AndAlso
               stylesOf("dxpeddx").SequenceEqual(ClassArenaBandPlan.AllMeters) AndAlso
               stylesOf("rsgb80cc").SequenceEqual({80}) AndAlso stylesOf("darc10m").SequenceEqual({10}) AndAlso
               stylesOf("xmaseaster").SequenceEqual({80, 40}) AndAlso stylesOf("marconi").Length = 0 AndAlso
               stylesOf("cqww").SequenceEqual(ClassArenaBandPlan.ContestMeters))
        ' Step −1 moves toward longer wavelengths (20 to 30) and +1 toward shorter (20 to 17). The
        ' contest list skips the WARC bands, and 160 and 10 stay put at the ends.
        Check("Alt+F1/F2: 20 → 30 / 17 with every band, 20 → 15 in a contest (no WARC), the ends stay",
               ClassArenaBandPlan.StepBand(20, -1, ClassArenaBandPlan.AllMeters) = 30 AndAlso
               ClassArenaBandPlan.StepBand(20, 1, ClassArenaBandPlan.AllMeters) = 17 AndAlso
               ClassArenaBandPlan.StepBand(20, 1, ClassArenaBandPlan.ContestMeters) = 15 AndAlso
               ClassArenaBandPlan.StepBand(20, -1, ClassArenaBandPlan.ContestMeters) = 40 AndAlso
               ClassArenaBandPlan.StepBand(160, -1, ClassArenaBandPlan.AllMeters) = 160 AndAlso
               ClassArenaBandPlan.StepBand(10, 1, ClassArenaBandPlan.AllMeters) = 10)

        '--- 9.7 The run: the readout is on 80 m while the pick waits — the
        '    VFO starts there, the crowd fills the new segment, 3.525 is kept clear.
        Dim eng As New ClassContestArenaEngine(New ControlledRouter())
        ' VfoStartHz asks for 14.025, but the band armed through NextBand must win.
        Dim s0 As New ContestArenaSessionConfig With {
            .Contest = cqww, .Style = QsoStyleDefinition.FromContest(cqww), .MyCall = "RENREDEX", .Wpm = 28,
            .ToneHz = 600, .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0, .HeadlessAudio = True,
            .NoiseEnabled = False, .BandEnabled = True, .BandsEnabled = True, .BandMeters = 80,
            .Crowd = 2, .Activity = 3, .VfoStartHz = 14025000}
        ' Arming NextBand before START already moves the readout to 80 m's run start, which is
        ' captured here.
        eng.NextBand = b80
        Dim readoutHz = eng.VfoHz
        Try
            eng.StartSession(s0)
            ' The expected count comes from ExpectedBandCount for this config and segment, so it
            ' stays in line with the engine's own table.
            Dim band = eng.Band.Stations
            Check($"80 m run: the readout was on 3.525.00 before START; the VFO starts there, {band.Count} stations (CROWD 2) inside 3.500–3.570, 3.525 kept clear",
                   readoutHz = 3525000 AndAlso eng.Vfo.Segment Is b80 AndAlso eng.Vfo.RxHz = 3525000 AndAlso
                   eng.CurrentBandPlan Is b80 AndAlso
                   band.Count = ExpectedBandCount(eng, s0, b80) AndAlso
                   band.All(Function(s) s.FrequencyHz >= b80.StartHz AndAlso s.FrequencyHz < b80.EndHz) AndAlso
                   band.All(Function(s) Math.Abs(s.FrequencyHz - 3525000) > 700))
            ' During the session the VFO is bound to the 80 m segment, so 14.025 clamps to 3.570.
            eng.VfoHz = 14025000
            Check("80 m run: the VFO cannot leave the band", eng.VfoHz = 3570000)
        Finally
            ' Stopping in Finally makes sure the engine halts even when a check inside throws.
            eng.StopSession()
        End Try
        ' Stopping returns the readout to the run start and keeps 80 m as the current plan.
        Check("after the run the readout returns to 80 m's run start",
               eng.VfoHz = 3525000 AndAlso eng.CurrentBandPlan Is b80)

        '===== GUI asserts: the approved layout =====
        Dim oldContext = SynchronizationContext.Current
        Try
        Using form As New FormContestArena()
            ' Reading Handle creates the control's window handle so the combo and the handlers
            ' that follow act on a live control.
            Dim dummy = form.CmbStyle.Handle ' force the control's handle
            InvokePrivate(form, "PopulateCombos")
            Dim styles = GetField(Of List(Of QsoStyleDefinition))(form, "_styles")
            ' Setting SelectedIndex fires the style change that rebuilds the band keys and layout.
            form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "cqww")
            form.ChkWaterfall.Checked = False
            form.ChkVfo.Checked = False
            ' Snapshot with the VFO off: CROWD hidden, BANDS disabled, band row hidden, plus
            ' STATIONS' left edge for later comparison.
            Dim crowdNoVfo = (IntendedVisible(form.NudCrowd), form.ChkBands.Enabled,
                              IntendedVisible(form.PanelBands), form.NudVoices.Left)
            form.ChkVfo.Checked = True
            form.ChkBands.Checked = False
            Dim bandsRowOnly = (IntendedVisible(form.NudCrowd), IntendedVisible(form.ChkBands) AndAlso form.ChkBands.Enabled,
                                IntendedVisible(form.PanelBands), form.NudVoices.Left)
            ' Showing CROWD must push STATIONS right by exactly the gap between the CROWD and
            ' ACTIVITY controls, which is one slot.
            Check($"form: CROWD shows with the VFO (STATIONS moves from {crowdNoVfo.Item4} to {bandsRowOnly.Item4}); BANDS beside it, its row only when ticked",
                  Not crowdNoVfo.Item1 AndAlso Not crowdNoVfo.Item2 AndAlso Not crowdNoVfo.Item3 AndAlso
                  bandsRowOnly.Item1 AndAlso bandsRowOnly.Item2 AndAlso Not bandsRowOnly.Item3 AndAlso
                  bandsRowOnly.Item4 - crowdNoVfo.Item4 = form.NudCrowd.Left - form.NudActivity.Left AndAlso
                  form.LblBand.Text = "FEEL")
            ' CQ WW on 20 m: the contest's allocation as keys, the live one lit.
            form.ChkBands.Checked = True
            ' Scans all nine meters and keeps those whose key is visible. The result must equal
            ' the contest set in order.
            Dim cqwwKeys = {160, 80, 40, 30, 20, 17, 15, 12, 10}.Where(Function(m) IntendedVisible(form.BtnBand(m))).ToList()
            Check($"form: CQ WW shows the six contest keys ({String.Join(" ", cqwwKeys)}), 20 m lit",
                  IntendedVisible(form.PanelBands) AndAlso cqwwKeys.SequenceEqual(ClassArenaBandPlan.ContestMeters) AndAlso
                  form.BtnBand20.GlowActive)
            ' Band keys arm the next run — Alt+F1/F2 step the same selection.
            InvokePrivate(form, "BtnBand_Click", form.BtnBand80, EventArgs.Empty)
            ' Glow and readout are captured right after the click, because StepBandKey changes
            ' both.
            Dim band80 = (form.BtnBand80.GlowActive AndAlso Not form.BtnBand20.GlowActive, form.SegVfo.DisplayText)
            ' Within CQ WW's contest bands, stepping up from 80 lands on 40 and the readout shows
            ' 7.025.00.
            InvokePrivateResult(form, "StepBandKey", 1) ' 80 → 40
            Check($"form: the 80 key puts the next run on 3.525.00 ({band80.Item2}); Alt+F2 steps up to 40 m",
                  band80.Item1 AndAlso band80.Item2 = "3.525.00" AndAlso
                  form.BtnBand40.GlowActive AndAlso form.SegVfo.DisplayText = "7.025.00")
            ' DARC 10m: one band, one key, picking a style jumps the band.
            form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "darc10m")
            Check("form: DARC 10m shows only the 10 key and puts the run on 10 m",
                  IntendedVisible(form.BtnBand10) AndAlso Not IntendedVisible(form.BtnBand20) AndAlso
                  form.BtnBand10.GlowActive AndAlso form.SegVfo.DisplayText = "28.025.00")
            ' With a single-band style, stepping has nowhere to go and 10 m stays lit.
            InvokePrivateResult(form, "StepBandKey", 1) ' nowhere to go
            Check("form: DARC 10m's 10 key is its only band", form.BtnBand10.GlowActive)
            ' Back to CQ WW and click a band key there; BANDS off is 20 m again.
            form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "cqww")
            ' SelectBand takes the meters and a source label. Here it is called directly instead
            ' of through a click.
            InvokePrivate(form, "SelectBand", 40, "test")
            Check("form: back in CQ WW a band key picks 40 m", form.BtnBand40.GlowActive)
            ' Unticking BANDS hides the row and returns the readout to 20 m's run start.
            form.ChkBands.Checked = False
            Check("form: BANDS off is 20 m again",
                  form.SegVfo.DisplayText = "14.025.00" AndAlso Not IntendedVisible(form.PanelBands))
            ' The split pile-up: the DX side keeps WATERFALL and SPOTS with the
            ' drawer closed, the TX VFO joins the RX in the VFO row.
            form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "dxpeddx")
            ' The station drawer is closed here, yet WATERFALL, SPOTS and the TX VFO must stay
            ' visible for the split pile-up.
            Check($"form: the split pile-up keeps WATERFALL and SPOTS with the drawer closed (waterfall {IntendedVisible(form.ChkWaterfall)}, spots {IntendedVisible(form.ChkSpots)}), RX and TX in the VFO row",
                  Not form.PanelStation.Visible AndAlso
                  IntendedVisible(form.ChkWaterfall) AndAlso IntendedVisible(form.ChkSpots) AndAlso
                  IntendedVisible(form.PanelVfo) AndAlso IntendedVisible(form.SegVfoTx))
        End Using
        Finally
            ' Restoring the saved context keeps the form's context from leaking into later tests.
            SynchronizationContext.SetSynchronizationContext(oldContext)
        End Try
        ' Everything above runs synchronously, so the returned task is already complete when the
        ' function ends.
        Await Task.CompletedTask
    End Function

End Module
End Namespace
