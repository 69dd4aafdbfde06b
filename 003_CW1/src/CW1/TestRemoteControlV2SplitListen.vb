Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Text

Namespace CW1
Module TestRemoteControlV2SplitListen ' In-process stand-in rig; no serial.

    ' The SPLIT LISTEN button: press it and the radio's VFO A moves to
    ' VFO B's frequency, so you hear VFO B. VFO A's frequency stays parked
    ' in the panel. Distinct start frequencies, so no false passes.
    Private Const A0 As Long = 7010000
    Private Const B0 As Long = 7012000

    ''' <summary>
    ''' Non-public instance members only, so these helpers reach the panel's private fields and
    ''' methods but would not find a public or Shared one.
    ''' </summary>
    Private ReadOnly Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Public Function RunTests() As String
        Dim sb As New StringBuilder()
        Dim passed As Integer = 0
        Dim failed As Integer = 0
        ' The lambda updates the enclosing counters and builder, so every helper that gets this
        ' delegate adds to the same totals and report.
        Dim check As Action(Of Boolean, String) = Sub(ok As Boolean, name As String)
                                                       If ok Then passed += 1 Else failed += 1
                                                       sb.AppendLine(If(ok, "PASS ", "FAIL ") & name)
                                                   End Sub
        ' Saved before the tests change it and put back in Finally, so a failing group cannot
        ' leave the flag changed for the rest of the process.
        Dim savedSuppress = ClassVfoKnobHotkeys.CaptureSuppressed
        ClassVfoKnobHotkeys.CaptureSuppressed = True
        Try
            RunKnobTests(check)
            RunBButtonTests(check)
            RunExitTests(check)
            RunLayoutTests(check)
            RunTooltipTests(check)
        Catch ex As Exception
            check(False, "unexpected exception: " & ex.ToString())
        Finally
            ClassVfoKnobHotkeys.CaptureSuppressed = savedSuppress
        End Try
        ' The summary goes in front only after all groups have run, because the counts are not
        ' final until then.
        sb.Insert(0, $"Remote Control V2 Split Listen: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        Return sb.ToString()
    End Function

    Private Function Field(Of T)(target As FormRemoteControlV2, name As String) As T
        ' GetField returns Nothing for a misspelt name, so a wrong field name ends as a
        ' NullReferenceException. The catch-all in RunTests reports it.
        Return DirectCast(GetType(FormRemoteControlV2).GetField(name, Flags).GetValue(target), T)
    End Function

    Private Sub SetField(target As FormRemoteControlV2, name As String, value As Object)
        GetType(FormRemoteControlV2).GetField(name, Flags).SetValue(target, value)
    End Sub

    Private Sub Invoke(target As FormRemoteControlV2, name As String, ParamArray args() As Object)
        ' MethodInfo.Invoke passes args positionally, so the count and types must match the
        ' private method's parameters. GetMethod by name alone throws if the method is overloaded.
        GetType(FormRemoteControlV2).GetMethod(name, Flags).Invoke(target, args)
    End Sub

    Private Function Listing(target As FormRemoteControlV2) As String
        ' Nothing as the argument array means the method takes no parameters.
        Return CStr(GetType(FormRemoteControlV2).GetMethod("BuildKnobAssignmentText", Flags).Invoke(target, Nothing))
    End Function

    ' The panel fields are set directly, nothing is sent to the rig.
    Private Function NewPanel(hub As ClassRigctldCommandHub, wireLog As Wire, Optional splitOn As Boolean = True,
                              Optional mode As String = "SPLITLISTEN", Optional rxFocus As Boolean = True) As FormRemoteControlV2
        ' The wire callback is the only outlet, so every byte the panel would send to the rig
        ' lands in wireLog.
        Dim remote As New FormRemoteControlV2(AddressOf wireLog.Record)
        remote.SetCommandHub(hub)
        ' The hub caches are seeded directly after SetCommandHub. The panel has seen no traffic,
        ' so the log starts empty.
        hub.SetCachedVfoAFrequency(A0)
        hub.SetCachedVfoBFrequency(B0)
        SetField(remote, "_splitEnabled", splitOn)
        SetField(remote, "_vfoKnobButtonMode", mode)
        SetField(remote, "_vfoBButtonMovesRx", rxFocus)
        Return remote
    End Function

    Private Function Badges(target As FormRemoteControlV2) As String
        ' Brackets are needed because On is a VB keyword. A wrong badge field name fails here with
        ' a NullReferenceException.
        Dim [on] = Function(n As String) Field(Of ClassRemoteControlV2RxTxBadge)(target, n).IsOn
        ' Fixed-order string such as "RX A 1 TX A 1 RX B 0 TX B 0", so one comparison checks all
        ' four badges.
        Return $"RX A {If([on]("_rxBadgeA"), 1, 0)} TX A {If([on]("_txBadgeA"), 1, 0)} RX B {If([on]("_rxBadgeB"), 1, 0)} TX B {If([on]("_txBadgeB"), 1, 0)}"
    End Function

    ' The SPLIT LISTEN button: press it and the knobs follow your ear
    ' to VFO B; press it again and RX comes back to VFO A.
    Private Sub RunKnobTests(check As Action(Of Boolean, String))
        Dim hub As New ClassRigctldCommandHub()
        Dim wireLog As New Wire()
        Using remote = NewPanel(hub, wireLog, splitOn:=True, mode:="SPLITLISTEN", rxFocus:=True)
            Dim listingText As String = Listing(remote)
            check(listingText.Contains("hear VFO B") AndAlso listingText.Contains("needs SPLIT on"),
                  "ADV listing before the press: hear VFO B, needs SPLIT on")

            ' First press: RX moves to VFO B, the radio's VFO A takes
            ' VFO B's frequency.
            remote.OnVfoKnobChord(0)
            check(Field(Of Boolean)(remote, "_rxOnVfoB"), "first press moves RX to VFO B")
            ' AssertWire empties the log, so each wire check sees only what was sent since the one
            ' before.
            AssertWire(check, wireLog, "F 7012000", "first press: the radio's VFO A goes to VFO B's frequency, nothing else")
            check(hub.GetCachedVfoAFrequency() = B0 AndAlso hub.GetCachedVfoBFrequency() = B0,
                  $"first press: radio VFO A and B both on VFO B's frequency, so TX stays there (A {hub.GetCachedVfoAFrequency()}, B {hub.GetCachedVfoBFrequency()})")

            ' The panel model follows: VFO A shows its parked frequency,
            ' VFO B what you hear and transmit.
            check(Field(Of ClassRemoteControlV2SegmentDisplay)(remote, "_vfoAReadout").DisplayText = "7.010.000" AndAlso
                  Field(Of ClassRemoteControlV2SegmentDisplay)(remote, "_vfoBReadout").DisplayText = "7.012.000",
                  "readouts: VFO A shows its parked frequency, VFO B what you hear")
            check(Badges(remote) = "RX A 0 TX A 0 RX B 1 TX B 1", $"badges: RX and TX lit under VFO B ({Badges(remote)})")

            ' The knobs tune what you hear and what you transmit together.
            remote.OnVfoKnobChord(2)  ' top knob +20 Hz
            ' 7012000 + 20 = 7012020 on both VFOs, because the radio's VFO A now sits on VFO B's
            ' frequency.
            check(hub.GetCachedVfoAFrequency() = 7012020 AndAlso hub.GetCachedVfoBFrequency() = 7012020,
                  $"top knob +20 Hz moves what you hear and what you transmit on ({hub.GetCachedVfoAFrequency() - B0} / {hub.GetCachedVfoBFrequency() - B0})")
            remote.OnVfoKnobChord(6)  ' lower knob +250 Hz
            ' 7012020 + 250 = 7012270.
            check(hub.GetCachedVfoBFrequency() = 7012270, $"lower knob +250 Hz ({hub.GetCachedVfoBFrequency() - B0})")
            remote.OnVfoKnobChord(4)  ' pressed top knob +500 Hz
            ' 7012270 + 500 = 7012770.
            check(hub.GetCachedVfoBFrequency() = 7012770, $"pressed top knob +500 Hz ({hub.GetCachedVfoBFrequency() - B0})")
            remote.OnVfoKnobChord(1)  ' top knob -20 Hz
            ' 7012770 - 20 = 7012750, again on both VFOs.
            check(hub.GetCachedVfoAFrequency() = 7012750 AndAlso hub.GetCachedVfoBFrequency() = 7012750,
                  $"top knob -20 Hz, A and B together ({hub.GetCachedVfoAFrequency() - B0} / {hub.GetCachedVfoBFrequency() - B0})")
            check(Field(Of ClassRemoteControlV2SegmentDisplay)(remote, "_vfoAReadout").DisplayText = "7.010.000",
                  "VFO A's parked frequency stays on its readout while you tune")

            ' The advanced tab shows who receives.
            Dim rxText As String = Listing(remote)
            check(rxText.Contains("VFO B (RX)") AndAlso rxText.Contains("back to A"),
                  "ADV listing names VFO B (RX) and the press back to A")

            ' Second press: the staged tune goes out, then VFO A's frequency
            ' is sent back and RX follows.
            remote.OnVfoKnobChord(0)
            check(Not Field(Of Boolean)(remote, "_rxOnVfoB"), "second press brings RX back to VFO A")
            ' Order matters: the staged tune is flushed before VFO A is restored. Otherwise the
            ' last knob steps would be lost or applied to VFO A.
            AssertWire(check, wireLog, "F 7012750 | I 7012750 | F 7010000", "second press: the staged tune goes out as F + I, then VFO A gets its frequency back")
            check(hub.GetCachedVfoAFrequency() = A0 AndAlso hub.GetCachedVfoBFrequency() = 7012750,
                  $"second press: receiving on VFO A, VFO B keeps the tuned TX frequency (B {hub.GetCachedVfoBFrequency() - B0})")
            check(Not Field(Of Boolean)(remote, "_hasPendingTune"), "no tune is left staged")
            check(Badges(remote) = "RX A 1 TX A 1 RX B 0 TX B 0", $"badges back: RX on VFO A, TX by the radio's split readback ({Badges(remote)})")

            ' After the visit the knobs tune VFO A again.
            remote.OnVfoKnobChord(2)
            ' A0 + 20 = 7010020, while VFO B stays at 7012750.
            check(hub.GetCachedVfoAFrequency() = 7010020 AndAlso hub.GetCachedVfoBFrequency() = 7012750,
                  "afterwards the top knob tunes VFO A again")
            remote.OnVfoKnobChord(6)
            check(hub.GetCachedVfoBFrequency() = 7013000, "afterwards the lower knob tunes VFO B (split on) again")
        End Using

        ' With split off a knob press neither listens nor sends.
        hub = New ClassRigctldCommandHub()
        wireLog = New Wire()
        Using remote = NewPanel(hub, wireLog, splitOn:=False, mode:="SPLITLISTEN", rxFocus:=True)
            remote.OnVfoKnobChord(0)
            check(Not Field(Of Boolean)(remote, "_rxOnVfoB") AndAlso wireLog.Sent.Count = 0,
                  "with split off a knob press neither listens nor sends")
        End Using

        ' Without both VFO frequencies a press has nothing to move to.
        hub = New ClassRigctldCommandHub()
        wireLog = New Wire()
        ' Built without NewPanel, so the hub caches are never seeded and no frequency is known.
        Using remote As New FormRemoteControlV2(AddressOf wireLog.Record)
            remote.SetCommandHub(hub)
            SetField(remote, "_splitEnabled", True)
            SetField(remote, "_vfoKnobButtonMode", "SPLITLISTEN")
            remote.OnVfoKnobChord(0)
            check(Not Field(Of Boolean)(remote, "_rxOnVfoB") AndAlso wireLog.Sent.Count = 0,
                  "without known VFO frequencies a press does not move RX")
        End Using

        ' In SPLIT mode the same press just turns split off again.
        hub = New ClassRigctldCommandHub()
        wireLog = New Wire()
        ' Same starting state as the first group, but the mode string makes the press toggle split
        ' instead.
        Using remote = NewPanel(hub, wireLog, splitOn:=True, mode:="SPLIT", rxFocus:=True)
            remote.OnVfoKnobChord(0)
            check(Not Field(Of Boolean)(remote, "_rxOnVfoB") AndAlso Not Field(Of Boolean)(remote, "_splitEnabled"),
                  "SPLIT mode: the press still toggles split, RX stays on VFO A")
        End Using
    End Sub

    ' The B button follows RX: click B and the knobs, the wheel, the
    ' frequency entry and a waterfall QSY all move VFO B (F plus I).
    ' Click A and VFO A comes back.
    Private Sub RunBButtonTests(check As Action(Of Boolean, String))
        Dim hub As New ClassRigctldCommandHub()
        Dim wireLog As New Wire()
        Using remote = NewPanel(hub, wireLog, splitOn:=False, mode:="SPLITLISTEN", rxFocus:=True)
            ' Split off: B moves RX to VFO B.
            Invoke(remote, "OnSetActiveVfo", 1)
            check(Field(Of Boolean)(remote, "_rxOnVfoB") AndAlso Field(Of Integer)(remote, "_activeVfo") = 1,
                  "B button (split off): RX on VFO B, VFO B selected for tuning")
            AssertWire(check, wireLog, "F 7012000", "B button: the radio's VFO A goes to VFO B's frequency")
            check(Badges(remote) = "RX A 0 TX A 0 RX B 1 TX B 1", $"B button: RX and TX lit under VFO B with split off ({Badges(remote)})")

            ' Clicking B again sends nothing.
            Invoke(remote, "OnSetActiveVfo", 1)
            check(wireLog.Sent.Count = 0, "B again: nothing sent")

            ' The mouse wheel on the frequency readout tunes VFO B: F plus I.
            Invoke(remote, "Knob_TuneDelta", 2)
            ' Knob_TuneDelta only stages the tune and the flush sends it. The expected 7012100 is
            ' 7012000 + 2 steps of 50 Hz.
            Invoke(remote, "FlushPendingTuneCommand")
            AssertWire(check, wireLog, "F 7012100 | I 7012100", "mouse wheel tunes VFO B: F and I together")

            ' A frequency entered in the panel tunes VFO B: both VFOs together.
            Field(Of TextBox)(remote, "_freqInput").Text = "7013.5"
            ' "7013.5" is expected to go out as 7013500, so the entry is read as kHz.
            Invoke(remote, "OnSetFreqFromInput")
            AssertWire(check, wireLog, "F 7013500 | I 7013500", "frequency entry goes to VFO B: F and I together")

            ' A spot click on the waterfall (QSY) while RX is on B moves
            ' VFO B, so F plus I too.
            remote.QSY(7015000)
            AssertWire(check, wireLog, "F 7015000 | I 7015000", "waterfall / DX spot click (QSY) moves VFO B: F and I together")
            check(hub.GetCachedVfoAFrequency() = 7015000 AndAlso hub.GetCachedVfoBFrequency() = 7015000,
                  "QSY: both caches follow at once")
            check(Field(Of ClassRemoteControlV2SegmentDisplay)(remote, "_vfoBReadout").DisplayText = "7.015.000",
                  "QSY: the VFO B readout shows the new frequency")

            ' A waterfall right-click (the split bar) tunes VFO B with RX.
            remote.SetSplitFrequency(7016000)
            AssertWire(check, wireLog, "F 7016000 | I 7016000", "waterfall split right-click moves VFO B with RX: F and I together")

            ' Split on: RX stays on VFO B.
            Invoke(remote, "OnToggleSplit")
            check(Field(Of Boolean)(remote, "_rxOnVfoB"), "SPLIT on while RX is on VFO B: RX stays on VFO B")

            ' Click A: VFO A gets its frequency back.
            wireLog.TakeNew()
            Invoke(remote, "OnSetActiveVfo", 0)
            check(Not Field(Of Boolean)(remote, "_rxOnVfoB") AndAlso Field(Of Integer)(remote, "_activeVfo") = 0,
                  "A button: RX back on VFO A, VFO A selected")
            AssertWire(check, wireLog, "F 7010000", "A button: VFO A gets its parked frequency back")
            check(hub.GetCachedVfoAFrequency() = A0 AndAlso hub.GetCachedVfoBFrequency() = 7016000,
                  "A button: VFO B keeps the last frequency (7016000)")

            ' With RX on VFO A the split right-click sets VFO B only.
            remote.SetSplitFrequency(7018000)
            AssertWire(check, wireLog, "I 7018000", "RX on VFO A: split right-click sets VFO B only, as before")
        End Using

        ' RX FOCUS off: B selects VFO B for tuning, sends nothing.
        hub = New ClassRigctldCommandHub()
        wireLog = New Wire()
        Using remote = NewPanel(hub, wireLog, splitOn:=True, mode:="SPLITLISTEN", rxFocus:=False)
            Invoke(remote, "OnSetActiveVfo", 1)
            check(Not Field(Of Boolean)(remote, "_rxOnVfoB") AndAlso Field(Of Integer)(remote, "_activeVfo") = 1 AndAlso wireLog.Sent.Count = 0,
                  "RX FOCUS off: B selects VFO B for tuning, sends nothing")
            Invoke(remote, "Knob_TuneDelta", 1)
            Invoke(remote, "FlushPendingTuneCommand")
            AssertWire(check, wireLog, "I 7012050", "RX FOCUS off: the wheel tunes VFO B alone, as before")

            ' The toggle and the ADV line say the truth in both modes.
            Invoke(remote, "RefreshRxFocusUi")
            check(Field(Of Label)(remote, "_lblRxFocus").Text = "Clicking B only selects the VFO you tune",
                  "RX FOCUS off: the ADV line says so")
            SetField(remote, "_vfoBButtonMovesRx", True)
            Invoke(remote, "RefreshRxFocusUi")
            check(Field(Of Label)(remote, "_lblRxFocus").Text = "Clicking B moves RX to VFO B, A moves it back" AndAlso
                  Field(Of ClassRemoteControlV2RigButton)(remote, "_btnRxFocus").IsActive,
                  "RX FOCUS on: lit, and the ADV line says so")
        End Using

        ' Cross mode (CW on A, USB on B): only frequencies are sent, no mode.
        hub = New ClassRigctldCommandHub()
        wireLog = New Wire()
        Using remote = NewPanel(hub, wireLog, splitOn:=True, mode:="SPLITLISTEN", rxFocus:=True)
            ' Sets the cached modes as if read back from the rig. Nothing reaches the wire log, so
            ' the later wire checks see only the button traffic.
            hub.ApplySetCommandForTest("M CW 500")
            hub.ApplySetCommandForTest("M Sub USB 2400")
            Invoke(remote, "OnSetActiveVfo", 1)
            AssertWire(check, wireLog, "F 7012000", "cross-mode: entering sets only the radio's VFO A frequency, no mode")
            Invoke(remote, "OnSetActiveVfo", 0)
            AssertWire(check, wireLog, "F 7010000", "cross-mode: leaving puts only VFO A's frequency back, no mode")
        End Using

        ' Another width on VFO B: no width is sent in either direction,
        ' so VFO A's filter stays.
        hub = New ClassRigctldCommandHub()
        wireLog = New Wire()
        Using remote = NewPanel(hub, wireLog, splitOn:=True, mode:="SPLITLISTEN", rxFocus:=True)
            hub.ApplySetCommandForTest("M CW 250")
            hub.ApplySetCommandForTest("M Sub CW 400")
            Invoke(remote, "OnSetActiveVfo", 1)
            AssertWire(check, wireLog, "F 7012000", "other width on B (Hamlib's made-up Icom VFO B width): VFO A's filter stays")
            Invoke(remote, "OnSetActiveVfo", 0)
            AssertWire(check, wireLog, "F 7010000", "other width on B: leaving sends no width either")
        End Using
    End Sub

    ' RX coming back out of a B visit from every exit: the knob press,
    ' A<>B, and leaving the panel.
    Private Sub RunExitTests(check As Action(Of Boolean, String))
        ' A<>B while RX is on B: RX comes back to A first, then A and B swap.
        Dim hub As New ClassRigctldCommandHub()
        Dim wireLog As New Wire()
        Using remote = NewPanel(hub, wireLog, splitOn:=True, mode:="SPLITLISTEN", rxFocus:=True)
            remote.OnVfoKnobChord(0)
            ' Press then +20 Hz leaves A and B both at 7012020 and A0 parked. Ending the visit
            ' first gives A = A0, B = 7012020, and the swap then gives A = 7012020, B = A0.
            ' Swapping first would give a different pair.
            remote.OnVfoKnobChord(2)  ' A and B now 7012020
            Invoke(remote, "OnVfoSwap", Nothing, EventArgs.Empty)
            check(Not Field(Of Boolean)(remote, "_rxOnVfoB") AndAlso
                  hub.GetCachedVfoAFrequency() = 7012020 AndAlso hub.GetCachedVfoBFrequency() = A0,
                  $"A<>B while RX is on VFO B: RX back on VFO A first, then A and B swap (A {hub.GetCachedVfoAFrequency()}, B {hub.GetCachedVfoBFrequency()})")
        End Using

        ' Leaving the panel with RX on B brings RX back to A.
        hub = New ClassRigctldCommandHub()
        wireLog = New Wire()
        Using remote = NewPanel(hub, wireLog, splitOn:=True, mode:="SPLITLISTEN", rxFocus:=True)
            remote.OnVfoKnobChord(0)  ' RX on VFO B
            ' Clears the entry traffic so the check below sees only what closing sends.
            wireLog.TakeNew()
            Invoke(remote, "EndRxOnVfoB", "panel closing")
            check(Not Field(Of Boolean)(remote, "_rxOnVfoB") AndAlso hub.GetCachedVfoAFrequency() = A0,
                  "closing the panel brings RX back to VFO A")
            AssertWire(check, wireLog, "F 7010000", "closing: VFO A's frequency is sent back")
            ' A second call must be idempotent. It is the path taken if the panel closes after RX
            ' already came back.
            Invoke(remote, "EndRxOnVfoB", "again")  ' a no-op once RX is on A
            check(wireLog.Sent.Count = 0, "ending when RX is on VFO A sends nothing")
        End Using

        ' The knob press brings RX back to A even after split went off.
        hub = New ClassRigctldCommandHub()
        wireLog = New Wire()
        Using remote = NewPanel(hub, wireLog, splitOn:=True, mode:="SPLITLISTEN", rxFocus:=True)
            remote.OnVfoKnobChord(0)
            SetField(remote, "_splitEnabled", False)
            remote.OnVfoKnobChord(0)
            check(Not Field(Of Boolean)(remote, "_rxOnVfoB"), "the knob press brings RX back even with split off")
        End Using
    End Sub

    ' The SPLIT LISTEN button in the row next to SPLIT, the RX-on-B listing
    ' in the advanced tab, and the RX/TX badges in the VFO column.
    Private Sub RunLayoutTests(check As Action(Of Boolean, String))
        ' Screenshots go to a fixed temp folder. CreateDirectory does nothing if it already
        ' exists, and each run overwrites the PNGs.
        Dim outDir As String = Path.Combine(Path.GetTempPath(), "OpenShack-SplitListenLayout")
        Directory.CreateDirectory(outDir)

        ' Advanced tab: SPLIT LISTEN in the row after SPLIT, RX FOCUS right
        ' of the listing, captions clear of the LED, everything inside the
        ' tab and overlapping nothing.
        Dim hub As New ClassRigctldCommandHub()
        Dim wireLog As New Wire()
        Using remote = NewPanel(hub, wireLog, True, "SPLITLISTEN", True)
            ' A borderless form placed far off screen and kept out of the taskbar, so a real
            ' window can lay out and paint without appearing to the user.
            Using shell As New Form() With {.ShowInTaskbar = False, .StartPosition = FormStartPosition.Manual,
                                            .Location = New Point(-20000, -20000), .FormBorderStyle = FormBorderStyle.None,
                                            .BackColor = Color.FromArgb(28, 31, 38)}
                Dim host As Panel = Field(Of Dictionary(Of String, Panel))(remote, "_tabPanels")("ADV")
                Dim hostParent As Control = host.Parent
                ' The size is read before Controls.Add, because adding the panel to the shell
                ' changes its Parent.
                shell.ClientSize = host.Parent.Size
                ' Adding the panel reparents it out of the panel form for the rest of this block.
                shell.Controls.Add(host)
                shell.Show()
                host.Visible = True
                Invoke(remote, "RefreshVfoKnobUi")
                Invoke(remote, "RefreshRxFocusUi")
                ' Pumps pending layout and paint messages so the bounds checked below are the
                ' laid-out ones.
                Application.DoEvents()

                Dim modeNames = {"_btnKnobModeRit", "_btnKnobModeXit", "_btnKnobModeSplit", "_btnKnobModeSplitListen"}
                Dim buttons = modeNames.Select(Function(n) Field(Of ClassRemoteControlV2RigButton)(remote, n)).ToArray()
                ' Index 3 follows the order of modeNames.
                Dim splitListen = buttons(3)
                check(splitListen.IsActive AndAlso buttons.Take(3).All(Function(b) Not b.IsActive), "SPLIT LISTEN is the lit button function")
                ' Same row means equal Top. At least 6 px must separate it from SPLIT's right
                ' edge.
                check(splitListen.Top = buttons(2).Top AndAlso splitListen.Left >= buttons(2).Right + 6,
                      $"SPLIT LISTEN sits in the row right of SPLIT (gap {splitListen.Left - buttons(2).Right} px)")

                Dim rxFocus As ClassRemoteControlV2RigButton = Field(Of ClassRemoteControlV2RigButton)(remote, "_btnRxFocus")
                Dim rxLine As Label = Field(Of Label)(remote, "_lblRxFocus")
                Dim assignmentLabel As Label = Field(Of Label)(remote, "_lblKnobAssignments")
                For Each c As Control In {splitListen, rxFocus, rxLine, assignmentLabel}
                    check(c.Right <= host.Width AndAlso c.Bottom <= host.Height,
                          $"{If(TryCast(c, ClassRemoteControlV2RigButton)?.Caption, c.GetType().Name)} stays inside the ADV tab (right {c.Right} of {host.Width}, bottom {c.Bottom} of {host.Height} px)")
                Next
                ' The 1×1 bitmap exists only to get a Graphics for MeasureString.
                Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp), captionFont As New Font("Segoe UI", 9.0F, FontStyle.Bold, GraphicsUnit.Point)
                    For Each btn In {splitListen, rxFocus}
                        Dim textWidth, textLeft As Single
                        Dim textSize As SizeF = g.MeasureString(btn.Caption, captionFont)
                        textWidth = textSize.Width
                        ' Centred caption start. For example, a 100 px button with 70 px of text
                        ' starts at 15 px, which clears the 11 px LED margin.
                        textLeft = (btn.Width - textWidth) / 2.0F
                        check(textLeft >= 11.0F, $"""{btn.Caption}"" ({textWidth:0} px) clears the LED in the {btn.Width} px button (starts at {textLeft:0} px)")
                    Next
                End Using
                check(rxFocus.Left >= assignmentLabel.Right + 20, $"RX FOCUS sits right of the listing (gap {rxFocus.Left - assignmentLabel.Right} px)")

                For Each anchor As Control In {splitListen, rxFocus, rxLine}
                    ' Only direct children of the tab are compared, in the tab's own coordinates.
                    Dim overlaps = host.Controls.Cast(Of Control)().Where(Function(c) c.Visible AndAlso c IsNot anchor).ToList() _
                        .Where(Function(c) c.Bounds.IntersectsWith(anchor.Bounds)) _
                        .Select(Function(c) If(TryCast(c, Label)?.Text, c.GetType().Name) & " " & c.Bounds.ToString()).ToList()
                    check(overlaps.Count = 0, $"nothing else under {If(TryCast(anchor, ClassRemoteControlV2RigButton)?.Caption, "the RX FOCUS line")}" &
                          If(overlaps.Count > 0, ": " & String.Join(", ", overlaps), ""))
                Next

                ' Idle is captured first. The knob press then leaves RX on VFO B, and the check
                ' after the loop runs in that state.
                For Each state In {"idle", "rx-on-b"}
                    If state = "rx-on-b" Then
                        remote.OnVfoKnobChord(0)
                        Application.DoEvents()
                    End If
                    Using bmp As New Bitmap(host.Width, host.Height)
                        host.DrawToBitmap(bmp, New Rectangle(0, 0, host.Width, host.Height))
                        bmp.Save(Path.Combine(outDir, $"adv-{state}.png"), ImageFormat.Png)
                    End Using
                Next
                check(assignmentLabel.Right <= host.Width AndAlso assignmentLabel.Right < rxFocus.Left,
                      $"the RX-on-B listing fits left of RX FOCUS (right {assignmentLabel.Right} px)")
                ' Taken out of the shell and given back to its original parent before the shell is
                ' disposed, since disposing a form disposes its child controls.
                shell.Controls.Remove(host)
                hostParent.Controls.Add(host)
            End Using
        End Using

        ' VFO column: RX B under RX A, beside TX B, no badge overlapping
        ' anything in the column.
        hub = New ClassRigctldCommandHub()
        wireLog = New Wire()
        Using remote = NewPanel(hub, wireLog, True, "SPLITLISTEN", True)
            Using shell As New Form() With {.ShowInTaskbar = False, .StartPosition = FormStartPosition.Manual,
                                            .Location = New Point(-20000, -20000), .FormBorderStyle = FormBorderStyle.None,
                                            .BackColor = Color.FromArgb(28, 31, 38), .ClientSize = New Size(520, 200)}
                Dim badgeNames = {"_rxBadgeA", "_txBadgeA", "_rxBadgeB", "_txBadgeB"}
                Dim badgeControls = badgeNames.Select(Function(n) Field(Of ClassRemoteControlV2RxTxBadge)(remote, n)).ToArray()
                Dim columnControls As List(Of Control)
                ' Forced visible so all four badges render in the screenshots whatever state they
                ' start in.
                For Each b In badgeControls
                    b.Visible = True
                Next
                check(badgeControls(2).Left = badgeControls(0).Left AndAlso badgeControls(3).Left = badgeControls(1).Left AndAlso
                      badgeControls(2).Top = badgeControls(3).Top, $"RX B sits under RX A, beside TX B (RX B {badgeControls(2).Bounds}, TX B {badgeControls(3).Bounds})")

                ' The controls of the VFO column, without empty labels.
                columnControls = remote.Controls.Cast(Of Control)() _
                    .Where(Function(c) c.Left < 520 AndAlso c.Top >= 40 AndAlso c.Bottom <= 200 AndAlso (TypeOf c IsNot Label OrElse DirectCast(c, Label).Text.Length > 0)).ToList()
                For i As Integer = 0 To badgeControls.Length - 1
                    Dim badge = badgeControls(i)
                    Dim overlaps = columnControls.Where(Function(c) c IsNot badge AndAlso c.Bounds.IntersectsWith(badge.Bounds)) _
                        .Select(Function(c) If(TryCast(c, Label)?.Text, c.GetType().Name) & " " & c.Bounds.ToString()).ToList()
                    check(overlaps.Count = 0, $"{badgeNames(i)} overlaps nothing in the VFO column" & If(overlaps.Count > 0, ": " & String.Join(", ", overlaps), ""))
                Next
                ' Iterates the separate list, not remote.Controls, because each Add removes the
                ' control from the panel form's collection.
                For Each c In columnControls
                    shell.Controls.Add(c)
                Next
                shell.Show()

                ' Refreshes the badges from the current RX state before the first check reads
                ' them.
                Invoke(remote, "RefreshRxFocusState")
                check(Badges(remote) = "RX A 1 TX A 1 RX B 0 TX B 0", $"rendered RX on VFO A ({Badges(remote)})")
                For Each state In {"rx-on-a", "rx-on-b"}
                    ' RX FOCUS is on in this panel, so the B button moves RX to VFO B for the
                    ' second screenshot.
                    If state = "rx-on-b" Then Invoke(remote, "OnSetActiveVfo", 1)
                    Application.DoEvents()
                    Using bmp As New Bitmap(shell.ClientSize.Width, shell.ClientSize.Height)
                        shell.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
                        bmp.Save(Path.Combine(outDir, $"vfo-column-{state}.png"), ImageFormat.Png)
                    End Using
                Next
                check(Badges(remote) = "RX A 0 TX A 0 RX B 1 TX B 1", $"rendered RX on VFO B ({Badges(remote)})")
            End Using
        End Using
    End Sub

    Private Sub RunTooltipTests(check As Action(Of Boolean, String))
        Dim hub As New ClassRigctldCommandHub()
        Dim wireLog As New Wire()
        Using remote = NewPanel(hub, wireLog, True, "SPLITLISTEN", True)
            Dim tips = Field(Of ToolTip)(remote, "_panelToolTip")
            Dim names = {"_btnVfoKnobEnable", "_btnKnobModeRit", "_btnKnobModeXit", "_btnKnobModeSplit",
                         "_btnKnobModeSplitListen", "_btnRxFocus"}
            For Each name In names
                ' GetToolTip returns an empty string for a control without a tip, so a missing
                ' tooltip fails the length check instead of throwing.
                Dim text As String = tips.GetToolTip(CType(Field(Of ClassRemoteControlV2RigButton)(remote, name), Control))
                check(text.Length > 30, $"{name} has a tooltip ({text.Length} chars)")
            Next
            Dim listeningTip As String = tips.GetToolTip(CType(Field(Of ClassRemoteControlV2RigButton)(remote, "_btnKnobModeSplitListen"), Control))
            check(listeningTip.Contains("SPLIT on") AndAlso listeningTip.Contains("press again") AndAlso
                  listeningTip.Contains("keep transmitting on VFO B"),
                  "the SPLIT LISTEN tooltip says when it works, how to return and where you transmit")
            Dim focusTip As String = tips.GetToolTip(CType(Field(Of ClassRemoteControlV2RigButton)(remote, "_btnRxFocus"), Control))
            check(focusTip.Contains("waterfall") AndAlso focusTip.Contains("A goes back") AndAlso focusTip.Contains("Off:"),
                  "the RX FOCUS tooltip names the inputs that follow, the way back and the off state")
            check(names.Select(Function(n) tips.GetToolTip(CType(Field(Of ClassRemoteControlV2RigButton)(remote, n), Control))).All(Function(t) Not t.Contains("Ctrl+")),
                  "no tooltip names a key chord (operating words only)")

            ' The provider stays anchored to the panel form.
            Dim provider = GetType(ToolTip).GetProperty("TopLevelControl", BindingFlags.Instance Or BindingFlags.NonPublic)
            check(provider IsNot Nothing AndAlso provider.GetValue(tips) Is remote, "the panel tooltip provider is anchored to the panel form")
        End Using
    End Sub

    Private Sub AssertWire(check As Action(Of Boolean, String), wireLog As Wire, expected As String, name As String)
        Dim sent As String = wireLog.TakeNew()
        ' The expected and actual strings are appended only on failure, so passing lines stay
        ' short.
        check(sent = expected, name & If(sent = expected, "", $" — expected '{expected}', got '{sent}'"))
    End Sub

    Private Class Wire
        Public ReadOnly Sent As List(Of String) = New List(Of String)()
        Public Sub Record(data As Byte())
            ' Decoded as ASCII and only the trailing LF is trimmed, so a command is stored as "F
            ' 7012000". A CR before it would remain.
            Sent.Add(Encoding.ASCII.GetString(data).TrimEnd(ControlChars.Lf))
        End Sub
        Public Function TakeNew() As String
            ' Commands are joined with " | " in send order. An empty log gives "", which is what
            ' the "nothing sent" checks compare against.
            Dim joined As String = String.Join(" | ", Sent)
            Sent.Clear()
            Return joined
        End Function
    End Class
End Module
End Namespace
