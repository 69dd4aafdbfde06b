' Builds the contest arena window's tooltips, load sequence, close sequence and settings-to-UI
' mapping. Load restores the window, hooks F-key buttons, pushes stored settings into the controls
' and engine, then starts the clock and S-meter timers. The welcome dialog is queued from Shown.
' Closing runs the load in reverse: each outside link is unhooked before it is stopped, the
' engine's events are removed before its session stops, and settings and window state are saved
' last. LoadSettingsIntoUi clamps every stored number to its control's range and gates band
' features on BandLicensed.
Namespace CW1

    Partial Public Class FormContestArena
        Inherits ClassRemoteControlV2FormBase
        Implements IVfoKnobListener

        ' =========================================================================
        ' TOOLTIPS - one per window aspect, plain language and actionable.
        ' Captions get their control's tip too, so both label and value surface it.
        ' =========================================================================

        Private Sub InitializeToolTips()
            ' STYLE row
            SetControlToolTip(CmbStyle, "QSO style or contest.", LblStyle)
            SetControlToolTip(CmbMode, "SINGLE CALLS, PILE-UP, or a timed COMPETITION with one scoreboard.", LblMode)
            SetControlToolTip(CmbDuration, "Run length. OFF = no limit. Competition: 3, 5 or 10 min.", LblDuration)
            SetControlToolTip(CmbLevel, "Beginner: patient op, your speed, 599. Realistic: varied speed, fists, reports.", LblLevel)
            SetControlToolTip(BtnEsm, "ESM: Enter sends the next message, then logs. Ctrl+M.")
            SetControlToolTip(SegWpm, "Your speed, WPM.", LblWpm)
            SetControlToolTip(BtnWpmDown, "QRS 1 WPM. PgDn, Alt+F9.")
            SetControlToolTip(BtnWpmUp, "QRQ 1 WPM. PgUp, Alt+F10.")
            SetControlToolTip(SegSerial, "Next serial you send.", LblSerial)
            SetControlToolTip(SegScore, "Raw score, before log check.", LblScore)
            SetControlToolTip(SegClock, "Time left. Untimed run: elapsed.", LblClock)
            SetControlToolTip(BtnMacros, "Edit F1-F12 and your exchange. Alt+K.")
            SetControlToolTip(BtnStartStop, "Start/stop the run. F1 or the paddle starts it too.")
            SetControlToolTip(CmbBand, "CLEAN: none. CALM: noise, QRN, QSB. REAL: all on. WILD: all heavy (contests). CUSTOM: pick.", LblBand)
            SetControlToolTip(NudActivity, "Callers per CQ. DX Side: per kHz.", LblActivity)
            SetControlToolTip(NudCrowd, "How busy the band is. 9: hardly a clear spot. Set before START.", LblCrowd)
            ' band row
            SetControlToolTip(ChkBands, "BANDS: 160 to 10 m with close to real conditions for your place and time. Needs VFO.")
            SetControlToolTip(CmbCondx, "Solar conditions. LIVE: today's sun from NOAA. MIN/MID/MAX: SFI 70/120/180.", LblCondx)
            SetControlToolTip(TxtBandLoc, "Your locator for the conditions. Empty: from MY CALL.", LblBandLoc)
            SetControlToolTip(LblUtcValue, "UTC for the conditions. Wheel: hour, Shift+wheel: month. Double-click: now. Amber: not now.", LblUtc)
            ' Competition: the paired input buttons carry the input tips.
            _toolTip.SetToolTip(LblInput, "Competition input, chosen before START. Results rank apart.")
            _toolTip.SetToolTip(BtnInputPaddle, "Key everything with paddle or straight key (Box). PADDLE LOGGING logs what you key; no keyboard.")
            _toolTip.SetToolTip(BtnInputKeyboard, "F-keys, ESM and typing, as in practice. PADDLE LOGGING off.")
            ' operating row
            SetControlToolTip(NudVoices, "Max stations calling you at once (your own pile-up). Not the band.", LblVoices)
            ' RX sub-row
            SetControlToolTip(SegRit, "RIT, Hz: moves every station you hear. Wheel or +/-: 10 Hz. Double-click: clear. Up/Down in a run, except S&P on the VFO.", LblRit)
            SetControlToolTip(BtnRitUp, "RIT up 10 Hz.")
            SetControlToolTip(BtnRitDown, "RIT down 10 Hz.")
            SetControlToolTip(SegBw, "RX filter width, Hz, around your pitch. Wheel or +/-: 50 Hz. Ctrl+Up/Down in a run.", LblBw)
            SetControlToolTip(BtnBwUp, "Wider by 50 Hz.")
            SetControlToolTip(BtnBwDown, "Narrower by 50 Hz.")
            ' utility row
            SetControlToolTip(ChkBoxAudio, "QSO on the Box sidetone. Needs BAND switches off, STATIONS 1.")
            SetControlToolTip(BtnStation, "Your station, keying, audio, band, activity and logging settings.")
            SetControlToolTip(ChkVfo, "VFO: tune the band up and down.")
            SetControlToolTip(ChkWaterfall, "WATERFALL: bandmap view with spectrum and waterfall. Needs VFO.")
            SetControlToolTip(ChkSpots, "SPOTS: the cluster's spots on the waterfall. Click one to tune there. Not in Competition.")
            SetControlToolTip(ChkPartial, "Check Partial window - check Log, Spots and Super Check Partial")
            SetControlToolTip(ChkCluster, "DX Cluster window - the spot list with filters and the cluster's log. Needs VFO.")
            ' VFO tuning (and audio) rows
            SetControlToolTip(SegVfo, "VFO frequency. Knob or wheel: one step, Shift: x10. Alt+Left/Right: one step. In S&P Up/Down: one step down/up.", LblVfo)
            SetControlToolTip(BtnVfoStep, "Tuning step: 10, 50, 100 or 500 Hz.")
            SetControlToolTip(BtnVfoUp, "Tune up one step. Hold to keep tuning.")
            SetControlToolTip(BtnVfoDown, "Tune down one step. Hold to keep tuning.")
            SetControlToolTip(KnobVfo, "Turn to tune. Wheel: one step per click, Shift: x10.")
            ' operating and S&P arrows
            _toolTip.SetToolTip(BtnOpRun, "RUN: your frequency, callers come to you; Run F-keys. Tuning back within 300 Hz. Alt+U.")
            _toolTip.SetToolTip(BtnOpSp, "S&P: call the station you hear (F1 QRL?, F4 your call, Enter). Tuning 300 Hz away. Alt+U.")
            ' mode indicators and meters
            _toolTip.SetToolTip(LedSplit, "SPLIT: you transmit on TX and listen 3 to 18 kHz up. The knob tunes RX.")
            _toolTip.SetToolTip(MeterS, "S-Meter")
            _toolTip.SetToolTip(LedMeterTx, "Lights while you transmit.")
            SetControlToolTip(SegVfoTx, "Your TX frequency while split. The knob tunes RX.", LblVfoTx)
            ' station
            SetControlToolTip(TxtMyCall, "Your call.", LblMyCall)
            SetControlToolTip(TxtMyName, "Your name as you send it.", LblMyName)
            SetControlToolTip(TxtMyQth, "Your QTH as you send it. SOTA / POTA: your reference.", LblMyQth)
            SetControlToolTip(TxtMyNumber, "Your member number (CWops, FOC) as you send it.", LblMyNumber)
            SetControlToolTip(TxtMyZone, "Your CQ zone, 1-40.", LblMyZone)
            SetControlToolTip(TxtMyItu, "Your ITU zone, 1-90.", LblMyItu)
            SetControlToolTip(TxtMyLoc, "Your locator, e.g. JO40AB.", LblMyLoc)
            SetControlToolTip(TxtMyState, "ARRL DX: your state or province, e.g. MA or ON.", LblMyState)
            SetControlToolTip(TxtMyPower, "ARRL DX: your power as sent, e.g. 100 or KW.", LblMyPower)
            SetControlToolTip(TxtMyOblast, "RDXC: your oblast, e.g. MA or SP. Filled from your call.", LblMyOblast)
            SetControlToolTip(TxtMyDok, "DARC contests: your DOK, e.g. P05. Not a DARC/VFDB member: NM.", LblMyDok)
            ' CW row
            SetControlToolTip(NudVolume, "RX level: callers and band noise.", LblVolume)
            SetControlToolTip(NudSidetoneVolume, "Your PC sidetone level.", LblSidetoneVolume)
            SetControlToolTip(NudPitch, "Your CW pitch, Hz: sidetone, RX filter and new callers. Live.", LblPitch)
            SetControlToolTip(CmbTxDelay, "TX-to-RX turnaround. AUTO follows your WPM.", LblTxDelay)
            SetControlToolTip(CmbAudioOutput, "Sound card DX Arena plays on. Same setting as Settings → Advanced.", LblAudioOutput)
            SetControlToolTip(ChkStraightKey, "Straight key via the Box, decoded after each over. Off = paddle.")
            ' bridge
            SetControlToolTip(ChkN1MMBridge, "Run DX Arena from N1MM+ MorseRunner Mode (installs DX Arena as N1MM+'s Morse Runner).")
            ' The logger tip text comes from LoggerTooltip() rather than a fixed string.
            SetControlToolTip(ChkLogger, LoggerTooltip())
            ' CONTACT row
            SetControlToolTip(ChkPrefill, "Fills zone, name or NR from the call when you leave CALL, send it or click a spot. Check by ear.")
            SetControlToolTip(TxtCall, "His call. Space: next field. Alt+W: wipe/unwipe. Ctrl+Home: back here.", LblCall)
            SetControlToolTip(TxtRstS, "RST sent. Prefilled 599.", LblRstS)
            SetControlToolTip(TxtRstR, "RST rcvd. Prefilled 599. Shift+Tab from the exchange.", LblRstR)
            SetControlToolTip(TxtName, "His exchange: name, zone or number, as the style asks.", LblName)
            SetControlToolTip(TxtQth, "His QTH, reference or second exchange field.", LblQth)
            SetControlToolTip(TxtComment, "Notes.", LblComment)
            ' log
            SetControlToolTip(ChkAutoLog,
                "Log QSOs made with the paddle alone, no keyboard (needs OpenShack Box).")
            SetControlToolTip(TxtKeyboardSend, "FREE TX: type, Enter sends. Ctrl+K in/out. Esc aborts.",
                LblKeyboard)
            SetControlToolTip(BtnKeyboardSend, "Send the line.")
            ' rates
            SetControlToolTip(SegRateFive, "Rate, last 5 min, QSOs/hr. No dupes.", LblRateFive)
            SetControlToolTip(LblRateShort, "Rate, last minute, QSOs/hr. No dupes.")
            SetControlToolTip(LblRateAverage, "Run average, QSOs/hr: all and clean. No dupes.")
            SetControlToolTip(LblRateQuality, "Clean QSOs after log check.")
            ' LOG
            SetControlToolTip(BtnLogView, "Show the log.")
            SetControlToolTip(BtnSummaryView, "Last run: score, rates, errors, debrief.")
            SetControlToolTip(RtbSessionSummary, "Run report: score, rates, log check, debrief.")
            SetControlToolTip(DgvLog, "Log. Double-click a cell to fix it. Ctrl+Enter logs without sending.")
            SetControlToolTip(SplitterLog, "Drag to resize the log.")
            ' SHOW: the transcript visibility row
            SetControlToolTip(RtbConversation, "Transcript. SHOW picks RX, TX, NOTES.")
            _toolTip.SetToolTip(LblShow, "What the transcript shows.")
            SetControlToolTip(ChkEye, "Show RX text. Off in Competition.")
            SetControlToolTip(ChkTx, "Show your TX text. Off in Competition.")
            SetControlToolTip(ChkMon, "Show notes: what the sim did and why. Off in Competition.")
            ' PADDLE: your own keying readout
            SetControlToolTip(TxtPaddleDecode, "Your paddle CW as decoded. Stays until you key again.", LblPaddleDecode)
            _toolTip.SetToolTip(LblPaddleHeard, "How your last over was read.")
            ' status LEDs
            SetControlToolTip(LedTx, "You are sending.")
            SetControlToolTip(LedRx, "Station sending.")
            SetControlToolTip(LedEsm, "ESM on.")
            SetControlToolTip(LedBox, "Box connected.")
        End Sub

        ''' <summary>Sets a control's tooltip and, if given, its caption's the same, so hovering either finds it.</summary>
        Private Sub SetControlToolTip(control As Control, text As String, Optional caption As Control = Nothing)
            _toolTip.SetToolTip(control, text)
            ' With no caption given, only the control itself gets the tip.
            If caption IsNot Nothing Then _toolTip.SetToolTip(caption, text)
        End Sub

        ' =========================================================================
        ' Loading
        ' =========================================================================

        Private Sub FormContestArena_Load(sender As Object, e As EventArgs)
            ' The designer host raises Load too, so this exit keeps settings, hardware, timers and
            ' services untouched at design time.
            If ClassDesignerHelper.IsInDesignerHost Then Exit Sub

            ClassWindowStateManager.RestoreWindowState(Me, Nothing, True)
            ' Paired with the RemoveHandler in FormClosing, so the long-lived license service does
            ' not keep a closed form alive.
            AddHandler ClassLicenseService.Instance.LicenseStateChanged, AddressOf LicenseService_StateChanged
            PinDockOrder()
            ClassCallsignNameService.StartBackgroundRefresh()

            ' Index 0 is BtnF1, and the order follows the F-key numbers, so an index in this array
            ' maps to F(index+1).
            _fkeyButtons = {BtnF1, BtnF2, BtnF3, BtnF4, BtnF5, BtnF6, BtnF7, BtnF8, BtnF9, BtnF10, BtnF11, BtnF12}
            For Each fkey In _fkeyButtons
                AddHandler fkey.MouseUp, AddressOf FKey_MouseUp
            Next

            ' LoadSettingsIntoUi already writes to _engine (AutoLogEnabled, RxBandwidthHz,
            ' LogDiagnostic), so the engine object must exist before Load. Combos are populated
            ' and the engine's events are hooked only after the controls hold the stored values.
            LoadSettingsIntoUi()
            ApplyConsoleStyling()
            PopulateCombos()
            WireEngine()
            UpdateEntryVisibility()
            UpdateFKeyRow()
            UpdateEsmIndicators()
            UpdateRunStateUi()
            ShowStartHint()

            ' Ticks twice a second. It is not added to components, so FormClosing stops it
            ' explicitly.
            _clockTimer = New Timer With {.Interval = 500}
            AddHandler _clockTimer.Tick, AddressOf ClockTimer_Tick
            _clockTimer.Start()

            ' Added to components so it is disposed with the form. FormClosing does not stop it
            ' separately.
            _sMeterTimer = New Timer With {.Interval = VfoRepeatIntervalMs}
            AddHandler _sMeterTimer.Tick, AddressOf SMeterTimer_Tick
            components.Add(_sMeterTimer)
            MeterS.EnableSlowRelease(0.8, 0.5)
            _sMeterTimer.Start()

            ' Created but not started here. The CQ follow-up logic starts it, and FormClosing
            ' stops it.
            _cqRepeatTimer = New Timer With {.Interval = 100}
            AddHandler _cqRepeatTimer.Tick, AddressOf CqRepeatTimer_Tick
            components.Add(_cqRepeatTimer)

            ' Called last, after the UI reflects the settings, so Box preparation starts from a
            ' fully set-up window.
            PrepareBoxAtOpenAsync()
        End Sub

        ''' <summary>Shows the welcome once, after the window is up.</summary>
        Private Sub FormContestArena_Shown(sender As Object, e As EventArgs)
            If ClassDesignerHelper.IsInDesignerHost Then Exit Sub
            ' _settings is Nothing only when LoadSettingsIntoUi never ran, so there is no profile
            ' to check.
            If _settings Is Nothing Then Exit Sub
            ' An unset WelcomeDone reads as False, so a fresh profile gets the welcome.
            If Not _settings.WelcomeDone.GetValueOrDefault() Then
                ' BeginInvoke defers the modal dialog until Shown has returned and the window is
                ' up.
                BeginInvoke(New Action(AddressOf ShowWelcome))
            End If
        End Sub

        Private Sub ShowWelcome()
            ' The deferred call can arrive after the form closed or after the user already started
            ' a run. Either way the welcome is skipped.
            If IsDisposed OrElse ActiveEngine.IsRunning Then Exit Sub
            Using dlg As New FormDxArenaWelcome(TxtMyCall.Text, TxtMyName.Text)
                dlg.ShowDialog(Me)
                ' Marked done whatever the user chose, so a cancelled welcome is not shown again.
                _settings.WelcomeDone = True
                ' Nothing is applied when the dialog returns no choice or an empty callsign, but
                ' settings are still saved below so WelcomeDone persists.
                If dlg.Choice <> DxArenaWelcomeChoice.None AndAlso dlg.Callsign.Length > 0 Then
                    ApplyWelcomeChoice(dlg.Callsign, dlg.OpName, dlg.Choice)
                End If
                SaveSettingsFromUi()
                _engine.LogDiagnostic($"Welcome done: {dlg.Choice} as {dlg.Callsign}, start {dlg.StartRun}")
                ' Index 0 is F1, which starts the run.
                If dlg.StartRun Then SendFunctionKey(0)
            End Using
        End Sub

        ''' <summary>Applies the chosen start (contest, pile-up or QSO trainer)
        ''' to MY CALL, style, mode and speed.</summary>
        Friend Sub ApplyWelcomeChoice(callsign As String, opName As String, choice As DxArenaWelcomeChoice)
            ' Nothing becomes an empty string, and both fields are trimmed and uppercased before
            ' the CTY lookup uses MY CALL.
            TxtMyCall.Text = If(callsign, "").Trim().ToUpperInvariant()
            TxtMyName.Text = If(opName, "").Trim().ToUpperInvariant()
            Try
                ' Zones are written only when the CTY lookup resolves and gives a positive zone.
                ' Each written value is also recorded in _myAutoValues under ZONE or ITU.
                Dim zone = ClassCtyDat.Instance.Resolve(TxtMyCall.Text)
                If zone.Resolved AndAlso zone.CqZone > 0 Then
                    TxtMyZone.Text = zone.CqZone.ToString()
                    _myAutoValues("ZONE") = TxtMyZone.Text
                End If
                If zone.Resolved AndAlso zone.ItuZone > 0 Then
                    TxtMyItu.Text = zone.ItuZone.ToString()
                    _myAutoValues("ITU") = TxtMyItu.Text
                End If
            Catch zoneEx As Exception
                _engine.LogDiagnostic($"Welcome zone lookup failed: {zoneEx.Message}")
            End Try
            FillMyStationFromCall()
            ' Contest maps to cqww, PileUp to dxped, and every other choice (the QSO trainer) to
            ' rst.
            Dim styleId As String = If(choice = DxArenaWelcomeChoice.Contest, "cqww",
                If(choice = DxArenaWelcomeChoice.PileUp, "dxped", "rst"))
            ' The id match ignores case. If the style is not in _styles, the combo keeps its
            ' current selection.
            Dim idx = _styles.FindIndex(Function(s) String.Equals(s.Id, styleId, StringComparison.OrdinalIgnoreCase))
            If idx >= 0 Then CmbStyle.SelectedIndex = idx
            ' The QSO trainer takes the first mode entry. Contest and pile-up choices get pile-up
            ' mode, 30 WPM and the REAL band preset.
            If choice = DxArenaWelcomeChoice.QsoTrainer Then
                If CmbMode.Items.Count > 0 Then CmbMode.SelectedIndex = 0
                SetWpm(KnobRitStepHz)
            Else
                If CmbMode.Items.Count > 0 Then CmbMode.SelectedIndex = ContestModeIndex(ContestArenaMode.PileUp)
                SetWpm(30)
                ' IndexOf returns -1 when REAL is not among the offered presets, and the band
                ' combo is then left alone.
                Dim preset = Array.IndexOf(OfferedBandPresets(), BandPreset.Real)
                If preset >= 0 Then CmbBand.SelectedIndex = preset
            End If
            _engine.LogDiagnostic($"Welcome applied: {choice} → {styleId}, {_wpm} WPM, MY CALL {TxtMyCall.Text}")
        End Sub

        Private Sub Decoder_PaddleTextDecoded(text As String, sign As String)
            ' Only the decoded sign reaches the readout here.
            AppendPaddleDecodeSign(sign)
            ' A paddle press ends a queued CQ follow-up cycle.
            CancelCqRepeat("paddle keying")
        End Sub

        ''' <summary>When the most recent session ended, as the engine tracks it.</summary>
        Private Function LastAnySessionEndUtc() As Date
            Return _engine.LastSessionEndUtc
        End Function

        Private Sub ChkStraightKey_CheckedChanged(sender As Object, e As EventArgs) _
            Handles ChkStraightKey.CheckedChanged
            ' The field is updated even before settings exist. _settings can still be Nothing, so
            ' it is written only when loaded.
            _straightKeyEnabled = ChkStraightKey.Checked
            If _settings IsNot Nothing Then _settings.StraightKeyEnabled = ChkStraightKey.Checked
            ' Whichever input is active now, fresh slate for the readout.
            ResetPaddleReadout()
            UpdatePaddleReadoutMode()
        End Sub

        Private Shared Function ConfiguredBoxPortName() As String
            ' Port the current hardware settings point at.
            Try
                ' Network hardware has no local port, so the name "NETWORK" stands in for it.
                If ClassGeneralSettingsStore.HardwareConnectThroughNetwork Then Return "NETWORK"
                ' The setting may hold a bare number or a full name: "3" becomes "COM3" and "com4"
                ' becomes "COM4". Any exception while reading settings yields an empty name.
                Dim raw As String = If(ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort,
                    "").ToString().Trim()
                Return If(raw.StartsWith("COM", StringComparison.OrdinalIgnoreCase),
                    raw.ToUpperInvariant(), "COM" & raw)
            Catch
                Return ""
            End Try
        End Function

        Private Shared Function IsBoxHardwarePresent() As Boolean
            ' Nothing configured, nothing can be present.
            If Not IsBoxHardwareConfigured() Then Return False
            Try
                ' Network hardware: nothing to probe locally.
                If ClassGeneralSettingsStore.HardwareConnectThroughNetwork Then Return True
                Return ClassComPortHelper.IsPortPresent(ConfiguredBoxPortName())
            Catch
                ' A settings or port-probe exception reports the hardware as absent.
                Return False
            End Try
        End Function

        Private Shared Function IsBoxHardwareConfigured() As Boolean
            ' Something the Box hardware is set to use as its interface.
            Try
                ' Network mode needs a non-blank IP address. Otherwise a non-blank COM port
                ' setting is required.
                If ClassGeneralSettingsStore.HardwareConnectThroughNetwork Then _
                    Return Not String.IsNullOrWhiteSpace(ClassGeneralSettingsStore.HardwareIPAddress)
                Return Not String.IsNullOrWhiteSpace(
                    If(ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort, "").ToString())
            Catch
                Return False
            End Try
        End Function

        ' =========================================================================
        ' Closing
        ' =========================================================================

        Private Sub FormContestArena_FormClosing(sender As Object, e As FormClosingEventArgs)
            If ClassDesignerHelper.IsInDesignerHost Then Exit Sub

            ' Raised before any teardown begins.
            _closingArena = True
            RemoveHandler ClassLicenseService.Instance.LicenseStateChanged, AddressOf LicenseService_StateChanged
            _bandLockTip.Hide(PanelStation)
            ClassVfoKnobHotkeys.Release(Me)

            ' Each outside link is unhooked before it is stopped or disposed and then set to
            ' Nothing. No event reaches the closing form, and a repeated pass skips the link.
            If _bridgeServer IsNot Nothing Then
                RemoveHandler _bridgeServer.ClientConnected, AddressOf BridgeServer_ClientConnected
                RemoveHandler _bridgeServer.ClientDisconnected, AddressOf BridgeServer_ClientDisconnected
                RemoveHandler _bridgeServer.CommandReceived, AddressOf BridgeServer_CommandReceived
                _bridgeServer.StopServer()
                _bridgeServer = Nothing
            End If
            If _contactListener IsNot Nothing Then
                RemoveHandler _contactListener.ContactReceived, AddressOf ContactListener_ContactReceived
                _contactListener.Dispose()
                _contactListener = Nothing
            End If
            If _loggerLink IsNot Nothing Then
                RemoveHandler _loggerLink.Note, AddressOf LoggerLink_Note
                RemoveHandler _loggerLink.StatusChanged, AddressOf LoggerLink_StatusChanged
                RemoveHandler _loggerLink.ContactApplied, AddressOf LoggerLink_ContactApplied
                RemoveHandler _loggerLink.AutoLogRequested, AddressOf LoggerLink_AutoLogRequested
                _loggerLink.Dispose()
                _loggerLink = Nothing
            End If

            ' All engine handlers are removed before StopSession. Events that stopping raises
            ' (session state, summary, score) therefore do not run against a closing form.
            RemoveHandler _engine.ConversationAppend, AddressOf Engine_ConversationAppend
            RemoveHandler _engine.TransmissionStateChanged, AddressOf Engine_TransmissionStateChanged
            RemoveHandler _engine.BandSoundingChanged, AddressOf Engine_BandSoundingChanged
            RemoveHandler _engine.QsoLogged, AddressOf Engine_QsoLogged
            RemoveHandler _engine.QsoLogEntryChanged, AddressOf Engine_QsoLogEntryChanged
            RemoveHandler _engine.SessionStateChanged, AddressOf Engine_SessionStateChanged
            RemoveHandler _engine.BandChanged, AddressOf Engine_BandChanged
            RemoveHandler _engine.SessionSummaryReady, AddressOf Engine_SessionSummaryReady
            RemoveHandler _engine.ScoreChanged, AddressOf Engine_ScoreChanged
            RemoveHandler _engine.KeyedCallSuggested, AddressOf QsoEngine_KeyedCallSuggested
            _engine.StopSession()

            ' The null-conditional calls cover timers that were never created.
            _clockTimer?.Stop()
            _cqRepeatTimer?.Stop()
            ' Settings and window state are saved after the session stops, so they capture the
            ' final control values.
            SaveSettingsFromUi()
            ClassWindowStateManager.SaveWindowState(Me, Nothing)
            CloseDecodingForm()
        End Sub

        Private Sub CloseDecodingForm()
            ' With no live decoding form, the field is just cleared. The handler removal and close
            ' steps below need a form that is not disposed.
            If _decodingForm Is Nothing OrElse _decodingForm.IsDisposed Then
                _decodingForm = Nothing
                Exit Sub
            End If
            ' Handlers are removed first, so no decoded text or WPM report arrives during
            ' shutdown.
            RemoveHandler _decodingForm.TextDecoded, AddressOf Decoder_PaddleTextDecoded
            RemoveHandler _decodingForm.KeyerWpmReported, AddressOf Decoding_KeyerWpmReported
            Try
                ' The wait is capped at 500 ms so closing cannot hang on the training shutdown,
                ' and any exception is swallowed.
                _decodingForm.DisableTrainingModeAsync().Wait(500)
            Catch
                ' Training shutdown is best-effort.
            End Try
            _decodingForm.AllowClose = True
            _decodingForm.Close()
            _decodingForm = Nothing
            ' With the field now Nothing, this turns the Box LED off.
            UpdateBoxLed()
        End Sub

        Private Sub UpdateBoxLed()
            ' Lit only when a decoding form exists, is not disposed, and reports its hardware
            ' connected.
            LedBox.IsLit = _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed AndAlso _decodingForm.IsHardwareConnected
        End Sub

        ' =========================================================================
        ' Settings in <-> UI out
        ' =========================================================================

        Private Sub LoadSettingsIntoUi()
            _settings = ClassContestArenaSettingsStore.Load()
            ' The trainer's settings are kept separately as the macro settings.
            _macroSettings = ClassQsoTrainerSettingsStore.Load()

            ' Blank means a fresh profile: seed MY CALL from the chat callsign.
            If String.IsNullOrWhiteSpace(_settings.MyCall) Then
                Try
                    _settings.MyCall = If(ClassGeneralSettingsStore.ChatCallsign, "").Trim().
                        ToUpperInvariant()
                Catch
                End Try
            End If
            TxtMyCall.Text = _settings.MyCall
            TxtMyName.Text = _settings.MyName
            TxtMyZone.Text = _settings.MyZone
            TxtMyItu.Text = _settings.MyItuZone
            ' The number field always starts out showing the contest number, not the FOC one.
            _myNumberShowsFoc = False
            TxtMyNumber.Text = _settings.MyContestNumber
            ' Stored values are clamped to the control ranges: Activity and Crowd to 1–9, Voices
            ' to 1–6. A stored 12 shows as 9, and 0 as 1.
            NudActivity.Value = Math.Min(9, Math.Max(1, _settings.Activity))
            NudCrowd.Value = Math.Min(9, Math.Max(1, _settings.Crowd))
            NudVoices.Value = Math.Min(6, Math.Max(1, _settings.MaxVoices))
            ' Volumes are stored as fractions and shown as percent: 0.75 becomes 75, and 1.3
            ' becomes 130, which is clamped to 100.
            NudVolume.Value = Math.Min(100, Math.Max(0, CInt(_settings.PcVolume * 100)))
            NudSidetoneVolume.Value = Math.Min(100, Math.Max(0, CInt(_settings.SidetoneVolume * 100)))
            ' PitchStep turns the stored tone into a value for the pitch control.
            NudPitch.Value = PitchStep(_settings.ToneHz)
            ChkStraightKey.Checked = _settings.StraightKeyEnabled
            ' Settings carry-over, once: take over the trainer's style, level,
            ' MY QTH, mode and idle gap.
            If Not _settings.QsoCarryoverDone Then
                _settings.QsoCarryoverDone = True
                Try
                    Dim trainerItems = If(ClassQsoTrainerSettingsStore.HasStoredSettings,
                        ClassQsoTrainerSettingsStore.Load(), Nothing)
                    If trainerItems IsNot Nothing Then
                        If Not String.IsNullOrEmpty(trainerItems.StyleId) Then _
                            _settings.StyleId = trainerItems.StyleId
                        If Not String.IsNullOrEmpty(trainerItems.LevelId) Then _
                            _settings.LevelId = QsoLevelPreset.NormalizeLevelId(trainerItems.LevelId)
                        If Not String.IsNullOrEmpty(trainerItems.MyQth) Then _
                            _settings.MyQth = trainerItems.MyQth.Trim().ToUpperInvariant()
                        If Not String.IsNullOrEmpty(trainerItems.Mode) Then _
                            _settings.QsoMode = trainerItems.Mode
                        If trainerItems.IdleGapMs > 0 Then _
                            _settings.QsoIdleGapMs = trainerItems.IdleGapMs
                    End If
                Catch ex As Exception
                    _engine.LogDiagnostic($"Trainer settings carry-over failed: {ex.Message}")
                End Try
            End If
            TxtMyQth.Text = _settings.MyQth
            TxtMyLoc.Text = _settings.MyLocator
            TxtMyState.Text = _settings.MyArrlState
            TxtMyPower.Text = _settings.MyArrlPower
            TxtMyOblast.Text = _settings.MyRdxcOblast
            TxtMyDok.Text = _settings.MyWagDok
            ChkPrefill.Checked = _settings.PrefillEnabled
            _straightKeyEnabled = _settings.StraightKeyEnabled
            ChkEye.Checked = _settings.EyeModeEnabled
            ChkTx.Checked = _settings.TxTextEnabled
            ' Notes are hidden and off on every load, whatever was saved.
            ChkMon.Visible = False
            ChkMon.Checked = False
            ' Band features come on only when BandLicensed is true and the saved flag is set.
            ' Without a license they show off.
            ChkAutoLog.Checked = BandLicensed AndAlso _settings.AutoLogEnabled
            ChkWaterfall.Checked = BandLicensed AndAlso _settings.WaterfallOpen
            ChkSpots.Checked = BandLicensed AndAlso _settings.SpotsOn
            ChkPartial.Checked = BandLicensed AndAlso _settings.CheckPartialOpen
            ChkCluster.Checked = BandLicensed AndAlso _settings.ClusterOpen
            ' Only "paddle", in any case, selects paddle input. Any other stored value means
            ' keyboard.
            _competitionPaddle = String.Equals(_settings.CompetitionInput, "paddle",
                StringComparison.OrdinalIgnoreCase)
            ' The station panel also opens when MY CALL is blank, so the empty field is in view.
            SetStationPanelExpanded(_settings.StationPanelExpanded OrElse
                TxtMyCall.Text.Trim().Length = 0)
            FillMyStationFromCall()
            _engine.AutoLogEnabled = BandLicensed AndAlso _settings.AutoLogEnabled
            ' Box audio always starts off.
            ChkBoxAudio.Checked = False
            ' The engine gets the bandwidth first, and SyncRxControls then shows the engine's
            ' values.
            _engine.RxBandwidthHz = _settings.RxBandwidthHz
            SyncRxControls()
            _engine.VfoStepHz = _settings.VfoStepHz
            ChkVfo.Checked = BandLicensed AndAlso _settings.VfoEnabled
            ChkBands.Checked = BandLicensed AndAlso _settings.BandsEnabled
            ' The combo is rebuilt in the fixed order Live, Min, Mid, Max. The saved setting is
            ' parsed and then selected by its display text.
            CmbCondx.Items.Clear()
            For Each setting In {ClassArenaSolarService.SunSetting.Live, ClassArenaSolarService.SunSetting.Min,
                ClassArenaSolarService.SunSetting.Mid, ClassArenaSolarService.SunSetting.Max}
                CmbCondx.Items.Add(ClassArenaSolarService.SettingText(setting))
            Next
            CmbCondx.SelectedItem = ClassArenaSolarService.SettingText(
                ClassArenaSolarService.ParseSetting(_settings.SunSetting))
            ' The typed-locator flag and the UTC hour and month overrides are restored before they
            ' are displayed.
            _locTyped = _settings.MyLocatorTyped
            ShowBandLoc()
            _timeHour = _settings.TimeOverrideUtcHour
            _timeMonth = _settings.TimeOverrideMonth
            ShowUtc()
            ' Bands saved on: warm the conditions cache off the UI thread.
            If BandLicensed AndAlso _settings.BandsEnabled Then
                Task.Run(Sub()
                             Dim warm = ClassArenaBandConditions.StationMix
                         End Sub)
            End If
            ApplyVfoUi()
            ' The stored speed is raised to at least 8 WPM.
            _wpm = Math.Min(VfoRepeatIntervalMs, Math.Max(8, _settings.Wpm))
            SegWpm.DisplayText = _wpm.ToString()
            _esmEnabled = _settings.EsmEnabled
            ' Seconds between CQ repeats.
            Dim carryDelay As Double = _settings.CqRepeatDelaySeconds
            ' A NaN, zero or negative delay falls back to 3 seconds. Any other value is clamped
            ' between CqRepeatMinSeconds and CqRepeatMaxSeconds.
            _cqRepeatSeconds = If(Double.IsNaN(carryDelay) OrElse carryDelay <= 0, 3,
                Math.Min(CqRepeatMaxSeconds, Math.Max(CqRepeatMinSeconds, carryDelay)))
            ' A positive saved height is kept at or above the splitter's minimum size. With
            ' nothing saved, the current panel height becomes the preferred height.
            If _settings.LogbookHeight > 0 Then
                _preferredLogHeight = Math.Max(SplitterLog.MinSize, Math.Min(KeyboardBackWindowMs, _settings.LogbookHeight))
                PanelLog.Height = _preferredLogHeight
            Else
                _preferredLogHeight = PanelLog.Height
            End If
            ' Runs last, once the log panel height is settled.
            FitLogToTranscript()
        End Sub

    End Class

End Namespace
