' Renders the host settings cards of FormRemoteConnect in an off-screen form, checks their layout
' and behaviour, and writes PNG pictures and a text report. RunTests drives the whole run. It
' shows the form, brings each card into view with BringToFrontThroughTabs, and drives controls
' directly or through private members found by reflection. It then checks each card with
' CardProblems, which is built on SeenBounds, and saves pictures through SaveCard, SaveColumn and
' DrawCard. The check closure shares the pass and fail counters and the report across every step,
' and an exception ends the run as one extra failure while keeping the lines already written.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading

Namespace CW1
''' <summary>
''' Draws the host settings of FormRemoteConnect with the serial keying card,
''' the rigctld launcher card, the additional CAT port and the ICOM waterfall
''' card the way the operator will see them, and writes the pictures into
''' %TEMP%\OpenShack-SerialKeyingLayout\.
'''
''' Draws into a form placed off screen, so the layout can be rendered and
''' checked on its own: the cards fit, nothing overlaps and nothing is clipped.
''' </summary>
Module TestSerialKeyingLayout
    ''' <summary>
    ''' Returns the report text with a summary line inserted in front once all counts are final; for
    ''' example, 40 passes and one failure give "Serial keying layout: 40 passed, 1 failed."
    ''' followed by one line per check in the order the checks ran.
    ''' </summary>
    Public Function RunTests() As String
        Dim passed As Integer = 0
        Dim failed As Integer = 0
        Dim report As New StringBuilder()
        ' The lambda captures passed, failed and report, so each check anywhere below updates the
        ' same counters and appends one PASS or FAIL line.
        Dim check As Action(Of Boolean, String) = Sub(ok, name)
                                                      If ok Then
                                                          passed += (1)
                                                      Else
                                                          failed += (1)
                                                      End If
                                                      report.AppendLine(If(ok, "PASS ", "FAIL ") & name)
                                                  End Sub

        ' The folder sits under the user's temp path; CreateDirectory creates it if it is missing
        ' and does nothing if it already exists.
        Dim outDir = Path.Combine(Path.GetTempPath(), "OpenShack-SerialKeyingLayout")
        Directory.CreateDirectory(outDir)

        ' The current context is saved before the Try so the Finally block can restore it even
        ' when the form's constructor throws.
        Dim savedContext = LicenseManager.CurrentContext
        Try


            ' The form is built under a design-time license context; the
            ' original context is restored at the end.
            LicenseManager.CurrentContext = New DesigntimeLicenseContext()

            ' Without a current synchronisation context, everything runs
            ' inline on this thread.
            SynchronizationContext.SetSynchronizationContext(Nothing)

            ' The form is placed off screen and kept out of the taskbar while
            ' its cards are rendered.
            Using form As New FormRemoteConnect()
                ' Manual start position is needed for Location to be honoured at Show; at -20000
                ' the form lies outside any desktop, yet Show still creates the window handles and
                ' runs layout, which DrawToBitmap and the measurements rely on.
                form.StartPosition = FormStartPosition.Manual
                form.Location = New Drawing.Point(-20000, -20000)
                form.ShowInTaskbar = False
                form.Show()

                ' Bring the card's tab to the front and scroll it into view
                ' before it is measured and drawn.
                BringToFrontThroughTabs(form.cardHostSerialKeying)
                ' DoEvents lets the pending layout and paint messages from the tab switch run
                ' before anything is measured.
                Application.DoEvents()

                ' The keying card must be visible with at least eleven of its
                ' controls shown.
                Dim visibleControls = form.cardHostSerialKeying.Controls.Cast(Of Control)().Count(Function(c) c.Visible)
                check(form.cardHostSerialKeying.Visible AndAlso visibleControls >= (11), $"The keying card is on screen with its controls ({visibleControls} visible)")

                ' The tab page's direct children are compared pairwise, each pair once, so eight
                ' cards give 28 comparisons; Rectangle.IntersectsWith treats cards whose edges
                ' only touch as not overlapping.
                Dim hostCards = form.tabSettingsRigHost.Controls.Cast(Of Control)().ToList()
                Dim hostCardOverlaps As New List(Of String)()
                For firstCard = 0 To hostCards.Count - 1
                    For secondCard = firstCard + 1 To hostCards.Count - 1
                        If hostCards(firstCard).Bounds.IntersectsWith(hostCards(secondCard).Bounds) Then
                            hostCardOverlaps.Add($"{hostCards(firstCard).Name} / {hostCards(secondCard).Name}")
                        End If
                    Next
                Next
                check(hostCardOverlaps.Count = (0), $"Host tab: none of its {hostCards.Count} cards overlaps another" & (If(hostCardOverlaps.Count > (0), ": " & String.Join(", ", hostCardOverlaps), "")))

                ' The Host tab reads from the top: Transceiver handling, PTT for
                ' Audio Modes, the serial keying card, the additional CAT port and
                ' the Rotator, in this order and 10 px apart.
                Dim cardsInOrder() As Control = {form.cardHostRigctldPower, form.cardHostAudioPtt, form.cardHostSerialKeying, form.cardHostCat, form.cardHostRotator}
                ' Each gap is a card's Top minus the Bottom of the card listed before it, so a
                ' card at Top 210 under one ending at 200 gives 10; a card that overlaps its
                ' predecessor or sits above it gives a zero or negative gap and fails.
                Dim cardGaps = Enumerable.Range(1, cardsInOrder.Length - 1).Select(Function(i) cardsInOrder(i).Top - cardsInOrder(i - 1).Bottom).ToList()
                check(cardGaps.All(Function(g) g = (10)), $"Host tab: Transceiver handling, PTT for Audio Modes, CW and PTT without a Box, additional CAT port, Rotator in this order, 10 px apart ({String.Join(", ", cardGaps)} px)")
                ' The picture starts 10 px above the first card and ends 10 px below the last; its
                ' width is taken from the last card's right edge plus 11, and cards keep their own
                ' Left offset.
                Dim columnTop As Integer = (cardsInOrder(0).Top - 10)
                Using column As New Drawing.Bitmap(cardsInOrder(4).Right + (11), cardsInOrder(4).Bottom + (10) - columnTop)
                    Using g = Graphics.FromImage(column)
                        g.Clear(form.tabSettingsRigHost.BackColor)
                    End Using
                    For Each card In cardsInOrder
                        ' Each card is rendered to its own bitmap with DrawToBitmap and copied
                        ' onto the column at the card's position relative to columnTop.
                        Using bmp As New Drawing.Bitmap(card.Width, card.Height)
                            card.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, card.Width, card.Height))
                            Using g = Graphics.FromImage(column)
                                g.DrawImage(bmp, card.Left, card.Top - columnTop)
                            End Using
                        End Using
                    Next
                    column.Save(Path.Combine(outDir, "host-tab-ptt-keying-cat.png"), System.Drawing.Imaging.ImageFormat.Png)
                End Using

                ' Every card on the Host tab sits 10 to 24 px below the one above
                ' it, so no hole is left where a card moved out.
                Dim hostColumnCards = hostCards.OrderBy(Function(c) c.Top).ToList()
                Dim hostColumnGaps = Enumerable.Range(1, hostColumnCards.Count - 1).Select(Function(i) hostColumnCards(i).Top - hostColumnCards(i - 1).Bottom).ToList()
                check(hostColumnGaps.All(Function(g) g >= (10) AndAlso g <= (24)), $"Host tab: every card 10-24 px below the one above it, no hole left where a card moved out ({Enumerable.Min(hostColumnGaps)}-{Enumerable.Max(hostColumnGaps)} px)")

                ' ============ The serial keying card ============================
                ' The card with a choice of COM ports, CW on DTR and PTT on RTS.

                form.cmbHostSerialKeyingPort.Items.Clear()
                form.cmbHostSerialKeyingPort.Items.AddRange(New Object() {"Same as rigctld (COM5)", "COM5", "COM7"})
                form.cmbHostSerialKeyingPort.SelectedIndex = (0)
                form.cmbHostSerialKeyingCw.SelectedItem = "DTR"
                form.cmbHostSerialKeyingPtt.SelectedItem = "RTS"
                form.cbHostSerialKeyingCw.Checked = True
                form.cbHostSerialKeyingPtt.Checked = True
                ' Exactly two line choices without an Off entry are expected, because switching a
                ' line on or off belongs to the checkbox beside the list.
                check(form.cmbHostSerialKeyingCw.Items.Count = (2) AndAlso form.cmbHostSerialKeyingPtt.Items.Count = (2) AndAlso Not form.cmbHostSerialKeyingCw.Items.Contains("Off") AndAlso Not form.cmbHostSerialKeyingPtt.Items.Contains("Off"), "CW on / PTT on: the line lists offer DTR and RTS only, the checkbox switches the line on")
                check(form.btnHostSerialKeyingTest.Width = (150) AndAlso form.btnHostSerialKeyingPttTest.Width = (150), "The two test buttons have the width the form gives its buttons at Load (150)")

                ' Show every status text on the card, check that it fits and save
                ' four of them as pictures.
                Dim keyingStatusSamples(17) As (text As String, level As FormRemoteConnect.HostSerialKeyingLevel, why As String)
                keyingStatusSamples(0) = ("ready", FormRemoteConnect.HostSerialKeyingLevel.Running, "Ready: CW on DTR, PTT on RTS of COM5. rigctld uses the same port through OpenShack.")
                keyingStatusSamples(1) = ("off", FormRemoteConnect.HostSerialKeyingLevel.Off, "Off.")
                keyingStatusSamples(2) = ("box", FormRemoteConnect.HostSerialKeyingLevel.Off, "An OpenShack Box is connected. The Box keys the radio, so this stays off.")
                keyingStatusSamples(3) = ("box-session", FormRemoteConnect.HostSerialKeyingLevel.Note, "An OpenShack Box is connected. The Box keys the radio, so this stays off. The port stays shared with rigctld until the operator has left.")
                keyingStatusSamples(4) = ("no-rig-port", FormRemoteConnect.HostSerialKeyingLevel.Note, "Set the radio's COM port in ""Internal rigctld"" at the top of this tab first.")
                keyingStatusSamples(5) = ("network-rig", FormRemoteConnect.HostSerialKeyingLevel.Note, "rigctld does not use a COM port here. Choose the COM port that keys the radio.")
                keyingStatusSamples(6) = ("same-line", FormRemoteConnect.HostSerialKeyingLevel.Note, "CW and PTT cannot both be on DTR. Choose different lines.")
                keyingStatusSamples(7) = ("conflict", FormRemoteConnect.HostSerialKeyingLevel.Note, "COM25 is already set for the micro STACK MAX on this tab. Choose another port here or there.")
                keyingStatusSamples(8) = ("conflict-icom", FormRemoteConnect.HostSerialKeyingLevel.Note, "COM25 is already set for the ICOM Waterfall's Dedicated COM source on this tab. Choose another port here or there.")
                keyingStatusSamples(9) = ("needs-autostart", FormRemoteConnect.HostSerialKeyingLevel.Note, "COM25 is the rigctld port. Tick ""automatically start rigctld.exe"" at the top so OpenShack can share the port.")
                keyingStatusSamples(10) = ("deferred", FormRemoteConnect.HostSerialKeyingLevel.Note, "An operator is connected. The change takes effect when the operator has left.")
                keyingStatusSamples(11) = ("pending", FormRemoteConnect.HostSerialKeyingLevel.Note, "COM25 will be used. Takes effect when you go back to the Operate tab.")
                keyingStatusSamples(12) = ("client", FormRemoteConnect.HostSerialKeyingLevel.Note, "A client is connected. Test when the station is free.")
                keyingStatusSamples(13) = ("ptt-off", FormRemoteConnect.HostSerialKeyingLevel.Note, "Tick ""PTT on"" first.")
                keyingStatusSamples(14) = ("cw-off", FormRemoteConnect.HostSerialKeyingLevel.Note, "Tick ""CW on"" first.")
                keyingStatusSamples(15) = ("in-use", FormRemoteConnect.HostSerialKeyingLevel.Fault, "COM25 is in use by another program. Close it there, then tick the box again.")
                keyingStatusSamples(16) = ("not-there", FormRemoteConnect.HostSerialKeyingLevel.Fault, "COM25 is not there. Is the radio switched on and the USB cable plugged in?")
                keyingStatusSamples(17) = ("lost", FormRemoteConnect.HostSerialKeyingLevel.Fault, "COM25 stopped working. Is the radio switched off or the USB cable pulled?")
                Dim statusProblems As New List(Of String)()
                For Each sample In keyingStatusSamples
                    ' Each text is shown in turn, and DoEvents lets the card lay out again before
                    ' CardProblems measures it; problems are tagged with the sample's tag, and
                    ' only four samples are saved as pictures.
                    form.ShowHostSerialKeyingStatus(sample.why, sample.level)
                    Application.DoEvents()
                    Dim sampleProblems = CardProblems(form.cardHostSerialKeying)
                    statusProblems.AddRange(sampleProblems.Select(Function(p) $"[{sample.text}] {p}"))
                    If sample.text = "ready" OrElse sample.text = "box" OrElse sample.text = "needs-autostart" OrElse sample.text = "not-there" Then
                        SaveCard(form.cardHostSerialKeying, Path.Combine(outDir, $"keying-card-{sample.text}.png"))
                    End If
                Next
                ' The check counts every problem, but the message lists only the first four to
                ' keep the report line short.
                check(statusProblems.Count = (0), $"Keying card: every caption and all {keyingStatusSamples.Length} status texts fit, nothing overlaps" & (If(statusProblems.Count > (0), ": " & String.Join(" | ", statusProblems.Take(4)), "")))

                ' ============ The rigctld launcher card with the shared-port note
                Dim rigctldNotes() As String = {
                        "Keying without a Box shares COM25. OpenShack opens it and starts rigctld with -r 127.0.0.1:65535 instead.",
                        "Keying without a Box will share COM25: OpenShack opens it and starts rigctld with a local address instead."}
                ' The problem list is reused for the rigctld card and starts empty; only problems
                ' that name the note label are kept, so an overlap counts whichever side the label
                ' is on.
                statusProblems.Clear()
                Dim renderedCount As Integer = (0)
                For Each note In rigctldNotes
                    ' The command line is filled in on each pass so the caption beside the note
                    ' holds realistic text; renderedCount numbers the pictures 0 and 1.
                    form.lblRigctldSerialKeyingNote.Text = note
                    form.lblRigctldSerialKeyingNote.Visible = True
                    form.txtRigctldCmdLine.Text = "-m 3073 -r COM25 -s 115200 -t 4532 -T 127.0.0.1"
                    Application.DoEvents()
                    statusProblems.AddRange(CardProblems(form.cardHostRigctldLauncher).Where(Function(p) p.Contains("lblRigctldSerialKeyingNote")))
                    SaveCard(form.cardHostRigctldLauncher, Path.Combine(outDir, $"rigctld-card-note-{renderedCount}.png"))
                    renderedCount += (1)
                Next
                check(statusProblems.Count = (0), "rigctld card: the shared-port note fits beside the command line caption, nothing overlaps" & (If(statusProblems.Count > (0), ": " & String.Join(" | ", statusProblems.Take(4)), "")))

                ' ============ The additional CAT port card ======================
                ' The transport list offers (none), COM and TCP and starts on
                ' (none); with (none) the COM and TCP fields are greyed.
                Dim initializeCatControls = GetType(FormRemoteConnect).GetMethod("InitializeCatControls", BindingFlags.Instance Or BindingFlags.NonPublic)
                Dim applyCatRoleVisibility = GetType(FormRemoteConnect).GetMethod("ApplyCatRoleVisibility", BindingFlags.Instance Or BindingFlags.NonPublic)
                initializeCatControls.Invoke(form, Nothing)
                check(form.cmbCatRole.Items.Count = (3) AndAlso CStr(form.cmbCatRole.Items(0)) = "(none)" AndAlso CStr(form.cmbCatRole.SelectedItem) = "(none)", "Additional CAT port: Transport offers (none), COM, TCP and starts on (none)")
                ' The private role field is set to "Host" before the transport loop applies
                ' visibility for each choice.
                GetType(FormRemoteConnect).GetField("_currentInstanceRole", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(form, "Host")
                Dim catFieldsPerRole As New List(Of String)()
                ' For each transport the enabled state of the COM and TCP fields is logged as INFO
                ' rather than checked; the file name drops the parentheses, so "(none)" becomes
                ' cat-card-none.png and "COM" becomes cat-card-com.png.
                For Each roleName In {"(none)", "COM", "TCP"}
                    form.cmbCatRole.SelectedItem = roleName
                    applyCatRoleVisibility.Invoke(form, Nothing)
                    Application.DoEvents()
                    catFieldsPerRole.Add($"{roleName}: com={form.cmbHostComPort.Enabled} tcp={form.txtHostTcpIp.Enabled}")
                    BringToFrontThroughTabs(form.cardHostCat)
                    SaveCard(form.cardHostCat, Path.Combine(outDir, $"cat-card-{roleName.Trim("("c, ")"c).ToLowerInvariant()}.png"))
                Next
                report.AppendLine("INFO additional CAT port fields: " & String.Join("; ", catFieldsPerRole))
                ' The transport is reset to (none) and visibility applied again so the check below
                ' sees the greyed state.
                form.cmbCatRole.SelectedItem = "(none)"
                applyCatRoleVisibility.Invoke(form, Nothing)
                check(Not form.cmbHostComPort.Enabled AndAlso Not form.cmbHostComBaud.Enabled AndAlso Not form.txtHostTcpIp.Enabled AndAlso Not form.txtHostTcpPort.Enabled, "Additional CAT port: with (none) the COM and TCP fields are greyed")
                ' The keying card's tab is brought back to the front after the pass through the
                ' CAT card.
                BringToFrontThroughTabs(form.cardHostSerialKeying)

                ' ============ The ICOM waterfall on a shared port ===============
                ' The ICOM waterfall's Dedicated COM port conflicts with the keying
                ' port only while the waterfall is on and uses that source; on the
                ' rigctld source it shares the rigctld port.
                Dim findConflict As New Func(Of String, String)(Function(port) CStr(GetType(FormRemoteConnect).GetMethod("FindHostSerialKeyingPortConflict", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, New Object() {port})))
                ' COM11 is added if absent because setting SelectedItem to a value that is not in
                ' the list does not select it.
                If Not form.cmbIcomEndpoint.Items.Contains("COM11") Then form.cmbIcomEndpoint.Items.Add("COM11")
                form.cmbIcomEndpoint.SelectedItem = "COM11"
                form.cbIcomWaterfallSupport.Checked = True
                ' The sequence is rigctld source (no conflict), then Dedicated COM (conflict),
                ' then waterfall off (no conflict); the source is set back to rigctld afterwards.
                form.cmbIcomSource.SelectedItem = "rigctld"
                check(findConflict.Invoke("COM11") = "", "ICOM Waterfall on source rigctld with a stale COM11 in Dedicated COM: no conflict (it shares the rigctld port)")
                form.cmbIcomSource.SelectedItem = "Dedicated COM"
                check(findConflict.Invoke("COM11") = "the ICOM Waterfall's Dedicated COM source", "ICOM Waterfall on Dedicated COM COM11: conflict, named")
                form.cbIcomWaterfallSupport.Checked = False
                check(findConflict.Invoke("COM11") = "", "ICOM Waterfall switched off with Dedicated COM COM11: no conflict")
                form.cmbIcomSource.SelectedItem = "rigctld"

                ' The SPE amplifier holds its port only while it is switched on.
                If Not form.cmbSpeComPort.Items.Contains("COM11") Then form.cmbSpeComPort.Items.Add("COM11")
                form.cmbSpeComPort.SelectedItem = "COM11"
                form.cbSpeAmplifier.Checked = False
                check(findConflict.Invoke("COM11") = "", "SPE amplifier switched off with COM11 left in its list: no conflict")
                form.cbSpeAmplifier.Checked = True
                check(findConflict.Invoke("COM11") = "the SPE amplifier", "SPE amplifier on COM11: conflict, named")
                form.cbSpeAmplifier.Checked = False

                ' The rigctld card and the ICOM waterfall card show their notes for
                ' each launcher path: waterfall off, Dedicated COM source, rigctld
                ' started on a COM port, a network rig, automatic start off and an
                ' external rigctld.
                form.lblRigctldSerialKeyingNote.Visible = False
                ' Per sample: tag, waterfall on, source, automatic start, external rigctld,
                ' command line, expected visibility of the rigctld card note and of the waterfall
                ' card note, expected UDP field, and the expected start of the note text (empty
                ' means the text is not checked).
                Dim waterfallNotes(5) As (id As String, waterfallOn As Boolean, source As String, autoStart As Boolean, ownLine As Boolean, cmdLine As String, rigctldNote As Boolean, waterfallNote As Boolean, udpPortShown As Boolean, noteStart As String)
                waterfallNotes(0) = ("off", False, "rigctld", True, False, "-m 3078 -r COM25 -s 115200 -t 4532 -T 127.0.0.1", False, False, False, "")
                waterfallNotes(1) = ("com", True, "Dedicated COM", True, False, "-m 3078 -r COM25 -s 115200 -t 4532 -T 127.0.0.1", False, False, False, "")
                waterfallNotes(2) = ("managed", True, "rigctld", True, False, "-m 3078 -r COM25 -s 115200 -t 4532 -T 127.0.0.1", True, False, False, "ICOM Waterfall will share COM25")
                waterfallNotes(3) = ("network", True, "rigctld", True, False, "-m 3078 -r 192.168.1.50:4000 -t 4532 -T 127.0.0.1", True, False, True, "ICOM Waterfall is on, so OpenShack starts rigctld with this line plus")
                waterfallNotes(4) = ("own", True, "rigctld", False, False, "-m 3078 -r COM25 -s 115200 -t 4532 -T 127.0.0.1", False, True, True, "Automatic start of rigctld.exe is off")
                waterfallNotes(5) = ("external", True, "rigctld", False, True, "-m 3078 -r COM25 -s 115200 -t 4532 -T 127.0.0.1", False, True, True, "External rigctld selected")
                Dim waterfallProblems As New List(Of String)()
                For Each note In waterfallNotes
                    form.txtRigctldCmdLine.Text = note.cmdLine
                    form.cbIcomWaterfallSupport.Checked = note.waterfallOn
                    form.cmbIcomSource.SelectedItem = note.source
                    form.cbRigctldAutoLaunch.Checked = note.autoStart
                    form.cbUseExternalRigctld.Checked = note.ownLine
                    ' The control update is called explicitly after all five inputs are set, so
                    ' each sample is judged on its complete state.
                    form.UpdateIcomSourceControls()
                    Application.DoEvents()
                    ' The text is read from the rigctld card note when that note is expected and
                    ' from the waterfall card note otherwise; for "own" the waterfall card label
                    ' must start with "Automatic start of rigctld.exe is off".
                    If note.noteStart.Length > (0) Then
                        Dim shownNote = If(note.rigctldNote, form.lblRigctldIcomWaterfallNote.Text, form.lblIcomRigctldOptions.Text)
                        check(shownNote.StartsWith(note.noteStart), $"ICOM rigctld notes [{note.id}]: the note starts ""{note.noteStart}""")
                    End If
                    ' The UDP port field is checked only on the rigctld source, so the "com"
                    ' sample skips it.
                    If note.source = "rigctld" Then check(form.numIcomUdpPort.Visible = note.udpPortShown, $"ICOM rigctld notes [{note.id}]: Spectrum UDP port field shown = {form.numIcomUdpPort.Visible}")
                    Dim noteShown As Boolean = form.lblRigctldIcomWaterfallNote.Visible
                    ' The waterfall note counts as shown only when both its label and its copy
                    ' button are visible.
                    Dim waterfallNoteShown = form.lblIcomRigctldOptions.Visible AndAlso form.btnIcomCopyRigctldOptions.Visible
                    check(noteShown = note.rigctldNote AndAlso waterfallNoteShown = note.waterfallNote, $"ICOM rigctld notes [{note.id}]: rigctld card note {noteShown}, waterfall card note {waterfallNoteShown}")
                    waterfallProblems.AddRange(CardProblems(form.cardHostRigctldLauncher).Where(Function(p) p.Contains("lblRigctldIcomWaterfallNote")).Select(Function(p) $"[{note.id}] {p}"))
                    waterfallProblems.AddRange(CardProblems(form.cardHostIcomWaterfall).Where(Function(p) p.Contains("lblIcomRigctldOptions") OrElse p.Contains("btnIcomCopyRigctldOptions")).Select(Function(p) $"[{note.id}] {p}"))
                    ' The rigctld card is saved only when its note is expected, and the waterfall
                    ' card for every sample except "off" and "com".
                    If note.rigctldNote Then SaveCard(form.cardHostRigctldLauncher, Path.Combine(outDir, $"rigctld-card-icom-note-{note.id}.png"))
                    If note.id <> "off" AndAlso note.id <> "com" Then SaveCard(form.cardHostIcomWaterfall, Path.Combine(outDir, $"icom-card-{note.id}.png"))
                    If note.id = "own" Then
                        ' Log the visible controls of the waterfall card with
                        ' their bounds.
                        report.AppendLine("INFO waterfall card controls: " & String.Join("; ", form.cardHostIcomWaterfall.Controls.Cast(Of Control)().Where(Function(c) c.Visible).Select(Function(c) $"{c.GetType().Name} '{c.Text}' {SeenBounds(c)}")))
                    End If
                Next
                ' This runs after the last sample, "external", and checks that the option text
                ' shown on the waterfall card contains the multicast port option.
                check(form.lblIcomRigctldOptions.Text.Contains("multicast_data_port=30578"), "The waterfall card note shows the options with the Spectrum UDP port")
                check(waterfallProblems.Count = (0), "ICOM rigctld notes fit their cards, nothing overlaps" & (If(waterfallProblems.Count > (0), ": " & String.Join(" | ", waterfallProblems.Take(4)), "")))

                ' ============ The PTT for Audio Modes card =====================
                ' The dropdown offers Hardware PTT with the PTT line of the keying
                ' card only while that line is on; a stored Box choice stays listed.
                Dim refreshAudioModePtt = GetType(FormRemoteConnect).GetMethod("RefreshAudioModePttHostControls", BindingFlags.Instance Or BindingFlags.NonPublic)
                Dim audioModeTransport = GetType(FormRemoteConnect).GetField("_hostAudioPttTransport", BindingFlags.Instance Or BindingFlags.NonPublic)
                ' Items are joined with " | " so the whole list can be compared with one expected
                ' string such as "rigctld | Hardware PTT (RTS)".
                Dim pttTransports As New Func(Of String)(Function() String.Join(" | ", form.cmbHostPttTransport.Items.Cast(Of Object)().Select(Function(o) CStr(o))))
                ' Per sample: tag, CW ticked, PTT ticked, PTT line, stored transport, expected
                ' list of choices and expected shown choice.
                Dim keyingSamples() As (id As String, cwOn As Boolean, pttOn As Boolean, pttLine As String, selected As PttTransport, options As String, shown As String)
                keyingSamples = {
                        ("CW + PTT on RTS", True, True, "RTS", PttTransport.RigctldCat, "rigctld | Hardware PTT (RTS)", "rigctld"),
                        ("CW + PTT on DTR", True, True, "DTR", PttTransport.RigctldCat, "rigctld | Hardware PTT (DTR)", "rigctld"),
                        ("chosen", True, True, "RTS", PttTransport.Box, "rigctld | Hardware PTT (RTS)", "Hardware PTT (RTS)"),
                        ("PTT only", False, True, "RTS", PttTransport.RigctldCat, "rigctld | Hardware PTT (RTS)", "rigctld"),
                        ("CW only", True, False, "RTS", PttTransport.RigctldCat, "rigctld", "rigctld"),
                        ("none", False, False, "RTS", PttTransport.RigctldCat, "rigctld", "rigctld"),
                        ("none, stored", False, False, "RTS", PttTransport.Box, "rigctld | Box (OpenShack)", "Box (OpenShack)")}
                For Each keying In keyingSamples
                    ' CW is always put on the other line from PTT, so a PTT line of "DTR" sets CW
                    ' to "RTS" and the two never share a line.
                    form.cmbHostSerialKeyingCw.SelectedItem = If(keying.pttLine = "DTR", "RTS", "DTR")
                    form.cmbHostSerialKeyingPtt.SelectedItem = keying.pttLine
                    form.cbHostSerialKeyingCw.Checked = keying.cwOn
                    form.cbHostSerialKeyingPtt.Checked = keying.pttOn
                    ' With "chosen" the stored value is Box while the PTT line is on, and
                    ' "Hardware PTT (RTS)" is expected; with "none, stored" the Box entry stays
                    ' listed and shown.
                    audioModeTransport.SetValue(form, keying.selected)
                    refreshAudioModePtt.Invoke(form, Nothing)
                    Application.DoEvents()
                    check(pttTransports.Invoke() = keying.options AndAlso CStr(form.cmbHostPttTransport.SelectedItem) = keying.shown, $"PTT for Audio Modes [{keying.id}]: offers ""{pttTransports.Invoke()}"", shows ""{form.cmbHostPttTransport.SelectedItem}""")
                    ' Each line list must be enabled exactly when its checkbox is ticked.
                    check(form.cmbHostSerialKeyingCw.Enabled = keying.cwOn AndAlso form.cmbHostSerialKeyingPtt.Enabled = keying.pttOn, $"Keying card [{keying.id}]: the line list of an unticked CW / PTT is greyed")
                    If keying.id = "CW only" OrElse keying.id = "PTT only" Then
                        BringToFrontThroughTabs(form.cardHostSerialKeying)
                        SaveCard(form.cardHostSerialKeying, Path.Combine(outDir, $"keying-card-{keying.id.Replace(" ", "-").ToLowerInvariant()}.png"))
                    End If
                    If keying.id = "chosen" Then
                        ' The free width is the client width minus one scroll bar width for the
                        ' drop-down button and 4 px; a client width of 160 with a 17 px bar leaves
                        ' 139 px for the text.
                        Dim optionWidth = TextRenderer.MeasureText(CStr(form.cmbHostPttTransport.SelectedItem), form.cmbHostPttTransport.Font).Width
                        Dim optionSpace = form.cmbHostPttTransport.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - (4)
                        check(optionWidth <= optionSpace, $"PTT for Audio Modes: ""Hardware PTT (RTS)"" fits the dropdown ({optionWidth} of {optionSpace} px)")
                        check(Not form.cbHostPttDataInput.Enabled, "PTT for Audio Modes: the data audio input option is greyed with hardware PTT (it is a rigctld command)")
                        BringToFrontThroughTabs(form.cardHostAudioPtt)
                        SaveCard(form.cardHostAudioPtt, Path.Combine(outDir, "ptt-card-hardware.png"))
                        statusProblems.Clear()
                        statusProblems.AddRange(CardProblems(form.cardHostAudioPtt))
                        check(statusProblems.Count = (0), "PTT for Audio Modes card with hardware PTT: captions fit, nothing overlaps" & (If(statusProblems.Count > (0), ": " & String.Join(" | ", statusProblems.Take(4)), "")))
                    End If
                Next
                ' The keying card and the stored transport go back to CW on DTR, PTT on RTS and
                ' rigctld before the final pictures.
                audioModeTransport.SetValue(form, PttTransport.RigctldCat)
                form.cmbHostSerialKeyingCw.SelectedItem = "DTR"
                form.cmbHostSerialKeyingPtt.SelectedItem = "RTS"
                form.cbHostSerialKeyingCw.Checked = True
                form.cbHostSerialKeyingPtt.Checked = True
                refreshAudioModePtt.Invoke(form, Nothing)

                ' ============ Back to the ready state ===========================
                ' The keying card in its ready state, saved together with the
                ' Stack Max card.

                BringToFrontThroughTabs(form.cardHostSerialKeying)
                ' The ready text is shown again, because the status samples earlier left the last
                ' sample's text on the card.
                form.ShowHostSerialKeyingStatus("Ready: CW on DTR, PTT on RTS of COM5. rigctld uses the same port through OpenShack.", FormRemoteConnect.HostSerialKeyingLevel.Running)
                Application.DoEvents()
                ' The cardHostStackMax card and the keying card are saved together in one picture.
                SaveColumn(New Control() {form.cardHostStackMax, form.cardHostSerialKeying}, Path.Combine(outDir, "host-tab-end.png"))
                report.AppendLine("INFO images in " & outDir)

            End Using

        Catch ex As Exception
            ' Any exception adds one failure with its full text; checks already recorded stay in
            ' the report, and the steps after the exception do not run.
            failed += (1)
            report.AppendLine("FAIL layout render: " & ex.ToString())
        Finally
            ' The license context is restored whether the run ends normally or through the Catch.
            LicenseManager.CurrentContext = savedContext
        End Try

        ' The summary line goes in front of the lines written so far, after every count is final.
        report.Insert(0, $"Serial keying layout: {passed} passed, {failed} failed.{vbCrLf}")
        Return report.ToString()
    End Function

    ''' <summary>
    ''' A control inside an inactive tab or scroll panel draws at a position that
    ''' is not its place on screen. Selects every owning TabPage from the target
    ''' upwards and scrolls the target's scrollable parent so the target lies
    ''' inside its client rect.
    ''' </summary>
    Private Sub BringToFrontThroughTabs(target As Control)
        ' Walks from the target itself up to the top-level control and selects each TabPage it
        ' passes in its owning TabControl, so nested tabs open from the inside out.
        For Each parent As Control In AncestorsFromTarget(target)
            Dim page = TryCast(parent, TabPage)
            Dim owner = If(page IsNot Nothing, TryCast(page.Parent, TabControl), Nothing)
            If owner Is Nothing Then Continue For
            ' A page whose Parent is a TabControl but which is not in its TabPages collection is
            ' added back before it is selected.
            If Not owner.TabPages.Contains(page) Then owner.TabPages.Add(page)
            owner.SelectedTab = page
        Next
        ' Only the target's direct parent is scrolled; if that parent is not a ScrollableControl,
        ' TryCast gives Nothing and the call is skipped.
        TryCast(target.Parent, ScrollableControl)?.ScrollControlIntoView(target)
    End Sub

    ''' <summary>
    ''' Yields the target first and then each Parent in turn until Parent is Nothing; it is
    ''' evaluated lazily as the loop asks for it.
    ''' </summary>
    Private Iterator Function AncestorsFromTarget(target As Control) As IEnumerable(Of Control)
        Dim parent = target
        Do While parent IsNot Nothing
            Yield parent
            parent = parent.Parent
        Loop
    End Function

    ''' <summary>
    ''' The place a control takes on the card. An AutoSize label is judged by
    ''' its preferred width, the others by their set bounds.
    ''' </summary>
    Private Function SeenBounds(c As Control) As Drawing.Rectangle
        ' An AutoSize label keeps its position and height but takes its preferred width, so a
        ' label at (10, 20) whose text wants 300 px is judged as 300 px wide.
        If TypeOf c Is Label AndAlso c.AutoSize Then
            Return New Drawing.Rectangle(c.Left, c.Top, c.PreferredSize.Width, c.Height)
        End If
        Return c.Bounds
    End Function

    ''' <summary>
    ''' Three things that go wrong on a card: a control leaves the card, a text
    ''' is clipped and two controls overlap. Returns the list of problems,
    ''' empty when the card is sound.
    ''' </summary>
    Private Function CardProblems(card As Control) As List(Of String)
        ' The three checks are: the control lies inside the card's client area, its text fits, and
        ' no two visible controls overlap.
        Dim problems As New List(Of String)()
        Dim visibleControls = card.Controls.Cast(Of Control)().Where(Function(c) c.Visible).ToList()
        ' A card with no visible children is reported as a problem instead of passing silently.
        If visibleControls.Count = (0) Then problems.Add($"{card.Name} shows no controls")
        For Each c In visibleControls
            Dim at = SeenBounds(c)
            ' Bounds are compared with ClientSize, so a control reaching under the card's border,
            ' or starting at a negative position, also counts.
            If at.Right > card.ClientSize.Width OrElse at.Bottom > card.ClientSize.Height OrElse at.Left < 0 OrElse at.Top < 0 Then
                problems.Add($"{c.Name} leaves the card ({at} in {card.ClientSize})")
            End If
            Dim shown As String = If(c.Text, "")
            ' Controls with empty text are skipped, as are combo boxes and text boxes, whose text
            ' is content rather than a caption.
            If shown.Length = (0) OrElse TypeOf c Is ComboBox OrElse TypeOf c Is TextBox Then Continue For
            If TypeOf c Is Label AndAlso Not c.AutoSize Then
                ' A fixed-size label is measured with word wrap at its own width and a 10000 px
                ' height limit; a text that needs 45 px in a 30 px label is reported as clipped.
                Dim textHeight = TextRenderer.MeasureText(shown, c.Font, New Drawing.Size(c.Width, 10000), TextFormatFlags.WordBreak).Height
                If textHeight > c.Height Then problems.Add($"{c.Name} clips ""{shown}"" (needs height {textHeight}, has {c.Height})")
            ElseIf Not TypeOf c Is Label Then
                ' Other controls need their text width plus room for their frame, 24 px for the
                ' ClassRemoteControlV2CheckBox and 12 px otherwise; a 100 px caption therefore
                ' needs a checkbox at least 124 px wide.
                Dim chrome = If(TypeOf c Is ClassRemoteControlV2CheckBox, 24, 12)
                Dim textWidth = TextRenderer.MeasureText(shown, c.Font).Width
                If c.Width < textWidth + chrome Then problems.Add($"{c.Name} clips ""{shown}"" (needs {textWidth + chrome}, has {c.Width})")
            End If
        Next
        ' Each pair of visible controls is compared once with SeenBounds, so an AutoSize label
        ' that grows past a neighbour counts as an overlap.
        For overlapIndex = 0 To visibleControls.Count - 1
            For nextIndex = overlapIndex + 1 To visibleControls.Count - 1
                If SeenBounds(visibleControls(overlapIndex)).IntersectsWith(SeenBounds(visibleControls(nextIndex))) Then
                    problems.Add($"{visibleControls(overlapIndex).Name} overlaps {visibleControls(nextIndex).Name}")
                End If
            Next
        Next
        Return problems
    End Function

    ''' <summary>Renders one card onto its own bitmap.</summary>
    Private Sub SaveCard(card As Control, path As String)
        ' The bitmap has the card's own size, and the card is drawn at its origin.
        Using bmp As New Drawing.Bitmap(card.Width, card.Height)
            Using g = Graphics.FromImage(bmp)
                DrawCard(g, card, (0), (0))
            End Using
            bmp.Save(path, System.Drawing.Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>Renders a column of cards onto one bitmap, with 10 px framing.</summary>
    Private Sub SaveColumn(cards() As Control, path As String)
        ' The picture spans from the top-left-most card edges plus 10 px on every side; cards at
        ' Left 12 with Tops 300 and 410, Bottom 520 and Right 612 give a 620 by 240 px bitmap.
        Dim columnTop = (cards.Min(Function(c) c.Top))
        Dim columnLeft = (cards.Min(Function(c) c.Left))
        Using bmp As New Drawing.Bitmap(cards.Max(Function(c) c.Right) - columnLeft + (20), cards.Max(Function(c) c.Bottom) - columnTop + (20))
            Using g = Graphics.FromImage(bmp)
                ' The background takes the first card's parent colour so the margins match the
                ' tab.
                g.Clear(cards(0).Parent.BackColor)
                For Each card In cards
                    DrawCard(g, card, card.Left - columnLeft + (10), card.Top - columnTop + (10))
                Next
            End Using
            bmp.Save(path, System.Drawing.Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>
    ''' The card is drawn onto a bitmap cleared with its back colour, and then each visible child is
    ''' drawn again at its offset, in Controls order, so later children land on top of earlier ones.
    ''' </summary>
    Private Sub DrawCard(g As Graphics, card As Control, x As Integer, y As Integer)
        Using bmp As New Drawing.Bitmap(card.Width, card.Height)
            Using cg = Graphics.FromImage(bmp)
                cg.Clear(card.BackColor)
            End Using
            card.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, card.Width, card.Height))
            g.DrawImage(bmp, x, y)
        End Using
        For Each child As Control In card.Controls
            ' Hidden children are skipped, and so are children with zero width or height, because
            ' a Bitmap cannot be created with a zero size.
            If Not child.Visible OrElse child.Width <= (0) OrElse child.Height <= (0) Then Continue For
            Using bmp As New Drawing.Bitmap(child.Width, child.Height)
                child.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, child.Width, child.Height))
                g.DrawImage(bmp, x + child.Left, y + child.Top)
            End Using
        Next
    End Sub

End Module
End Namespace
