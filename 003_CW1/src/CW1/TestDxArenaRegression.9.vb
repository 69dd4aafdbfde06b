Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

#Region "Paddle line: a single readout field"

    ''' <summary>The paddle line is a single readout field above the
    ''' status strip: it shows the own decode, and session messages and
    ''' macros leave it alone.</summary>
    Private Sub TestPaddleReadout()
        ' The form installs its own synchronization context; the
        ' caller's comes back afterwards.
        Dim vorherigerKontext As SynchronizationContext = SynchronizationContext.Current
        Try
            Using formArena As New FormContestArena
                formArena.ChkTx.Checked = False
                ' The second call carries the whole text "CQ ". The readout must show it once, not
                ' append it to the earlier "C".
                InvokePrivate(formArena, "Decoder_PaddleTextDecoded", "C", "C")
                InvokePrivate(formArena, "Decoder_PaddleTextDecoded", "CQ ", "Q ")
                Check("paddle line shows idle decoder characters with TX filter off",
                      formArena.TxtPaddleDecode.Text = "CQ ")
                ' Non-public instance methods are listed by name. The presence of
                ' Decoder_PaddleTextDecoded proves the list is really the form's, so the absence
                ' of any AutoStart name is not vacuous.
                Dim methodenNamen As List(Of String) = GetType(FormContestArena).GetMethods(
                                          Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                                      Select(Function(m) m.Name).ToList()
                Check("paddle: keying between runs starts no run — START (or F1) does; no start-by-keying routine is left in the form",
                      Not GetField(Of ClassContestArenaEngine)(formArena, "_engine").IsRunning AndAlso
                      Not methodenNamen.Any(Function(n) n.Contains("AutoStart")) AndAlso
                      methodenNamen.Contains("Decoder_PaddleTextDecoded"))

                ' Session messages no longer touch the decode readout
                ' (Round 23); the decoded text stays in place.
                InvokePrivate(formArena, "AppendConversation", Color.Gray, "· ", "SESSION STARTED")
                Check("session messages do not displace paddle decode",
                      formArena.TxtPaddleDecode.Text = "CQ ")
                InvokePrivate(formArena, "Engine_ConversationAppend", QsoConversationKind.OwnPaddle, "CQ DL2CC")
                ' The finished paddle over goes to the readout only, never into the transcript.
                Check("final paddle over replaces provisional text even with TX off",
                      formArena.TxtPaddleDecode.Text = "CQ DL2CC" AndAlso Not formArena.RtbConversation.Text.Contains("CQ DL2CC"))
                InvokePrivate(formArena, "Engine_ConversationAppend", QsoConversationKind.OwnTx, "NAME FRANK")
                Check("macros do not overwrite paddle decode",
                      formArena.TxtPaddleDecode.Text = "CQ DL2CC")
                InvokePrivate(formArena, "AppendPaddleDecodeSign", " ")
                Check("trailing word gap preserves completed paddle over",
                      formArena.TxtPaddleDecode.Text = "CQ DL2CC")
                InvokePrivate(formArena, "AppendPaddleDecodeSign", "T")
                Check("next keying starts a fresh decode line",
                      formArena.TxtPaddleDecode.Text = "T")
                ' 600 signs leave only the last 512 in the readout.
                InvokePrivate(formArena, "AppendPaddleDecodeSign", New String("E"c, 600))
                Check("decoder readout keeps a bounded trailing window",
                      formArena.TxtPaddleDecode.Text = New String("E"c, 512))

                ' Round 26: decoder line is quiet for straight key; the
                ' completed straight-key over remains the only visible record.
                formArena.ChkStraightKey.Checked = True
                ' With the straight key, single signs are not shown; the readout stays empty until
                ' a finished over arrives.
                InvokePrivate(formArena, "AppendPaddleDecodeSign", "X")
                Check("straight key waits for finalized decode",
                      formArena.TxtPaddleDecode.Text = "")
                InvokePrivate(formArena, "Engine_ConversationAppend", QsoConversationKind.OwnPaddle, "TU DL2CC")
                Check("straight key displays its completed over",
                      formArena.TxtPaddleDecode.Text = "TU DL2CC")

                ' In Competition the readout shows the completed own
                ' keying and, beside it, what the other side heard;
                ' practice keeps the readout too.
                formArena.CmbMode.Items.AddRange(New Object() {"Training", "Competition"})
                formArena.CmbMode.SelectedIndex = 1
                InvokePrivate(formArena, "UpdatePaddleReadoutMode")
                InvokePrivate(formArena, "CompletePaddleReadout", "CQ TEST DL2CC")
                ' Round 28: the readout shows what was heard at once,
                ' without holding it back.
                InvokePrivate(formArena, "Engine_OverUnderstood", "CQ · DL2CC", "")
                ' The heard text is shown with a leading "→ ".
                Check("Competition shows the own-keying readout and HEARD AS",
                      formArena.TxtPaddleDecode.Enabled AndAlso formArena.TxtPaddleDecode.Text = "CQ TEST DL2CC" AndAlso
                      formArena.LblPaddleHeard.Text = "→ CQ · DL2CC")
                formArena.CmbMode.SelectedIndex = 0
                InvokePrivate(formArena, "UpdatePaddleReadoutMode")
                Check("practice keeps the decoder readout",
                      formArena.TxtPaddleDecode.Enabled)

                ' Round 25: the decoder line ends exactly where the status
                ' strip begins.
                formArena.PerformLayout()
                Check("decoder line sits immediately above status indicators",
                      formArena.PanelPaddleDecode.Bottom = formArena.PanelStatus.Top)

                ' Round 29: the VFO up/down buttons sit next to the frequency
                ' readout, the transmit readout follows them, and the micro
                ' buttons leave the digits a room to breathe.
                InvokePrivate(formArena, "LayoutVfoRow", False)
                ' The buttons sit 6 px right of the readout and span its height. STEP keeps at
                ' least 12 px clear of them.
                Check("the VFO up/down buttons sit right of the frequency readout, stacked within its height",
                      formArena.BtnVfoUp.Left = formArena.SegVfo.Right + 6 AndAlso
                      formArena.BtnVfoDown.Left = formArena.BtnVfoUp.Left AndAlso
                      formArena.BtnVfoUp.Top = formArena.SegVfo.Top AndAlso
                      formArena.BtnVfoDown.Bottom = formArena.SegVfo.Bottom AndAlso
                      formArena.BtnVfoStep.Left >= formArena.BtnVfoUp.Right + 12 AndAlso
                      formArena.BtnVfoUp.Caption = "+" AndAlso formArena.BtnVfoDown.Caption = "-")
                InvokePrivate(formArena, "LayoutVfoRow", True)
                Check("split: the TX readout follows the buttons",
                      formArena.SegVfoTx.Left >= formArena.BtnVfoUp.Right + 12 AndAlso
                      formArena.BtnVfoStep.Left > formArena.SegVfoTx.Right)

                ' Round 31: the waterfall switch sits beside the VFO switch
                ' under the STYLE list, themed like it, hidden until the band
                ' is on like every band control.
                Check("WATERFALL sits beside the VFO switch under the STYLE list, themed like it, hidden until the band is on " &
                      $"(parent {formArena.ChkWaterfall.Parent?.Name}/{formArena.ChkVfo.Parent?.Name} top {formArena.ChkWaterfall.Top}/{formArena.ChkVfo.Top} " &
                      $"left {formArena.ChkWaterfall.Left} vs right {formArena.ChkVfo.Right} visible {formArena.ChkWaterfall.Visible} " &
                      $"fore {formArena.ChkWaterfall.ForeColor}/{formArena.ChkVfo.ForeColor} font {formArena.ChkWaterfall.Font}/{formArena.ChkVfo.Font})",
                      formArena.ChkWaterfall.Text = "WATERFALL" AndAlso Not formArena.ChkWaterfall.Visible AndAlso
                      formArena.ChkWaterfall.Parent Is formArena.ChkVfo.Parent AndAlso
                      formArena.ChkWaterfall.Top = formArena.ChkVfo.Top AndAlso
                      formArena.ChkWaterfall.Left >= formArena.ChkVfo.Right + 6 AndAlso
                      formArena.ChkWaterfall.ForeColor = formArena.ChkVfo.ForeColor AndAlso
                      formArena.ChkWaterfall.Font.Equals(formArena.ChkVfo.Font) AndAlso
                      formArena.ChkWaterfall.BackColor = formArena.ChkVfo.BackColor)

                ' Round 32 polish: a click into the waterfall's spots lands
                ' the station in the entry line — replacing an earlier
                ' attempt, caret at the end.
                formArena.TxtCall.Text = "DL"
                ' The lower-case spot is upper-cased, and the caret lands at 4, the length of
                ' "W6DQ".
                InvokePrivate(formArena, "Waterfall_SpotClicked", 14030000L, "w6dq")
                Check("a spot click puts the spotted call into the entry line, replacing what was there, caret at the end",
                      formArena.TxtCall.Text = "W6DQ" AndAlso
                       formArena.TxtCall.SelectionStart = 4 AndAlso formArena.TxtCall.SelectionLength = 0)
                ' The entry line is cleared so later steps start empty.
                formArena.TxtCall.Text = ""

                ' Activating the Arena with no waterfall window open is
                ' harmless.
                InvokePrivate(formArena, "OnActivated", EventArgs.Empty)
                ' This passes as long as OnActivated does not throw.
                Check("activating the Arena without a waterfall window is harmless", True)

                ' Round 33: SPOTS sits beside WATERFALL on the run bar, themed
                ' like the VFO switch, hidden until the band is on like every
                ' band control.
                Check("SPOTS sits beside WATERFALL on the run bar, themed like the VFO switch, hidden until the band is on",
                      formArena.ChkSpots.Text = "SPOTS" AndAlso Not formArena.ChkSpots.Visible AndAlso
                      formArena.ChkSpots.Parent Is formArena.ChkVfo.Parent AndAlso
                      formArena.ChkSpots.Top = formArena.ChkWaterfall.Top AndAlso
                      formArena.ChkSpots.Left >= formArena.ChkWaterfall.Right + 6 AndAlso
                      formArena.ChkSpots.ForeColor = formArena.ChkVfo.ForeColor AndAlso
                      formArena.ChkSpots.Font.Equals(formArena.ChkVfo.Font))

                ' The logbook sits above the conversation, separated by the
                ' draggable divider.
                Check("the logbook sits above the transcript and shows several QSOs",
                      formArena.PanelLog.Dock = DockStyle.Top AndAlso
                      formArena.PanelLog.Height >= 240 AndAlso
                      formArena.SplitterLog.Dock = DockStyle.Top AndAlso
                      formArena.PanelLog.Bottom <= formArena.PanelConversation.Top)

                ' Drag with an expanded drawer : the drawer takes its room
                ' from the transcript and its reserve comes back when the
                ' drawer closes again, so a drag that leaves the transcript
                ' just above its minimum and the drawer open is taken as far
                ' as it goes ...
                Dim ladeGroesse = formArena.ClientSize
                ' The drawer is closed first so the baseline minimum is measured without it.
                InvokePrivate(formArena, "SetStationPanelExpanded", False)
                formArena.PerformLayout()
                Dim minTranskript As Integer = InvokePrivateResult(formArena, "MinTranscriptHeight")
                ' The drag target leaves the transcript exactly 10 px above its minimum: with log
                ' 240, transcript 300 and minimum 120 it is 240 + 180 - 10 = 410, so the
                ' transcript ends at 130. The check allows 11 for one pixel of rounding.
                Dim druckHoehe As Integer = formArena.PanelLog.Height + (formArena.PanelConversation.Height - minTranskript) - 10
                ' Both the stored preference and the live panel height are set, so the layout pass
                ' treats the drag as the chosen height.
                SetField(formArena, "_preferredLogHeight", druckHoehe)
                formArena.PanelLog.Height = druckHoehe
                formArena.PerformLayout()
                Check($"the logbook dragged down leaves the transcript just above its minimum (transcript {formArena.PanelConversation.Height}, min {minTranskript})",
                      formArena.PanelLog.Height = druckHoehe AndAlso
                      formArena.PanelConversation.Height - minTranskript <= 11)
                InvokePrivate(formArena, "SetStationPanelExpanded", True)
                formArena.PerformLayout()
                Dim expandierteMin As Integer = InvokePrivateResult(formArena, "MinTranscriptHeight")
                ' The most the logbook may give up when the drawer opens is the drawer height less
                ' three transcript lines. A 120 px drawer with a 15 px font gives 120 - 45 = 75
                ' px. It is never negative.
                Dim expandierteReserve As Integer = Math.Max(0,
                    formArena.PanelStation.Height - 3 * formArena.RtbConversation.Font.Height)
                Check($"the drawer takes its room from the transcript ({formArena.PanelConversation.Height} >= {expandierteMin}), the logbook keeps {druckHoehe} less at most {expandierteReserve}",
                      formArena.PanelLog.Height >= druckHoehe - expandierteReserve AndAlso
                      formArena.PanelConversation.Height >= expandierteMin AndAlso
                      formArena.PanelConversation.Height < minTranskript AndAlso
                      expandierteMin = minTranskript -
                          Math.Min(formArena.PanelStation.Height, 3 * formArena.RtbConversation.Font.Height))

                ' ... and closing the drawer gives the room it took back to
                ' the transcript, the logbook untouched.
                InvokePrivate(formArena, "SetStationPanelExpanded", False)
                formArena.PerformLayout()
                Check("closing the drawer gives the room back to the transcript, the logbook untouched",
                      formArena.PanelLog.Height = druckHoehe AndAlso
                      formArena.PanelConversation.Height >= minTranskript)

                ' A short window keeps the transcript readable : the
                ' logbook gives way down to the splitter minimum and grows
                ' back once there is room again.
                formArena.ClientSize = ladeGroesse
                formArena.PerformLayout()
                Dim normaleLoghoehe As Integer = formArena.PanelLog.Height
                ' This asks for 90 px below the form's minimum height, so the layout is squeezed
                ' as far as the form allows.
                formArena.ClientSize = New Size(ladeGroesse.Width, formArena.MinimumSize.Height - 90)
                formArena.PerformLayout()
                Dim minHoehe As Integer = InvokePrivateResult(formArena, "MinTranscriptHeight")
                ' The check passes either way: the transcript keeps its minimum, or the logbook
                ' has already reached the splitter minimum and can give no more.
                Check($"a short window keeps the transcript readable (transcript {formArena.PanelConversation.Height}, min {minHoehe}, log {formArena.PanelLog.Height})",
                      formArena.PanelConversation.Height >= minHoehe OrElse
                      formArena.PanelLog.Height = formArena.SplitterLog.MinSize)
                Check("the logbook gave way, not below the splitter minimum",
                      formArena.PanelLog.Height < normaleLoghoehe AndAlso
                      formArena.PanelLog.Height >= formArena.SplitterLog.MinSize)
                formArena.ClientSize = ladeGroesse
                formArena.PerformLayout()
                Check($"the logbook grows back to its chosen height ({formArena.PanelLog.Height})",
                      formArena.PanelLog.Height = normaleLoghoehe)

                ' A taller window grows the transcript AND the logbook by
                ' the added height between them.
                Dim normaleKonsHoehe As Integer = formArena.PanelConversation.Height
                formArena.ClientSize = New Size(ladeGroesse.Width, ladeGroesse.Height + 300)
                formArena.PerformLayout()
                Dim logWachs As Integer = formArena.PanelLog.Height - normaleLoghoehe
                Dim kons_Wachs As Integer = formArena.PanelConversation.Height - normaleKonsHoehe
                ' The sum must be exactly 300, so no added pixel is lost between the two panels,
                ' and each side must get at least 30.
                Check($"a taller window grows logbook and transcript alike (log +{logWachs}, transcript +{kons_Wachs})",
                      logWachs >= 30 AndAlso kons_Wachs >= 30 AndAlso logWachs + kons_Wachs = 300)

                ' Shrunk back in small steps both settle on their former
                ' heights.
                For hoehe As Integer = ladeGroesse.Height + 300 - 7 To ladeGroesse.Height Step -7
                    formArena.ClientSize = New Size(ladeGroesse.Width, hoehe)
                    formArena.PerformLayout()
                Next
                formArena.ClientSize = ladeGroesse
                formArena.PerformLayout()
                Check($"shrunk back in small steps the logbook is at its chosen height again ({formArena.PanelLog.Height} vs {normaleLoghoehe})",
                      formArena.PanelLog.Height = normaleLoghoehe AndAlso
                      formArena.PanelConversation.Height = normaleKonsHoehe)

                ' With a small logbook the transcript takes most of a
                ' taller window, the logbook only a little.
                Dim kleineLoghoehe As Integer = formArena.SplitterLog.MinSize + 20
                SetField(formArena, "_preferredLogHeight", kleineLoghoehe)
                formArena.PanelLog.Height = kleineLoghoehe
                ' The share is anchored only after both the stored preference and the live height
                ' hold the small value. The growth below is measured against that share.
                InvokePrivate(formArena, "AnchorLogShare")
                formArena.PerformLayout()
                Dim kleineKonsHoehe As Integer = formArena.PanelConversation.Height
                formArena.ClientSize = New Size(ladeGroesse.Width, ladeGroesse.Height + 300)
                formArena.PerformLayout()
                logWachs = formArena.PanelLog.Height - kleineLoghoehe
                kons_Wachs = formArena.PanelConversation.Height - kleineKonsHoehe
                ' With the logbook 20 px above the splitter minimum it may take only 30 to 100 of
                ' the 300 px. The transcript needs at least 200.
                Check($"with a small logbook most of a taller window goes to the transcript (log +{logWachs}, transcript +{kons_Wachs})",
                      logWachs >= 30 AndAlso logWachs <= 100 AndAlso kons_Wachs >= 200 AndAlso
                      logWachs + kons_Wachs = 300)

                ' Back to the old height brings the small logbook back.
                formArena.ClientSize = ladeGroesse
                formArena.PerformLayout()
                Check("and the old height brings the small logbook back",
                      formArena.PanelLog.Height = kleineLoghoehe)
                ' The normal height and share are restored so the checks after this section see
                ' the default layout.
                SetField(formArena, "_preferredLogHeight", normaleLoghoehe)
                formArena.PanelLog.Height = normaleLoghoehe
                InvokePrivate(formArena, "AnchorLogShare")
                formArena.PerformLayout()

                ' Round 36: the Arena claims Esc from the waterfall window;
                ' every other key is left to it.
                Check("the Arena takes Esc from the waterfall window and leaves a letter to it",
                      formArena.HandleKeyFromWaterfall(Keys.Escape) AndAlso
                      Not formArena.HandleKeyFromWaterfall(Keys.A) AndAlso
                      Not formArena.HandleKeyFromWaterfall(Keys.Enter))

                ' Round 36: the VFO knob hotkeys are whichever window watches
                ' them — the last to claim answers, a release hands the chord
                ' back, and the held-key window suppression holds THEM too.
                ClassVfoKnobHotkeys.CaptureSuppressed = True
                ' Ctrl+Shift+3 is slot 0, 5 and 6 are slots 1 and 2, and 7 is slot 5. Ctrl without
                ' Shift, or Ctrl+Shift+4, maps to -1. ChordText prints a pair as "5 / 6", and -1
                ' as its second slot prints a single key.
                Check("VFO knob: the chord table maps the number row by slot and prints the captured keys",
                      ClassVfoKnobHotkeys.SlotOf(Keys.Control Or Keys.Shift Or Keys.D6) = 2 AndAlso
                      ClassVfoKnobHotkeys.SlotOf(Keys.Control Or Keys.Shift Or Keys.D7) = 5 AndAlso
                      ClassVfoKnobHotkeys.SlotOf(Keys.Control Or Keys.Shift Or Keys.D3) = 0 AndAlso
                      ClassVfoKnobHotkeys.SlotOf(Keys.Control Or Keys.D6) = -1 AndAlso
                      ClassVfoKnobHotkeys.SlotOf(Keys.Control Or Keys.Shift Or Keys.D4) = -1 AndAlso
                      ClassVfoKnobHotkeys.ChordText(1, 2) = "Ctrl+Shift+5 / 6" AndAlso
                      ClassVfoKnobHotkeys.ChordText(0, -1) = "Ctrl+Shift+3")
                Dim muehlAls As New KnobProbe
                Dim arenaAls As New KnobProbe
                ClassVfoKnobHotkeys.Claim(muehlAls)
                ClassVfoKnobHotkeys.Claim(arenaAls)
                ' Slot 2 goes to arenaAls, the last to claim. muehlAls then claims again and gets
                ' slot 5. Its release hands slot 6 back to arenaAls. After both releases slot 1
                ' reaches nobody.
                ClassVfoKnobHotkeys.Dispatch(2)
                ClassVfoKnobHotkeys.Claim(muehlAls)
                ClassVfoKnobHotkeys.Dispatch(5)
                ClassVfoKnobHotkeys.Release(muehlAls)
                ClassVfoKnobHotkeys.Dispatch(6)
                ClassVfoKnobHotkeys.Release(arenaAls)
                ClassVfoKnobHotkeys.Dispatch(1)
                Check("VFO knob: the window claimed last gets the chords, a release hands them back, nobody left drops them",
                      muehlAls.Slots.SequenceEqual({5}) AndAlso
                      arenaAls.Slots.SequenceEqual({2, 6}) AndAlso
                      ClassVfoKnobHotkeys.Current Is Nothing)

                ' Round 37: the Arena turns each knob slot into STEP clicks
                ' — slots 1/2 one, 5/6 five, 3/4 ten, slot 0 none.
                Check("VFO knob: the Arena tunes one STEP on the top knob, five on the lower, ten pressed, nothing on the button",
                      FormContestArena.VfoKnobClicks(1) = -1 AndAlso
                      FormContestArena.VfoKnobClicks(2) = 1 AndAlso
                      FormContestArena.VfoKnobClicks(5) = -5 AndAlso
                      FormContestArena.VfoKnobClicks(6) = 5 AndAlso
                      FormContestArena.VfoKnobClicks(3) = -10 AndAlso
                      FormContestArena.VfoKnobClicks(4) = 10 AndAlso
                      FormContestArena.VfoKnobClicks(0) = 0)

                ' Round 40: a mid-word speed change applies the instant it
                ' is called — the element in the air finishes at its
                ' current length — and the Box estimate is re-anchored by
                ' the keyed part's length at the new speed (twice the
                ' speed, half the length).
                Dim softSnd As New ClassWinkeySendBuffer
                Dim softKey As New ClassSoftwareCwKeyer(softSnd)
                Dim segmente As New List(Of Double)
                Dim segmentSperre As New Object
                softKey.HostWpm = 20
                softKey.SetSerialEcho(False)
                ' Only key-down segments are counted, so twelve E characters give twelve entries.
                ' The list is shared with this polling loop, so every access holds segmentSperre.
                softKey.OnSegment = Sub(keyDown As Boolean, dauerMs As Double)
                                        If Not keyDown Then Return
                                        SyncLock segmentSperre
                                            segmente.Add(dauerMs)
                                        End SyncLock
                                    End Sub
                softKey.Start()
                Try
                    For Each czeichen In "EEEEEEEEEEEE"
                        softSnd.AppendCharacter(czeichen)
                    Next
                    softKey.SignalWork()
                    ' The 6 s limit bounds the wait if the keyer stalls. Twelve Es at 20 WPM, a
                    ' dit plus a three-dit gap each, take about 12 × 240 ms ≈ 2.9 s.
                    Dim zeitlimit As Date = Date.UtcNow.AddSeconds(6)
                    Dim geschaltet As Boolean = False
                    Do
                        SyncLock segmentSperre
                            If Not geschaltet AndAlso segmente.Count >= 1 Then
                                softKey.HostWpm = 60
                                geschaltet = True
                            End If
                            If segmente.Count >= 12 Then Exit Do
                        End SyncLock
                        Thread.Sleep(10)
                    Loop While Date.UtcNow < zeitlimit
                Finally
                    ' Stop runs in Finally so the keyer is halted even when the wait throws.
                    softKey.Stop()
                End Try
                SyncLock segmentSperre
                    Check($"live speed: the dits keyed before the change are 60 ms, the later ones 20 ms ({segmente.Count} dits, first {If(segmente.Count > 0, segmente(0), 0):0}, last {If(segmente.Count > 0, segmente(segmente.Count - 1), 0):0} ms)",
                          segmente.Count = 12 AndAlso
                          Math.Abs(segmente(0) - 60) < 1 AndAlso
                          Math.Abs(segmente(segmente.Count - 1) - 20) < 1 AndAlso
                          segmente.Where(Function(d) Math.Abs(d - 20) < 1).Count >= 4)
                End SyncLock
                Dim freiheit As Long = 100_000
                Dim voranschlag20 As Long = ClassQsoOwnTxKeyer.ReanchoredStartTicks(freiheit, "DL2", 20)
                Dim voranschlag40 As Long = ClassQsoOwnTxKeyer.ReanchoredStartTicks(freiheit, "DL2", 40)
                ' At 20 WPM the 1500 to 3000 ms window is 25 to 50 dits of 60 ms. At 40 WPM the
                ' length must be half, within 2 ms of rounding. Empty text leaves the start
                ' unchanged.
                Check("live speed: the Box estimate is re-anchored by the keyed part's length at the new speed " &
                      $"(20 WPM {freiheit - voranschlag20} ms, 40 WPM {freiheit - voranschlag40} ms, nothing keyed 0)",
                      freiheit - voranschlag20 > 1500 AndAlso freiheit - voranschlag20 < 3000 AndAlso
                      Math.Abs(freiheit - voranschlag20 - 2 * (freiheit - voranschlag40)) <= 2 AndAlso
                      ClassQsoOwnTxKeyer.ReanchoredStartTicks(freiheit, "", 20) = freiheit)
                Check("decoder control fits and cannot take tab focus",
                      formArena.TxtPaddleDecode.Right <= formArena.PanelPaddleDecode.ClientSize.Width AndAlso
                      formArena.TxtPaddleDecode.Bottom <= formArena.PanelPaddleDecode.ClientSize.Height AndAlso
                      Not formArena.TxtPaddleDecode.TabStop AndAlso formArena.TxtPaddleDecode.ReadOnly)

            End Using
        Finally
            ' A new form installs its own synchronization context. Restoring it in Finally keeps
            ' later tests on the caller's context even when a check throws.
            SynchronizationContext.SetSynchronizationContext(vorherigerKontext)
        End Try
    End Sub

#End Region

End Module
End Namespace
