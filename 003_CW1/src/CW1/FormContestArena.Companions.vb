Namespace CW1
Partial Class FormContestArena

    ' The band ladder's step keys; the style's band buttons do the stepping.
    Friend BtnBandUp As ClassTrainerConsoleKeycapButton
    Friend BtnBandDown As ClassTrainerConsoleKeycapButton

    ''' <summary>The band button of a band (in metres); Nothing for a band without one.</summary>
    Friend Function BtnBand(meters As Integer) As ClassTrainerConsoleKeycapButton
        Return BandKeys().Where(Function(k) k.Item1 = meters).Select(Function(k) k.Item2).FirstOrDefault()
    End Function

#Region "Window order"

    ''' <summary>The program's windows front to back as they stand (its open forms' order).</summary>
    Private Function ActualWindowOrder() As List(Of Form)
        Dim open = Application.OpenForms.Cast(Of Form)().Reverse().ToList()
        Return open.Where(Function(w) _windowOrder.Contains(w) AndAlso Not w.IsDisposed AndAlso w.Visible).ToList()
    End Function

    ''' <summary>Half a second after a choice the order is looked at again and mended.</summary>
    Private Sub LookAgain(sender As Object, e As EventArgs)
        _lookAgainTimer?.Stop()
        If IsDisposed OrElse _closingArena Then Return
        Dim logical = _windowOrder.Where(Function(w) Not w.IsDisposed AndAlso w.Visible).ToList()
        If Not logical.SequenceEqual(ActualWindowOrder()) Then
            ArrangeWindows()
            LogWindowOrder("looked again, order mended", True)
        End If
    End Sub

#End Region

#Region "Check partial and cluster windows"

    ''' <summary>The four lists of the check window for a typed part: the log, the contest's
    ''' entrants (a club contest's roster), the spots and the master list.</summary>
    Friend Function CheckPartialPanes(typed As String) As IReadOnlyList(Of ClassArenaCheckPartialView.Pane)
        Dim worked As Func(Of String, Boolean) = Function(c) _engine.IsDupe(c)
        Dim logCalls = If(DgvLog.Columns.Contains("ColCall"), DgvLog.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("ColCall").Value)).
            Where(Function(c) Not String.IsNullOrEmpty(c)).Distinct(StringComparer.OrdinalIgnoreCase).ToList(), New List(Of String))
        Dim contest = SelectedContest()
        Dim roster = contest?.ClubRoster
        Dim ownCaption = If(roster IsNot Nothing, $"{roster.ClubName()} ROSTER", If(contest IsNot Nothing, "ENTRANTS", "LIST"))
        Dim ownCalls As IEnumerable(Of String) = If(contest Is Nothing, New List(Of String), ClassArenaContestEntrants.CallsOf(contest.Id))
        Dim spotsPane As New ClassArenaCheckPartialView.Pane With {.Caption = "SPOTS"}
        If VfoSelected() Then
            spotsPane.Matches = ClassArenaCheckPartial.Find(typed, _clusterFeed.Spots.Select(Function(s) s.DxCall), worked)
            spotsPane.EmptyText = "NO SPOT"
        Else
            spotsPane.EmptyText = "NEEDS VFO"
        End If
        Return {New ClassArenaCheckPartialView.Pane With {.Caption = "LOG", .EmptyText = "NOT WORKED",
                    .Matches = ClassArenaCheckPartial.Find(typed, logCalls, worked)},
                New ClassArenaCheckPartialView.Pane With {.Caption = ownCaption, .EmptyText = "NOT LISTED",
                    .Matches = ClassArenaCheckPartial.Find(typed, ownCalls, worked)},
                spotsPane,
                New ClassArenaCheckPartialView.Pane With {.Caption = "MASTER", .EmptyText = If(ClassMasterScpList.IsLoaded, "NOT IN MASTER", "NOT LOADED"),
                    .Matches = ClassArenaCheckPartial.Find(typed, ClassMasterScpList.GetCallsigns(), worked)}}
    End Function

    Private Sub ShowCheckPartial(show As Boolean)
        If Not show Then
            HideCompanion(_checkWindow) : Return
        End If
        If _checkWindow Is Nothing OrElse _checkWindow.IsDisposed Then
            _checkWindow = New FormContestArenaCheck With {.ArenaWindow = Me}
            PlaceCheckWindow()
            AddHandler _checkWindow.CallPicked, Sub(c) PutSpotCallIntoEntry(c)
            AddHandler _checkWindow.ClosedByUser, Sub() ChkPartial.Checked = False
        End If
        ShowCompanion(_checkWindow)
        UpdateCheckPartial()
    End Sub

    Private Sub UpdateCheckPartial()
        If _checkWindow Is Nothing OrElse _checkWindow.IsDisposed OrElse Not _checkWindow.Visible Then Return
        _checkWindow.ShowLists(CheckPartialPanes(TxtCall.Text))
    End Sub

    ''' <summary>The DX Cluster window follows its switch: licensed, with the VFO, outside competition.</summary>
    Private Sub ApplyClusterUi()
        Dim available = BandLicensed AndAlso VfoSelected() AndAlso SelectedArenaMode() <> ContestArenaMode.Competition
        ChkCluster.Visible = VfoSelected() OrElse (Not BandLicensed AndAlso StyleAllowsBand())
        ChkCluster.Enabled = BandLicensed
        If Not (available AndAlso ChkCluster.Checked) Then
            HideCompanion(_clusterWindow)
            Return
        End If
        If _clusterWindow Is Nothing OrElse _clusterWindow.IsDisposed Then
            _clusterWindow = New FormContestArenaCluster With {.ArenaWindow = Me}
            _clusterWindow.MaxAgeMinutes = _settings.ClusterMaxAgeMinutes
            _clusterWindow.BandFilterOn = _settings.ClusterBandFilter
            If _settings.ClusterLeft >= 0 Then
                _clusterWindow.StartPosition = FormStartPosition.Manual
                _clusterWindow.Bounds = New Rectangle(_settings.ClusterLeft, _settings.ClusterTop, _settings.ClusterWidth, _settings.ClusterHeight)
            End If
            AddHandler _clusterWindow.SpotChosen, Sub(spot)
                                                      If VfoSelected() Then QsyTo(spot.Hz, "cluster spot")
                                                      PutSpotCallIntoEntry(spot.DxCall)
                                                  End Sub
            AddHandler _clusterWindow.ClosedByUser, Sub() ChkCluster.Checked = False
            AddHandler _clusterWindow.FilterSettingsChanged, Sub()
                                                                 _settings.ClusterMaxAgeMinutes = _clusterWindow.MaxAgeMinutes
                                                                 _settings.ClusterBandFilter = _clusterWindow.BandFilterOn
                                                             End Sub
            AddHandler _clusterWindow.FormClosing, Sub()
                                                       _settings.ClusterLeft = _clusterWindow.Left : _settings.ClusterTop = _clusterWindow.Top
                                                       _settings.ClusterWidth = _clusterWindow.Width : _settings.ClusterHeight = _clusterWindow.Height
                                                   End Sub
        End If
        ShowCompanion(_clusterWindow)
        _clusterWindow.ShowSpots(_clusterFeed.Spots, Date.UtcNow, _engine.VfoHz)
    End Sub

    Private Sub ChkCluster_CheckedChanged(sender As Object, e As EventArgs) Handles ChkCluster.CheckedChanged
        If ClassDesignerHelper.IsInDesignerHost() OrElse _settings Is Nothing Then Return
        _engine.LogDiagnostic("CLUSTER switch -> " & If(ChkCluster.Checked, "ON", "OFF"))
        ApplyClusterUi()
    End Sub

#End Region

#Region "Run report and publication"

    ''' <summary>The log area shows the log grid, or the last run's report.</summary>
    Private Sub ShowSessionSummary(show As Boolean)
        Dim summary = show AndAlso RtbSessionSummary.TextLength > 0
        RtbSessionSummary.Visible = summary
        DgvLog.Visible = Not summary
        BtnLogView.GlowActive = Not summary
        BtnSummaryView.GlowActive = summary
        If summary Then RtbSessionSummary.BringToFront() Else DgvLog.BringToFront()
    End Sub

    ''' <summary>The publication dialog for a finished run, under the competition's callsign.</summary>
    Private Sub OpenRunPublication(entry As PersonalBestEntry)
        If entry Is Nothing OrElse IsDisposed Then Return
        Dim myCall = TxtMyCall.Text.Trim().ToUpperInvariant()
        Dim leaderboardCall = If(String.IsNullOrWhiteSpace(ClassGeneralSettingsStore.CompetitionCallsign), myCall, ClassGeneralSettingsStore.CompetitionCallsign)
        Using dialog As New FormDxArenaPublish(entry, leaderboardCall, myCall)
            dialog.ShowDialog(Me)
        End Using
    End Sub

#End Region

#Region "Logger Link"

    Private Sub StopLoggerLink()
        If _loggerLink Is Nothing Then Return
        Dim wasActive = _loggerLink.IsActive
        _loggerLink.Stop()
        _loggerRunSeen = False
        ' Auto log comes back as it was before the logger took the log over.
        If wasActive Then
            ChkAutoLog.Checked = _preLoggerAutoLog
            AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", "LOGGER OFF")
        End If
        UpdateStatus()
    End Sub

    Private Sub LoggerLink_Note(text As String)
        PostToUi(Sub() AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", text))
    End Sub

    Private Sub LoggerLink_StatusChanged()
        PostToUi(AddressOf UpdateStatus)
    End Sub

    Private Sub LoggerLink_AutoLogRequested(enabled As Boolean)
        PostToUi(Sub() ChkAutoLog.Checked = enabled AndAlso BandLicensed)
    End Sub

    ''' <summary>A contact the logger sent, as the arena's log took it.</summary>
    Private Sub LoggerLink_ContactApplied(contact As N1mmContact, result As ClassArenaContactReconciler.ContactResult)
        PostToUi(Sub()
                     If contact Is Nothing Then Return
                     AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", $"LOGGER: {contact.CallSign} — {result.Outcome.ToString().ToUpperInvariant()}")
                     UpdateCheckPartial()
                     UpdateStatus()
                 End Sub)
    End Sub

#End Region

#Region "QSO session"

    ''' <summary>A QSO style runs the engine without a contest: the level, the run or S&amp;P side
    ''' and the own QTH the style sends.</summary>
    Private Function StartQsoSession(callSign As String, preserveFocus As Boolean) As Boolean
        Dim style = SelectedStyle()
        Dim levels = QsoLevelPreset.BuiltInLevels()
        Dim level = If(CmbLevel.SelectedIndex >= 0 AndAlso CmbLevel.SelectedIndex < levels.Count, levels(CmbLevel.SelectedIndex), levels(0))
        Dim config As New ContestArenaSessionConfig With {
            .MyCall = callSign,
            .MyName = TxtMyName.Text.Trim().ToUpperInvariant(),
            .MyQth = QsoOwnQth(style, TxtMyQth.Text),
            .Wpm = _wpm,
            .ToneHz = _settings.ToneHz,
            .Volume = _settings.PcVolume,
            .SidetoneVolume = _settings.SidetoneVolume,
            .Style = style,
            .Level = level,
            .QsoMode = If(String.Equals(_settings.QsoMode, "sp", StringComparison.OrdinalIgnoreCase), QsoTrainerMode.SearchPounce, QsoTrainerMode.RunMode),
            .Mode = ContestArenaMode.SingleCalls,
            .DurationMinutes = SelectedDurationMinutes(),
            .Activity = CInt(NudActivity.Value),
            .MaxVoices = CInt(NudVoices.Value),
            .Crowd = CInt(NudCrowd.Value),
            .BandEnabled = VfoSelected(),
            .BandsEnabled = BandsSelected(),
            .BandMeters = EffectiveBandMeters(),
            .VfoStartHz = _engine.VfoHz,
            .NoiseEnabled = ChkNoise.Checked, .QrnEnabled = ChkQrn.Checked, .QrmEnabled = ChkQrm.Checked,
            .QsbEnabled = ChkQsb.Checked, .FlutterEnabled = ChkFlutter.Checked, .LidsEnabled = ChkLids.Checked,
            .NoiseHeavy = IsHeavy(ChkNoise), .QrnHeavy = IsHeavy(ChkQrn), .QrmHeavy = IsHeavy(ChkQrm),
            .QsbHeavy = IsHeavy(ChkQsb), .FlutterHeavy = IsHeavy(ChkFlutter), .LidsHeavy = IsHeavy(ChkLids),
            .DecodingForm = _decodingForm,
            .IdleGapMs = _settings.QsoIdleGapMs,
            .TxDelayMs = SelectedTxDelayMs(),
            .StraightKeyMode = ChkStraightKey.Checked,
            .AudioSource = If(ChkBoxAudio.Checked, QsoAudioSink.Box, QsoAudioSink.Pc),
            .MyLocator = If(String.IsNullOrWhiteSpace(TxtMyLoc.Text), "JN58TD", TxtMyLoc.Text.Trim().ToUpperInvariant()),
            .MyLocatorTyped = _locTyped,
            .SunSetting = SelectedSunSetting(),
            .TimeOverrideHour = _timeHour,
            .TimeOverrideMonth = _timeMonth,
            .RunLogSettings = RememberRunLogSettings()}
        DgvLog.Rows.Clear() : RtbConversation.Clear() : _startHintShown = False : ResetPaddleReadout() : WipeFields(False, Not preserveFocus)
        RtbSessionSummary.Clear() : BtnSummaryView.Enabled = False
        ShowSessionSummary(False)
        _engine.SetMacroSpacingUnits(QsoTrainerSettings.SpacingUnits(_macroSettings.MacroSpacing))
        _engine.SetCutNumberStyle(_macroSettings.CutStyle())
        _engine.StartSession(config)
        _logOwner = _engine
        AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", $"QSO STARTED — {style.DisplayName.ToUpperInvariant()} — {level.DisplayName.ToUpperInvariant()}")
        If Not preserveFocus Then TxtCall.Focus()
        Return True
    End Function

#End Region
End Class
End Namespace
