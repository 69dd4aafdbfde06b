Namespace CW1
Partial Class FormContestArena

    ''' <summary>The window in front, as the program sees it: its active form.</summary>
    Private Shared Function GetForegroundWindow() As IntPtr
        Dim active = Form.ActiveForm
        Return If(active Is Nothing OrElse active.IsDisposed, IntPtr.Zero, active.Handle)
    End Function

    ''' <summary>Z-order of the program's own windows: the first placed (on top) comes to the
    ''' front; the ones placed behind it keep their order through their owner.</summary>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr, x As Integer, y As Integer,
                                         cx As Integer, cy As Integer, flags As UInteger) As Boolean
        Dim window = TryCast(Control.FromHandle(hWnd), Form)
        If window Is Nothing Then Return False
        If hWndInsertAfter = HWND_TOP Then window.BringToFront()
        Return True
    End Function

    ''' <summary>The licence test the band rows ask; the licence service answers it.</summary>
    Friend Shared Property BandLicenseCheck As Func(Of Boolean) = Function() ClassLicenseService.Instance.HasCW

    ''' <summary>Styles a competition ranks: pile-up 5NN, CQ WW and CQ WPX.</summary>
    Private Shared ReadOnly CompetitionStyleIds As String() = {"dxped", "cqww", "wpx"}

    Private ReadOnly _clusterFeed As New ClassArenaClusterFeed()

    Public Sub New()
        InitializeComponent()
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        ' The styles are there before the settings load: the QSO styles, then the arena's contests.
        _styles = QsoStyleDefinition.BuiltInStyles().Where(Function(st) Not st.IsContest).ToList()
        _styles.AddRange(ClassContestDefinition.ArenaBuiltIns().Select(AddressOf QsoStyleDefinition.FromContest))
        CmbStyle.Items.AddRange(_styles.Select(Function(st) CObj(st.DisplayName)).ToArray())
        _styleIsQso = _styles.Count > 0 AndAlso Not _styles(0).IsContest
        ' The open list shows every style and both group captions without scrolling.
        CmbStyle.DropDownHeight = _styles.Count * (CmbStyle.ItemHeight + 2) + 2 * StyleCaptionHeight + 2
        _toolTip.ShowAlways = True
        InitializeToolTips()
        PlaceMeterTxLamp()
        AddHandler Load, AddressOf FormContestArena_Load
        AddHandler Shown, AddressOf FormContestArena_Shown
        AddHandler FormClosing, AddressOf FormContestArena_FormClosing
        AddHandler CmbBand.SelectedIndexChanged, AddressOf CmbBand_SelectedIndexChanged
        AddHandler SplitterLog.SplitterMoved, AddressOf SplitterLog_SplitterMoved
        AddHandler BtnStation.Click, AddressOf BtnStation_Click
        AddHandler ChkN1MMBridge.CheckedChanged, AddressOf ChkN1MMBridge_CheckedChanged
        AddHandler TxtKeyboardSend.TextChanged, Sub() If Not _suppressKeyboardEvents Then _keyboardEditRevision += 1
        AddHandler BtnLogView.Click, Sub() ShowSessionSummary(False)
        AddHandler BtnSummaryView.Click, Sub() ShowSessionSummary(True)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            components?.Dispose()
            _toolTip.Dispose()
            _bandLockTip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "Selections"

    Private Function SelectedStyle() As QsoStyleDefinition
        Dim i = CmbStyle.SelectedIndex
        Return If(i >= 0 AndAlso i < _styles.Count, _styles(i), _styles.FirstOrDefault())
    End Function

    Private Function SelectedStyleIsQso() As Boolean
        Return _styleIsQso
    End Function

    ''' <summary>The caption above a group of the STYLE list: QSO PRACTICE above the first QSO
    ''' style, CONTEST &amp; PILE-UP above the first contest; "" inside a group.</summary>
    Private Function StyleGroupCaption(index As Integer) As String
        If index < 0 OrElse index >= _styles.Count Then Return ""
        If index > 0 AndAlso _styles(index).IsContest = _styles(index - 1).IsContest Then Return ""
        Return If(_styles(index).IsContest, "CONTEST & PILE-UP", "QSO PRACTICE")
    End Function

    Private Function SelectedContest() As ClassContestDefinition
        Return SelectedStyle()?.Contest
    End Function

    Private Function SelectedArenaMode() As ContestArenaMode
        Dim i = CmbMode.SelectedIndex
        Return If(i >= 0 AndAlso [Enum].IsDefined(GetType(ContestArenaMode), i), CType(i, ContestArenaMode), ContestArenaMode.SingleCalls)
    End Function

    Private Shared Function ContestModeIndex(mode As ContestArenaMode) As Integer
        Return CInt(mode)
    End Function

    Private Function IsCompetitionStyle(index As Integer) As Boolean
        Return index >= 0 AndAlso index < _styles.Count AndAlso CompetitionStyleIds.Contains(_styles(index).Id)
    End Function

    ''' <summary>Run length in minutes; 0 is an open end.</summary>
    Private Function SelectedDurationMinutes() As Integer
        Dim i = CmbDuration.SelectedIndex
        Return If(i >= 0 AndAlso i < _durationChoices.Length, _durationChoices(i), 10)
    End Function

    Private Function SelectedTxDelayMs() As Integer
        Dim ms As Integer
        Return If(Integer.TryParse(New String(If(CStr(CmbTxDelay.SelectedItem), "").TakeWhile(AddressOf Char.IsDigit).ToArray()), ms), ms, 0)
    End Function

    ''' <summary>A band switch in its third state is HEAVY.</summary>
    Private Shared Function IsHeavy(switch As ClassRemoteControlV2CheckBox) As Boolean
        Return switch.CheckState = CheckState.Indeterminate
    End Function

    Private Function KeyboardCompetitionSelected() As Boolean
        Return SelectedArenaMode() = ContestArenaMode.Competition AndAlso Not _competitionPaddle
    End Function

    ''' <summary>In a paddle competition the keyboard sends nothing.</summary>
    Private Function BlockKeyboardInPaddleCompetition() As Boolean
        Dim blocked = ActiveEngine.IsRunning AndAlso SelectedArenaMode() = ContestArenaMode.Competition AndAlso _competitionPaddle
        If blocked Then AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ", "PADDLE COMPETITION — KEY IT WITH THE PADDLE")
        Return blocked
    End Function

    ''' <summary>Just after a run ends its input is held back, so a late Enter logs nothing.</summary>
    Private ReadOnly Property RunEndInputBlocked As Boolean
        Get
            Return Date.UtcNow < _runEndInputUntilUtc
        End Get
    End Property

    Private ReadOnly Property QsoSessionRunning As Boolean
        Get
            Return ActiveEngine.IsRunning AndAlso SelectedStyleIsQso()
        End Get
    End Property

    Private ReadOnly Property LoggerDrivesArena As Boolean
        Get
            Return _loggerLink IsNot Nothing AndAlso _loggerLink.IsActive
        End Get
    End Property

    ''' <summary>A run operation: CQ on the own frequency (F1 then repeats it); before a start the
    ''' keys begin in Run.</summary>
    Private Function IsRunOperation() As Boolean
        Return Not ActiveEngine.IsRunning OrElse ActiveEngine.EffectiveRunMode
    End Function

    Private Function CurrentKeySet() As QsoFunctionKeySet
        Dim style = SelectedStyle()
        Dim runMode = Not ActiveEngine.IsRunning OrElse ActiveEngine.EffectiveRunMode
        Dim custom As List(Of String) = Nothing
        _macroSettings?.CustomMacros.TryGetValue(QsoTrainerSettings.MacroKey(style.Id, runMode), custom)
        Dim keySet = ClassCwMessageMacros.GetKeySet(style, runMode, custom)
        ' A QSO style keys the own QTH (or reference) through {MYQTH}.
        Return keySet
    End Function

    ''' <summary>BOX AUDIO (a QSO on the Box sidetone) needs a QSO style with the BAND switches off
    ''' and STATIONS 1: the sidetone carries one clean voice.</summary>
    Private Function CanUseBoxAudio() As Boolean
        Return SelectedStyleIsQso() AndAlso Not VfoSelected() AndAlso Not (ChkQrn.Checked OrElse ChkQrm.Checked OrElse ChkQsb.Checked OrElse ChkFlutter.Checked) AndAlso
               NudVoices.Value <= 1
    End Function

    ''' <summary>Pitch as the spinner takes it: within its range, in its 10 Hz steps.</summary>
    Private Shared Function PitchStep(toneHz As Double) As Decimal
        Return CDec(Math.Round(Math.Min(PitchMaxHz, Math.Max(PitchMinHz, toneHz)) / 10) * 10)
    End Function

#End Region

#Region "Conversation and status"

    Private Sub PostToUi(action As Action)
        If action Is Nothing OrElse IsDisposed OrElse _closingArena Then Return
        If InvokeRequired Then
            Try
                BeginInvoke(action)
            Catch ex As InvalidOperationException
            End Try
        Else
            action()
        End If
    End Sub

    Private Sub AppendConversation(color As Color, prefix As String, text As String)
        If IsDisposed Then Return
        If InvokeRequired Then
            PostToUi(Sub() AppendConversation(color, prefix, text))
            Return
        End If
        ' The first real line replaces the start hint.
        If _startHintShown Then RtbConversation.Clear() : _startHintShown = False
        RtbConversation.SelectionStart = RtbConversation.TextLength
        RtbConversation.SelectionLength = 0
        RtbConversation.SelectionColor = color
        RtbConversation.AppendText(If(RtbConversation.TextLength > 0, Environment.NewLine, "") & prefix & text)
        RtbConversation.ScrollToCaret()
    End Sub

    ''' <summary>The engine's transcript: received text with EYE, the own TX with TX, notes always; a
    ''' finished paddle over goes to the paddle readout.</summary>
    Private Sub Engine_ConversationAppend(kind As QsoConversationKind, text As String)
        PostToUi(Sub()
                     Select Case kind
                         Case QsoConversationKind.Hidden
                             Return
                         Case QsoConversationKind.OwnPaddle
                             CompletePaddleReadout(text)
                         Case QsoConversationKind.OwnTx
                             If ChkTx.Checked Then AppendConversation(ClassTrainerConsoleTheme.TxText, "> ", text)
                         Case QsoConversationKind.Note
                             AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", text)
                         Case Else
                             If ChkEye.Checked Then AppendConversation(ClassTrainerConsoleTheme.EntryText, "< ", text)
                     End Select
                 End Sub)
    End Sub

    Private Sub Diagnostic(message As String)
        _engine.LogDiagnostic(message)
    End Sub

    ''' <summary>The status line: run state, score, rate and the logger link.</summary>
    Private Sub UpdateStatus()
        If IsDisposed Then Return
        Dim running = ActiveEngine.IsRunning
        Dim text = If(running, $"RUN — {ActiveEngine.QsoCount} QSO, {ActiveEngine.Score} POINTS, {ActiveEngine.RatePerHour}/HR", "STOPPED")
        If VfoSelected() Then text &= $" — VFO {ClassArenaVfo.Format(_engine.VfoHz)}"
        If _loggerLink IsNot Nothing Then text &= " — " & _loggerLink.StatusText()
        LblStatus.Text = text
        LedEsm.IsLit = _esmEnabled
        UpdateBoxLed()
        SyncRxControls()
    End Sub

    ''' <summary>The idle transcript shows how to start the selected style; a run's own lines are
    ''' never overwritten, and the first of them replaces the hint.</summary>
    Private Sub ShowStartHint()
        Dim style = SelectedStyle()
        If ActiveEngine.IsRunning OrElse style Is Nothing OrElse (RtbConversation.TextLength > 0 AndAlso Not _startHintShown) Then Return
        RtbConversation.Clear()
        _startHintShown = False
        Dim lines As New List(Of String) From {"HOW TO START — " & style.DisplayName.ToUpperInvariant()}
        If TxtMyCall.Text.Trim().Length < 3 Then lines.Add("Enter MY CALL in SETTINGS first.")
        lines.Add("F1 calls CQ (or press START); the band answers.")
        lines.Add(If(style.IsContest, "Type the call you copy: F5 sends it, F2 your exchange, F3 TU. Enter steps through with ESM.",
                                      "Type his call and report; the QSO runs until the 73. Enter steps through with ESM."))
        AppendConversation(ClassTrainerConsoleTheme.NoteText, "", String.Join(Environment.NewLine, lines))
        _startHintShown = True
    End Sub

#End Region

#Region "Setup"

    Private Sub PopulateCombos()
        ' Before the stored settings load, the lists show the defaults.
        If _settings Is Nothing Then _settings = New ContestArenaSettings()
        Dim styleIndex = _styles.FindIndex(Function(s) String.Equals(s.Id, _settings.StyleId, StringComparison.OrdinalIgnoreCase))
        CmbStyle.SelectedIndex = If(styleIndex >= 0, styleIndex, 0)
        CmbMode.Items.Clear()
        CmbMode.Items.AddRange({"SINGLE CALLS", "PILE-UP", "COMPETITION", "NEAR COMPETITION"})
        Dim savedMode As ContestArenaMode = ContestArenaMode.PileUp
        [Enum].TryParse(If(_settings.Mode, ""), True, savedMode)
        CmbMode.SelectedIndex = ContestModeIndex(savedMode)
        CmbDuration.Items.Clear()
        For Each minutes In _durationChoices
            CmbDuration.Items.Add(If(minutes = 0, "OFF", $"{minutes} MIN"))
        Next
        Dim durationIndex = Array.IndexOf(_durationChoices, _settings.DurationMinutes)
        CmbDuration.SelectedIndex = If(durationIndex >= 0, durationIndex, Array.IndexOf(_durationChoices, 10))
        CmbTxDelay.Items.Clear()
        CmbTxDelay.Items.AddRange({"0 MS", "50 MS", "100 MS", "200 MS", "300 MS"})
        Dim delayIndex = CmbTxDelay.Items.IndexOf($"{_settings.TxDelayMs} MS")
        CmbTxDelay.SelectedIndex = If(delayIndex >= 0, delayIndex, 0)
        CmbLevel.Items.Clear()
        For Each level In QsoLevelPreset.BuiltInLevels()
            CmbLevel.Items.Add(level.DisplayName)
        Next
        If CmbLevel.Items.Count > 0 Then CmbLevel.SelectedIndex = Math.Max(0, QsoLevelPreset.BuiltInLevels().FindIndex(Function(l) l.Id = _settings.LevelId))
        RefreshBandComboItems()
        SyncBandComboFromSwitches()
        PopulateAudioOutputPicker()
    End Sub

    ''' <summary>The log grid's columns and the console colours.</summary>
    Private Sub ApplyConsoleStyling()
        SetupLogGrid()
        RtbConversation.Font = ClassTrainerConsoleTheme.MonoFont(10.0F)
        RtbConversation.ReadOnly = True
        RtbSessionSummary.Font = ClassTrainerConsoleTheme.MonoFont(10.0F)
        RtbSessionSummary.ReadOnly = True
        TxtPaddleDecode.Font = ClassTrainerConsoleTheme.MonoFont(10.0F)
        TxtPaddleDecode.ReadOnly = True
        LedMeterTx.OnColor = ClassRemoteControlV2Theme.LedRedOn
        LedMeterTx.OffColor = ClassRemoteControlV2Theme.LedRedOff
        LedMeterTx.BackColor = Color.Transparent
        For Each box In New TextBox() {TxtCall, TxtRstS, TxtRstR, TxtName, TxtQth, TxtComment}
            box.CharacterCasing = CharacterCasing.Upper
            box.Font = ClassTrainerConsoleTheme.MonoFontBold(12.0F)
        Next
    End Sub

    Private Sub WireEngine()
        AddHandler _engine.ConversationAppend, AddressOf Engine_ConversationAppend
        AddHandler _engine.TransmissionStateChanged, AddressOf Engine_TransmissionStateChanged
        AddHandler _engine.BandSoundingChanged, AddressOf Engine_BandSoundingChanged
        AddHandler _engine.QsoLogged, AddressOf Engine_QsoLogged
        AddHandler _engine.QsoLogEntryChanged, AddressOf Engine_QsoLogEntryChanged
        AddHandler _engine.SessionStateChanged, AddressOf Engine_SessionStateChanged
        AddHandler _engine.BandChanged, AddressOf Engine_BandChanged
        AddHandler _engine.SessionSummaryReady, AddressOf Engine_SessionSummaryReady
        AddHandler _engine.ScoreChanged, AddressOf Engine_ScoreChanged
        AddHandler _engine.KeyedCallSuggested, AddressOf QsoEngine_KeyedCallSuggested
        AddHandler _engine.OperatingModeChanged, AddressOf Engine_OperatingModeChanged
        AddHandler _engine.AutoLogFieldsSuggested, AddressOf Engine_AutoLogFieldsSuggested
        AddHandler _engine.OverUnderstood, Sub(kind, description, annotations) Engine_OverUnderstood(description, annotations)
    End Sub

    Private Sub SaveSettingsFromUi()
        If _settings Is Nothing Then Return
        _settings.MyCall = TxtMyCall.Text.Trim().ToUpperInvariant()
        _settings.MyName = TxtMyName.Text.Trim().ToUpperInvariant()
        _settings.MyZone = TxtMyZone.Text.Trim()
        _settings.MyItuZone = TxtMyItu.Text.Trim()
        _settings.MyContestNumber = TxtMyNumber.Text.Trim()
        _settings.MyQth = TxtMyQth.Text.Trim().ToUpperInvariant()
        _settings.MyLocator = TxtMyLoc.Text.Trim().ToUpperInvariant()
        _settings.MyLocatorTyped = _locTyped
        _settings.MyArrlState = TxtMyState.Text.Trim().ToUpperInvariant()
        _settings.MyArrlPower = TxtMyPower.Text.Trim().ToUpperInvariant()
        _settings.MyRdxcOblast = TxtMyOblast.Text.Trim().ToUpperInvariant()
        _settings.MyWagDok = TxtMyDok.Text.Trim().ToUpperInvariant()
        _settings.Wpm = _wpm
        _settings.ToneHz = CDbl(NudPitch.Value)
        _settings.PcVolume = CSng(NudVolume.Value / 100D)
        _settings.SidetoneVolume = CSng(NudSidetoneVolume.Value / 100D)
        _settings.StyleId = If(SelectedStyle()?.Id, _settings.StyleId)
        _settings.Mode = SelectedArenaMode().ToString().ToLowerInvariant()
        If SelectedArenaMode() = ContestArenaMode.Competition Then
            _settings.CompetitionDurationMinutes = SelectedDurationMinutes()
        Else
            _settings.DurationMinutes = SelectedDurationMinutes()
        End If
        _settings.TxDelayMs = SelectedTxDelayMs()
        _settings.EsmEnabled = _esmEnabled
        _settings.PrefillEnabled = ChkPrefill.Checked
        _settings.EyeModeEnabled = ChkEye.Checked
        _settings.TxTextEnabled = ChkTx.Checked
        _settings.StraightKeyEnabled = _straightKeyEnabled
        _settings.StationPanelExpanded = _stationPanelExpanded
        _settings.CqRepeatDelaySeconds = _cqRepeatSeconds
        _settings.RxBandwidthHz = _engine.RxBandwidthHz
        _settings.VfoStepHz = _engine.VfoStepHz
        _settings.TimeOverrideUtcHour = _timeHour
        _settings.TimeOverrideMonth = _timeMonth
        _settings.CompetitionInput = If(_competitionPaddle, "paddle", "keyboard")
        ' The band features keep the operator's choice only where the licence lets them show it.
        If BandLicensed Then
            _settings.AutoLogEnabled = ChkAutoLog.Checked
            _settings.VfoEnabled = ChkVfo.Checked
            _settings.BandsEnabled = ChkBands.Checked
            _settings.WaterfallOpen = ChkWaterfall.Checked
            _settings.SpotsOn = ChkSpots.Checked
            _settings.CheckPartialOpen = ChkPartial.Checked
            _settings.ClusterOpen = ChkCluster.Checked
        End If
        If PanelLog.Height > 0 Then _settings.LogbookHeight = PanelLog.Height
        SaveCompanionGeometry()
        ClassContestArenaSettingsStore.Save(_settings)
    End Sub

    ''' <summary>The run's log settings as the result record keeps them.</summary>
    Private Function RememberRunLogSettings() As IReadOnlyList(Of String)
        Return {$"ESM {If(_esmEnabled, "ON", "OFF")}", $"AUTO LOG {If(ChkAutoLog.Checked, "ON", "OFF")}",
                $"PREFILL {If(ChkPrefill.Checked, "ON", "OFF")}", $"INPUT {If(_competitionPaddle, "PADDLE", "KEYBOARD")}"}
    End Function

    Private Sub ReportEffectiveTxDelay()
        Dim delay = SelectedTxDelayMs()
        If delay > 0 Then AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", $"TX DELAY {delay} MS")
    End Sub

    Private Sub SetWpm(wpm As Integer)
        _wpm = Math.Min(VfoRepeatIntervalMs, Math.Max(8, wpm))
        SegWpm.DisplayText = _wpm.ToString()
        If _settings IsNot Nothing Then _settings.Wpm = _wpm
        If ActiveEngine.IsRunning Then ActiveEngine.SetOwnWpm(_wpm, True)
    End Sub

    Private Sub Decoding_KeyerWpmReported(wpm As Integer)
        PostToUi(Sub() If wpm > 0 AndAlso wpm <> _wpm Then SetWpm(wpm))
    End Sub

#End Region

#Region "Engine events"

    Private Sub Engine_TransmissionStateChanged(isOwn As Boolean, active As Boolean)
        PostToUi(Sub()
                     If isOwn Then
                         LedTx.IsLit = active
                         LedMeterTx.Visible = active
                         LedMeterTx.IsOn = active
                     Else
                         LedRx.IsLit = active
                     End If
                 End Sub)
    End Sub

    Private Sub Engine_QsoLogged(entry As QsoLogEntry)
        PostToUi(Sub()
                     If entry Is Nothing Then Return
                     AddLogRow(entry)
                     SegSerial.DisplayText = ActiveEngine.NextSerial.ToString("000")
                     WipeFields(False, True)
                     UpdateCheckPartial()
                 End Sub)
    End Sub

    ''' <summary>The log grid: its cells are edited in place, time and result stay locked; the
    ''' sent serial shows in serial contests.</summary>
    Private Sub SetupLogGrid()
        If DgvLog.Columns.Count = 0 Then
            For Each col In {("ColTime", "UTC"), ("ColFreq", "FREQ"), ("ColCall", "CALL"), ("ColSnt", "SENT"), ("ColSntNr", "NR"),
                             ("ColRstR", "RCVD"), ("ColName", "NAME"), ("ColQth", "QTH"), ("ColComment", "NOTE"), ("ColResult", "CHECK")}
                DgvLog.Columns.Add(col.Item1, col.Item2)
            Next
            ' The log keeps the order it was worked in: no column sorts it.
            For Each column As DataGridViewColumn In DgvLog.Columns
                column.SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        End If
        DgvLog.ReadOnly = False
        DgvLog.AllowUserToAddRows = False
        DgvLog.RowHeadersVisible = False
        DgvLog.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DgvLog.BackgroundColor = ClassRemoteControlV2Theme.Surface
        For Each locked In {"ColTime", "ColResult", "ColSntNr", "ColFreq"}
            DgvLog.Columns(locked).ReadOnly = True
        Next
        Dim contest = SelectedContest()
        DgvLog.Columns("ColSntNr").Visible = contest IsNot Nothing AndAlso contest.SentExchangeHasSerial(False, False)
        DgvLog.Columns("ColFreq").Visible = VfoSelected()
    End Sub

    ''' <summary>The log may be edited in practice; a Competition's log stands as it was worked.</summary>
    Private Function LogEditAllowed() As Boolean
        Return If(_logOwner, _engine).SessionMode <> ContestArenaMode.Competition
    End Function

    Private Sub DgvLog_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles DgvLog.CellBeginEdit
        If Not LogEditAllowed() Then e.Cancel = True
    End Sub

    ''' <summary>An edited cell goes to the log: the QSO is graded again and its row repainted.</summary>
    Private Sub DgvLog_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles DgvLog.CellEndEdit
        Dim row = DgvLog.Rows(e.RowIndex)
        Dim cell = Function(name As String) CStr(If(row.Cells(name).Value, ""))
        Dim edited = If(_logOwner, _engine).EditLoggedQso(e.RowIndex, New QsoEntryFieldsSnapshot With {
            .Callsign = cell("ColCall"), .RstSent = cell("ColSnt"), .RstRcvd = cell("ColRstR"),
            .OpName = cell("ColName"), .Qth = cell("ColQth"), .Comment = cell("ColComment")})
        If edited IsNot Nothing Then FormatLogRow(row, edited)
    End Sub

    Private Sub AddLogRow(entry As QsoLogEntry)
        If DgvLog.Columns.Count = 0 Then SetupLogGrid()
        Dim row = DgvLog.Rows(DgvLog.Rows.Add())
        row.Tag = entry
        FormatLogRow(row, entry)
        DgvLog.FirstDisplayedScrollingRowIndex = row.Index
    End Sub

    ''' <summary>A log row from its entry: a graded entry shows OK, or ERR with the busted
    ''' fields, and a busted call in the error colour.</summary>
    Private Sub FormatLogRow(row As DataGridViewRow, entry As QsoLogEntry)
        row.Cells("ColTime").Value = entry.TimeUtc.ToString("HH:mm")
        row.Cells("ColFreq").Value = If(entry.BandMeters > 0, $"{entry.BandMeters} M", "")
        row.Cells("ColCall").Value = entry.Callsign
        row.Cells("ColSnt").Value = entry.RstSent
        row.Cells("ColSntNr").Value = If(entry.SerialSent > 0, entry.SerialSent.ToString("000"), "")
        row.Cells("ColRstR").Value = entry.RstRcvd
        row.Cells("ColName").Value = entry.OpName
        row.Cells("ColQth").Value = entry.Qth
        row.Cells("ColComment").Value = entry.Comment
        Dim busted As New List(Of String)
        If entry.HasTruth Then
            If Not entry.CallOk Then busted.Add("CALL")
            If Not entry.RstOk Then busted.Add("RST")
            If Not entry.NameOk Then busted.Add("EXCH")
            If Not entry.QthOk Then busted.Add("QTH")
        End If
        row.Cells("ColResult").Value = If(Not entry.HasTruth, "", If(busted.Count = 0, "OK", "ERR " & String.Join(" ", busted)))
        row.Cells("ColCall").Style.ForeColor = If(entry.HasTruth AndAlso Not entry.CallOk, ClassTrainerConsoleTheme.ErrorText, Color.Empty)
    End Sub

    ''' <summary>How the engine read the operator's last over, beside the paddle line.</summary>
    Private Sub Engine_OverUnderstood(description As String, annotations As String)
        PostToUi(Sub() LblPaddleHeard.Text = If(String.IsNullOrEmpty(description), "", "→ " & description))
    End Sub

    Private Sub Engine_ScoreChanged(score As Integer, qsos As Integer, mults As Integer, ratePerHour As Integer)
        PostToUi(Sub()
                     SegScore.DisplayText = score.ToString()
                     ShowRates()
                     UpdateStatus()
                 End Sub)
    End Sub

    ''' <summary>The rate panel reads the engine's rate statistics: the last five minutes, the last
    ''' minute, the run's averages and its QSOs, all and clean.</summary>
    Private Sub ShowRates()
        Dim rates = ActiveEngine.RateStatistics
        SegRateFive.DisplayText = rates.FiveMinuteRate.ToString()
        LblRateShort.Text = $"LAST 1 MIN  {rates.OneMinuteRate}/H"
        LblRateAverage.Text = $"AVERAGE  {rates.AverageRate(False)}/H  ·  CLEAN  {rates.AverageRate(True)}/H"
        LblRateQuality.Text = $"QSOS {rates.QsoCount}  ·  CLEAN {rates.CleanQsoCount}  ·  " &
            If(rates.QsoCount = 0, "—", $"{CInt(Math.Round(100.0 * rates.CleanQsoCount / rates.QsoCount))}%")
    End Sub

    Private Sub Engine_SessionStateChanged()
        PostToUi(Sub()
                     Dim running = ActiveEngine.IsRunning
                     If Not running Then
                         CancelCqRepeat("run ended")
                         _runEndInputUntilUtc = Date.UtcNow.AddMilliseconds(KeyboardBackWindowMs)
                     End If
                     If _loggerLink IsNot Nothing AndAlso _loggerLink.IsActive Then
                         If running AndAlso Not _loggerRunSeen Then
                             _loggerRunSeen = True
                             _loggerLink.OnRunStarted(TxtMyCall.Text, SelectedContest()?.Id)
                         ElseIf Not running AndAlso _loggerRunSeen Then
                             _loggerRunSeen = False
                             _loggerLink.OnRunEnded()
                         End If
                     End If
                     UpdateRunStateUi()
                 End Sub)
    End Sub

    Private Sub Engine_SessionSummaryReady(lines As List(Of String))
        PostToUi(Sub()
                     RtbSessionSummary.Text = String.Join(Environment.NewLine, If(lines, New List(Of String)))
                     BtnSummaryView.Enabled = RtbSessionSummary.TextLength > 0
                     ShowSessionSummary(True)
                     If SelectedArenaMode() = ContestArenaMode.Competition Then
                         Dim ignored = ShowCompetitionResultAsync()
                     End If
                 End Sub)
    End Sub

    ''' <summary>A call the engine read from the operator's keying goes into the call box when
    ''' nothing was typed there.</summary>
    Private Sub QsoEngine_KeyedCallSuggested(callsign As String)
        PostToUi(Sub()
                     If _callTypedByUser AndAlso TxtCall.Text.Trim().Length > 0 Then Return
                     PutPickedCallIntoEntry(callsign)
                     _callTypedByUser = False
                 End Sub)
    End Sub

    Private Sub UpdateRunStateUi()
        Dim running = ActiveEngine.IsRunning
        BtnStartStop.CapText = If(running, "STOP", "START")
        BtnStartStop.GlowActive = running
        For Each ctl In New Control() {CmbStyle, CmbMode, CmbDuration, CmbLevel, NudCrowd, ChkVfo, ChkBands}
            ctl.Enabled = Not running
        Next
        ' The VFO and BANDS switches stay locked while the band is unlicensed.
        ApplyBandLicenseLock()
        UpdateBoxAudioAvailability()
        UpdateConditionLocks()
        UpdateRunEntryLock()
        UpdateFKeyRow()
        UpdateEsmGlow()
        UpdateStatus()
    End Sub

    Private Sub UpdateRunEntryLock()
        Dim locked = RunEndInputBlocked OrElse _publicationPromptPending
        For Each box In New TextBox() {TxtCall, TxtRstS, TxtRstR, TxtName, TxtQth, TxtComment}
            box.ReadOnly = locked
        Next
    End Sub

    Private Sub ClockTimer_Tick(sender As Object, e As EventArgs)
        If IsDisposed OrElse _closingArena Then Return
        Dim elapsed = ActiveEngine.SessionElapsed
        Dim minutes = SelectedDurationMinutes()
        Dim shown = If(minutes > 0 AndAlso ActiveEngine.IsRunning, TimeSpan.FromMinutes(minutes) - elapsed, elapsed)
        If shown < TimeSpan.Zero Then shown = TimeSpan.Zero
        SegClock.DisplayText = $"{CInt(Math.Floor(shown.TotalMinutes)):00}:{shown.Seconds:00}"
        ShowUtc()
        If Not RunEndInputBlocked AndAlso Not _publicationPromptPending Then UpdateRunEntryLock()
        ShowRates()
        If _clusterWindow IsNot Nothing AndAlso Not _clusterWindow.IsDisposed AndAlso _clusterWindow.Visible Then
            Dim fresh = _clusterFeed.Update(ClassArenaClusterServer.ReportsFrom(_engine, Nothing), TxtMyCall.Text.Trim().ToUpperInvariant() & "-#", Date.UtcNow)
            If fresh.Count > 0 Then _clusterWindow.AppendLogLines(fresh.Select(Function(s) s.Line))
            _clusterWindow.ShowSpots(_clusterFeed.Spots, Date.UtcNow, _engine.VfoHz)
        End If
        UpdateStatus()
    End Sub

    Private Sub SMeterTimer_Tick(sender As Object, e As EventArgs)
        If IsDisposed OrElse Not MeterS.Visible Then Return
        Dim keyDown = ActiveEngine.OperatorKeyDown
        MeterS.SetValue(MeterReading(ActiveEngine.TakeSignalMeterAmplitude(), keyDown, LedTx.IsLit AndAlso Not keyDown))
    End Sub

    ''' <summary>The meter's TX lamp sits on the meter's face, where the designer placed it over the
    ''' meter; it shows and lights with the own transmission.</summary>
    Private Sub PlaceMeterTxLamp()
        Dim at = LedMeterTx.Location - New Size(MeterS.Location)
        LedMeterTx.Parent = MeterS
        LedMeterTx.Location = at
    End Sub

#End Region
End Class
End Namespace
