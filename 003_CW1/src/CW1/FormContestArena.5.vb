' Starts and stops arena runs and offers each finished run for publication. The start/stop button
' either stops the active engine and saves settings, or goes through StartSessionAsync, which
' blocks re-entry and clears the run-end input lock once a run has started. StartSessionCoreAsync
' checks the own-station fields for the chosen contest, builds a ContestArenaSessionConfig, resets
' the run display and starts _engine. EnsureSessionRunningAsync starts a run on demand unless
' input is locked. ShowCompetitionResultAsync waits out that lock and opens publication at most
' once per entry id, tracked in _lastPublicationOfferId.
Namespace CW1
Partial Public Class FormContestArena
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Offers the engine's last run for publication once the run-end input lock has expired.
    ''' The same path serves stop and natural time-up.
    ''' </summary>
    Private Async Function ShowCompetitionResultAsync() As Task
        ' The leaderboard link is rebound on every call, even when LastRunEntry is Nothing, so it
        ' always points at the engine's current last run; only the automatic prompt below is
        ' skipped.
        Dim RunEntry = _engine.LastRunEntry
        LnkRunLeaderboard.CompletedEntry = RunEntry
        LnkRunLeaderboard.EntryAction = AddressOf OpenRunPublication
        LnkRunLeaderboard.Text = "Publish run"
        LnkRunLeaderboard.AccessibleDescription = "Publish this DX Arena run, or retry its upload."
        If RunEntry Is Nothing OrElse RunEntry.EntryId = _lastPublicationOfferId Then Return
        ' The id is recorded before the await, so a second call during the delay already returns
        ' at the check above. A prompt dropped later still counts as offered, and it is not
        ' offered again automatically.
        _lastPublicationOfferId = RunEntry.EntryId
        _publicationPromptPending = True
        Try
            ' Example: the lock ends at 12:00:05 and it is now 12:00:02, so the delay is 3 s. If
            ' the lock has already passed, remaining is zero or negative and there is no wait.
            Dim remaining = _runEndInputUntilUtc - DateTime.UtcNow
            If remaining > TimeSpan.Zero Then Await Task.Delay(remaining)
            ' The form may have begun closing during the wait, a new run may be running, or
            ' another run may have replaced this entry. Each case drops the prompt.
            If _closingArena OrElse IsDisposed OrElse ActiveEngine.IsRunning OrElse _engine.LastRunEntry IsNot RunEntry Then Return
            OpenRunPublication(RunEntry)
        Finally
            ' This runs whether publication opened, was skipped or threw. The lock state is
            ' refreshed only while the form is still alive.
            _publicationPromptPending = False
            If Not IsDisposed AndAlso Not _closingArena Then UpdateRunEntryLock()
        End Try
    End Function

    Private Async Sub BtnStartStop_Click(sender As Object, e As EventArgs) Handles BtnStartStop.Click
        ' Stopping saves the UI settings only after the engine has stopped. Starting is awaited,
        ' so this handler is an Async Sub.
        If ActiveEngine.IsRunning Then
            ActiveEngine.StopSession()
            SaveSettingsFromUi()
        Else
            Await StartSessionAsync()
        End If
    End Sub

    Private Async Function StartSessionAsync(Optional bridgeMode As Boolean = False, Optional preserveFocus As Boolean = False) As Task(Of Boolean)
        ' A second start while one is in progress returns False and does not queue a run.
        If _startingSession Then Return False
        _startingSession = True
        Try
            _sessionStart = StartSessionCoreAsync(bridgeMode, preserveFocus)
            Dim started = Await _sessionStart
            ' The new run ends the last run's input lock.
            If started Then _runEndInputUntilUtc = Date.MinValue
            Return started
        Finally
            ' Both fields are reset even when StartSessionCoreAsync throws, so a failed start
            ' never leaves starting blocked.
            _startingSession = False
            _sessionStart = Nothing
        End Try
    End Function

    Private Async Function StartSessionCoreAsync(bridgeMode As Boolean, preserveFocus As Boolean) As Task(Of Boolean)
        ' AndAlso binds tighter than OrElse, so the test reads (blocked AndAlso Not bridge) OrElse
        ' closing. A bridge start ignores the run-end lock, but a closing arena refuses every
        ' start.
        If RunEndInputBlocked AndAlso Not bridgeMode OrElse _closingArena Then Return False
        ' Real calls only: the own callsign must be a full call (4+ chars), typed by the user.
        Dim CallSign = TxtMyCall.Text.Trim().ToUpperInvariant()
        ' The call is trimmed and uppercased first. For example, " dl1a " becomes "DL1A" and
        ' passes, while "DL1" has length 3 and is refused.
        If CallSign.Length < 4 Then
            AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ", "ENTER YOUR OWN CALLSIGN FIRST (MY CALL, AT LEAST 4 CHARACTERS)")
            SetStationPanelExpanded(True)
            TxtMyCall.Focus()
            Return False
        End If
        ' The button is disabled while the decoding form is prepared and re-enabled in Finally,
        ' even if the preparation throws.
        If Not bridgeMode AndAlso Not KeyboardCompetitionSelected() Then
            BtnStartStop.Enabled = False
            Try
                Await EnsureDecodingFormReadyAsync()
            Finally
                BtnStartStop.Enabled = True
            End Try
        End If

        ' A QSO style skips every contest check below. A bridge start cannot run a QSO session, so
        ' it returns False.
        If SelectedStyleIsQso() Then
            If bridgeMode Then Return False
            Return StartQsoSession(CallSign, preserveFocus)
        End If

        ' A VHF/UHF session carries the own Maidenhead locator — it must be a European one;
        ' an empty field defaults to JN58TD.
        Dim contest = SelectedContest()
        If contest.Kind = ContestExchangeKind.VhfLocator Then
            ' The empty-field default matches the locator later written into the config, so the
            ' value checked is the value used.
            Dim grid = If(String.IsNullOrWhiteSpace(TxtMyLoc.Text), "JN58TD", TxtMyLoc.Text.Trim().ToUpperInvariant())
            If Not ClassMaidenhead.IsEuropean(grid) Then
                AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ",
                                   $"MY LOC '{grid}' IS NOT A EUROPEAN LOCATOR — CHECK YOUR GRID (E.G. JN58TD)")
                TxtMyLoc.Focus() : Return False
            End If
        End If
        If contest.Kind = ContestExchangeKind.ArrlDx AndAlso Not EnsureArrlOwnExchange(CallSign) Then Return False
        If contest.CommonwealthOnly AndAlso Not ClassCommonwealthService.IsCommonwealthCall(CallSign) Then
            AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ", "COMMONWEALTH: MY CALL MUST BE IN A COMMONWEALTH CALL AREA, E.G. M/DA0ZZ FROM ENGLAND")
            SetStationPanelExpanded(True) : TxtMyCall.Focus() : Return False
        End If

        ' Own DOK: a German station in a DOK contest needs a valid one (non-members: NM).
        TxtMyDok.Text = ClassDarcDokService.NormalizeUserDok(TxtMyDok.Text)
        ' The DOK was normalized and written back to the field just above. If it is still invalid,
        ' FillMyStationFromCall gets one chance to fill it before the run is refused. The oblast
        ' and CWT number checks below follow the same pattern.
        If contest.UsesDok AndAlso ClassDarcDokService.IsGermanCall(CallSign) AndAlso
           Not ClassDarcDokService.IsValidUserDok(TxtMyDok.Text) Then
            FillMyStationFromCall()
            If Not ClassDarcDokService.IsValidUserDok(TxtMyDok.Text) Then
                AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ", "ENTER YOUR DOK (MY DOK, AT LEAST 3 CHARACTERS), E.G. P05 — NOT A DARC/VFDB MEMBER: NM")
                SetStationPanelExpanded(True) : UpdateArrlSideUi() : TxtMyDok.Focus() : Return False
            End If
        End If
        If contest.Kind = ContestExchangeKind.Rdxc AndAlso ClassRdxcService.IsRussianCall(CallSign) AndAlso
           Not ClassRdxcService.IsOblastCode(TxtMyOblast.Text.Trim()) Then
            FillMyStationFromCall()
            If Not ClassRdxcService.IsOblastCode(TxtMyOblast.Text.Trim()) Then
                AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ", "RDXC: ENTER YOUR OBLAST (MY OBLAST), E.G. MA OR SP")
                SetStationPanelExpanded(True) : UpdateArrlSideUi() : TxtMyOblast.Focus() : Return False
            End If
        End If
        If contest.Kind = ContestExchangeKind.CwtNameNumber AndAlso TxtMyNumber.Text.Trim().Length = 0 Then
            ' Fresh setup: seed the CWops nr from the own call first.
            FillMyStationFromCall()
            If TxtMyNumber.Text.Trim().Length = 0 Then
                AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ", "CWT: ENTER YOUR CWOPS NR (MY NR) — NOT A MEMBER: YOUR STATE, PROVINCE OR COUNTRY PREFIX")
                SetStationPanelExpanded(True) : TxtMyNumber.Focus() : Return False
            End If
        End If

        Dim mode = SelectedArenaMode()
        ' A competition run only allows its fixed durations; anything else falls back to 10 minutes.
        Dim dur = SelectedDurationMinutes()
        ' The bridge duration replaces the selected one before the competition check, so it is
        ' limited to the fixed durations too.
        If bridgeMode AndAlso _bridgeDurationMinutes > 0 Then dur = _bridgeDurationMinutes
        ' Example: 15 minutes is not in CompetitionDurations, so dur becomes 10. The combo box is
        ' moved to 10 only if 10 is one of _durationChoices.
        If mode = ContestArenaMode.Competition AndAlso Array.IndexOf(ContestArenaSessionConfig.CompetitionDurations, dur) < 0 Then
            dur = 10
            Dim idx = Array.IndexOf(_durationChoices, dur)
            If idx >= 0 Then CmbDuration.SelectedIndex = idx
        End If
        ' Competition run: conditions locked on, result stored. Only a paddle run touches the
        ' decoder hardware — typing runs, even with it connected, work fully keyboard-controlled.
        Dim IsCompetition = (mode = ContestArenaMode.Competition)
        ' Paddle mode needs both a competition run and _competitionPaddle. In practice mode the
        ' paddle flag is ignored.
        Dim IsPaddle = IsCompetition AndAlso _competitionPaddle
        If IsPaddle Then
            ' keying into your computer's speakers is useless — paddle runs need the hardware box
            If bridgeMode OrElse _decodingForm Is Nothing OrElse _decodingForm.IsDisposed OrElse
               Not _decodingForm.IsHardwareConnected Then
                AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ", "PADDLE COMPETITION NEEDS THE OPENSHACK BOX WITH YOUR PADDLE OR STRAIGHT KEY — CONNECT IT OR CHOOSE KEYBOARD")
                Return False
            End If
        End If
        ' In a competition every condition flag is forced on and every Heavy flag off. A bridge
        ' start drops the decoding form and straight-key mode. Empty fields default to zone 14,
        ' ITU 28, locator JN58TD, and number "1", or "" for FOC contests.
        Dim SessionConfig As New ContestArenaSessionConfig With {
            .MyCall = CallSign,
            .MyName = If(TxtMyName.Text.Trim().ToUpperInvariant(), ""),
            .Wpm = _wpm,
            .ToneHz = _settings.ToneHz,
            .Volume = _settings.PcVolume,
            .SidetoneVolume = _settings.SidetoneVolume,
            .Contest = contest,
            .Style = SelectedStyle(),
            .Mode = mode,
            .CompetitionPaddle = IsPaddle,
            .DurationMinutes = dur,
            .Activity = CInt(NudActivity.Value),
            .MaxVoices = CInt(NudVoices.Value),
            .Crowd = CInt(NudCrowd.Value),
            .BandEnabled = VfoSelected(),
            .BandsEnabled = BandsSelected(),
            .BandMeters = EffectiveBandMeters(),
            .VfoStartHz = _engine.VfoHz,
            .NoiseEnabled = IsCompetition OrElse ChkNoise.Checked,
            .QrnEnabled = IsCompetition OrElse ChkQrn.Checked,
            .QrmEnabled = IsCompetition OrElse ChkQrm.Checked,
            .QsbEnabled = IsCompetition OrElse ChkQsb.Checked,
            .FlutterEnabled = IsCompetition OrElse ChkFlutter.Checked,
            .LidsEnabled = IsCompetition OrElse ChkLids.Checked,
            .NoiseHeavy = Not IsCompetition AndAlso IsHeavy(ChkNoise),
            .QrnHeavy = Not IsCompetition AndAlso IsHeavy(ChkQrn),
            .QrmHeavy = Not IsCompetition AndAlso IsHeavy(ChkQrm),
            .QsbHeavy = Not IsCompetition AndAlso IsHeavy(ChkQsb),
            .FlutterHeavy = Not IsCompetition AndAlso IsHeavy(ChkFlutter),
            .LidsHeavy = Not IsCompetition AndAlso IsHeavy(ChkLids),
            .DecodingForm = If(bridgeMode, Nothing, _decodingForm),
            .IdleGapMs = _settings.IdleGapMs,
            .TxDelayMs = SelectedTxDelayMs(),
            .StraightKeyMode = Not bridgeMode AndAlso ChkStraightKey.Checked,
            .AudioSource = QsoAudioSink.Pc,
            .MyZone = If(String.IsNullOrWhiteSpace(TxtMyZone.Text), "14", TxtMyZone.Text.Trim()),
            .MyItu = If(String.IsNullOrWhiteSpace(TxtMyItu.Text), "28", TxtMyItu.Text.Trim()),
            .MyNumber = If(String.IsNullOrWhiteSpace(TxtMyNumber.Text), If(contest.IsFocContest, "", "1"), TxtMyNumber.Text.Trim()),
            .MyLocator = If(String.IsNullOrWhiteSpace(TxtMyLoc.Text), "JN58TD", TxtMyLoc.Text.Trim().ToUpperInvariant()),
            .MyLocatorTyped = _locTyped,
            .SunSetting = SelectedSunSetting(),
            .TimeOverrideHour = _timeHour,
            .TimeOverrideMonth = _timeMonth,
            .MyState = TxtMyState.Text.Trim().ToUpperInvariant(),
            .MyPower = TxtMyPower.Text.Trim().ToUpperInvariant(),
            .MyOblast = TxtMyOblast.Text.Trim().ToUpperInvariant(),
            .MyDok = TxtMyDok.Text.Trim().ToUpperInvariant(),
            .RunLogSettings = RememberRunLogSettings()
        }
        ' CWT, open-serial-name and FOC runs exchange a name; default "OP" when nothing is typed.
        If contest.Kind = ContestExchangeKind.CwtNameNumber OrElse
           contest.Kind = ContestExchangeKind.CwOpenSerialName OrElse contest.IsFocContest Then
            ' MyName is trimmed and uppercased in the config above, so a name of blank spaces also
            ' becomes "OP" here.
            If SessionConfig.MyName.Length = 0 Then SessionConfig.MyName = "OP"
        End If
        ' The club roster is awaited before the log, conversation and fields are wiped and the
        ' engine starts, so a failed load leaves the previous display intact.
        If contest.ClubRoster IsNot Nothing Then Await EnsureClubRosterAsync(contest.ClubRoster)
        ' WipeFields gets Not preserveFocus, so a start that must keep focus does not move it
        ' while clearing.
        DgvLog.Rows.Clear() : RtbConversation.Clear() : _startHintShown = False : ResetPaddleReadout() : WipeFields(False, Not preserveFocus)
        ' A fresh run starts with an empty score, session summary and PB result.
        SegScore.DisplayText = "0"
        RtbSessionSummary.Clear() : BtnSummaryView.Enabled = False : LnkRunLeaderboard.CompletedEntry = Nothing
        ShowSessionSummary(False)
        SegSerial.DisplayText = "001"
        ' Macro spacing and cut-number style are pushed to the engine before StartSession, so they
        ' apply from the first transmission.
        _engine.SetMacroSpacingUnits(QsoTrainerSettings.SpacingUnits(_macroSettings.MacroSpacing))
        _engine.SetCutNumberStyle(_macroSettings.CutStyle())
        ' The logger link gets the config only after all UI values are set and just before the
        ' engine starts.
        If LoggerDrivesArena Then _loggerLink.ApplyToSessionConfig(SessionConfig)
        _engine.StartSession(SessionConfig)
        ' This session now owns the log.
        _logOwner = _engine
        ' A duration of 0 or less is reported as an open-ended run.
        Dim durTxt = If(SessionConfig.DurationMinutes > 0, $"{SessionConfig.DurationMinutes} MIN", "OPEN END")
        AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", $"RUN STARTED — {contest.DisplayName.ToUpperInvariant()} — {CmbMode.Text.ToUpperInvariant()} — {durTxt}")
        If IsCompetition Then
            AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", $"COMPETITION ({If(IsPaddle, "PADDLE", "KEYBOARD")}) — CONDITIONS LOCKED, RESULT GOES TO PERSONAL BEST")
            If IsPaddle Then AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", "KEY EVERYTHING WITH THE PADDLE — WHAT YOU KEY IS WHAT GETS LOGGED")
        End If
        ' This note depends only on the hardware connection, not on the run type. A keyboard run
        ' with the box connected shows it too.
        If _decodingForm IsNot Nothing AndAlso _decodingForm.IsHardwareConnected Then
            AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", "PADDLE READY — KEY ANYTIME")
        End If
        ReportEffectiveTxDelay()
        ' An enabled band gets the S&P/run hint unless the style is DX-side. Otherwise the CQ hint
        ' names the paddle or F1, depending on the run type.
        AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", If(SessionConfig.BandEnabled AndAlso Not StyleIsDxSide(), "THE BAND IS ALIVE — TUNE THE VFO AND CALL A STATION (S&P), OR FIND A CLEAR SPOT AND CALL CQ (RUN)", If(IsPaddle, "CALL CQ WITH THE PADDLE — THE BAND IS LISTENING", "CALL CQ (F1) — THE BAND IS LISTENING")))
        SetStationPanelExpanded(False)
        If Not preserveFocus Then TxtCall.Focus()
        Return True
    End Function

    ''' <summary>
    ''' Returns False while the run-end input lock holds and True at once if a run is already going.
    ''' Otherwise it starts one with the current bridge flag, which also returns False if another
    ''' start is still in progress.
    ''' </summary>
    Private Async Function EnsureSessionRunningAsync(Optional preserveFocus As Boolean = False) As Task(Of Boolean)
        If RunEndInputBlocked Then Return False
        If ActiveEngine.IsRunning Then Return True
        Return Await StartSessionAsync(_bridgeLinkActive, preserveFocus)
    End Function

End Class
End Namespace
