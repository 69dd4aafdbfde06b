' Runs self-tests of the waterfall scope modes and returns a text report with one PASS or FAIL
' line per check and a count line at the top. Test sweeps are built as scope command frames in two
' framings: a header frame plus fourteen point frames (USB), or one frame carrying the header and
' all points (LAN). Each sweep is fed to a fresh ClassIcomWaterfallSource or to a
' ClassIcomScopeAdapter. The dropdown and overlay parts drive a real FormWaterfall through
' reflection: they invoke its private tick, handlers and draw methods and read its private fields
' by name. The adapter's outbound callback is recorded to check which mode and edge commands the
' form sends.
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace CW1

''' <summary>
''' Self-tests for the waterfall's scope modes: decoding scope sweeps in every mode
''' (USB and LAN framing), the mode and edge dropdowns of FormWaterfall, and the
''' overlays drawn for each mode.
''' </summary>
Public Module TestWaterfallScopeModes

    ''' <summary>
    ''' Address given to BuildCommand, to the waterfall source and to the adapter; the expected
    ''' outbound mode command compared in the dropdown part depends on it.
    ''' </summary>
    Private Const Radio As Byte = 178
    ''' <summary>
    ''' Points in one test sweep; the overlay part also uses it as the bitmap width, so pixel
    ''' columns run 0..688.
    ''' </summary>
    Private Const Points As Integer = 689
    ''' <summary>
    ''' Reaches FormWaterfall's private instance methods and fields, which the tests call by name.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
    ''' <summary>
    ''' List box messages sent to the combo's dropped-down list to set and read the highlighted row.
    ''' </summary>
    Private Const LB_SETCURSEL As Integer = &H186
    Private Const LB_GETCURSEL As Integer = &H188
    ''' <summary>
    ''' Key messages sent straight to the combo handle to stand in for Enter and the Down arrow.
    ''' </summary>
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const VK_RETURN As Integer = &HD
    Private Const VK_DOWN As Integer = &H28

    ''' <summary>
    ''' The parts run in order on one shared report; the summary is inserted at position 0 only
    ''' afterwards, because the counts are known only then.
    ''' </summary>
    Public Function RunTests() As String
        Dim output As New Text.StringBuilder
        Dim passed = 0
        Dim failed = 0
        ' Shared assertion: updates the captured pass and fail counters and writes one line per
        ' check.
        Dim ok As Action(Of Boolean, String) = Sub(condition As Boolean, name As String)
                                                   If condition Then
                                                       passed += 1
                                                       output.AppendLine("PASS: " & name)
                                                   Else
                                                       failed += 1
                                                       output.AppendLine("FAIL: " & name)
                                                   End If
                                               End Sub
        ' An exception ends only the current part, counts as one failure carrying its text, and
        ' the next part still runs.
        Dim part As Action(Of String, Action) = Sub(name As String, action As Action)
                                                    output.AppendLine($"== {name} ==")
                                                    Try
                                                        action()
                                                    Catch ex As Exception
                                                        ok(False, $"{name} ran without an exception: {ex}")
                                                    End Try
                                                End Sub
        part("Header decode", Sub() RunDecodeTests(ok, output))
        part("Mode dropdown", Sub() RunDropdownTests(ok, output))
        part("Scroll-C overlay", Sub() RunOverlayTests(ok, output))
        output.Insert(0, $"WaterfallScopeModes tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return output.ToString()
    End Function

    ' ---- 1. Header decode ----
    Private Sub RunDecodeTests(ok As Action(Of Boolean, String), output As Text.StringBuilder)
        ' The same waveform is compared byte for byte after decoding, so any point shifted by or
        ' taken from the header shows up as a mismatch.
        Dim waveform = TestWaveform()
        Dim modes = {
            ("Center", ScopeMode.Center, 14025000L, 25000L, 14000000L, 14050000L, 14025000L),
            ("Fixed", ScopeMode.Fixed, 14000000L, 14100000L, 14000000L, 14100000L, 14050000L),
            ("Scroll-C", ScopeMode.ScrollCenter, 14010000L, 14060000L, 14010000L, 14060000L, 14035000L),
            ("Scroll-F", ScopeMode.ScrollFixed, 7000000L, 7050000L, 7000000L, 7050000L, 7025000L)}
        ' Each tuple holds name, mode, both header values, expected lower and upper edge, and
        ' expected center. In Center the second value is a half span: 14025000 ± 25000 gives
        ' 14000000..14050000. In the other modes both values are the edges and the center is their
        ' midpoint, e.g. (14000000 + 14100000) / 2 = 14050000.
        For Each modeSweep In modes
            For Each lan In {False, True}
                ' USB yields a list of frames and LAN a single frame, so the LAN frame is wrapped
                ' in a list for Decode.
                Dim frames As List(Of Byte()) = If(lan,
                    New List(Of Byte()) From {LanSweep(modeSweep.Item2, modeSweep.Item3, modeSweep.Item4, waveform)},
                    UsbSweep(modeSweep.Item2, modeSweep.Item3, modeSweep.Item4, waveform))
                Dim frame = Decode(frames)
                Dim path As String = If(lan, "LAN", "USB")
                ' FirstOrDefault keeps the later checks from throwing when nothing was decoded;
                ' the count check already reports that case.
                Dim sweep = frame.FirstOrDefault()
                ok(frame.Count = 1, $"{modeSweep.Item1} {path}: one sweep ({frame.Count})")
                If sweep IsNot Nothing Then
                    ok(sweep.Mode = modeSweep.Item2, $"{modeSweep.Item1} {path}: mode {sweep.Mode}")
                    ok(sweep.LowerEdgeHz = modeSweep.Item5 AndAlso sweep.UpperEdgeHz = modeSweep.Item6,
                       $"{modeSweep.Item1} {path}: edges {sweep.LowerEdgeHz}..{sweep.UpperEdgeHz} (expected {modeSweep.Item5}..{modeSweep.Item6})")
                    ok(sweep.CenterFrequencyHz = modeSweep.Item7, $"{modeSweep.Item1} {path}: center {sweep.CenterFrequencyHz}")
                    ok(sweep.WaveformData.SequenceEqual(waveform),
                       $"{modeSweep.Item1} {path}: all {Points} points, none taken from the header ({sweep.WaveformData.Length})")
                    ok(Not sweep.OutOfRange, $"{modeSweep.Item1} {path}: in range")
                End If
            Next
        Next

        ' In Scroll-C the first frequency can be negative (the frame's F digit).
        Dim negative = Decode(NegativeFirstFrequency(LanSweep(ScopeMode.ScrollCenter, 0, 400000, waveform)))
        ' The 0..400000 frame is only the base: NegativeFirstFrequency overwrites its first value
        ' with -100000, and the upper edge stays 400000.
        Dim scrollC = negative.FirstOrDefault()
        ok(scrollC IsNot Nothing AndAlso scrollC.LowerEdgeHz = -100000 AndAlso scrollC.UpperEdgeHz = 400000,
           $"negative lower edge (F digit): {If(scrollC Is Nothing, "no sweep", $"{scrollC.LowerEdgeHz}..{scrollC.UpperEdgeHz}")}")

        ' A frame outside the radio's input range carries no points - an empty
        ' sweep would only recolour the waterfall.
        Dim outOfRangePoints = LanSweep(ScopeMode.Fixed, 14000000, 14100000, waveform, outOfRange:=True)
        ' The out-of-range frame comes first and carries only a header. Nothing may be emitted for
        ' it, yet the complete frame after it must still decode, so the count is 1 with all 689
        ' points.
        Dim noPoints = Decode({outOfRangePoints, LanSweep(ScopeMode.Fixed, 14000000, 14100000, waveform)}.ToList())
        ok(noPoints.Count = 1 AndAlso Not noPoints(0).OutOfRange AndAlso noPoints(0).WaveformData.Length = Points,
           $"out of range frame without points: no sweep, the next one decoded ({noPoints.Count})")

        ' Division 1 makes the sweep start; a point frame without a previous header is
        ' dropped.
        Dim fullSweep = UsbSweep(ScopeMode.Fixed, 14000000, 14100000, waveform)
        ' Skip(1) drops the division 1 header frame and leaves the fourteen point frames.
        Dim usbPoints = fullSweep.Skip(1).ToList()
        ok(Decode(usbPoints).Count = 0, "sweep joined after division 1: dropped")
        ' The header of a finished sweep is used up: repeating its point frames without a new
        ' division 1 must not yield a second sweep, so the count stays 1.
        ok(Decode(fullSweep.Concat(usbPoints).ToList()).Count = 1,
           "next sweep without division 1: dropped, the previous header is not reused")
        ' Two full USB sweeps in different modes back to back give two sweeps, since each division
        ' 1 starts a new header.
        ok(Decode(UsbSweep(ScopeMode.ScrollCenter, 14010000, 14060000, waveform).Concat(fullSweep).ToList()).Count = 2,
           "two complete sweeps in a row: both")

        ' An undefined mode byte is ignored - the frequency calculation bases on it.
        Dim unknownMode = LanSweep(ScopeMode.Fixed, 14000000, 14100000, waveform)
        ' Overwrites the header's mode byte at index 9 of the built frame; 4 lies outside the four
        ' modes 0..3 that the dropdown lists.
        unknownMode(9) = 4
        ok(Decode({unknownMode}.ToList()).Count = 0, "unknown mode byte 04: dropped")

        ' The simulator draws Center sweeps and echoes other modes back.
        Dim simulator As New ClassSimScopeRenderer
        ' Only the decoded result is checked: a Center frame of 14025000 ± 12500, i.e.
        ' 14012500..14037500, with all points.
        Dim centerWf = simulator.Render(Nothing, Nothing, False, DateTime.UtcNow, 0, 0, 0, 14025000, 25000, 0, Nothing)
        Dim simSweep = Decode({centerWf}.ToList()).FirstOrDefault()
        ok(simSweep IsNot Nothing AndAlso CByte(simSweep.Mode) = ScopeMode.Center AndAlso
           simSweep.LowerEdgeHz = 14012500 AndAlso simSweep.UpperEdgeHz = 14037500 AndAlso simSweep.WaveformData.Length = Points,
           $"simulator Center frame: 14.0125-14.0375 MHz, {Points} points ({If(simSweep Is Nothing, "no sweep", $"{simSweep.LowerEdgeHz}..{simSweep.UpperEdgeHz}, {simSweep.WaveformData.Length}")})")
        ' This render call, with 14000000 and 14025000 in other argument positions, must come back
        ' with those two values as its edges.
        Dim fixedSweep = Decode({simulator.Render(Nothing, Nothing, False, DateTime.UtcNow, 1, 14000000, 14025000, 0, 0, 0, Nothing)}.ToList()).FirstOrDefault()
        ok(fixedSweep IsNot Nothing AndAlso fixedSweep.LowerEdgeHz = 14000000 AndAlso fixedSweep.UpperEdgeHz = 14025000,
           "simulator Fixed frame: 14.000-14.025 MHz")

        ' Through the client adapter: frame in, sweep event, edges in the frame's units.
        Dim sweeps As New List(Of ClassSpectrumSweep)
        ' The send callback does nothing; only SweepCompleted is observed.
        Dim adapter As New ClassIcomScopeAdapter("IC-7760", Radio, Sub(frameBytes)
                                                                   End Sub)
        AddHandler adapter.SweepCompleted, AddressOf sweeps.Add
        adapter.StartScope()
        For Each frame In UsbSweep(ScopeMode.ScrollCenter, 14010000, 14060000, waveform)
            adapter.HandleInboundBytes(frame)
        Next
        ' The adapter must pass the Scroll-C header values through as edges, the same as the
        ' direct decode above.
        ok(sweeps.Count = 1 AndAlso sweeps(0).LowerEdgeHz = 14010000 AndAlso sweeps(0).UpperEdgeHz = 14060000,
           "client adapter: Scroll-C edges")
    End Sub

    ''' <summary>
    ''' A new source for each call, so no header left from an earlier test can complete a sweep
    ''' here. Sweeps raised while the frames are fed are collected and returned after the source is
    ''' disposed.
    ''' </summary>
    Private Function Decode(frames As List(Of Byte())) As List(Of ClassSpectrumSweep)
        Dim sweeps As New List(Of ClassSpectrumSweep)
        Using source As New ClassIcomWaterfallSource(Radio, Sub(message)
                                                            End Sub)
            AddHandler source.Sweep, AddressOf sweeps.Add
            For Each frame In frames
                source.OnSerialBytes(frame)
            Next
        End Using
        Return sweeps
    End Function

    Private Function TestWaveform() As Byte()
        ' Bytes stay below 201 and fit a byte, e.g. i = 30 gives 210 Mod 201 = 9. The pattern does
        ' not repeat within 689 points, so an offset error breaks the comparison.
        Return Enumerable.Range(0, Points).Select(Function(i) CByte(i * 7 Mod 201)).ToArray()
    End Function

    ''' <summary>
    ''' Header payload: the mode byte, both values as BCD frequencies, then a flag byte that is 1
    ''' for out of range and 0 otherwise.
    ''' </summary>
    Private Function Header(mode As ScopeMode, first As Long, second As Long,
                            outOfRange As Boolean) As Byte()
        Dim result As New List(Of Byte) From {CByte(mode)}
        result.AddRange(ClassIcomSpectrumProcessor.EncodeBcdFrequency(first))
        result.AddRange(ClassIcomSpectrumProcessor.EncodeBcdFrequency(second))
        result.Add(If(outOfRange, CByte(&H1), CByte(&H0)))
        Return result.ToArray()
    End Function

    Private Function ScopeFrame(payload As IEnumerable(Of Byte)) As Byte()
        ' Every test frame is a 27 00 scope command; the payload starts with sequence, division
        ' number and division count.
        Return ClassIcomCivParser.BuildCommand(&HE0, Radio, &H27, &H0, payload.ToArray())
    End Function

    Private Function UsbSweep(mode As ScopeMode, first As Long, second As Long,
                              waveform As Byte()) As List(Of Byte())
        Dim result As New List(Of Byte())
        ' Header frame: sequence 0, division 1 of &H15, which is 15 in BCD.
        result.Add(ScopeFrame(New Byte() {&H0, &H1, &H15}.Concat(Header(mode, first, second, False))))
        Dim offset = 0
        Dim division = 2
        Do
            ' 689 points in divisions 2 to 15 of 50 each, the last one takes what is left.
            Dim count = If(division = 15, Points - offset, 50)
            ' The division number in BCD, e.g. 12 becomes (1 << 4) Or 2 = &H12.
            Dim divisionByte As Byte = CByte(((division \ 10) << 4) Or (division Mod 10))
            result.Add(ScopeFrame(New Byte() {&H0, divisionByte, &H15}.Concat(waveform.Skip(offset).Take(count))))
            offset += count
            division += 1
        Loop While division <= 15
        Return result
    End Function

    ' A LAN sweep is a single scope frame (division 1 of 1) with the header and all points.
    Private Function LanSweep(mode As ScopeMode, first As Long, second As Long,
                              waveform As Byte(), Optional outOfRange As Boolean = False) As Byte()
        ' Division 1 of 1. An out-of-range frame gets no points, matching the point-less frame the
        ' decode test expects to be skipped.
        Dim payload = New Byte() {&H0, &H1, &H1}.Concat(Header(mode, first, second, outOfRange))
        If Not outOfRange Then payload = payload.Concat(waveform)
        Return ScopeFrame(payload)
    End Function

    ''' <summary>
    ''' Returned as a one-frame list so it can go straight to Decode.
    ''' </summary>
    Private Function NegativeFirstFrequency(frame As Byte()) As List(Of Byte())
        Dim result = CType(frame.Clone(), Byte())
        Dim lower = ClassIcomSpectrumProcessor.EncodeBcdFrequency(100000)
        ' Puts F into the high nibble of the last of the five BCD bytes, the digit the decoder
        ' treats as a minus sign, so 100000 is read as -100000.
        lower(4) = CByte(lower(4) Or &HF0)
        Array.Copy(lower, 0, result, 10, 5)
        Return New List(Of Byte()) From {result}
    End Function

    ' ---- 2. The mode dropdown, through the real FormWaterfall and the Plugin ----
    Private Sub RunDropdownTests(ok As Action(Of Boolean, String), output As Text.StringBuilder)
        ' Every frame the adapter sends is recorded here; the mode and edge checks filter it.
        Dim framesOut As New List(Of Byte())
        Dim adapter As New ClassIcomScopeAdapter("IC-7760", Radio, AddressOf framesOut.Add)
        adapter.StartScope()

        ' The form takes its sweeps from this adapter, so a pushed relayed sweep reaches it on the
        ' next refresh tick.
        Using form As New FormWaterfall(adapter)
            ' Create the window handle so the controls exist.
            Dim hooked = form.Handle

            ' Run the scope control initialisation directly.
            GetType(FormWaterfall).GetMethod("InitScopeControls", Flags).Invoke(form, Nothing)
            Dim cmbMode = form.cmbMode
            Dim waveform = TestWaveform()
            ' Stands in for one status update from the radio: it pushes a relayed sweep in the
            ' given mode with fixed edges, then runs one refresh tick.
            Dim setMode As Action(Of ScopeMode) =
                Sub(mode)
                    Dim sweep As New ClassSpectrumSweep() With {
                    .Mode = mode, .LowerEdgeHz = 14010000, .UpperEdgeHz = 14060000,
                    .CenterFrequencyHz = 14035000, .WaveformData = waveform}
                    adapter.PushRelayedSweep(sweep)
                    GetType(FormWaterfall).GetMethod("TmrRefresh_Tick", Flags).Invoke(form, {Nothing, EventArgs.Empty})
                End Sub
            ' -1 means no pick is waiting for the radio to confirm it; otherwise it holds the
            ' picked index, as the checks below expect.
            Dim pending As Func(Of Integer) = Function() CInt(GetType(FormWaterfall).GetField("_pendingScopeMode", Flags).GetValue(form))
            ' Mode commands are the 9-byte frames with 27 14; byte 7 carries the mode value, which
            ' ScopeModeName turns into a name.
            Dim lastCommands = Function() framesOut.Where(Function(c) c.Length = 9 AndAlso c(4) = &H27 AndAlso c(5) = &H14).ToList()
            Dim lastModeName = Function() If(lastCommands().Count = 0, "none", ScopeModeName(lastCommands().Last()(7)))

            ' The form is never shown, so Visible would read False for its controls; IsSetVisible
            ' reads the set flag instead.
            ok(IsSetVisible(cmbMode) AndAlso cmbMode.Items.Count = 4,
               "mode dropdown shown for the IC-7760 with four modes")
            setMode(ScopeMode.ScrollCenter)
            ' Index 2 is Scroll-C in the dropdown order Center, Fixed, Scroll-C, Scroll-F.
            ok(cmbMode.SelectedIndex = 2, $"mirrors the radio's Scroll-C ({cmbMode.SelectedIndex})")
            ok(lastCommands().Count = 0, "mirroring the radio sends nothing")

            ' While the list is open the entries must not change position - the operator is
            ' moving the highlight, while the radio keeps sending its scope telegrams.
            cmbMode.DroppedDown = True
            ' Lets the list actually open before its state is checked.
            Application.DoEvents()
            ok(cmbMode.DroppedDown, "list opens")

            ' Move the highlight in the open list directly.
            Dim cbi = New COMBOBOXINFO With {.cbSize = Marshal.SizeOf(Of COMBOBOXINFO)()}
            ' cbSize must be set before the call; hwndList is then the handle of the dropped-down
            ' list box.
            GetComboBoxInfo(cmbMode.Handle, cbi)
            SendMessage(cbi.hwndList, LB_SETCURSEL, New IntPtr(0), IntPtr.Zero)
            ok(cmbMode.SelectedIndex = 0, $"open list: the combo reports the highlighted item as selected ({cmbMode.SelectedIndex})")
            ' Writing SelectedIndex while the list is open moves the highlight.
            cmbMode.SelectedIndex = 2
            ' Shows the native behaviour the form must avoid while the list is open: a program
            ' write to SelectedIndex moves the operator's highlight.
            ok(SendMessage(cbi.hwndList, LB_GETCURSEL, IntPtr.Zero, IntPtr.Zero).ToInt32() = 2,
               "open list: a mirror write moves the highlight (the old flicker)")

            ' The highlight goes back to Center before checking that incoming sweeps leave it
            ' there.
            SendMessage(cbi.hwndList, LB_SETCURSEL, New IntPtr(0), IntPtr.Zero)
            Dim highlightBefore = SendMessage(cbi.hwndList, LB_GETCURSEL, IntPtr.Zero, IntPtr.Zero).ToInt32()
            ' Five Scroll-C reports while open; any mirror write would move the highlight to 2.
            For i = 1 To 5
                setMode(ScopeMode.ScrollCenter)
            Next
            Dim highlightAfter = SendMessage(cbi.hwndList, LB_GETCURSEL, IntPtr.Zero, IntPtr.Zero).ToInt32()
            ok(highlightBefore = 0 AndAlso highlightAfter = 0,
               $"open list: sweeps leave the highlight on Center ({highlightBefore} -> {highlightAfter})")
            ok(cmbMode.DroppedDown, "open list: sweeps leave it open")
            ok(lastCommands().Count = 0, "open list: moving the highlight sends nothing")

            ' A selection on the open list is committed by closing - the mode is applied then.
            SendMessage(cmbMode.Handle, WM_KEYDOWN, New IntPtr(VK_RETURN), IntPtr.Zero)
            Application.DoEvents()
            ok(Not cmbMode.DroppedDown, "Enter closes the list")
            ok(lastCommands().Count = 1 AndAlso lastModeName.Invoke() = "Center", $"Enter sends Center once ({lastCommands().Count}, {lastModeName.Invoke()})")
            If lastCommands().Count > 0 Then
                ' The full outbound frame expected for the Center pick.
                ok(lastCommands().Last().SequenceEqual(Convert.FromHexString("FEFEB2E027140000FD")), "27 14 00 00 to the IC-7760")
            End If

            ' The radio switches modes with a lag - the next status frames still report
            ' the old mode, the pick must hold.
            For i = 1 To 5
                ' Five more Scroll-C reports after the pick: the dropdown must stay on Center and
                ' pending must stay 0.
                setMode(ScopeMode.ScrollCenter)
            Next
            ok(cmbMode.SelectedIndex = 0 AndAlso pending.Invoke() = 0,
               $"pick held while the radio still reports Scroll-C ({cmbMode.SelectedIndex}, pending {pending.Invoke()})")
            ' Once the radio reports the picked mode, pending clears to -1.
            setMode(ScopeMode.Center)
            ok(cmbMode.SelectedIndex = 0 AndAlso pending.Invoke() = -1,
               $"radio reports Center: pick done ({cmbMode.SelectedIndex}, pending {pending.Invoke()})")
            ok(lastCommands().Count = 1, "no command repeated meanwhile")

            ' Picking the radio's own mode sends nothing.
            Dim pickMode As Action(Of Integer) =
                Sub(index)
                    ' Sets the index, then invokes the commit handler the way a user pick would.
                    cmbMode.SelectedIndex = index
                    GetType(FormWaterfall).GetMethod("CmbMode_SelectionChangeCommitted", Flags).Invoke(form, {cmbMode, EventArgs.Empty})
                End Sub
            ' Center is the mode the radio reported last, so no command is sent.
            pickMode(0)
            ok(lastCommands().Count = 1, "picking the radio's own mode sends nothing")
            pickMode(3)
            ok(lastCommands().Count = 2 AndAlso lastModeName.Invoke() = "Scroll-F", "Scroll-F sent")
            ' Scroll-F is already pending, so the repeat adds no command.
            pickMode(3)
            ok(lastCommands().Count = 2, "the same pick again while under way sends nothing")
            ' The radio switches a while after the command. Until then it still reports
            ' Center and the pick stays.
            setMode(ScopeMode.Center)
            ok(cmbMode.SelectedIndex = 3, $"held during the 2 s ({cmbMode.SelectedIndex})")
            ' The 2 s elapse without the radio reporting Scroll-F: the dropdown returns to
            ' the mode the radio reports.
            GetType(FormWaterfall).GetField("_pendingScopeModeUntil", Flags).SetValue(form, DateTime.UtcNow.AddSeconds(-1))
            ' The deadline now lies one second in the past, so this Center report ends the hold
            ' and the dropdown follows the radio.
            setMode(ScopeMode.Center)
            ok(cmbMode.SelectedIndex = 0 AndAlso pending.Invoke() = -1,
               $"radio never reported Scroll-F: back to its Center ({cmbMode.SelectedIndex})")
            ' Fixed, then Center again before the radio switched: both picks are sent.
            pickMode(1)
            pickMode(0)
            ok(lastCommands().Count = 4 AndAlso lastModeName.Invoke() = "Center" AndAlso pending.Invoke() = -1,
               $"Fixed, then back to Center before the radio switched: both sent ({lastCommands().Count}, {lastModeName.Invoke()}, pending {pending.Invoke()})")

            ' On the closed list an arrow key picks the next mode at once - and like any
            ' other pick it is sent once.
            setMode(ScopeMode.Center)
            ' Down on the closed combo moves from Center (0) to Fixed (1) and sends the fifth
            ' command.
            SendMessage(cmbMode.Handle, WM_KEYDOWN, New IntPtr(VK_DOWN), IntPtr.Zero)
            Application.DoEvents()
            ok(cmbMode.SelectedIndex = 1 AndAlso lastCommands().Count = 5 AndAlso lastModeName.Invoke() = "Fixed",
               $"arrow key on the closed list sends Fixed ({cmbMode.SelectedIndex}, {lastCommands().Count}, {lastModeName.Invoke()})")
            ' The radio confirms Fixed, which ends the pick, so the Scroll-F report that follows
            ' is mirrored and not answered.
            setMode(ScopeMode.Fixed)
            ' The radio then switches to Scroll-F on its own - nothing is sent again.
            setMode(ScopeMode.ScrollFixed)
            ok(cmbMode.SelectedIndex = 3 AndAlso lastCommands().Count = 5,
               $"radio switched to Scroll-F itself: mirrored, nothing sent ({cmbMode.SelectedIndex})")

            ' The edge dropdown is enabled in Scroll-F and disabled in Scroll-C.
            ok(form.cmbEdge.Enabled, "edge dropdown enabled in Scroll-F")
            setMode(ScopeMode.ScrollCenter)
            ok(Not form.cmbEdge.Enabled, "edge dropdown disabled in Scroll-C")

            ' The second dropdown mirrors the reported span edge (27 16 from the IC-7760).
            setMode(ScopeMode.Fixed)
            ' Inbound edge report; the check expects index 1 for edge 2, so the dropdown index is
            ' the edge number minus 1.
            adapter.HandleInboundBytes(Convert.FromHexString("FEFEE0B227160002FD"))
            Application.DoEvents()
            ok(form.cmbEdge.SelectedIndex = 1, $"edge 2 reported: shown ({form.cmbEdge.SelectedIndex})")
            ' Edge commands are 9-byte frames with 27 16, and byte 7 carries the edge number.
            Dim edgeCommands = Function() framesOut.Where(Function(c) c.Length = 9 AndAlso c(4) = &H27 AndAlso c(5) = &H16).ToList()
            Dim pickEdge As Action(Of Integer) =
                Sub(index)
                    form.cmbEdge.SelectedIndex = index
                    GetType(FormWaterfall).GetMethod("CmbEdge_SelectionChangeCommitted", Flags).Invoke(form, {form.cmbEdge, EventArgs.Empty})
                End Sub
            pickEdge(1)
            ok(edgeCommands().Count = 0, "picking the reported edge sends nothing")
            ' Index 2 is edge 3, which differs from the reported edge 2, so exactly one command
            ' goes out.
            pickEdge(2)
            ok(edgeCommands().Count = 1 AndAlso edgeCommands().Last()(7) = &H3, "picking edge 3 sends 27 16 00 03")
        End Using
    End Sub

    ''' <summary>
    ''' modeByte must be 0 to 3; any other value is outside the array.
    ''' </summary>
    Private Function ScopeModeName(modeByte As Byte) As String
        Dim names = {"Center", "Fixed", "Scroll-C", "Scroll-F"}
        Return names(modeByte)
    End Function

    ''' <summary>
    ''' Control.Visible also requires every parent to be visible, and the form is never shown.
    ''' Reading the internal Visible state bit tells whether the form set the control visible.
    ''' </summary>
    Private Function IsSetVisible(c As Control) As Boolean
        Dim statesType = GetType(Control).GetNestedType("States", BindingFlags.NonPublic)
        Return CBool(GetType(Control).GetMethod("GetState", BindingFlags.Instance Or BindingFlags.NonPublic,
                                                Nothing, {statesType}, Nothing).Invoke(c, {[Enum].Parse(statesType, "Visible")}))
    End Function

    ' ---- 3. The pictures of the test ----
    ' A sweep of each mode is fed through the adapter and drawn with the VFO line, a
    ' DX spot and the frequency scale. The pictures are kept in
    ' %TEMP%\OpenShack-WaterfallScopeModes.
    Private Sub RunOverlayTests(ok As Action(Of Boolean, String), output As Text.StringBuilder)
        ' The pictures go to a folder under the temp path, created if missing.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "OpenShack-WaterfallScopeModes")
        IO.Directory.CreateDirectory(dir)
        Dim waveform = TestWaveform()
        Dim adapter As New ClassIcomScopeAdapter("IC-7760", Radio, Sub(frameBytes)
                                                                   End Sub)
        adapter.StartScope()
        Using form As New FormWaterfall(adapter)
            Dim hooked = form.Handle
            Dim formType = GetType(FormWaterfall)
            Dim setField As Action(Of String, Object) =
                Sub(name As String, value As Object)
                    formType.GetField(name, Flags).SetValue(form, value)
                End Sub
            ' A DX spot at 14.020 MHz, the VFO is at 14.035 MHz.
            CType(formType.GetField("_spotOverlay", Flags).GetValue(form), List(Of DXSpot)).Add(
                New DXSpot With {.DXCall = "DL1ABC", .FrequencyKHz = 14020})
            ' The VFO at 14035000 Hz and the spot at 14020 kHz are the values the pixel and spot
            ' checks below rely on.
            setField("_currentVfoFreqHz", 14035000L)
            ' The Center row is 14035000 ± 25000, i.e. 14010000..14060000.
            Dim modes = {("scroll-c", ScopeMode.ScrollCenter, 14010000L, 14060000L),
                         ("center", ScopeMode.Center, 14035000L, 25000L),
                         ("fixed", ScopeMode.Fixed, 14000000L, 14100000L),
                         ("scroll-f", ScopeMode.ScrollFixed, 14000000L, 14100000L)}
            For Each modeSweep In modes
                ' Each mode's USB sweep goes through the adapter, so the form picks it up on the
                ' tick below.
                For Each frame In UsbSweep(modeSweep.Item2, modeSweep.Item3, modeSweep.Item4, waveform)
                    adapter.HandleInboundBytes(frame)
                Next
                ' 689 × 160 pixels gives one point per pixel column.
                Using bmp As New Bitmap(Points, 160)
                    ' The tick draws the spectrum into this bitmap; the field is cleared right
                    ' after so the form holds no reference to a bitmap the Using disposes.
                    setField("_spectrumBitmap", bmp)
                    formType.GetMethod("TmrRefresh_Tick", Flags).Invoke(form, {Nothing, EventArgs.Empty})
                    setField("_spectrumBitmap", Nothing)
                    Using g = Graphics.FromImage(bmp)
                        ' The overlays are drawn on top of the spectrum just rendered, before the
                        ' picture is saved and sampled.
                        formType.GetMethod("DrawVfoMarker", Flags).Invoke(form, {g, Points, 160})
                        formType.GetMethod("DrawSpotMarkers", Flags).Invoke(form, {g, Points})
                        formType.GetMethod("DrawFrequencyLabels", Flags).Invoke(form, {g, Points, 160})
                    End Using
                    bmp.Save(IO.Path.Combine(dir, $"{modeSweep.Item1}.png"), Imaging.ImageFormat.Png)

                    ' The edges the form stored from the last sweep, used as the basis of every
                    ' expected value below.
                    Dim lower = CLng(formType.GetField("_lastLowerEdgeHz", Flags).GetValue(form))
                    Dim upper = CLng(formType.GetField("_lastUpperEdgeHz", Flags).GetValue(form))
                    Dim leftLabel = CStr(formType.GetMethod("GetFrequencyLabel", Flags).Invoke(form, {0.0F}))
                    Dim vfoX = CInt(formType.GetMethod("CalculateVfoPixelX", Flags).Invoke(form, {Points}))
                    Dim qrgAtLeftEdge = CLng(formType.GetMethod("CalculateFrequencyFromX", Flags).Invoke(form, {0, Points}))
                    Dim spotAreas = CType(formType.GetField("_spotHitAreas", Flags).GetValue(form), IList)
                    ' Center puts the VFO in the middle, 688 / 2 = 344. Otherwise the position is
                    ' proportional: Fixed 14000000..14100000 gives 35000 / 100000 × 688 = 240.8,
                    ' rounded to 241; Scroll-C 14010000..14060000 gives 25000 / 50000 × 688 = 344.
                    Dim expectedVfoX = If(CByte(modeSweep.Item2) = ScopeMode.Center, 344, CInt((14035000 - lower) / CDbl(upper - lower) * 688))
                    ' Row 80 is mid-height; Math.Max keeps GetPixel from getting a negative x.
                    Dim pixel = bmp.GetPixel(Math.Max(0, vfoX), 80)
                    ' 14020000 lies inside all four spans here, so one spot hit area is expected
                    ' each time.
                    Dim spotInRange = 14020000 >= lower AndAlso 14020000 <= upper
                    output.AppendLine($"  {modeSweep.Item1}: edges {lower}..{upper}, left label {leftLabel}, QRG x {vfoX}, spots {spotAreas.Count}")
                    ok(lower > 0 AndAlso upper > lower, $"{modeSweep.Item1}: span known ({lower}..{upper})")
                    ' The left label is the lower edge in MHz with three decimals, e.g. 14010000
                    ' gives "14.010" in the current culture's format.
                    ok(leftLabel = (lower / 1000000.0).ToString("F3"), $"{modeSweep.Item1}: frequency scale ({leftLabel})")
                    ok(vfoX = expectedVfoX AndAlso pixel.G > 150 AndAlso pixel.R < 120,
                       $"{modeSweep.Item1}: green QRG line at x {expectedVfoX} ({vfoX}, {pixel})")
                    ok(spotAreas.Count = If(spotInRange, 1, 0), $"{modeSweep.Item1}: spot label drawn ({spotAreas.Count})")
                    ' A click at x 0 must map back exactly to the lower edge.
                    ok(qrgAtLeftEdge = lower, $"{modeSweep.Item1}: a click at the left edge tunes {lower} ({qrgAtLeftEdge})")
                End Using
            Next
            output.AppendLine($"  pictures in {dir}")
        End Using
    End Sub

    ''' <summary>
    ''' Four Integer fields in order, as embedded twice in COMBOBOXINFO.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Sequential layout so GetComboBoxInfo can fill it; cbSize is set to Marshal.SizeOf before the
    ''' call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure COMBOBOXINFO
        Public cbSize As Integer
        Public rcItem As RECT
        Public rcButton As RECT
        Public stateButton As Integer
        Public hwndCombo As IntPtr
        Public hwndItem As IntPtr
        Public hwndList As IntPtr
    End Structure

    ''' <summary>
    ''' Fills COMBOBOXINFO for a combo handle; only hwndList is used here.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Function GetComboBoxInfo(hwnd As IntPtr, ByRef info As COMBOBOXINFO) As Boolean
    End Function

    ''' <summary>
    ''' Sends a window message synchronously and returns its result, e.g. the current row for
    ''' LB_GETCURSEL.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Function SendMessage(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

End Module

End Namespace
