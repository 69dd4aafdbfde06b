Imports System.Net
Imports System.Net.Sockets

Namespace CW1
Partial Module TestDxArenaRegression

    Private Sub TestHostSimulatorBands()
        ' === Host simulator's rig: a band plan across the nine bands; between the bands the dial
        '     stops at the nearest band edge. ===
        Dim Band160 = ClassArenaBandPlan.ByMeters(160)
        Dim Band80 = ClassArenaBandPlan.ByMeters(80)
        Dim b40 = ClassArenaBandPlan.ByMeters(40)
        Dim b30 = ClassArenaBandPlan.ByMeters(30)
        Dim Band202 = ClassArenaBandPlan.Band20
        Dim Band10 = ClassArenaBandPlan.ByMeters(10)

        Dim coverage = ClassSimIcomRig.Coverage
        Check("host sim rig: it tunes the band plan's nine bands, each from its CW segment's bottom edge to the R1 allocation's top (20 m 14.000–14.350 as before)",
              coverage.Length = 9 AndAlso coverage.Select(Function(c) c.Item1).SequenceEqual(ClassArenaBandPlan.Bands) AndAlso
              coverage.All(Function(c) c.Item2 = c.Item1.StartHz AndAlso c.Item3 >= c.Item1.EndHz) AndAlso
              coverage.Single(Function(c) c.Item1 Is Band202).Item3 = 14350000L AndAlso coverage.Single(Function(c) c.Item1 Is Band10).Item3 = 29700000L)
        ' 3.650 is still 80 m because coverage runs to the allocation's top, not the CW segment's.
        ' Frequencies between bands have no band.
        Check("host sim rig: the dial's band — 1.825 160 m, 3.650 80 m (outside its segment), 10.150 30 m, 29.000 10 m; 15.000 and 5.000 MHz none",
              ClassSimIcomRig.BandAt(1825000L) Is Band160 AndAlso
              ClassSimIcomRig.BandAt(3650000L) Is Band80 AndAlso
              ClassSimIcomRig.BandAt(10150000L) Is b30 AndAlso
              ClassSimIcomRig.BandAt(29000000L) Is Band10 AndAlso
              ClassSimIcomRig.BandAt(15000000L) Is Nothing AndAlso
              ClassSimIcomRig.BandAt(5000000L) Is Nothing)
        Check("host sim rig: between the bands the dial stops at the nearest band edge (15.000 → 14.350, 2.500 → 2.000, 50.100 → 29.700, 1.000 → 1.810); inside a band it stays",
              ClassSimIcomRig.ClampToBands(15000000L) = 14350000L AndAlso
              ClassSimIcomRig.ClampToBands(2500000L) = 2000000L AndAlso
              ClassSimIcomRig.ClampToBands(50100000L) = 29700000L AndAlso
              ClassSimIcomRig.ClampToBands(1000000L) = 1810000L AndAlso
              ClassSimIcomRig.ClampToBands(7100000L) = 7100000L)
        ' Edge n starts n × 25 kHz above the band bottom. For example, 20 m edge 3 is 14.000 +
        ' 0.075 = 14.075.
        Check("host sim rig: four 25 kHz Fixed edges from the band's bottom edge (160 m 1.810–1.835 first, 20 m 14.075–14.100 last, an edge past the fourth is the fourth)",
              ClassSimIcomRig.FixedEdge(Band160, 0).Equals((1810000L, 1835000L)) AndAlso
              ClassSimIcomRig.FixedEdge(Band202, 3).Equals((14075000L, 14100000L)) AndAlso
              ClassSimIcomRig.FixedEdge(Band202, 9).Equals((14075000L, 14100000L)) AndAlso
              ClassSimIcomRig.FixedEdge(b40, 1).Equals((7025000L, 7050000L)))
        ' A dial's view index is its distance above the band bottom in 25 kHz steps, capped at 3.
        ' For example, 14.200 is 8 steps up and gives 3, and 1.837 is 27 kHz up and gives 1. On 30
        ' m the index stops at 1.
        Check("host sim rig: the view is the dial's edge — 14.024.99 the first, 14.025 the second, 14.200 the last, 1.837 the second, 30 m never one above 10.150",
              ClassSimIcomRig.DemoSegmentIndex(14024990L) = 0 AndAlso
              ClassSimIcomRig.DemoSegmentIndex(14025000L) = 1 AndAlso
              ClassSimIcomRig.DemoSegmentIndex(14200000L) = 3 AndAlso
              ClassSimIcomRig.DemoSegmentIndex(1837000L) = 1 AndAlso
              ClassSimIcomRig.DemoSegmentIndex(10149000L) = 1 AndAlso
              ClassSimIcomRig.DemoSegmentIndex(10150000L) = 1 AndAlso
              ClassSimIcomRig.DemoSegmentIndex(15000000L) = 3)

        Dim scope As New ClassSimScopeRenderer()
        Dim nowUtc = DateTime.UtcNow
        ' A frame is 711 bytes: a 21-byte header, then 689 cells of one line, then one trailing
        ' byte. The cells are taken as plain integers so their heights can be compared.
        Dim linesOf = Function(frame As Byte()) frame.Skip(21).Take(689).Select(Function(b) CInt(b)).ToArray()
        ' 36.33720930232558 Hz is one cell of a 25 kHz view spread over 689 cells (25000 / 688). A
        ' caller at 1.825.50 in the 1.810 view sits 15500 Hz up, so it lands on cell 427. CInt
        ' rounds to the nearest cell, not down.
        Dim cellAtHz = Function(hz As Long, lowerHz As Long) CInt((hz - lowerHz) / 36.33720930232558)
        Dim peakIndex = Function(pts As Integer())
                            ' IndexOf returns the first position of the maximum, so when cells tie
                            ' the lowest one counts as the peak.
                            Return Array.IndexOf(pts, pts.Max())
                        End Function
        ' The fixed seed 5 makes the band's random content repeat from run to run. The 20 m render
        ' below uses the same seed.
        Dim bandScope As New ClassArenaBand(New Random(5), Band160)
        Dim home160 = ClassSimIcomRig.FixedEdge(Band160, 0)
        ' The second 160 m view (1.835–1.860), the one the caller at 1.837.50 is rendered into.
        Dim ViewEdge = ClassSimIcomRig.FixedEdge(Band160, 1)
        ' On 160 m the row is the segment's 2801 cells, not the rig's 6001 band-wide ones, and a
        ' caller at 1.825.50 peaks at its point.
        Dim frame160 = scope.Render(bandScope, {(1825500L, 0.8)}, True, nowUtc, 1,
                                    home160.Item1, home160.Item2)
        Dim audioOn160 = linesOf(frame160)
        ' RowCells describes the most recent Render. It has to be read right after the 160 m
        ' render, before the next one replaces it.
        Dim cellsOn160 = scope.RowCells
        Dim frameInView = scope.Render(bandScope, {(1837500L, 0.8)}, True, nowUtc, 1,
                                       ViewEdge.Item1, ViewEdge.Item2)
        Dim ViewCells = linesOf(frameInView)
        ' These are the cells of the 1.835–1.860 view whose frequency lies above 160 m's segment
        ' top. They carry no caller, so only the floor's speckle may appear there.
        Dim outOfSegment = Enumerable.Range(0, 689).Where(
            Function(i) ViewEdge.Item1 + i * 36.33720930232558 > Band160.EndHz).ToList()
        Check($"host sim scope: on 160 m the row is the segment's {cellsOn160} cells, a caller at 1.825.50 peaks at its point ({peakIndex(audioOn160)} for {cellAtHz(1825500L, home160.Item1)}), the frame carries 1.810–1.835",
              (scope.Segment Is Band160) AndAlso cellsOn160 = 2801 AndAlso frame160.Length = 711 AndAlso
              ClassSimIcomRig.Bcd5ToFreq(frame160, 10) = 1810000L AndAlso
              ClassSimIcomRig.Bcd5ToFreq(frame160, 15) = 1835000L AndAlso
              Math.Abs(peakIndex(audioOn160) - cellAtHz(1825500L, home160.Item1)) <= 2 AndAlso
              audioOn160.Max() > 100)
        ' In the same 1.835–1.860 view the caller peaks at its point, and above the segment's top
        ' only the floor's speckle (5) remains.
        Check($"host sim scope: in the 1.835–1.860 view the caller at 1.837.50 peaks at its point ({peakIndex(ViewCells)}), above the segment's top only the floor's speckle (max {outOfSegment.Max(Function(i) ViewCells(i))})",
              Math.Abs(peakIndex(ViewCells) - cellAtHz(1837500L, ViewEdge.Item1)) <= 2 AndAlso
              outOfSegment.Count > 500 AndAlso
              outOfSegment.All(Function(i) ViewCells(i) <= 5))

        ' Back on 20 m the row is the rig's 6001 band-wide cells again, and without a session the
        ' view is floor only.
        Dim b20View = ClassSimIcomRig.FixedEdge(Band202, 1)
        Dim audio20 = linesOf(scope.Render(New ClassArenaBand(New Random(5), Band202), {(14031000L, 0.8)}, True, nowUtc, 1,
                                           b20View.Item1, b20View.Item2))
        ' This read must come before the floor-only render below. That render would overwrite the
        ' row count.
        Dim cellsOn20 = scope.RowCells
        Dim audioFloor = linesOf(scope.Render(Nothing, Nothing, True, nowUtc, 1,
                                              b20View.Item1, b20View.Item2))
        Check($"host sim scope: back on 20 m the row is 6001 cells again ({cellsOn20}) and 14.031 peaks at its point ({peakIndex(audio20)}); without a session the view is floor only",
              (scope.Segment Is Band202) AndAlso cellsOn20 = 6001 AndAlso
              Math.Abs(peakIndex(audio20) - cellAtHz(14031000L, b20View.Item1)) <= 2 AndAlso
              audioFloor.All(Function(v) v < 20))

        ' The session band: a dial the visitor tuned wins; without one the rig at home starts on
        ' the busiest band, else on 20 m; a WARC dial goes to the busiest band or 20 m, while
        ' Pile-Up keeps 30 m.
        Dim cqwwDelta = Enumerable.Single(ClassContestDefinition.BuiltIns(),
                                          Function(c) c.Id = "cqww").Bands
        Dim pileUpDelta = ClassContestDefinition.Dxpedition().Bands
        ' The last argument names the busiest band in meters, or Nothing when there is none. A
        ' tuned dial outranks it.
        Check("host sim session band: a dial the visitor tuned wins (7.012 → 40 m, also over a busier 80 m; 3.650 → 80 m outside the segment)",
              ClassSimHostController.SessionBandFor(7012000L, False, cqwwDelta, Nothing) Is b40 AndAlso
              ClassSimHostController.SessionBandFor(7012000L, False, cqwwDelta, 80) Is b40 AndAlso
              ClassSimHostController.SessionBandFor(3650000L, False, cqwwDelta, 20) Is Band80)
        Check("host sim session band: the rig at home starts on the busiest band (80 m), without a location on the home band (20 m)",
              ClassSimHostController.SessionBandFor(14025000L, True, cqwwDelta, 80) Is Band80 AndAlso
              ClassSimHostController.SessionBandFor(14025000L, True, cqwwDelta, Nothing) Is Band202)
        Check("host sim session band: a WARC dial in CQ WW goes to the busiest band (40 m) or 20 m; Pile-Up 5NN keeps 30 m",
              ClassSimHostController.SessionBandFor(10115000L, False, cqwwDelta, 40) Is b40 AndAlso
              ClassSimHostController.SessionBandFor(10115000L, False, cqwwDelta, Nothing) Is Band202 AndAlso
              ClassSimHostController.SessionBandFor(10115000L, False, pileUpDelta, 40) Is b30)
        ' The session's start frequency: the preset's 14.025 is 20 m's own run start, so the
        ' rig's band gets its start; a tuned 14.031 stays, another band takes its own run start.
        Check("host sim session start: the preset's 14.025 on 20 m (a tuned 14.031 too), another band's own run start (7.025)",
              ClassSimHostController.SessionStartHzFor(Band202, 14025000L) = 14025000L AndAlso
              ClassSimHostController.SessionStartHzFor(Band202, 14031000L) = 14031000L AndAlso
              ClassSimHostController.SessionStartHzFor(b40, 14025000L) = 7025000L)
        ' Normalize keeps a start frequency only when it sits on a band's segment; off the bands
        ' or outside a segment it falls back to 14.025.
        Dim tunedNormalized As New SimHostSettings With {.StartHz = 7012000L}
        Dim offBandNormalized As New SimHostSettings With {.StartHz = 15000000L}
        Dim outOfSegmentNormalized As New SimHostSettings With {.StartHz = 3650000L}
        ' Normalize rewrites StartHz in place, so each instance is checked after its own call.
        tunedNormalized.Normalize()
        offBandNormalized.Normalize()
        outOfSegmentNormalized.Normalize()
        Check("host sim settings: a start frequency on any band's segment is kept (7.012), off the bands or outside a segment it is 14.025 again",
              tunedNormalized.StartHz = 7012000L AndAlso offBandNormalized.StartHz = 14025000L AndAlso
              outOfSegmentNormalized.StartHz = 14025000L AndAlso
              New SimHostSettings().StartHz = 14025000L)

        '=== Host simulator's session QSY — the rig's dial moves the session: it starts on the
        '   dial's band, a QSY to another contest band is a band change, outside the CW segment or
        '   off the contest's bands the voices go quiet; VFO B keeps its own mode and frequency,
        '   and rigctld runs with `--vfo`. ===
        Dim st As New SimHostSettings With {.Activity = 2, .MaxVoices = 2,
                                            .NoiseEnabled = False, .QrnEnabled = False,
                                            .QrmEnabled = False, .QsbEnabled = False,
                                            .LidsEnabled = False}
        Dim ports = FreeLoopbackPorts(2)
        Dim ctrl As New ClassSimHostController(st) With {.SunSetting = ClassArenaSolarService.SunSetting.Mid}
        ' The private fields are reached by name through reflection. Renaming _rig, _engine or
        ' _rigAtHome breaks this test only when it runs, not when it compiles.
        Dim rig = GetField(Of ClassSimIcomRig)(ctrl, "_rig")
        Dim SessionEngine = GetField(Of ClassContestArenaEngine)(ctrl, "_engine")
        Dim peer As New TcpClient()
        Try
            rig.Start(ports(0), ports(1))
            peer.Connect(IPAddress.Loopback, ports(0))
            Dim Stream2 = peer.GetStream()
            Stream2.ReadTimeout = 10000
            Dim qsy = Function(hz As Long)
                          ' This is a CI-V frame: FE FE preamble, addresses A4 and E0, command 05
                          ' (set frequency), five BCD frequency bytes, and FD as the terminator.
                          Dim request = New Byte() {&HFE, &HFE, &HA4, &HE0, &H5}.Concat(ClassSimIcomRig.FreqToBcd5(hz)).Concat(New Byte() {&HFD}).ToArray()
                          Stream2.Write(request, 0, request.Length)
                          Dim reply As New List(Of Byte)()
                          Do
                              Dim value = Stream2.ReadByte()
                              ' The reply ends at FD, or at -1 when the stream closes. Without the
                              ' 10 s ReadTimeout a missing reply would block here for good instead
                              ' of failing with an exception.
                              If value < 0 OrElse value = &HFD Then Exit Do
                              reply.Add(CByte(value))
                          Loop
                          ' Four bytes of preamble and addresses are dropped. The QSY counts as
                          ' accepted only when the rest is exactly FB.
                          Return reply.Skip(4).SequenceEqual(New Byte() {&HFB})
                      End Function
            Dim muted = Function() SessionEngine.CqMuted
            '=== the session starts on the band of the dial's frequency (not the contest's start
            '    band) and the engine carries the rig (the VFO is the dial's) — the voices play. ===
            Dim tunedBefore = qsy(7012000L)
            ctrl.OnPeerConnected()
            ctrl.OnPeerIdentity("DL9ZZX")
            Check($"host sim session: tuned to 7.012 before the operator arrived, the session starts there on 40 m with BANDS ({SessionEngine.CurrentBandPlan.Label} {ClassArenaVfo.Format(SessionEngine.VfoHz)})",
                  tunedBefore AndAlso SessionEngine.IsRunning AndAlso SessionEngine.BandsActive AndAlso
                  SessionEngine.CurrentBandPlan Is b40 AndAlso SessionEngine.VfoHz = 7012000L AndAlso
                  rig.FrequencyHz = 7012000L AndAlso Not muted())
            '=== the band change refreshes the heard stations; the QSY follows the rig's band and
            '    the voices play on 80 m too. ===
            Dim on80 = qsy(3531000L)
            ' The station list is taken right after the band change, so every station must already
            ' belong to 80 m.
            Dim stations80 = SessionEngine.Band.Stations
            Check($"host sim QSY: 3.531 on the rig is the band change to 80 m, the VFO on the dial, {stations80.Count} stations all on 80 m",
                  on80 AndAlso SessionEngine.CurrentBandPlan Is Band80 AndAlso
                  SessionEngine.Band.Segment Is Band80 AndAlso SessionEngine.VfoHz = 3531000L AndAlso
                  stations80.All(Function(s) s.Band Is Band80) AndAlso Not muted())
            Dim outside80 = qsy(3650000L)
            Check($"host sim QSY: 3.650 is 80 m outside the CW segment — the voices muted, the engine at the segment edge ({ClassArenaVfo.Format(SessionEngine.VfoHz)})",
                  outside80 AndAlso SessionEngine.CurrentBandPlan Is Band80 AndAlso muted() AndAlso
                  SessionEngine.VfoHz = Band80.EndHz)
            Dim onWarc = qsy(10115000L)
            ' A frequency that is not a band of the contest leaves the session on its previous
            ' band. Only the rig follows the dial.
            Check("host sim QSY: 10.115 is no CQ WW band — the band stays on 80 m, the voices muted, the rig on 10.115",
                  onWarc AndAlso SessionEngine.CurrentBandPlan Is Band80 AndAlso muted() AndAlso
                  rig.FrequencyHz = 10115000L)
            '=== back on 20 m is a band change as well — the voices play, and the scope view
            '    follows the dial: 30 m before, 20 m's view after. ===
            Dim audibleView = rig.GetScopeView()
            Dim back20 = qsy(14025000L)
            Dim view20 = rig.GetScopeView()
            Check($"host sim QSY: back on 14.025 the band is 20 m with its voices; the scope view followed the dial (30 m {ClassArenaVfo.Format(audibleView.Item2)}, 20 m {ClassArenaVfo.Format(view20.Item2)}–{ClassArenaVfo.Format(view20.Item3)})",
                  back20 AndAlso SessionEngine.CurrentBandPlan Is Band202 AndAlso SessionEngine.VfoHz = 14025000L AndAlso
                  Not muted() AndAlso audibleView.Item2 = 10100000L AndAlso
                  view20.Item1 = 1 AndAlso view20.Item2 = 14025000 AndAlso
                  view20.Item3 = 14050000)
            '=== an operator leaving takes the session down and the rig home (the 20 m start); an
            '    operator arriving at the home start gets the busiest band, and the rig follows
            '    the engine. ===
            ctrl.OnPeerGone("peer left (test)")
            ' Leaving sets _rigAtHome. The next arrival then picks the busiest band instead of
            ' keeping the dial's band.
            Check("host sim: a visitor who leaves ends the session and sends the rig home (14.025)",
                  Not SessionEngine.IsRunning AndAlso rig.FrequencyHz = st.StartHz AndAlso
                  GetField(Of Boolean)(ctrl, "_rigAtHome"))
            ctrl.OnPeerConnected()
            ctrl.OnPeerIdentity("DL9ZZX")
            ' The busiest band depends on the moment the test runs. So the check only asks for a
            ' CQ WW band with the rig tuned to the engine's VFO.
            Dim homeBand = SessionEngine.CurrentBandPlan
            Check($"host sim session from home: the busiest CQ WW band for DL9ZZX now ({homeBand.Label}), the rig followed the engine ({ClassArenaVfo.Format(rig.FrequencyHz)})",
                  SessionEngine.IsRunning AndAlso cqwwDelta.Contains(homeBand.Meters) AndAlso
                  rig.FrequencyHz = SessionEngine.VfoHz AndAlso
                  ClassSimIcomRig.BandAt(rig.FrequencyHz) Is homeBand AndAlso
                  Not muted())
            '=== VFO B: a 26 01 sets its own mode (and filter) while VFO A keeps its own, a 25 01
            '    writes its own frequency, each can be read back, the dial stays VFO A's, and
            '    rigctld runs with `--vfo`. ===
            Dim writeBatch = Function(payload As Byte())
                                 Dim request = New Byte() {&HFE, &HFE, &HA4, &HE0}.Concat(payload).Concat(New Byte() {&HFD}).ToArray()
                                 Stream2.Write(request, 0, request.Length)
                                 Dim reply As New List(Of Byte)()
                                 Do
                                     Dim value = Stream2.ReadByte()
                                     If value < 0 OrElse value = &HFD Then Exit Do
                                     reply.Add(CByte(value))
                                 Loop
                                 ' The FD terminator is never stored. So a read-back returns the
                                 ' echoed command bytes followed by their data.
                                 Return reply.Skip(4).ToArray()
                             End Function
            ' Command 26 takes the VFO selector (00 A, 01 B), then the mode, the data flag and the
            ' filter. Mode 03 is CW and mode 01 is USB.
            Dim modeA = writeBatch(New Byte() {&H26, &H0, &H3, &H0, &H1})
            Dim modeB = writeBatch(New Byte() {&H26, &H1, &H1, &H0, &H2})
            ' Sending 26 with only the selector reads that VFO's state back. It must equal what
            ' was written for that VFO alone, so writing B must not have touched A.
            Dim stateA = writeBatch(New Byte() {&H26, &H0})
            Dim stateB = writeBatch(New Byte() {&H26, &H1})
            ' VFO B is set 5 kHz above the engine's VFO. This lets the check tell that the dial
            ' stayed on VFO A.
            Dim freqBCommand = writeBatch(New Byte() {&H25, &H1}.
                Concat(ClassSimIcomRig.FreqToBcd5(SessionEngine.VfoHz + 5000L)).ToArray())
            ' The read-back is 25 01 followed by five BCD bytes, which is 7 bytes in all. That is
            ' why the frequency is decoded from offset 2.
            Dim freqBState = writeBatch(New Byte() {&H25, &H1})
            Check($"host sim VFO B: 26 01 keeps its own mode (USB, filter 2) while VFO A stays CW, 25 01 its own frequency; rigctld runs with --vfo ({ctrl.BuildProfile().RigctldCommandLine})",
                  modeA.SequenceEqual(New Byte() {&HFB}) AndAlso
                  modeB.SequenceEqual(New Byte() {&HFB}) AndAlso
                  stateA.SequenceEqual(New Byte() {&H26, &H0, &H3, &H0, &H1}) AndAlso
                  stateB.SequenceEqual(New Byte() {&H26, &H1, &H1, &H0, &H2}) AndAlso
                  freqBCommand.SequenceEqual(New Byte() {&HFB}) AndAlso
                  freqBState.Length = 7 AndAlso
                  ClassSimIcomRig.Bcd5ToFreq(freqBState, 2) = SessionEngine.VfoHz + 5000L AndAlso
                  rig.FrequencyHz = SessionEngine.VfoHz AndAlso
                  ctrl.BuildProfile().RigctldCommandLine.EndsWith(" --vfo", StringComparison.Ordinal))
            ctrl.OnPeerGone("peer left (test)")
        Finally
            ' A failing Close is swallowed so the engine stop and Dispose still run.
            Try
                peer.Close()
            Catch
            End Try
            ' StopSession is called only when a check left the session running. The normal path
            ' ended it through OnPeerGone.
            If SessionEngine.IsRunning Then SessionEngine.StopSession()
            ctrl.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Every listener binds port 0 and starts before any port is read, so the OS hands out distinct
    ''' free loopback ports. They are stopped again before returning so the rig can bind those same
    ''' numbers.
    ''' </summary>
    Private Function FreeLoopbackPorts(ByVal count As Integer) As Integer()
        Dim listeners = Enumerable.Range(0, count).Select(Function(i) New TcpListener(IPAddress.Loopback, 0)).ToList()
        listeners.ForEach(Sub(l) l.Start())
        Dim result = listeners.Select(Function(l) DirectCast(l.LocalEndpoint, IPEndPoint).Port).ToArray()
        listeners.ForEach(Sub(l) l.Stop())
        Return result
    End Function

End Module
End Namespace
