' Regression checks for contest-arena pitch handling, the score publish dialog and the ESM focus
' handoff between the CALL and NR boxes, plus a helper that replays keyer byte commands to recover
' the text actually sent. The tests build real engines and forms, then use the SetField, GetField,
' InvokePrivate and InvokePrivateResult helpers to reach private fields and methods, injecting
' pools, callers, sidetone generators and settings. Each test that creates WinForms objects saves
' the thread's SynchronizationContext first and restores it in Finally, so later tests start from
' the same context. Engine fixtures are released with EndFixture once their checks finish.
Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression
    ''' <summary>
    ''' Checks three things: the spread of random caller pitches, that a live PITCH change moves
    ''' both the sidetone and the session centre while existing callers keep their heard pitch, and
    ''' the PITCH, SIDE and VOL controls on the arena form.
    ''' </summary>
    Private Sub TestPitchControl()
        ' Pile callers keep their own audio pitch. Changing the centre must not drag
        ' them sideways, while the sidetone generator must follow immediately.
        Dim preset = QsoLevelPreset.BuiltInLevels().Single(Function(l) l.Id = "realistic")

        ' Each centre gets 400 draws, each from a Random seeded with its index, so the spread and
        ' mean checks are repeatable from run to run.
        For Each center In New Double() {350, 600, 1000, 1200}
            Dim pitches = Enumerable.Range(0, 400).Select(
                Function(i) ClassContestCallerPool.RandomCallerPitchHz(center, preset, New Random(i))).ToList()
            Check($"callers at a {center:0} Hz pitch stay within ±150 Hz of it",
                pitches.All(Function(p) Math.Abs(p - center) <= 150))
            ' The ±150 Hz band bounds every single pitch, while the 25 Hz mean tolerance catches a
            ' pile skewed to one side even when all draws stay inside the band.
            Check($"the pile is centred on a {center:0} Hz pitch (mean {pitches.Average():0})",
                Math.Abs(pitches.Average() - center) < 25)
        Next

        Dim cqww = ClassContestDefinition.BuiltIns().Single(Function(x) x.Id = "cqww")
        Dim router = New ControlledRouter()
        ' ControlledRouter is passed in as the engine's audio router so the test can read back
        ' OwnToneHz and reach the router's private keyer.
        Dim engine = New ClassContestArenaEngine(CType(router, ClassQsoAudioRouter))
        SeedEngine(engine, New ContestArenaSessionConfig With {
            .Style = QsoStyleDefinition.FromContest(cqww),
            .Contest = cqww, .MyCall = "RENREDEX", .ToneHz = 600})
        ' The pool gets an already-cancelled token and no-op callbacks, and is swapped into the
        ' engine's private _pool so SetToneHz sees a caller placed by hand.
        Dim pool = New ClassContestCallerPool(New ContestPoolConfig With {
            .Contest = cqww, .StyleId = cqww.Id, .UserCall = "RENREDEX", .MaxVoices = 2},
            Nothing, New Threading.CancellationToken(True),
            Function() Persona("TORBERIA"), Sub(x) Return, Sub(x, y) Return,
            Sub(x, y) Return, Sub() Return, Sub() Return)
        SetField(engine, "_pool", pool)
        Dim callerPersona = Persona("K1ABC")
        ' The caller sits 40 Hz above the 600 Hz session centre, so it is heard at 640 Hz, and it
        ' waits in the pile.
        Dim pileCaller = New ClassContestCaller(callerPersona,
            New ClassQsoSimOperator(Nothing, callerPersona, cqww.Id, "RENREDEX",
                QsoOperatorState.AnsweredCq, cqww, True)) With {
                    .State = ContestCallerState.Waiting,
                    .Patience = 10,
                    .PitchOffsetHz = 40}
        ' The caller is added straight into the pool's private _callers list rather than arriving
        ' through the pool.
        GetField(Of List(Of ClassContestCaller))(pool, "_callers").Add(pileCaller)

        ' Moving the centre from 600 to 700 Hz must re-base the waiting caller's offset: 640 - 700
        ' = -60, so its heard pitch stays at 640 Hz.
        engine.SetToneHz(700)
        Check("live PITCH moves the sidetone and the centre for new callers",
            router.OwnToneHz = 700 AndAlso
            GetField(Of ContestArenaSessionConfig)(engine, "_cfg").ToneHz = 700)
        Check("a caller already in the pile keeps its audio pitch (600 + 40 = 700 - 60)",
            pileCaller.PitchOffsetHz = -60)

        ' The live-sidetone guarantee also applies to radio-follows-pitch pile callers.
        Dim ownKeyer = CType(GetType(ClassQsoAudioRouter).GetField(
            "_ownKeyer", Reflection.BindingFlags.Instance Or
            Reflection.BindingFlags.NonPublic).GetValue(router), ClassQsoOwnTxKeyer)
        ' A real sidetone generator is planted in the keyer's private _sidetone. The next check
        ' can then see whether SetToneHz pushes the frequency into a running generator, and not
        ' only into the keyer's ToneHz.
        Dim liveSidetone = New ClassListenSidetoneGenerator()
        SetField(ownKeyer, "_sidetone", liveSidetone)
        engine.SetToneHz(730)
        Check("a PITCH change reaches the running PC sidetone generator",
            ownKeyer.ToneHz = 730 AndAlso Math.Abs(liveSidetone.Frequency - 730) < 0.001)
        SetField(ownKeyer, "_sidetone", Nothing)
        EndFixture(engine)

        ' Constructing a WinForms form can install a WindowsFormsSynchronizationContext on this
        ' thread, so the previous context is saved here and put back in Finally.
        Dim previousContext = SynchronizationContext.Current
        Try
            Using arena As New FormContestArena()
                ' Reading Handle forces the combo's window handle to be created before the
                ' controls are exercised.
                Dim unused = arena.CmbStyle.Handle
                ' Fresh default settings are injected so the ToneHz checks read an object set up
                ' by the test.
                SetField(arena, "_settings", New ContestArenaSettings)
                Check("PITCH offers 300-1200 Hz in 10 Hz steps",
                    arena.NudPitch.Minimum = 300D AndAlso
                    arena.NudPitch.Maximum = 1200D AndAlso
                    arena.NudPitch.Increment = 10D)
                ' Setting the numeric value goes through the control's change handling, which must
                ' copy 750 into the settings' ToneHz.
                arena.NudPitch.Value = 750D
                Check("PITCH sets the tone",
                    GetField(Of ContestArenaSettings)(arena, "_settings").ToneHz = 750)
                ' SIDE and VOL show a percent sign after the value.
                arena.NudSidetoneVolume.Value = 55D
                arena.NudVolume.Value = 40D
                Check("SIDE and VOL show a % after the value (Chris, 2026-10-16)",
                    arena.NudSidetoneVolume.Text = "55%" AndAlso
                    arena.NudVolume.Text = "40%")
                ' ARENA ignores N1MM+ pitch commands, so the local workstation
                ' pitch stays unchanged.
                InvokePrivate(arena, "OnBridgeCommand", "PITCH", "1000")
                ' Both an absolute value and a relative UP step go through the private bridge
                ' handler. The check then expects the 750 Hz set above to be unchanged in both the
                ' control and the settings.
                InvokePrivate(arena, "OnBridgeCommand", "PITCH", "UP")
                Check("N1MM+'s pitch is ignored (Chris, 2026-10-16)",
                    arena.NudPitch.Value = 750D AndAlso
                    GetField(Of ContestArenaSettings)(arena, "_settings").ToneHz = 750)
                ' PITCH sits between SIDE and TX DELAY without overlap, and the
                ' station panel still holds PREFILL.
                Check("PITCH sits in MY STATION between SIDE and TX DELAY without overlap",
                    arena.NudPitch.Parent Is arena.PanelStation AndAlso
                    arena.NudPitch.Left >= arena.NudSidetoneVolume.Right AndAlso
                    arena.NudPitch.Right <= arena.CmbTxDelay.Left AndAlso
                    arena.ChkPrefill.Right <= arena.PanelStation.Width)
            End Using
        Finally
            SynchronizationContext.SetSynchronizationContext(previousContext)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the publish dialog's callsign prefill rules and its cancel, retry and success
    ''' behaviour with a stubbed uploader. It also checks that the layout fits and that Publish is
    ''' disabled for an ineligible run.
    ''' </summary>
    Private Sub TestArenaPublishDialog()
        Dim previousContext = SynchronizationContext.Current
        Try
            ' A previously published leaderboard callsign takes priority; the Arena
            ' MY CALL is the first-use default.
            Check("saved leaderboard callsign takes priority",
                FormDxArenaPublish.InitialCallsign(" welnenor ", "RENREDEX") = "WELNENOR")
            ' Both results come out trimmed and upper-cased. With the saved call blank, the second
            ' argument supplies the default.
            Check("Arena MY CALL is the first-use default",
                FormDxArenaPublish.InitialCallsign("", " renredex ") = "RENREDEX")
            ' The entry is online-eligible and has a score, so Publish can be enabled. The same
            ' object is later made ineligible for the last dialog.
            Dim best = New PersonalBestEntry() With {
                .EntryId = "publish-dialog-test",
                .OnlineEligible = True,
                .Score = 9,
                .Category = "WAG non-DL · 10 min · Keyboard",
                .OnlineGameKey = "dxarena"
            }
            Dim savedCallsigns = New List(Of String)()
            Dim submittedCallsigns = New List(Of String)()
            Using dialog As New FormDxArenaPublish(best, "", "RENREDEX", False)
                dialog.SaveCallsign = Sub(value) savedCallsigns.Add(value)
                ' The stub records every callsign it receives and fails the first upload,
                ' succeeding from the second on, so one run exercises both the retry path and the
                ' success path.
                dialog.SubmitScore = Function(entry, callsign)
                                         submittedCallsigns.Add(callsign)
                                         Return Task.FromResult(New CwScoreApiResult With {
                                             .Success = submittedCallsigns.Count > 1})
                                     End Function
                Check("publication is directly available with the Arena default",
                    dialog.TxtCallsign.Text = "RENREDEX" AndAlso dialog.BtnPublish.Enabled)
                dialog.TxtCallsign.Text = "WELNENOR"
                ' The private FormClosing handler is called directly with a user-close reason to
                ' simulate Cancel. It must save the edited call through SaveCallsign while
                ' SubmitScore stays uncalled.
                InvokePrivate(dialog, "FormDxArenaPublish_FormClosing", dialog,
                    New FormClosingEventArgs(CloseReason.UserClosing, False))
                Check("Cancel remembers the edited callsign without submitting",
                    savedCallsigns.Last() = "WELNENOR" AndAlso submittedCallsigns.Count = 0)

                ' '???' is not a valid callsign, so Publish is disabled, and RememberCallsign must
                ' leave the last saved value, WELNENOR, in place.
                dialog.TxtCallsign.Text = "???"
                Check("invalid callsign cannot publish",
                    Not dialog.BtnPublish.Enabled)
                InvokePrivate(dialog, "RememberCallsign")
                Check("invalid edit does not replace the saved identity",
                    savedCallsigns.Last() = "WELNENOR")

                dialog.TxtCallsign.Text = "K1ABC"
                ' PublishAsync is waited on synchronously, and the stub's first result has Success
                ' False.
                dialog.PublishAsync().GetAwaiter().GetResult()
                Check("failed upload stays in the dialog with retry enabled",
                    submittedCallsigns.SequenceEqual({"K1ABC"}) AndAlso
                    dialog.BtnPublish.Enabled AndAlso dialog.LblStatus.Text.Contains("retry here") AndAlso
                    Not dialog.LblStatus.Text.Contains("Personal Best"))
                ' On the second attempt the stub returns Success True, and the publish path has
                ' also saved K1ABC through SaveCallsign.
                dialog.PublishAsync().GetAwaiter().GetResult()
                Check("retry uses the edited remembered identity",
                    submittedCallsigns.SequenceEqual({"K1ABC", "K1ABC"}) AndAlso
                    savedCallsigns.Last() = "K1ABC")
                Check("successful submission is confirmed and cannot be submitted twice",
                    Not dialog.BtnPublish.Enabled AndAlso
                    dialog.LblStatus.Text.StartsWith("Published for K1ABC"))
                ' After success, a third Publish must not reach the stub, so the submission count
                ' stays at two.
                dialog.PublishAsync().GetAwaiter().GetResult()
                Check("repeat Publish after success sends nothing", submittedCallsigns.Count = 2)
            End Using

            ' Every control stays inside the card and the longest Competition
            ' caption fits the summary.
            Using publishDialog As New FormDxArenaPublish(best, savedCallsigns.Last(), "RENREDEX", False)
                publishDialog.SaveCallsign = Sub(value) Return
                ' This dialog receives the last saved call, K1ABC, as its leaderboard callsign, so
                ' K1ABC must win over the RENREDEX Arena default.
                Check("next run prefills the changed leaderboard call",
                    publishDialog.TxtCallsign.Text = "K1ABC")
                Check("publication controls fit the dialog",
                    publishDialog.PnlCard.Controls.Cast(Of Control)().All(
                        Function(ctl) ctl.Left >= 0 AndAlso ctl.Top >= 0 AndAlso
                            ctl.Right <= publishDialog.PnlCard.ClientSize.Width AndAlso
                            ctl.Bottom <= publishDialog.PnlCard.ClientSize.Height))
                ' Measuring with WordBreak at the label's width and an unbounded height gives the
                ' height the wrapped text needs, which must not exceed the label's own height.
                Dim summaryHeight = TextRenderer.MeasureText(publishDialog.LblSummary.Text,
                    publishDialog.LblSummary.Font, New Size(publishDialog.LblSummary.Width, Integer.MaxValue),
                    TextFormatFlags.WordBreak).Height
                Check("longest Competition caption fits the summary",
                    summaryHeight <= publishDialog.LblSummary.Height)
                ' A PNG preview is written only when this environment variable names a path;
                ' otherwise the block is skipped.
                Dim previewPath = Environment.GetEnvironmentVariable("OPENSHACK_TEST_PUBLISH_PREVIEW")
                If Not String.IsNullOrWhiteSpace(previewPath) Then
                    ' An optional preview image is rendered off-screen.
                    publishDialog.StartPosition = FormStartPosition.Manual
                    ' The form is placed far off-screen, shown and pumped with DoEvents so it lays
                    ' out and paints before DrawToBitmap captures it, without appearing on the
                    ' desktop.
                    publishDialog.Location = New Point(-30000, -30000)
                    publishDialog.Show()
                    Application.DoEvents()
                    Using image As New Bitmap(publishDialog.Width, publishDialog.Height)
                        publishDialog.DrawToBitmap(image, publishDialog.ClientRectangle)
                        image.Save(previewPath, Imaging.ImageFormat.Png)
                    End Using
                    publishDialog.Hide()
                End If
            End Using

            ' A no-QSO run is eligible for the all-attempts history, but it must
            ' not be ranked or submitted to the online leaderboard.
            best.OnlineEligible = False
            ' A zero score, a cleared eligibility flag and a reason string model a run with no
            ' correctly logged QSO. The dialog must then disable Publish and show that reason.
            best.Score = 0
            best.OnlineIneligibleReason =
                "Only runs with at least one correctly logged QSO can be published."
            Using unavailableDialog As New FormDxArenaPublish(best, "K1ABC", "RENREDEX", False)
                unavailableDialog.SaveCallsign = Sub(value) Return
                Check("zero-score dialog explains why Publish is unavailable",
                    Not unavailableDialog.BtnPublish.Enabled AndAlso
                    unavailableDialog.LblStatus.Text.Contains("at least one correctly logged QSO"))
            End Using
        Finally
            SynchronizationContext.SetSynchronizationContext(previousContext)
        End Try
    End Sub

    ''' <summary>
    ''' Checks that, with ESM on, the focus move from CALL to NR waits for the continuation returned
    ''' by PrepareEsmFocus. The move must be dropped when the user navigated, the fields were wiped,
    ''' or CancelEsmFocus ran in between.
    ''' </summary>
    Private Sub TestEsmFocusLifecycle()
        Dim previousContext = SynchronizationContext.Current
        Try
            Using arena As New FormContestArena()
                ' CALL and NR move into an off-screen host form so that focus
                ' changes run on real windows.
                Using host As New Form()
                    Dim unused = arena.CmbStyle.Handle
                    ' PopulateCombos fills the private _styles list that the wpx lookup below
                    ' reads.
                    InvokePrivate(arena, "PopulateCombos")
                    Dim styles = GetField(Of List(Of QsoStyleDefinition))(arena, "_styles")
                    arena.CmbStyle.SelectedIndex = styles.FindIndex(
                        Function(st) st.Id = "wpx")
                    Dim engine = GetField(Of ClassContestArenaEngine)(arena, "_engine")
                    Dim style = styles(arena.CmbStyle.SelectedIndex)
                    SeedEngine(engine, New ContestArenaSessionConfig With {
                        .Style = style, .Contest = style.Contest, .MyCall = "RENREDEX"})

                    ' ESM is forced on through the private field, and PREFILL is unchecked before
                    ' the focus checks.
                    SetField(arena, "_esmEnabled", True)
                    arena.ChkPrefill.Checked = False
                    host.ShowInTaskbar = False
                    host.StartPosition = FormStartPosition.Manual
                    host.Location = New Point(-30000, -30000)
                    ' Adding TxtCall and TxtName to the host reparents them, so Focus and Focused
                    ' act on windows that are actually shown. The host itself stays off-screen and
                    ' out of the taskbar.
                    host.Controls.Add(arena.TxtCall)
                    host.Controls.Add(arena.TxtName)
                    arena.TxtCall.Visible = True
                    arena.TxtName.Visible = True
                    arena.TxtCall.Enabled = True
                    arena.TxtName.Enabled = True
                    host.Show()

                    Try
                        arena.TxtCall.Text = "DL1"
                        arena.TxtName.Text = ""
                        arena.TxtCall.Focus()
                        arena.TxtCall.Select(arena.TxtCall.TextLength, 0)
                        ' PrepareEsmFocus returns the continuation that stands for send
                        ' completion. Holding it lets the test type the suffix into CALL before
                        ' invoking it.
                        Dim firstSuffixContinuation = CType(
                            InvokePrivateResult(arena, "PrepareEsmFocus", engine), System.Action)
                        arena.TxtCall.SelectedText = "ABC"
                        Check($"ESM suffix typing remains in CALL before send completion (focus={arena.TxtCall.Focused}, call={arena.TxtCall.Text}, nr={arena.TxtName.Text})",
                            arena.TxtCall.Focused AndAlso
                            arena.TxtCall.Text = "DL1ABC" AndAlso
                            arena.TxtName.Text = "")

                        ' Invoking the continuation stands for send completion, and only now may
                        ' focus move to NR.
                        firstSuffixContinuation()
                        Check("ESM completed call focuses received number",
                            arena.TxtName.Focused)

                        arena.TxtName.SelectedText = "123"
                        Check("ESM post-call typing enters the received number",
                            arena.TxtName.Text = "123" AndAlso
                            arena.TxtCall.Text = "DL1ABC")

                        arena.TxtCall.Focus()
                        ' Focus moves to NR and back to CALL after the continuation was prepared.
                        ' That manual navigation must make the later continuation leave focus
                        ' where it is.
                        Dim secondSuffixContinuation = CType(
                            InvokePrivateResult(arena, "PrepareEsmFocus", engine), System.Action)
                        arena.TxtName.Focus()
                        arena.TxtCall.Focus()
                        secondSuffixContinuation()
                        Check("ESM completion respects manual navigation back to CALL",
                            arena.TxtCall.Focused)

                        Dim wipeCancelledSuffix = CType(
                            InvokePrivateResult(arena, "PrepareEsmFocus", engine), System.Action)
                        ' WipeFields(False, True) clears the fields and a new call is typed, so
                        ' the stale continuation must not pull focus away from the next call.
                        InvokePrivate(arena, "WipeFields", False, True)
                        arena.TxtCall.Text = "K1NEW"
                        wipeCancelledSuffix()
                        Check("ESM completion after Wipe cannot move the next call",
                            arena.TxtCall.Focused)

                        Dim shiftCancelledSuffix = CType(
                            InvokePrivateResult(arena, "PrepareEsmFocus", engine), System.Action)
                        ' CancelEsmFocus voids the pending continuation, so invoking it afterwards
                        ' leaves CALL focused.
                        InvokePrivate(arena, "CancelEsmFocus")
                        shiftCancelledSuffix()
                        Check("ESM cancelled continuation keeps CALL focused",
                            arena.TxtCall.Focused)
                    Finally
                        ' EndFixture runs and the host closes even when a check throws, before the
                        ' Using blocks dispose the forms.
                        EndFixture(engine)
                        host.Close()
                    End Try
                End Using
            End Using
        Finally
            SynchronizationContext.SetSynchronizationContext(previousContext)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the text keyed for message. It appends the message to a ClassWinkeySendBuffer,
    ''' locks keyedBeforeEdits characters as already sent, and applies the byte commands logged
    ''' right after the send. It then drains the buffer and returns SentText, or "(message not
    ''' sent)" when no matching send command was logged.
    ''' </summary>
    Private Function KeyedByBoxQueue(commands As List(Of String), message As String,
                                     keyedBeforeEdits As Integer) As String
        ' The tag is each UTF-16 code unit as upper-case hex with at least two digits, e.g. "CQ"
        ' gives "4351", and it must match the KEY:CWPATTERN: command that started the send.
        Dim tag = String.Concat(message.Select(Function(c) AscW(c).ToString("X2")))
        Dim start = commands.FindIndex(Function(c) c = "KEY:CWPATTERN:" & tag)
        If start < 0 Then Return "(message not sent)"
        Dim buffer As New ClassWinkeySendBuffer()
        For Each c In message
            buffer.AppendCharacter(c)
        Next
        ' Each TryLockNext locks one more character as keyed, modelling what had already gone out
        ' before the edit commands arrived.
        Dim entry As New ClassWinkeySendBuffer.Entry()
        For i = 1 To keyedBeforeEdits
            buffer.TryLockNext(entry)
        Next
        ' Only the unbroken run of byte commands directly after the send is applied. The first
        ' command whose payload does not start with 0x16 (decimal 22) ends the scan.
        For i = start + 1 To commands.Count - 1
            If Not commands(i).StartsWith("WINKEY:BYTES:16") Then Exit For
            Dim hex = commands(i).Substring("WINKEY:BYTES:".Length)
            ' The hex payload is parsed two digits per byte, and an odd trailing digit is dropped
            ' by the integer division.
            Dim bytes = Enumerable.Range(0, hex.Length \ 2).Select(
                Function(n) CByte(Integer.Parse(hex.Substring(n * 2, 2),
                    Globalization.NumberStyles.AllowHexSpecifier))).ToArray()
            Dim p = 0
            While p < bytes.Length
                ' A 22 byte followed by at least two more bytes is a three-byte edit: the second
                ' byte picks the pointer operation and the third is its argument, e.g. 16 02 05
                ' calls PointerMoveAppend(5). An unmatched selector is still skipped as three
                ' bytes, and a trailing 22 without two followers is appended as a character.
                If bytes(p) = 22 AndAlso p + 2 < bytes.Length + 0 AndAlso p + 2 <= bytes.Length - 1 Then
                    Select Case bytes(p + 1)
                        Case 1 : buffer.PointerMoveOverwrite(bytes(p + 2))
                        Case 2 : buffer.PointerMoveAppend(bytes(p + 2))
                        Case 3 : buffer.PointerInsertNulls(bytes(p + 2))
                    End Select
                    p += 3
                Else
                    buffer.AppendCharacter(ChrW(bytes(p)))
                    p += 1
                End If
            End While
        Next
        ' Draining locks every remaining character, so SentText holds the full keyed text with the
        ' edits applied.
        Do While buffer.TryLockNext(entry)
        Loop
        Return buffer.SentText
    End Function

End Module
End Namespace
