' Runs one long regression pass over a FormContestArena window and feeds each observed behaviour
' to Check as a description plus a Boolean outcome. The areas covered are layout, the transcript,
' entry fields, prefill, the log grid, paddle logging, the noise switches and the settings drawer.
' Private members and fields are reached through InvokePrivate, InvokePrivateResult, GetField and
' SetField, which take the member's name as a string, so renaming such a member breaks the test
' only at run time. All steps share the same form, so their order matters: later blocks depend on
' style selections, switch states and settings that earlier blocks set or restore. The thread's
' synchronization context is saved first and put back in the outer Finally.
Namespace CW1
    Partial Module TestDxArenaRegression

        Private Sub TestArenaClarity()
            ' Creating a Windows Forms control can install a WindowsFormsSynchronizationContext on
            ' the current thread, so the previous context is kept here and restored in the
            ' Finally, leaving later tests on the thread as they found it.
            Dim savedContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
            Try
                ' The Using block disposes the form even when a step throws, and the outer Finally
                ' still restores the synchronization context afterwards.
                Using form As New FormContestArena
                    ' The combos are painted asynchronously. Force both handles so
                    ' they are in place before the checks below run.
                    Dim styleHandle As IntPtr = form.CmbStyle.Handle
                    Dim modeHandle As IntPtr = form.CmbMode.Handle
                    ' After the combos are filled, the code assumes that CmbStyle's item order
                    ' matches the private _styles list, because every style switch below turns a
                    ' FindIndex result on _styles into a SelectedIndex.
                    InvokePrivate(form, "PopulateCombos")

                    ' STYLE is captioned: an uncaptioned dropdown leaves a first-time
                    ' user with no idea what it selects.
                    Check("the style list is captioned STYLE",
                          form.LblStyle.Text = "STYLE")

                    ' RX / TX / NOTES filter the transcript. They sit on the transcript
                    ' header and stay out of the row of keyer LEDs.
                    Check("RX/TX/NOTES filters sit on the transcript, not beside the LEDs",
                          form.ChkEye.Parent Is form.PanelShowBar AndAlso
                          form.ChkTx.Parent Is form.PanelShowBar AndAlso
                          form.ChkMon.Parent Is form.PanelShowBar AndAlso
                          form.ChkMon.Text = "NOTES" AndAlso
                          Not form.PanelStatus.Controls.Cast(Of Control)() _
                              .Any(Function(c) TypeOf c Is ClassRemoteControlV2CheckBox))

                    ' THE HOW-TO-START HINT: an empty idle transcript points the way.
                    Check("the idle transcript shows the start hint for the selected style",
                          GetField(Of Boolean)(form, "_startHintShown") AndAlso
                          form.RtbConversation.Text.StartsWith("HOW TO START — FIRST QSO (RST ONLY)") AndAlso
                          form.RtbConversation.Text.Contains("F1 calls CQ"))
                    ' AppendConversation takes a colour, a prefix and the text, and the check
                    ' below expects prefix and text joined as "· RUN STARTED" at the very start of
                    ' the transcript.
                    InvokePrivate(form, "AppendConversation", ClassTrainerConsoleTheme.NoteText,
                                  "· ", "RUN STARTED")
                    ' A real line must both clear the _startHintShown flag and replace the hint
                    ' text, otherwise the hint would stay above the first real line.
                    Check("the first real line replaces the start hint",
                          Not GetField(Of Boolean)(form, "_startHintShown") AndAlso
                          form.RtbConversation.Text.StartsWith("· RUN STARTED"))
                    ' ShowStartHint is called again on purpose after a real line exists, to prove
                    ' it declines to write over a transcript that is already in use.
                    InvokePrivate(form, "ShowStartHint")
                    ' The check passes only if the transcript still begins with the line appended
                    ' before ShowStartHint was called.
                    Check("a run's transcript is never overwritten by the hint",
                          form.RtbConversation.Text.StartsWith("· RUN STARTED"))

                    ' Adding a second line lets the next check count lines exactly: two appends
                    ' must give exactly two lines.
                    InvokePrivate(form, "AppendConversation", ClassTrainerConsoleTheme.NoteText,
                                  "· ", "PADDLE READY")
                    ' A trailing line feed would make Lines report a third, empty element, so the
                    ' Length = 2 test and the EndsWith test guard the same rule from two sides.
                    Check("the newest transcript line is the last line (no empty line below it)",
                          Not form.RtbConversation.Text.EndsWith(vbLf) AndAlso
                          form.RtbConversation.Lines.Last() = "· PADDLE READY" AndAlso
                          form.RtbConversation.Lines.Length = 2)

                    ' THE HEARD-AS READOUT: what the keyer said, as the parser reads it.
                    InvokePrivate(form, "Engine_OverUnderstood", "CALL KN6UDK · 599 · NR 1", "")
                    ' Engine_OverUnderstood was given the parsed text and an empty second
                    ' argument, and the label is expected to show that text behind a "→ " prefix,
                    ' unchanged.
                    Check("heard-as shows the parser's reading",
                          form.LblPaddleHeard.Text = "→ CALL KN6UDK · 599 · NR 1")
                    ' ResetPaddleReadout must clear the heard-as label as well as the paddle line,
                    ' so a stale reading cannot outlive the input it belonged to.
                    InvokePrivate(form, "ResetPaddleReadout")
                    ' An empty string, not a lone arrow, is the expected cleared state.
                    Check("clearing the paddle line clears heard-as too",
                          form.LblPaddleHeard.Text = "")

                    ' THE ESM CURSOR TARGET: for every style, the field the cursor goes
                    ' into when your call is sent.
                    Dim styles As List(Of QsoStyleDefinition) = GetField(Of List(Of QsoStyleDefinition))(form, "_styles")
                    ' The helper selects a style by id and returns the box that
                    ' GetEsmCursorTargetBox reports for it. An id missing from _styles gives -1,
                    ' which clears the combo selection rather than throwing.
                    Dim emptyZoneTarget = Function(styleId As String) As TextBox
                                              Dim i As Integer =
                                                  styles.FindIndex(Function(st) st.Id = styleId)
                                              ' The index is only written when it differs, so
                                              ' asking twice for the same style leaves the combo
                                              ' untouched.
                                              If form.CmbStyle.SelectedIndex <> i Then
                                                  form.CmbStyle.SelectedIndex = i
                                              End If
                                              Return form.GetEsmCursorTargetBox()
                                          End Function
                    ' The text boxes are shared between styles: TxtName holds ZONE in CQ WW, the
                    ' name in CWT and NAME in Standard, so all three expect the same control.
                    Check("ESM cursor target: CQ WW zone, CWT name, Standard NAME",
                          emptyZoneTarget("cqww") Is form.TxtName AndAlso
                          emptyZoneTarget("cwt") Is form.TxtName AndAlso
                          emptyZoneTarget("standard") Is form.TxtName)
                    ' SOTA puts the reference into the TxtQth box, while the two report-only
                    ' styles have no exchange field and land on RST R.
                    Check("ESM cursor target: SOTA reference, report-only styles RST R",
                          emptyZoneTarget("sota") Is form.TxtQth AndAlso
                          emptyZoneTarget("rst") Is form.TxtRstR AndAlso
                          emptyZoneTarget("dxped") Is form.TxtRstR)

                    ' THE TAB ORDER: CALL, RST S, RST R, then the exchange, so Shift+Tab
                    ' from the exchange field reaches RST R.
                    Check("Shift+Tab from the exchange reaches RST R (tab order CALL, RST S, RST R, exchange)",
                          form.TxtCall.TabIndex < form.TxtRstS.TabIndex AndAlso
                          form.TxtRstS.TabIndex < form.TxtRstR.TabIndex AndAlso
                          form.TxtRstR.TabIndex + 1 = form.TxtName.TabIndex AndAlso
                          form.TxtName.TabIndex < form.TxtQth.TabIndex)

                    ' PREFILL fills the country-file CQ zone.
                    form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "cqww")
                    ' The expected zone comes from the same country-file instance the form uses,
                    ' so the check does not depend on a hard-coded zone number. match.Resolved
                    ' guards against a lookup miss.
                    Dim match As CtyMatch = ClassCtyDat.Instance.Resolve("DL2CC")
                    ' PREFILL must be on before the call is entered, because PrefillFromDatabases
                    ' is expected to do nothing while it is off (see the PREFILL-off check further
                    ' down).
                    form.ChkPrefill.Checked = True
                    form.TxtCall.Text = "DL2CC"
                    ' The zone box is emptied so the prefill has a blank field to write into; a
                    ' typed value would be kept, as a later check shows.
                    form.TxtName.Text = ""
                    ' The prefill is run directly instead of waiting for a text-change event, so
                    ' the outcome does not depend on event timing.
                    InvokePrivate(form, "PrefillFromDatabases")
                    Check("PREFILL puts the country-file CQ zone into ZONE",
                          match.Resolved AndAlso form.TxtName.Text = match.CqZone.ToString())

                    ' THE COMPLETE PREFIX rule: a call fragment is not yet a prefix.
                    Check("complete prefix: K1, LT1, 4X4, 3DA0, 1A0; fragments LT / 1LT / K are not",
                          FormContestArena.HasCompletePrefix("K1LT") AndAlso
                          FormContestArena.HasCompletePrefix("LT1") AndAlso
                          FormContestArena.HasCompletePrefix("4X4AB") AndAlso
                          FormContestArena.HasCompletePrefix("3DA0RS") AndAlso
                          FormContestArena.HasCompletePrefix("1A0KM") AndAlso
                          Not FormContestArena.HasCompletePrefix("LT") AndAlso
                          Not FormContestArena.HasCompletePrefix("1LT") AndAlso
                          Not FormContestArena.HasCompletePrefix("K"))

                    ' Mid-call the zone stays empty; once the call is complete, the
                    ' prefix rule hits and the zone is filled.
                    InvokePrivate(form, "WipeFields", False, False)
                    ' "LT" is one of the fragments that HasCompletePrefix rejects above, so the
                    ' prefill must leave the zone blank here.
                    form.TxtCall.Text = "LT"
                    InvokePrivate(form, "PrefillFromDatabases")
                    Check("a call fragment leaves the zone empty",
                          form.TxtName.Text = "")
                    ' "K1LT" passes the complete-prefix rule, so this run is expected to fill the
                    ' zone.
                    form.TxtCall.Text = "K1LT"
                    InvokePrivate(form, "PrefillFromDatabases")
                    ' The expected value is resolved after the prefill. The order does not matter,
                    ' because Resolve only reads the country file.
                    match = ClassCtyDat.Instance.Resolve("K1LT")
                    Check("the complete call fills its zone",
                          form.TxtName.Text = match.CqZone.ToString())

                    ' A corrected call redoes a zone that PREFILL wrote...
                    form.TxtCall.Text = "KH6LT"
                    ' The zone box still holds the prefill's own value from the previous call, so
                    ' changing the call must replace it. The form therefore has to tell its own
                    ' fill apart from typed text.
                    InvokePrivate(form, "PrefillFromDatabases")
                    Check("a corrected call redoes a zone the prefill wrote",
                          form.TxtName.Text = ClassCtyDat.Instance.Resolve("KH6LT").CqZone.ToString())
                    ' ...but a zone YOU typed is never overwritten.
                    form.TxtName.Text = "15"
                    ' The value "15" was set by the test, not by the prefill, so the form must
                    ' treat it as typed by the user and keep it.
                    InvokePrivate(form, "PrefillFromDatabases")
                    Check("PREFILL never overwrites a zone you typed",
                          form.TxtName.Text = "15")
                    ' With PREFILL off, even an empty zone must stay empty.
                    form.ChkPrefill.Checked = False
                    form.TxtName.Text = ""
                    InvokePrivate(form, "PrefillFromDatabases")
                    Check("PREFILL off leaves the zone to your ears",
                          form.TxtName.Text = "")
                    ' PREFILL is switched back on because the spot-click block below relies on the
                    ' prefill running.
                    form.ChkPrefill.Checked = True

                    ' A CLICKED SPOT FILLS THE EXCHANGE AT ONCE: the waterfall click runs
                    ' the prefill.
                    form.CmbStyle.SelectedIndex =
                        styles.FindIndex(Function(st) st.Id = "iaru")
                    ' The fields are wiped first so the first spot click starts from empty boxes.
                    InvokePrivate(form, "WipeFields", False, False)
                    ' Clicking a spot must set CALL and run the prefill in one step; the exchange
                    ' is read straight after each click.
                    InvokePrivate(form, "Waterfall_SpotClicked", 7031730L, "SK9HQ")
                    Dim afterFirstSsb As String = form.TxtName.Text
                    ' A second station replaces the first station's exchange, because that value
                    ' was the form's own fill, not typed text.
                    InvokePrivate(form, "Waterfall_SpotClicked", 7029440L, "OZ1HQ")
                    Dim afterSecondSsb As String = form.TxtName.Text
                    ' Typing a value for the same station and clicking it again tests the rule
                    ' that a typed exchange survives a repeat click.
                    form.TxtName.Text = "18"
                    InvokePrivate(form, "Waterfall_SpotClicked", 7029440L, "OZ1HQ")
                    Dim afterTypedZone As String = form.TxtName.Text
                    ' A station with no special exchange entry is expected to get its ITU zone
                    ' from the country file in this style.
                    InvokePrivate(form, "Waterfall_SpotClicked", 7020000L, "DL1ABC")
                    Dim afterSecondClick As String = form.TxtName.Text
                    ' The interpolated message shows every value that was read, so a failing run
                    ' shows which click went wrong. CALL must end up holding the last clicked
                    ' station.
                    Check($"a clicked spot fills the exchange at once: SK9HQ {afterFirstSsb}, then OZ1HQ {afterSecondSsb}; a zone typed for the same station stays at a second click ({afterTypedZone}); an ordinary station gets its ITU zone ({afterSecondClick})",
                          afterFirstSsb = "SSA" AndAlso afterSecondSsb = "EDR" AndAlso
                          afterTypedZone = "18" AndAlso
                          afterSecondClick = ClassCtyDat.Instance.Resolve("DL1ABC").ItuZone.ToString() AndAlso
                          form.TxtCall.Text = "DL1ABC")

                    ' TAB IN a contest style: the ring wraps, and Shift+Tab is Tab's
                    ' mirror image.
                    InvokePrivate(form, "WipeFields", False, False)
                    ' CQ WW is selected again for the tab ring; the fields were wiped first so
                    ' leftover text does not affect the order.
                    form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "cqww")
                    ' GetNextEntryField(field, backwards) returns the neighbour in the style's
                    ' field ring, with wrap-around at both ends.
                    Dim stepNeighbor = Function(field As TextBox, backwards As Boolean) form.GetNextEntryField(field, backwards)
                    ' In CQ WW the ring runs CALL, RST S, RST R, ZONE and back to CALL, so QTH and
                    ' COMMENT are not part of it in this style.
                    Check("CQ WW: Tab from ZONE wraps to CALL, Shift+Tab from CALL goes to ZONE",
                          stepNeighbor(form.TxtName, False) Is form.TxtCall AndAlso
                          stepNeighbor(form.TxtCall, True) Is form.TxtName AndAlso
                          stepNeighbor(form.TxtCall, False) Is form.TxtRstS AndAlso
                          stepNeighbor(form.TxtRstR, False) Is form.TxtName)

                    ' TAB IN the standard style runs through to COMMENT and wraps to CALL.
                    form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "standard")
                    ' In Standard the ring is longer: QTH leads to COMMENT, and COMMENT wraps back
                    ' to CALL.
                    Check("Standard QSO: Tab runs CALL … COMMENT and wraps to CALL",
                          stepNeighbor(form.TxtQth, False) Is form.TxtComment AndAlso
                          stepNeighbor(form.TxtComment, False) Is form.TxtCall)

                    ' A STANDARD QSO shows RIT and BW on the entry line, clear of COMMENT.
                    Dim rigControls As Control() = {form.LblRit, form.SegRit, form.BtnRitUp, form.BtnRitDown,
                                                    form.LblBw, form.SegBw, form.BtnBwUp, form.BtnBwDown}
                    ' The RIT label must start at least 10 px right of COMMENT's right edge,
                    ' written as "not less than Right + 10". For example, COMMENT ending at 500
                    ' needs RIT at 510 or further right.
                    Check("Standard QSO shows RIT and BW, 10 px clear of COMMENT",
                          rigControls.All(Function(c) IntendedVisible(c)) AndAlso
                          IntendedVisible(form.TxtComment) AndAlso
                          Not (form.LblRit.Left < form.TxtComment.Right + 10))

                    ' BOX AUDIO: the partner is a voice on the Box sidetone, so RIT and
                    ' BW go, and they come back with PC audio.
                    Dim savedSwitches As Boolean() = {form.ChkQrn.Checked, form.ChkQrm.Checked,
                                                      form.ChkQsb.Checked, form.ChkFlutter.Checked}
                    ' QRN, QRM, QSB and flutter are switched off before availability is
                    ' recomputed, and the check then expects BOX AUDIO to be shown. The saved
                    ' states are written back afterwards.
                    form.ChkQrn.Checked = False : form.ChkQrm.Checked = False
                    form.ChkQsb.Checked = False : form.ChkFlutter.Checked = False
                    ' Availability is recomputed explicitly after the switch changes, before BOX
                    ' AUDIO is ticked.
                    InvokePrivate(form, "UpdateBoxAudioAvailability")
                    form.ChkBoxAudio.Checked = True
                    ' The same rigControls array is checked both ways: every control hidden with
                    ' Box audio and every control shown with PC audio.
                    Check("BOX AUDIO hides RIT and BW in a QSO style (the partner is on the Box sidetone)",
                          IntendedVisible(form.ChkBoxAudio) AndAlso
                          rigControls.All(Function(c) Not IntendedVisible(c)))
                    form.ChkBoxAudio.Checked = False
                    Check("PC audio brings them back",
                          rigControls.All(Function(c) IntendedVisible(c)))
                    ' The saved switch states are restored and availability is recomputed again,
                    ' so later blocks see the form as it was before this block.
                    form.ChkQrn.Checked = savedSwitches(0) : form.ChkQrm.Checked = savedSwitches(1)
                    form.ChkQsb.Checked = savedSwitches(2) : form.ChkFlutter.Checked = savedSwitches(3)
                    InvokePrivate(form, "UpdateBoxAudioAvailability")

                    ' The RIT and BW readouts refresh with every status tick.
                    Dim engine As ClassContestArenaEngine = GetField(Of ClassContestArenaEngine)(form, "_engine")
                    ' RIT is saved before being set to 30, because the engine object belongs to
                    ' the form and later checks read the form in its normal state.
                    Dim savedRit As Integer = engine.RitHz
                    engine.RitHz = 30
                    ' UpdateStatus is the status tick; the readouts must follow the engine only
                    ' when this runs.
                    InvokePrivate(form, "UpdateStatus")
                    ' BW is compared with the engine's value formatted using the invariant
                    ' culture, so a culture with digit grouping cannot make the text differ.
                    Check("a QSO style's status refreshes the RIT and BW readouts",
                          form.SegRit.DisplayText = "30" AndAlso
                          form.SegBw.DisplayText = engine.RxBandwidthHz.ToString(Globalization.CultureInfo.InvariantCulture))
                    ' The original RIT is put back and the status refreshed so the readout matches
                    ' it again.
                    engine.RitHz = savedRit
                    InvokePrivate(form, "UpdateStatus")

                    ' FREE TX stays OUT of the tab order.
                    Check("FREE TX is never in the tab order",
                          Not form.TxtKeyboardSend.TabStop AndAlso
                          Not CType(InvokePrivateResult(form, "EntryFieldRing"), List(Of TextBox)) _
                              .Contains(form.TxtKeyboardSend))

                    ' CQ WW is selected for the caret tests so that TxtName acts as the zone
                    ' field.
                    form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "cqww")

                    ' TAB into CALL: the cursor goes behind the call.
                    form.TxtCall.Text = "DL2CC"
                    ' PlaceEntryCaret is the placement used on entering a field; for a
                    ' five-character call the caret must sit at index 5 with nothing selected.
                    InvokePrivate(form, "PlaceEntryCaret", form.TxtCall)
                    Check("Tab into CALL puts the cursor after the call",
                          form.TxtCall.SelectionStart = 5 AndAlso form.TxtCall.SelectionLength = 0)

                    ' TAB into RST: only the S digit is marked.
                    form.TxtRstR.Text = "599"
                    ' In "599" the start index 1 with length 1 selects only the middle digit, so
                    ' typing a single digit replaces just that digit.
                    InvokePrivate(form, "PlaceEntryCaret", form.TxtRstR)
                    Check("Tab into RST marks only the S digit",
                          form.TxtRstR.SelectionStart = 1 AndAlso
                          form.TxtRstR.SelectionLength = 1 AndAlso
                          form.TxtRstR.SelectedText = "9")

                    ' TAB into the CQ zone: the value is selected, typing replaces it.
                    form.TxtName.Text = "14"
                    ' The two-character zone "14" must be selected from 0 to 2, so typing
                    ' overwrites it completely.
                    InvokePrivate(form, "PlaceEntryCaret", form.TxtName)
                    Check("Tab into the zone marks it whole",
                          form.TxtName.SelectionStart = 0 AndAlso form.TxtName.SelectionLength = 2)
                    ' The boxes are cleared and the first style is selected again so the log-grid
                    ' block starts from a neutral form.
                    form.TxtName.Text = ""
                    form.TxtCall.Text = ""
                    form.CmbStyle.SelectedIndex = 0

                    ' LOG EDITS: log cells are edited in place; time and result stay
                    ' read-only.
                    InvokePrivate(form, "SetupLogGrid")
                    ' The grid as a whole must be editable while the time and result columns are
                    ' locked individually, so cells are edited in place instead of through a
                    ' separate dialog.
                    Check("log cells edit in place; time and result stay locked",
                          Not form.DgvLog.ReadOnly AndAlso
                          form.DgvLog.Columns("ColTime").ReadOnly AndAlso
                          form.DgvLog.Columns("ColResult").ReadOnly AndAlso
                          Not form.DgvLog.Columns("ColCall").ReadOnly)

                    ' A FIXED LOG ROW is repainted clean.
                    Dim logRow As New QsoLogEntry() With {
                        .Callsign = "W4TT", .TrueCall = "W4TTA",
                        .RstSent = "599", .RstRcvd = "599", .TrueRst = "599",
                        .HasTruth = True, .CallOk = False, .RstOk = True, .NameOk = True, .QthOk = True}
                    ' The entry deliberately differs from its true call and has CallOk False, so
                    ' the result cell must start with ERR.
                    InvokePrivate(form, "AddLogRow", logRow)
                    ' AddLogRow is expected to append, so the new row is the last row of the grid.
                    Dim row As DataGridViewRow = form.DgvLog.Rows(form.DgvLog.Rows.Count - 1)
                    Check("a busted call shows ERR",
                          CStr(row.Cells("ColResult").Value).StartsWith("ERR"))
                    ' Correcting the entry and calling FormatLogRow on the same row simulates an
                    ' in-place edit being applied again.
                    logRow.Callsign = "W4TTA" : logRow.CallOk = True
                    InvokePrivate(form, "FormatLogRow", row, logRow)
                    ' Color.Empty means the cell has no colour of its own and uses the grid
                    ' default, so any error colouring from the busted call must be gone.
                    Check("an edited row is repainted clean",
                          CStr(row.Cells("ColResult").Value) = "OK" AndAlso
                          CStr(row.Cells("ColCall").Value) = "W4TTA" AndAlso
                          row.Cells("ColCall").Style.ForeColor = Color.Empty)

                    ' THE SENT SERIAL sits beside the sent report, read-only, and shows
                    ' only in serial contests such as WPX.
                    logRow.SerialSent = 7
                    ' A sent serial of 7 must be shown zero-padded to three digits, as "007".
                    InvokePrivate(form, "FormatLogRow", row, logRow)
                    Dim sntSerial As String = CStr(row.Cells("ColSntNr").Value)
                    ' The column's visibility is read right after each style switch, so it has to
                    ' follow the selected style immediately.
                    form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "wpx")
                    Dim srcVisible As Boolean = form.DgvLog.Columns("ColSntNr").Visible
                    form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "cqww")
                    Dim sntVisible As Boolean = form.DgvLog.Columns("ColSntNr").Visible
                    ' The first style without a Contest stands for a plain QSO style here.
                    form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Contest Is Nothing)
                    Dim qsoVisible As Boolean = form.DgvLog.Columns("ColSntNr").Visible
                    form.CmbStyle.SelectedIndex = 0
                    ' The interpolated message includes all three visibility readings.
                    ' DisplayIndex + 1 places the serial column directly right of the sent report.
                    Check($"Snt Nr '{sntSerial}' beside Snt, read-only, shown in WPX ({srcVisible}), not in CQ WW ({sntVisible}) or a QSO style ({qsoVisible})",
                          sntSerial = "007" AndAlso
                          form.DgvLog.Columns("ColSntNr").ReadOnly AndAlso
                          form.DgvLog.Columns("ColSntNr").DisplayIndex =
                              form.DgvLog.Columns("ColSnt").DisplayIndex + 1 AndAlso
                          srcVisible AndAlso Not sntVisible AndAlso Not qsoVisible)

                    ' THE EDIT GATE: no log edits in a Competition; in practice the log
                    ' may be edited.
                    Dim ownerEngine As ClassContestArenaEngine = GetField(Of ClassContestArenaEngine)(form, "_engine")
                    ' The form's engine is set as the log owner, so the edit gate reads the mode
                    ' from the same engine whose config is replaced below.
                    SetField(form, "_logOwner", ownerEngine)
                    form.CmbStyle.SelectedIndex = styles.FindIndex(Function(st) st.Id = "cqww")
                    ' Replacing _cfg directly sets Competition mode without starting a session.
                    SetField(ownerEngine, "_cfg",
                             New ContestArenaSessionConfig() With {.Mode = ContestArenaMode.Competition})
                    Check("no log edits in Competition",
                          Not CBool(InvokePrivateResult(form, "LogEditAllowed")))
                    ' The running flag is set directly, so FormatLogRow sees a Competition that is
                    ' in progress.
                    SetField(ownerEngine, "_IsRunning", True)
                    logRow.Callsign = "W4TTX" : logRow.CallOk = False
                    ' The entry is made wrong again so the live check must show ERR and the
                    ' theme's error colour on the call cell.
                    InvokePrivate(form, "FormatLogRow", row, logRow)
                    Check("a running Competition shows the log check live",
                          CStr(row.Cells("ColResult").Value).StartsWith("ERR") AndAlso
                              row.Cells("ColCall").Style.ForeColor = ClassTrainerConsoleTheme.ErrorText)
                    SetField(ownerEngine, "_IsRunning", False)
                    ' PileUp serves as the practice mode in which edits must be allowed.
                    SetField(ownerEngine, "_cfg",
                             New ContestArenaSessionConfig() With {.Mode = ContestArenaMode.PileUp})
                    Check("log edits allowed in practice",
                          CBool(InvokePrivateResult(form, "LogEditAllowed")))
                    ' The engine state is reset: _cfg is cleared, the first style is selected and
                    ' all log rows are removed so no test rows are left behind.
                    SetField(ownerEngine, "_cfg", Nothing)
                    form.CmbStyle.SelectedIndex = 0
                    form.DgvLog.Rows.Clear()

                    ' PADDLE LOGGING sits in the SETTINGS drawer, and its text is whole.
                    Check("the checkbox reads PADDLE LOGGING and fits the SETTINGS drawer",
                          form.ChkAutoLog.Text = "PADDLE LOGGING" AndAlso
                          form.ChkAutoLog.Parent Is form.PanelStation AndAlso
                          form.ChkAutoLog.Left +
                              TextRenderer.MeasureText(form.ChkAutoLog.Text,
                                                       form.ChkAutoLog.Font).Width + 24 <=
                          form.PanelStation.Width - 6)

                    ' EVERY CONTROL CARRIES A TOOLTIP.
                    Dim tips As ToolTip = CType(
                        form.GetType().GetField("_toolTip", Reflection.BindingFlags.Instance Or
                                                Reflection.BindingFlags.NonPublic).GetValue(form), ToolTip)
                    ' The ToolTip component above is read from the private _toolTip field. If that
                    ' field were renamed, GetField would return Nothing and GetValue would throw.
                    ' The array lists every control that must carry a tip.
                    Dim whole = New Control() {
                        form.CmbStyle, form.CmbMode, form.CmbLevel, form.CmbDuration,
                        form.BtnEsm, form.SegWpm, form.BtnMacros, form.BtnStartStop,
                        form.CmbBand, form.NudActivity, form.NudVoices, form.ChkBoxAudio,
                        form.BtnStation, form.ChkQrn, form.ChkQrm, form.ChkQsb,
                        form.ChkFlutter, form.ChkLids, form.ChkNoise,
                        form.TxtMyCall, form.TxtMyName, form.TxtMyQth, form.TxtMyNumber,
                        form.NudVolume, form.NudSidetoneVolume, form.NudPitch,
                        form.CmbTxDelay, form.ChkStraightKey, form.ChkN1MMBridge, form.ChkPrefill,
                        form.TxtCall, form.TxtRstS, form.TxtRstR, form.TxtName, form.TxtQth,
                        form.TxtComment, form.ChkAutoLog, form.TxtKeyboardSend,
                        form.RtbConversation, form.LblShow, form.ChkEye, form.ChkTx, form.ChkMon,
                        form.TxtPaddleDecode, form.LblPaddleHeard, form.DgvLog,
                        form.LedTx, form.LedRx, form.LedEsm, form.LedBox}
                    ' GetToolTip returns an empty string for a control without a tip, so comparing
                    ' with "" finds controls that are missing one; their names go into the
                    ' message.
                    Dim missing As List(Of String) =
                        whole.Where(Function(c) tips.GetToolTip(c) = "").Select(Function(c) c.Name).ToList()
                    Check("every control has a tooltip" _
                          & If(missing.Count > 0, " (missing: " & String.Join(", ", missing) & ")", ""),
                          missing.Count = 0)
                    ' AND SHORT: 100 characters max.
                    Dim verbose As List(Of String) =
                        whole.Where(Function(c) tips.GetToolTip(c).Length > 100).Select(Function(c) c.Name).ToList()
                    ' The limit is strict: a tip of exactly 100 characters passes, one of 101
                    ' fails.
                    Check("tooltips stay short (100 characters max)" _
                          & If(verbose.Count > 0, " (too long: " & String.Join(", ", verbose) & ")", ""),
                          verbose.Count = 0)
                    ' The transcript tip has to name the NOTES filter so the SHOW checkboxes are
                    ' explained.
                    Check("the transcript tooltip names the SHOW filters",
                          tips.GetToolTip(form.RtbConversation).Contains("NOTES"))

                    ' AUTO LOG: a call the user corrected by hand is kept.
                    form.ChkAutoLog.Checked = True
                    ' A call typed by the user that differs from the keyed suggestion is set
                    ' first, so the suggestion below has a manual correction to respect.
                    form.TxtCall.Text = "YF3GAI"
                    ' The arguments are the suggested call, exchange, an empty third value, the
                    ' report and two flags; this call must leave the hand-corrected CALL alone.
                    InvokePrivate(form, "Engine_AutoLogFieldsSuggested",
                                  "YR3FAI", "28", "", "599", True, False)
                    Check("AUTO LOG repeating an older keyed copy keeps the call the user corrected by hand",
                          form.TxtCall.Text = "YF3GAI")
                    ' After a wipe the auto log fills CALL again.
                    InvokePrivate(form, "WipeFields", True, False)
                    ' After WipeFields with its first flag True, the same suggestion must fill the
                    ' empty CALL box.
                    InvokePrivate(form, "Engine_AutoLogFieldsSuggested",
                                  "YR3FAI", "28", "", "599", True, True)
                    Check("after a wipe AUTO LOG fills CALL again",
                          form.TxtCall.Text = "YR3FAI")
                    ' And it keeps updating its own fill.
                    InvokePrivate(form, "Engine_AutoLogFieldsSuggested",
                                  "YR3FA", "28", "", "599", True, True)
                    Check("AUTO LOG keeps updating its own fill",
                          form.TxtCall.Text = "YR3FA")

                    ' THE GATE: the engine's candidate call follows the call box.
                    Dim gateEngine As ClassContestArenaEngine = GetField(Of ClassContestArenaEngine)(form, "_engine")
                    ' After the auto log's own fill, the engine's candidate call is expected to be
                    ' empty.
                    Dim cand0 As String = gateEngine.AutoLogEntryCall
                    InvokePrivate(form, "WipeFields", False, False)
                    ' A spot click writes CALL, and the engine's candidate must take that call.
                    InvokePrivate(form, "Waterfall_SpotClicked", 14026860L, "GM3YOR")
                    Dim cand1 As String = gateEngine.AutoLogEntryCall
                    ' A suggestion with an empty call must not wipe the call that the spot click
                    ' put into CALL.
                    InvokePrivate(form, "Engine_AutoLogFieldsSuggested",
                                  "", "14", "", "599", True, False)
                    Dim cand1b As String = form.TxtCall.Text
                    InvokePrivate(form, "WipeFields", False, False)
                    ' Wiping the fields must clear the candidate.
                    Dim cand2 As String = gateEngine.AutoLogEntryCall
                    ' Only the Text property is assigned here, yet the engine's candidate must
                    ' follow it, so the form passes the call box to the engine on a text change.
                    form.TxtCall.Text = "K1ZM"
                    Dim cand3 As String = gateEngine.AutoLogEntryCall
                    Check($"CALL box to AUTO LOG: own fill no ('{cand0}'), spot click '{cand1}' kept against an empty keyed call ('{cand1b}'), wipe '{cand2}', typed '{cand3}'",
                          cand0 = "" AndAlso cand1 = "GM3YOR" AndAlso cand1b = "GM3YOR" AndAlso
                          cand2 = "" AndAlso cand3 = "K1ZM")
                    ' THE NEWEST WINS: a keyed call replaces the typed one; a call typed
                    ' after it stays.
                    InvokePrivate(form, "Engine_AutoLogFieldsSuggested",
                                  "K1ZN", "5", "", "599", False, True)
                    ' A keyed call arriving after a typed one replaces it, and the candidate goes
                    ' back to empty because the box now holds the auto log's own value.
                    Dim replaced1 As String = form.TxtCall.Text
                    Dim replaced2 As String = gateEngine.AutoLogEntryCall
                    ' A call typed after the keyed one is newer, so the repeated suggestion must
                    ' not replace it and the candidate must follow the typed call.
                    form.TxtCall.Text = "K1ZM"
                    InvokePrivate(form, "Engine_AutoLogFieldsSuggested",
                                  "K1ZN", "5", "", "599", False, False)
                    Dim kept As String = form.TxtCall.Text
                    Dim kept2 As String = gateEngine.AutoLogEntryCall
                    Check($"newest wins: a keyed call replaces the typed one ('{replaced1}', box to AUTO LOG '{replaced2}'); typed after it, it stays ('{kept}', '{kept2}')",
                          replaced1 = "K1ZN" AndAlso replaced2 = "" AndAlso
                          kept = "K1ZM" AndAlso kept2 = "K1ZM")
                    ' The fields are wiped and paddle logging turned off so later blocks run
                    ' without suggestions changing CALL.
                    InvokePrivate(form, "WipeFields", False, False)
                    form.ChkAutoLog.Checked = False

                    ' THE PADDLE READOUT: heard-as clear of the decode line.
                    Check("heard-as fits beside the paddle line",
                          form.TxtPaddleDecode.Right < form.LblPaddleHeard.Left AndAlso
                          Not (form.LblPaddleHeard.Right > form.PanelPaddleDecode.ClientSize.Width))

                    ' THE SWITCH PRESETS: CLEAN / CALM / REAL / WILD / CUSTOM.
                    Dim applySwitches = Sub(preset As String) InvokePrivate(form, "ApplySwitchGroup", preset)
                    ' SwitchPresetMatches is read through InvokePrivateResult and converted to
                    ' Boolean for each preset name.
                    Dim presetActive = Function(preset As String) CType(InvokePrivateResult(form, "SwitchPresetMatches", preset), Boolean)
                    ' These are the six three-level switches that every preset sets together.
                    Dim allSwitches = New ClassRemoteControlV2CheckBox() {
                        form.ChkNoise, form.ChkQrn, form.ChkQrm, form.ChkQsb,
                        form.ChkFlutter, form.ChkLids}
                    ' This calls the protected CheckBox.OnClick through reflection, which advances
                    ' CheckState as a user click would when AutoCheck is on. Invoke dispatches
                    ' virtually, so an override in the derived checkbox also runs.
                    Dim settleSwitches = Sub(c As CheckBox) GetType(CheckBox).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(c, New Object() {EventArgs.Empty})
                    ' _styles is read again here; it is the same list as before, so the index
                    ' matches the combo order.
                    Dim contestStyle As Integer =
                        GetField(Of List(Of QsoStyleDefinition))(form, "_styles").FindIndex(Function(st) st.Id = "cqww")
                    form.CmbStyle.SelectedIndex = contestStyle
                    ' The BAND items are compared as strings, in order, so reordering the presets
                    ' also fails the check.
                    Check("contest BAND offers CLEAN / CALM / REAL / WILD / CUSTOM",
                          form.CmbBand.Items.Cast(Of Object)().Select(Function(o) CStr(o)).SequenceEqual({"CLEAN", "CALM", "REAL", "WILD", "CUSTOM"}))
                    ' CALM: noise, QRN and QSB; QRM, flutter and lids stay off.
                    applySwitches("CALM")
                    ' CALM is defined by checked states: three switches fully on and the other
                    ' three off.
                    Check("BAND CALM = noise + QRN + QSB in a contest",
                          form.ChkNoise.CheckState = CheckState.Checked AndAlso
                          form.ChkQrn.CheckState = CheckState.Checked AndAlso
                          form.ChkQsb.CheckState = CheckState.Checked AndAlso
                          Not form.ChkQrm.Checked AndAlso Not form.ChkFlutter.Checked AndAlso
                          Not form.ChkLids.Checked)
                    ' A preset hides the switches.
                    Check("preset switches stay hidden",
                          Not IntendedVisible(form.ChkQrn) AndAlso
                          Not IntendedVisible(form.ChkNoise))
                    ' REAL must set all six switches to Checked and also be recognised as the
                    ' active preset.
                    applySwitches("REAL")
                    Check("BAND REAL = every switch ON",
                          allSwitches.All(Function(c) c.CheckState = CheckState.Checked) AndAlso
                          presetActive("REAL"))
                    ' WILD uses the third state, Indeterminate, which these switches treat as
                    ' HEAVY.
                    applySwitches("WILD")
                    Check("BAND WILD = every switch HEAVY",
                          allSwitches.All(Function(c) c.CheckState = CheckState.Indeterminate) AndAlso
                          presetActive("WILD"))
                    ' CUSTOM must show all six switches, each three-state with the third state
                    ' meaning HEAVY.
                    applySwitches("CUSTOM")
                    Check("BAND CUSTOM shows all six three-level switches in a contest",
                          allSwitches.All(Function(c) IntendedVisible(c) AndAlso
                                         c.ThreeState AndAlso c.ThirdStateIsHeavy))
                    ' A three-level switch cycles OFF -> ON -> HEAVY -> OFF.
                    form.ChkQrm.CheckState = CheckState.Unchecked
                    ' Starting from Unchecked, three clicks must cycle through Checked and
                    ' Indeterminate back to Unchecked, the standard Windows Forms three-state
                    ' order.
                    settleSwitches(form.ChkQrm)
                    Dim afterOne As CheckState = form.ChkQrm.CheckState
                    settleSwitches(form.ChkQrm)
                    Dim afterTwo As CheckState = form.ChkQrm.CheckState
                    settleSwitches(form.ChkQrm)
                    Check("a contest switch cycles OFF -> ON -> HEAVY -> OFF",
                          afterOne = CheckState.Checked AndAlso
                          afterTwo = CheckState.Indeterminate AndAlso
                          form.ChkQrm.CheckState = CheckState.Unchecked)
                    ' CUSTOM stays open while the switches happen to match a preset.
                    For Each sw In allSwitches
                        ' Setting every switch to Checked equals the REAL pattern, yet CUSTOM must
                        ' stay the active choice; the selection is not re-derived from a pattern
                        ' that happens to match.
                        sw.CheckState = CheckState.Checked
                    Next
                    Check("CUSTOM stays open while the switches happen to match a preset",
                          presetActive("CUSTOM") AndAlso
                          IntendedVisible(form.ChkQrn))
                    ' A single HEAVY switch among ON switches matches no preset, so CUSTOM has to
                    ' remain active.
                    form.ChkQsb.CheckState = CheckState.Indeterminate
                    Check("one HEAVY switch is a CUSTOM mix",
                          presetActive("CUSTOM"))
                    ' CLEAN must both turn off and hide all six switches.
                    applySwitches("CLEAN")
                    Check("BAND CLEAN = every switch off and hidden",
                          allSwitches.All(Function(c) c.CheckState = CheckState.Unchecked AndAlso
                                                      Not IntendedVisible(c)))
                    ' The switch is changed from code, not through a click, and the BAND value
                    ' must still move to CUSTOM, so the form reacts to the checkbox state itself.
                    form.ChkQsb.Checked = True
                    Check("a switch change from elsewhere (bridge, profile) re-reads the BAND value",
                          presetActive("CUSTOM"))
                    form.ChkQrn.CheckState = CheckState.Indeterminate
                    ' QSO styles keep the same presets.
                    form.CmbStyle.SelectedIndex = 0
                    ' Index 0 is taken as a QSO style here; it must offer the same five presets in
                    ' the same order.
                    Check("QSO styles offer CLEAN / CALM / REAL / WILD / CUSTOM, as the contests",
                          form.CmbBand.Items.Cast(Of Object)().Select(Function(o) CStr(o)).SequenceEqual({"CLEAN", "CALM", "REAL", "WILD", "CUSTOM"}))
                    Check("QSO switches have three levels",
                          form.ChkQrn.ThreeState)
                    ' In a QSO style a switch that starts at Checked must move to HEAVY with one
                    ' click, as it does in a contest.
                    applySwitches("CUSTOM")
                    form.ChkQrm.CheckState = CheckState.Checked
                    settleSwitches(form.ChkQrm)
                    Check("a QSO switch cycles ON -> HEAVY",
                          form.ChkQrm.CheckState = CheckState.Indeterminate)
                    ' NOISE and LIDS are checked by name because QSO styles must show them in
                    ' CUSTOM as well.
                    Check("QSO styles show all six switches in CUSTOM, NOISE and LIDS included",
                          IntendedVisible(form.ChkQrn) AndAlso IntendedVisible(form.ChkNoise) AndAlso
                          IntendedVisible(form.ChkLids))

                    ' THE MY STATION drawer closes, and its key opens it again.
                    InvokePrivate(form, "SetStationPanelExpanded", False)
                    ' Closing the drawer must hide the panel and turn off the key's glow at the
                    ' same time.
                    Check("the MY STATION drawer closes",
                          Not IntendedVisible(form.PanelStation) AndAlso Not form.BtnStation.GlowActive)
                    ' The click handler is called directly with the key as sender; it must open
                    ' the drawer again and set the glow.
                    InvokePrivate(form, "BtnStation_Click", form.BtnStation, EventArgs.Empty)
                    Check("the MY STATION key opens the drawer and glows",
                          IntendedVisible(form.PanelStation) AndAlso form.BtnStation.GlowActive)
                    ' The drawer holds the station fields and per-run controls; RIT and
                    ' BW stay on the entry line.
                    Check("station fields and per-run controls live in the SETTINGS drawer, RIT/BW on the entry line",
                          form.TxtMyCall.Parent Is form.PanelStation AndAlso
                          form.NudVolume.Parent Is form.PanelStation AndAlso
                          form.ChkPrefill.Parent Is form.PanelStation AndAlso
                          form.CmbTxDelay.Parent Is form.PanelStation AndAlso
                          form.CmbBand.Parent Is form.PanelStation AndAlso
                          form.NudActivity.Parent Is form.PanelStation AndAlso
                          form.ChkBoxAudio.Parent Is form.PanelStation AndAlso
                          form.ChkAutoLog.Parent Is form.PanelStation AndAlso
                          form.PnlInput.Parent Is form.PanelStation AndAlso
                          form.ChkQrn.Parent Is form.PanelStation AndAlso
                          form.SegRit.Parent Is form.PanelEntry AndAlso
                          form.SegBw.Parent Is form.PanelEntry AndAlso
                          form.LblRit.Left > form.TxtRstR.Right AndAlso
                          Not form.SegBw.Bottom > form.PanelEntry.Height)
                    ' These are row tests: the second row starts below the first, and the
                    ' ChkAutoLog checkbox sits under PREFILL.
                    Check("the drawer's second row sits under the first and inside the drawer",
                          form.NudActivity.Top > form.TxtMyCall.Bottom AndAlso
                          form.PnlInput.Bottom <= form.PanelStation.Height AndAlso
                          form.ChkAutoLog.Top > form.ChkPrefill.Bottom)
                    ' Every control in the drawer, hidden or shown, must lie within its width and
                    ' height.
                    Check("the drawer's controls fit its width",
                          Enumerable.Cast(Of Control)(form.PanelStation.Controls).
                              All(Function(c) c.Right <= form.PanelStation.Width AndAlso
                                              c.Bottom <= form.PanelStation.Height))
                    ' No shown control in the drawer overlaps another.
                    Dim sharpClash = Function(target As Control) As String
                                         ' The lambda returns "" when nothing collides, or "target
                                         ' under other" naming the first shown control in the
                                         ' drawer whose bounds intersect the target's. The
                                         ' target's own visibility is not tested.
                                         Dim bounds As Rectangle = target.Bounds
                                         Dim other As Control = Enumerable.Cast(Of Control)(form.PanelStation.Controls).
                                             FirstOrDefault(Function(candidate As Control)
                                                                Return IntendedVisible(candidate) AndAlso
                                                                    candidate IsNot target AndAlso
                                                                    candidate.Bounds.IntersectsWith(bounds)
                                                            End Function)
                                         Return If(other Is Nothing, "", CStr(target.Name) & " under " & CStr(other.Name))
                                     End Function
                    ' Layout runs with True, then False, then True, so a second True pass must
                    ' give the same placement as the first, whatever the previous pass left
                    ' behind.
                    For Each pass In {True, False, True}
                        InvokePrivate(form, "LayoutRunRow", pass)
                        ' Each pass is checked under both CUSTOM, where the switches are shown,
                        ' and REAL, where they are hidden; that gives six checks in all.
                        For Each feel In {"CUSTOM", "REAL"}
                            applySwitches(feel)
                            Dim clash As String = sharpClash(form.CmbAudioOutput) &
                                                  sharpClash(form.LblAudioOutput)
                            ' With CUSTOM the drop-down starts 12 px right of LIDS; with REAL it
                            ' lines up with VOL. In both cases there must be no overlap, and the
                            ' label's measured text must fit the drop-down's width.
                            Check($"FEEL {feel}, CROWD {pass}: AUDIO OUTPUT aligns with VOL or clears CUSTOM, without overlap ({form.CmbAudioOutput.Bounds}, LIDS {form.ChkLids.Bounds}, clash '{clash}')",
                                  form.CmbAudioOutput.Parent Is form.PanelStation AndAlso
                                  form.CmbAudioOutput.Top = form.NudActivity.Top AndAlso
                                  form.LblAudioOutput.Top = form.LblActivity.Top AndAlso
                                  form.LblAudioOutput.Left = form.CmbAudioOutput.Left AndAlso
                                  (If(feel = "CUSTOM",
                                      form.CmbAudioOutput.Left = form.ChkLids.Right + 12,
                                      form.CmbAudioOutput.Left = form.NudVolume.Left)) AndAlso
                                  clash.Length = 0 AndAlso
                                  TextRenderer.MeasureText(form.LblAudioOutput.Text,
                                                           form.LblAudioOutput.Font).Width <=
                                      form.CmbAudioOutput.Width)
                        Next
                    Next
                    ' CUSTOM is left applied for the INPUT and PADDLE LOGGING placement checks
                    ' below.
                    applySwitches("CUSTOM")
                    ' The first item is the Windows default; AUDIO OUTPUT preselects the
                    ' device of Settings → Advanced, and choosing it writes that setting.
                    Check("AUDIO OUTPUT offers the Windows default first",
                          form.CmbAudioOutput.Items.Count >= 1 AndAlso
                          form.CmbAudioOutput.Items(0).ToString() = "Default (Windows)")
                    ' The global device setting is saved before it is changed; the Finally puts it
                    ' back even if a check throws.
                    Dim savedDeviceId As String = ClassGeneralSettingsStore.PCAudioOutputDeviceId
                    Dim savedDeviceName As String = ClassGeneralSettingsStore.PCAudioOutputDeviceName
                    Try
                        ' This device id is one the picker cannot find among present devices, as
                        ' the expected "(not connected)" suffix in the check shows.
                        ClassGeneralSettingsStore.PCAudioOutputDeviceId = "{0.0.0.00000000}.{regression-absent-device}"
                        ClassGeneralSettingsStore.PCAudioOutputDeviceName = "Regression Headphones"
                        ' The picker is filled again so it picks up the changed settings.
                        InvokePrivate(form, "PopulateAudioOutputPicker")
                        Check($"AUDIO OUTPUT preselects the Settings → Advanced device ({form.CmbAudioOutput.Text})",
                              form.CmbAudioOutput.Text = "Regression Headphones (not connected)")
                        ' Index 0 is the Windows default, which is stored as an empty id and an
                        ' empty name.
                        form.CmbAudioOutput.SelectedIndex = 0
                        Check("choosing AUDIO OUTPUT writes the Settings → Advanced device",
                              ClassGeneralSettingsStore.PCAudioOutputDeviceId = "" AndAlso
                              ClassGeneralSettingsStore.PCAudioOutputDeviceName = "")
                    Finally
                        ClassGeneralSettingsStore.PCAudioOutputDeviceId = savedDeviceId
                        ClassGeneralSettingsStore.PCAudioOutputDeviceName = savedDeviceName
                        ' The picker is filled again after restoring, so its selection matches the
                        ' restored setting.
                        InvokePrivate(form, "PopulateAudioOutputPicker")
                    End Try
                    ' INPUT sits right of FEEL and left of the AUDIO OUTPUT drop-down.
                    Check($"INPUT takes the switches' place right of FEEL, left of AUDIO OUTPUT ({form.PnlInput.Bounds})",
                          form.PnlInput.Left > form.CmbBand.Right AndAlso
                          form.LblInput.Left = form.PnlInput.Left AndAlso
                          form.PnlInput.Left <= form.ChkNoise.Left AndAlso
                          form.PnlInput.Right < form.CmbAudioOutput.Left)
                    ' PADDLE LOGGING sits under PREFILL.
                    Check($"PADDLE LOGGING sits under PREFILL ({form.ChkAutoLog.Bounds} / {form.ChkPrefill.Bounds})",
                          form.ChkAutoLog.Text = "PADDLE LOGGING" AndAlso
                          form.ChkAutoLog.Left = form.ChkPrefill.Left AndAlso
                          form.ChkAutoLog.Top > form.ChkPrefill.Bottom AndAlso
                          sharpClash(form.ChkAutoLog).Length = 0)
                    ' THE DEFAULTS of a fresh settings document.
                    Check("a new installation opens the MY STATION drawer the first time",
                          New ContestArenaSettings().StationPanelExpanded)
                    ' Three separate new settings objects are created, so each default is read
                    ' from a fresh instance.
                    Check("a new installation starts with ESM and PADDLE LOGGING on",
                          New ContestArenaSettings().EsmEnabled AndAlso
                              New ContestArenaSettings().AutoLogEnabled)
                    ' THE SETTINGS KEY: its caption fits.
                    Check("the SETTINGS caption fits its key",
                          form.BtnStation.Text = "SETTINGS" AndAlso
                          TextRenderer.MeasureText(form.BtnStation.Text, form.BtnStation.Font).Width + 16 <=
                          form.BtnStation.Width)
                    ' The SETTINGS key sits on the left of the header, above CALL.
                    Check("the MY STATION key sits on the left above CALL",
                          form.BtnStation.Left = form.TxtCall.Left AndAlso
                          (form.BtnStation.Anchor And AnchorStyles.Left) = AnchorStyles.Left)
                    ' The key must sit at or below the STYLE list's bottom and end inside the
                    ' header panel.
                    Check("the SETTINGS key sits under the STYLE list inside the header",
                          form.BtnStation.Parent Is form.PanelHeader AndAlso
                          form.BtnStation.Top >= form.CmbStyle.Bottom AndAlso
                          Not form.BtnStation.Bottom > form.PanelHeader.Height)
                    ' THE THIRD ROW: VFO, BANDS, WATERFALL, SPOTS, CONDX, LOC and UTC,
                    ' left to right, each label above its control.
                    Dim paired = New Control() {form.ChkVfo, form.ChkBands,
                                                form.ChkWaterfall, form.ChkSpots,
                                                form.CmbCondx, form.TxtBandLoc,
                                                form.LblUtcValue}
                    ' Each control's Left must lie strictly right of the previous control's Right.
                    ' Range(1, Length - 1) checks every neighbour pair; each label must share its
                    ' control's Left and sit above it.
                    Check($"VFO, BANDS, WATERFALL, SPOTS, CONDX, LOC and UTC sit left to right in the SETTINGS drawer's third row ({String.Join(" ", paired.Select(Function(c) $"{c.Name}@{c.Left}-{c.Right}/{c.Top}-{c.Bottom}"))}, CONDX label {form.LblCondx.Bounds})",
                          Enumerable.All(paired, Function(c) c.Parent Is form.PanelStation) AndAlso
                          Enumerable.All(Enumerable.Range(1, paired.Length - 1),
                              Function(n) paired(n).Left > paired(n - 1).Right) AndAlso
                          form.LblCondx.Left = form.CmbCondx.Left AndAlso
                          form.LblBandLoc.Left = form.TxtBandLoc.Left AndAlso
                          form.LblUtc.Left = form.LblUtcValue.Left AndAlso
                          form.LblCondx.Top < form.CmbCondx.Top AndAlso
                          form.LblBandLoc.Top < form.TxtBandLoc.Top AndAlso
                          form.LblUtc.Top < form.LblUtcValue.Top)
                    ' The band panel may contain only BAND and its two keys, so any other control
                    ' placed there fails.
                    Check("the band row keeps only BAND and its keys",
                          Enumerable.All(Enumerable.Cast(Of Control)(form.PanelBands.Controls),
                              Function(c) c Is form.CmbBand OrElse c Is form.BtnBandUp OrElse
                                          c Is form.BtnBandDown))
                    ' The key needs a gap of at least 4 px below the STYLE list; for example, a
                    ' list ending at 30 needs the key's Top at 34 or more.
                    Check("the SETTINGS key keeps clear of the STYLE list",
                          form.BtnStation.Top >= form.CmbStyle.Bottom + 4)
                    ' Docked order: header bar, settings drawer, VFO row, entry line.
                    Check("docked order: header, SETTINGS drawer, VFO row, entry line",
                          form.Controls.IndexOf(form.PanelHeader) > form.Controls.IndexOf(form.PanelStation) AndAlso
                          form.Controls.IndexOf(form.PanelStation) > form.Controls.IndexOf(form.PanelVfo) AndAlso
                          form.Controls.IndexOf(form.PanelVfo) > form.Controls.IndexOf(form.PanelEntry))
                    ' The S-meter sits on the VFO row, right of STEP.
                    InvokePrivate(form, "LayoutVfoRow", False)
                    ' The S-meter must start at least 12 px right of the STEP key.
                    Check("the S-meter sits right of STEP",
                          form.MeterS.Left >= form.BtnVfoStep.Right + 12)
                    ' RUN | S&P joins the entry line right of the last exchange field and
                    ' left of RIT; COMMENT keeps a usable width beside it.
                    Dim styleList As List(Of QsoStyleDefinition) = GetField(Of List(Of QsoStyleDefinition))(form, "_styles")
                    ' style and anchor are declared outside the loop and reused on each pass.
                    Dim style As Integer
                    Dim anchor As Control
                    ' Every FindIndex here must find a style; a -1 would make styleList(style)
                    ' throw inside the loop.
                    Dim withComment As Integer = styleList.FindIndex(Function(st) st.ShowComment)
                    Dim withQthField As Integer =
                        styleList.FindIndex(Function(st) Not st.ShowComment AndAlso st.ShowQth AndAlso
                                                         st.Contest IsNot Nothing)
                    ' COMMENT's current width is recorded before RUN | S&P is laid out and
                    ' compared with the width after it is turned off at the end.
                    Dim narrowEntry As Integer = form.TxtComment.Width
                    Dim wideEntry As Integer =
                        styleList.FindIndex(Function(st) st.Id = "dxped")
                    ' The styles are visited as wide, QTH, comment, wide, comment, so each layout
                    ' is checked after a different previous style and must not keep widths from
                    ' it.
                    For Each style In {wideEntry, withQthField, withComment,
                                       wideEntry, withComment}
                        form.CmbStyle.SelectedIndex = style
                        ' _opModeShown is forced on so LayoutEntryLine places RUN | S&P.
                        SetField(form, "_opModeShown", True)
                        InvokePrivate(form, "LayoutEntryLine")
                        ' The anchor is the last exchange field: COMMENT if the style shows it,
                        ' otherwise QTH, otherwise RST R.
                        anchor = If(styleList(style).ShowComment, CType(form.TxtComment, Control),
                                    If(styleList(style).ShowQth, CType(form.TxtQth, Control), form.TxtRstR))
                        ' RUN | S&P must start 12 px after the anchor and end 10 px before RIT.
                        ' Its vertical centre may differ from CALL's by at most 1 px, which allows
                        ' for integer halving: heights 24 and 23 on the same Top give centres 12
                        ' and 11.
                        Check($"{styleList(style).Id}: RUN | S&P sits right of {anchor.Name} on the entry line, clear of RIT ({form.PnlOpMode.Bounds}, last right {anchor.Right}, RIT {form.LblRit.Left})",
                              form.PnlOpMode.Parent Is form.PanelEntry AndAlso form.PnlOpMode.Left = anchor.Right + 12 AndAlso
                              form.PnlOpMode.Right = form.LblRit.Left - 10 AndAlso
                              form.BtnBwUp.Right <= form.BtnF12.Right AndAlso
                              Not (Math.Abs(form.PnlOpMode.Top + form.PnlOpMode.Height \ 2 -
                                   (form.TxtCall.Top + form.TxtCall.Height \ 2)) > 1))
                    Next
                    ' The loop ends on the comment style, so this checks the longest entry line:
                    ' BW's up key ends exactly where F12 ends, and the entry panel lines up with
                    ' the F-key panel.
                    Check($"the longest entry line still fits, BW's +/- keys end where F12 ends ({form.BtnBwUp.Right} / {form.BtnF12.Right})",
                          form.BtnBwUp.Right = form.BtnF12.Right AndAlso
                          form.BtnBwDown.Right < form.BtnBwUp.Left AndAlso
                          form.PanelEntry.Left = form.PanelFKeys.Left)
                    ' COMMENT keeps at least 140 px, and the exchange fields keep 10 px gaps in
                    ' NAME, QTH, COMMENT order.
                    Check($"COMMENT keeps a usable width beside RUN | S&P ({form.TxtComment.Width} px), fields in order",
                          form.TxtComment.Width >= 140 AndAlso
                          form.TxtQth.Left >= form.TxtName.Right + 10 AndAlso
                          form.TxtComment.Left >= form.TxtQth.Right + 10 AndAlso
                          form.LblComment.Left = form.TxtComment.Left)
                    ' Without RUN | S&P, COMMENT gets its full width back.
                    SetField(form, "_opModeShown", False)
                    ' With the flag off, the layout is rebuilt under the same comment style, and
                    ' COMMENT must return to the width recorded before the loop.
                    InvokePrivate(form, "LayoutEntryLine")
                    Check("without RUN | S&P COMMENT gets its full width back, clear of RIT",
                          form.TxtComment.Width = narrowEntry AndAlso
                          Not (form.LblRit.Left < form.TxtComment.Right + 10))
                End Using
            Finally
                ' The context saved at the start is restored even when a step fails or the form
                ' throws on dispose.
                Threading.SynchronizationContext.SetSynchronizationContext(savedContext)
            End Try
        End Sub

    End Module
End Namespace
