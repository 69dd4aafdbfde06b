Namespace CW1
Partial Public Class FormContestArena
    Inherits ClassRemoteControlV2FormBase

    '    === LOC and CONDX → the bands again ===
    '    "LOC" is the grid the Arena judges the bands from: MY LOC when the
    '    operator typed one in, otherwise the square of the MY CALL station
    '    (see ClassArenaBandConditions.UserPoint). When CONDX or the grid
    '    changes, the favourite band is looked at again.

    '    Writing LOC automatically: the MY CALL station's own square, unless
    '    the operator typed one in.
    Private Sub ShowBandLoc()
        ' While _showingLoc is set, both TextChanged handlers ignore the write. Finally clears it
        ' even if the write throws.
        _showingLoc = True
        Try
            If _locTyped Then
                'The operator typed LOC himself. Mirrored as it is (capital
                'letters), but never rewritten.
                TxtBandLoc.Text = TxtMyLoc.Text.Trim().ToUpperInvariant()
                TxtBandLoc.ForeColor = ClassTrainerConsoleTheme.TxText
                Return
            End If
            ' Otherwise LOC is written in by itself, from MY CALL.
            Dim pt = ClassArenaBandConditions.UserPoint(TxtMyCall.Text, "", False)
            ' If MY CALL yields no square, LOC is left empty.
            TxtBandLoc.Text = If(pt.Item1, pt.Item4, "")
            TxtBandLoc.ForeColor = ClassTrainerConsoleTheme.EngravedDim
        Finally
            _showingLoc = False
        End Try
    End Sub

    '    The operator may overwrite LOC by hand. The moment he changes
    '    anything, his entry counts as typed.
    Private Sub TxtBandLoc_TextChanged(sender As Object, e As EventArgs) Handles TxtBandLoc.TextChanged
        If ClassDesignerHelper.IsInDesignerHost() OrElse _showingLoc Then Return
        Dim v = TxtBandLoc.Text.Trim().ToUpperInvariant()
        ' Emptying LOC clears the typed state, so leaving the box fills it again from MY CALL.
        _locTyped = v.Length > 0
        TxtBandLoc.ForeColor = If(_locTyped,
             ClassTrainerConsoleTheme.TxText, ClassTrainerConsoleTheme.EngravedDim)
        If _locTyped Then
            _showingLoc = True
            Try
                ' Operator has typed LOC himself, so MY LOC mirrors it.
                TxtMyLoc.Text = v
            Finally
                _showingLoc = False
            End Try
        End If
    End Sub

    Private Sub TxtBandLoc_Leave(sender As Object, e As EventArgs) Handles TxtBandLoc.Leave
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        ' LOC left blank on leaving: read again from MY CALL.
        If Not _locTyped Then ShowBandLoc()
        ' From here the Arena reads from the conditions of these bands again.
        _engine.LogDiagnostic("LOC -> " &
            If(_locTyped, TxtMyLoc.Text.Trim().ToUpperInvariant() & " (typed)", "from MY CALL"))
        ' Clearing the flag lets SyncNextBand pick the busiest band again instead of keeping the
        ' operator's earlier choice.
        _bandChosenByOperator = False
        ApplyVfoUi()
    End Sub

    ' Tells TYPING in MY LOC apart from our own writing in, and sets the flag there.
    Private Sub TxtMyLoc_TextChangedTyped(sender As Object, e As EventArgs) Handles TxtMyLoc.TextChanged
        ' Only changes made while MY LOC has focus count as typing. Writes from code to an
        ' unfocused box leave the flag alone.
        If ClassDesignerHelper.IsInDesignerHost() OrElse _showingLoc OrElse Not TxtMyLoc.Focused Then Return
        _locTyped = TxtMyLoc.Text.Trim().Length > 0
    End Sub

    Private Sub CmbCondx_SelectedIndexChanged(sender As Object, e As EventArgs) _
            Handles CmbCondx.SelectedIndexChanged
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        '  A changed weather is a changed world for the bands. From here the
        '  Arena reads from the conditions of these bands again.
        _engine.LogDiagnostic(String.Format("CONDX -> {0}", CmbCondx.SelectedItem))
        _bandChosenByOperator = False
        ApplyVfoUi()
    End Sub

    '    === The bands to tune ===
    '    The band row stands for the active style with its own band plan, or,
    '    in QSO LOCATOR style, for all bands of ClassArenaBandPlan.AllMeters;
    '    see StyleBandMeters.

    Private Function StyleBandMeters() As Integer()
        '  QSO LOCATOR tunes every band of ClassArenaBandPlan.AllMeters. The
        '  contests tune exactly their own bands, see ClassContestDefinition.Bands.
        If SelectedStyleIsQso() Then Return ClassArenaBandPlan.AllMeters
        Dim def = SelectedContest()
        Return If(def IsNot Nothing, def.Bands, Array.Empty(Of Integer)())
    End Function
    Private Function BandsSelected() As Boolean
        '  More bands are tuned only with the VFO chosen, the bands box checked,
        '  outside competition and when the style has bands at all.
        Return VfoSelected() AndAlso ChkBands.Checked AndAlso
               SelectedArenaMode() <> ContestArenaMode.Competition AndAlso
               StyleBandMeters().Length > 0
    End Function
    Private Function EffectiveBandMeters() As Integer
        '  Which band is tuned: the chosen one if it is in the group, otherwise
        '  the first of the preferred bands that is in the group.
        Dim ms = StyleBandMeters()
        ' The chosen band wins only when the style tunes it. Otherwise the preference order below
        ' applies.
        If ms.Contains(_selectedBandMeters) Then Return _selectedBandMeters
        For Each m In {20, 40, 80, 15, 10, 160, 30, 17, 12}
            If ms.Contains(m) Then Return m
        Next
        ' Reached when the style has none of these bands, for example when it has an empty band
        ' list.
        Return 20
    End Function
    Private Sub SyncNextBand()
        '  Only while no run is under way. The favourite is moved along only
        '  where the bands are selected and the operator has not chosen one
        '  himself; without selected bands the engine stays on 20 m.
        If ActiveEngine.IsRunning Then Return
        ' If the operator chose a band, that choice is kept. The busiest band is picked only after
        ' the flag is cleared by LOC, CONDX or a new choice.
        If BandsSelected() AndAlso Not _bandChosenByOperator Then
            ' Build a condition preview for all selected style bands and pick the
            ' band with the most activity.
            Dim cond = PreviewConditions()
            If cond IsNot Nothing Then
                Dim def = SelectedContest()
                ' The second argument is True only for a selected contest that is not a pile-up.
                _selectedBandMeters = cond.BusiestBand(StyleBandMeters(), def IsNot Nothing AndAlso Not def.IsPileUp)
            End If
        End If
        ' BandsSelected is evaluated again here. Without selected bands the engine always gets 20
        ' m, whatever _selectedBandMeters holds.
        _engine.NextBand = If(BandsSelected(), ClassArenaBandPlan.ByMeters(EffectiveBandMeters()), ClassArenaBandPlan.Band20)
    End Sub

    ' === The band buttons ===
    '  160 m to 10 m. A lit keycap stands for the band that is tuned now.
    '  Only the buttons of the style's bands are visible. Tooltip is per button.
    ' The band buttons as one walks through them from the 160 m side.
    Private Function BandKeys() As (Integer, ClassTrainerConsoleKeycapButton)()
        ' The order here sets both the left-to-right layout and the lookup order for clicks.
        Return {(160, BtnBand160), (80, BtnBand80), (40, BtnBand40),
                (30, BtnBand30), (20, BtnBand20), (17, BtnBand17),
                (15, BtnBand15), (12, BtnBand12), (10, BtnBand10)}
    End Function

    Private Sub UpdateBandKeys()
        ' The whole ladder is walked: every button shows if its band belongs to
        ' the style and glows if that band is the one tuned to now.
        Dim ms = StyleBandMeters()
        Dim cur = _engine.CurrentBandPlan.Meters
        '  The buttons are free while no engine runs, or while the engine has
        '  the bands active.
        Dim released = Not ActiveEngine.IsRunning OrElse _engine.BandsActive
        '  While the band rows are locked, the buttons are greyed out and do
        '  not glow.
        Dim locked = BandRowsLocked()
        For Each band In BandKeys()
            Dim plan = ClassArenaBandPlan.ByMeters(band.Item1)
            band.Item2.Visible = ms.Contains(band.Item1)
            band.Item2.GlowActive = Not locked AndAlso band.Item1 = cur
            band.Item2.Enabled = released AndAlso Not locked
            Dim span = $"{band.Item1} m: {ClassArenaVfo.Format(plan.StartHz)}" &
                $"–{ClassArenaVfo.Format(plan.EndHz)}."
            _toolTip.SetToolTip(band.Item2, If(locked, LockedHint(span), span))
        Next
        LayoutBandRow()
    End Sub

    ' The visible band buttons are put side by side from the 160 m button on,
    ' with a gap of an eighth of a button (at least 4 pixels).
    Private Sub LayoutBandRow()
        ' A button 50 px wide gives a gap of 6 px. A button 24 px wide gives 24\8 = 3, which is
        ' raised to 4.
        Dim gap = Math.Max(4, BtnBand160.Width \ 8)
        ' The row starts at the 160 m button's position. If that button is hidden, the first
        ' visible button takes its place.
        Dim x = BtnBand160.Left
        For Each band In BandKeys()
            If band.Item2.Visible Then
                band.Item2.Left = x
                x += band.Item2.Width + gap
            End If
        Next
    End Sub

    Private Sub BtnBand_Click(sender As Object, e As EventArgs) _
            Handles BtnBand160.Click, BtnBand80.Click, BtnBand40.Click, BtnBand30.Click,
                    BtnBand20.Click, BtnBand17.Click, BtnBand15.Click, BtnBand12.Click, BtnBand10.Click
        ' The pressed button finds its band; everything runs through the shared
        ' code path (Alt+F1/F2 act the same there).
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        ' If the sender is none of these buttons, FirstOrDefault returns an empty tuple whose
        ' button is Nothing.
        Dim band = BandKeys().FirstOrDefault(Function(b) b.Item2 Is sender)
        If band.Item2 IsNot Nothing Then SelectBand(band.Item1, "key")
    End Sub

    '    The operator chooses a band. With the engine running, the engine
    '    changes the band itself; otherwise it is kept for the next start and
    '    the choice counts as the operator's decision.
    Private Sub SelectBand(meters As Integer, source As String)
        ' Bands that are not selected, or a band outside the style, are ignored silently.
        If Not BandsSelected() OrElse Not StyleBandMeters().Contains(meters) Then Return
        If ActiveEngine.IsRunning Then
            ' The log line is written only when the engine accepts the change.
            If _engine.ChangeBand(meters, 0L) Then _engine.LogDiagnostic(
                $"BAND -> {meters} M ({source}, in the run), VFO {ClassArenaVfo.Format(_engine.VfoHz)}")
            Return
        End If
        _selectedBandMeters = meters
        ' Set before SyncNextBand so that the busiest-band pick does not overwrite this choice.
        _bandChosenByOperator = True
        SyncNextBand()
        _engine.LogDiagnostic(
            $"BAND -> {meters} M ({source}), VFO {ClassArenaVfo.Format(_engine.VfoHz)}")
        UpdateBandKeys()
        SyncVfoReadout()
        UpdateStatus()
    End Sub

    ' The hotkeys Alt+F1/F2 go down or up the band row. "Handled" is returned
    ' when the row is there for the step.
    Private Function StepBandKey(direction As Integer) As Boolean
        If Not BandsSelected() Then Return False
        ' During a run the step starts from the band actually tuned. Otherwise it starts from the
        ' band the next start would use.
        Dim cur = If(ActiveEngine.IsRunning, _engine.CurrentBandPlan.Meters, EffectiveBandMeters())
        SelectBand(ClassArenaBandPlan.StepBand(cur, direction, StyleBandMeters()),
                   If(direction < 0, "Alt+F1", "Alt+F2"))
        ' This returns True even when SelectBand ignores the step, so the hotkey is still taken as
        ' handled.
        Return True
    End Function

    Private Sub Engine_BandChanged()
        If Me.IsDisposed Then Return
        '  The band changed on its own; the buttons, the VFO readout and the
        '  status line are updated.
        UpdateBandKeys()
        SyncVfoReadout()
        UpdateStatus()
    End Sub

    '    === Showing and hiding the crowd in the RUN row ===
    '    When the crowd is hidden, the controls right of it move left by the
    '    crowd's space; when it is shown again they move back.

    Private Sub LayoutRunRow(crowdShown As Boolean)
        Dim collapsed = Not crowdShown
        ' Repeated calls with the same state return early. Without this the controls would shift
        ' twice.
        If collapsed = _runRowClosedUp Then Return
        _runRowClosedUp = collapsed
        ' The shift equals the distance between the two spinners. With NudCrowd.Left 300 and
        ' NudActivity.Left 220, the controls move 80 px left when collapsing and 80 px right when
        ' reopening.
        Dim shift = (NudCrowd.Left - NudActivity.Left) * If(collapsed, -1, 1)

        For Each c In New Control() {LblVoices, NudVoices, LblBand, CmbBand,
            ChkNoise, ChkQrn, ChkQrm, ChkQsb, ChkFlutter, ChkLids, LblInput, PnlInput,
            ChkBoxAudio}
            c.Left += shift
        Next

        UpdateBandSwitchVisibility()
    End Sub

    ' === The waterfall ===
    '   The waterfall is its own window, FormContestArenaWaterfall. The check
    '   box WATERFALL shows and hides it; SPOTS switches the spot lines in it.

    Private Sub ChkWaterfall_CheckedChanged(sender As Object, e As EventArgs) _
            Handles ChkWaterfall.CheckedChanged
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        ShowWaterfall(ChkWaterfall.Checked)
    End Sub

    Private Sub ChkSpots_CheckedChanged(sender As Object, e As EventArgs) _
            Handles ChkSpots.CheckedChanged
        If ClassDesignerHelper.IsInDesignerHost() OrElse
           _waterfall Is Nothing OrElse _waterfall.IsDisposed Then Return
        _waterfall.SpotsOn = ChkSpots.Checked AndAlso SpotsAvailable()
    End Sub

    '    The waterfall needs the VFO chosen; the spots also must not be in
    '    the competition.
    Private Function WaterfallAvailable() As Boolean
        Return VfoSelected()
    End Function

    Private Function SpotsAvailable() As Boolean
        Return WaterfallAvailable() AndAlso SelectedArenaMode() <> ContestArenaMode.Competition
    End Function

    Private Sub ApplySpotsUi()
        Dim ok = SpotsAvailable()
        '  The spots box also stays visible, but disabled, when the band is
        '  not licensed but the style allows it outside competition.
        ChkSpots.Visible = ok OrElse (Not BandLicensed AndAlso StyleAllowsBand() AndAlso
                                      SelectedArenaMode() <> ContestArenaMode.Competition)
        ' On an unlicensed band the box stays visible but cannot be switched.
        ChkSpots.Enabled = BandLicensed
        If _waterfall IsNot Nothing AndAlso Not _waterfall.IsDisposed Then
            _waterfall.SpotsOn = ChkSpots.Checked AndAlso ok
        End If
    End Sub

    '    Waterfall: show or hide the window

    Private Sub ShowWaterfall(show As Boolean)
        If Not show Then
            ' Hiding keeps the instance, so its zoom and position survive until the form closes.
            HideCompanion(_waterfall) : Return
        End If
        ' A new window, with its handlers and saved settings, is created only when none exists or
        ' the old one is disposed. A hidden one is reused as it is.
        If _waterfall Is Nothing OrElse _waterfall.IsDisposed Then
            _waterfall = New FormContestArenaWaterfall()
            _waterfall.Attach(_engine,
                Function() SelectedArenaMode() = ContestArenaMode.Competition,
                Function(c) _engine.IsDupe(c))
            AddHandler _waterfall.TuneRequested, AddressOf Waterfall_TuneRequested
            AddHandler _waterfall.SpotClicked, AddressOf Waterfall_SpotClicked
            ' The mouse wheel over the waterfall tunes the VFO.
            AddHandler _waterfall.WheelTuned, Sub(ev) WheelTune(ev, "waterfall")
            ' Closing the waterfall window takes the checkbox down again.
            AddHandler _waterfall.ClosedByUser, Sub() ChkWaterfall.Checked = False
            _waterfall.Zoomed = _settings.WaterfallZoomed
            _waterfall.SpectrumShareChosen = _settings.WaterfallSpectrumShare
            _waterfall.SpotsOn = ChkSpots.Checked AndAlso SpotsAvailable()
            '  Re-opening with the last position and size, clamped so it comes
            '  back on the screen.
            Dim w = Math.Max(_waterfall.MinimumSize.Width, _settings.WaterfallWidth)
            Dim h = Math.Max(_waterfall.MinimumSize.Height, _settings.WaterfallHeight)
            Dim x = _settings.WaterfallLeft
            Dim y = _settings.WaterfallTop
            ' A negative coordinate on either axis means no position was saved.
            If x < 0 OrElse y < 0 Then
                x = Left + 40 : y = Top + PanelHeader.Height + PanelVfo.Height + VfoRepeatIntervalMs  '  default without a last position
            End If
            Dim area = Screen.FromControl(Me).WorkingArea
            ' This clamp keeps the window on the screen. With a working area of 0–1920, w = 800
            ' and x = 1500, x becomes 1120. If w exceeds the area, the window starts at area.Left.
            x = Math.Max(area.Left, Math.Min(area.Right - w, x))
            y = Math.Max(area.Top, Math.Min(area.Bottom - h, y))
            _waterfall.Bounds = New Drawing.Rectangle(x, y, w, h)
            _waterfall.ArenaWindow = Me
        End If
        ShowCompanion(_waterfall)
    End Sub

    '    === Side windows and the keyboard ===

    Friend ReadOnly Property HoldsKeyboard As Boolean
        Get
            ' IsHandleCreated is checked first, so reading Handle never creates the window.
            Return IsHandleCreated AndAlso Not IsDisposed AndAlso
                   GetForegroundWindow() = Handle
        End Get
    End Property

    Friend ReadOnly Property WindowOrder As IReadOnlyList(Of Form)
        Get
            Return _windowOrder
        End Get
    End Property

    ' A window was chosen: it moves to the front of the window order.
    Friend Sub WindowChosen(window As Form)
        If window Is Nothing Then Return
        ' The Arena must be in the list so that its index splits owned from unowned windows in
        ' ArrangeWindows.
        If Not _windowOrder.Contains(Me) Then _windowOrder.Add(Me)
        ' If the window already leads, nothing is rearranged, logged or timed.
        If _windowOrder(0) Is window Then Return
        _windowOrder.Remove(window)
        _windowOrder.Insert(0, window)
        ArrangeWindows()
        LogWindowOrder(If(window Is Me, "the Arena chosen", "a side window chosen"))
        LookAgainSoon()
    End Sub

    Private Sub LookAgainSoon()
        If Not IsHandleCreated OrElse IsDisposed Then Return
        If _lookAgainTimer Is Nothing Then
            _lookAgainTimer = New Timer With {.Interval = 500}
            AddHandler _lookAgainTimer.Tick, AddressOf LookAgain
        End If
        ' Stop followed by Start restarts the 500 ms countdown, so rapid choices lead to a single
        ' LookAgain.
        _lookAgainTimer.Stop()
        _lookAgainTimer.Start()
    End Sub

    Private Sub ArrangeWindows()
        If Not _windowOrder.Contains(Me) Then _windowOrder.Add(Me)
        Dim arenaIndex = _windowOrder.IndexOf(Me)

        For i = 0 To _windowOrder.Count - 1
            Dim w = _windowOrder(i)
            If w Is Me OrElse w.IsDisposed Then Continue For
            ' Windows keeps an owned window above its owner, so the windows listed before the
            ' Arena stay in front of it. The windows listed after it are released so that the
            ' Arena can cover them.
            Dim parentOfArena = i < arenaIndex
            ' Windows in front of the Arena are owned by it, the others are not.
            Try
                If parentOfArena AndAlso w.Owner IsNot Me Then
                    w.Owner = Me
                ElseIf Not parentOfArena AndAlso w.Owner IsNot Nothing Then
                    w.Owner = Nothing
                End If
            Catch ex As Exception
                _engine.LogDiagnostic($"windows: owner of {w.Text} not changed: {ex.Message}")
            End Try
        Next

        ' Z-order: each visible window is placed behind the one before it in the list.
        Dim after = HWND_TOP
        For Each w In _windowOrder
            ' Hidden or handle-less windows are skipped. The next visible window then goes behind
            ' the last one that was actually placed.
            If w.IsDisposed OrElse Not w.IsHandleCreated OrElse Not w.Visible Then Continue For
            SetWindowPos(w.Handle, after, 0, 0, 0, 0, 19UI)  ' SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOACTIVATE
            after = w.Handle
        Next
    End Sub

    ' A side window is shown in front; while the Arena is minimized it is
    ' only remembered, to come back with the Arena.
    Private Sub ShowCompanion(window As Form)
        If Not _windowOrder.Contains(Me) Then _windowOrder.Add(Me)
        ' Only a window that is not yet visible jumps to the front. An already visible window
        ' keeps its place in the order.
        If Not window.Visible Then
            _windowOrder.Remove(window)
            _windowOrder.Insert(0, window)
        End If
        ' While the Arena is minimized the window is only queued. OnResize shows it when the Arena
        ' is restored.
        If _arenaMinimized Then
            If Not _hiddenWithArena.Contains(window) Then _hiddenWithArena.Add(window)
        Else
            If Not window.Visible Then window.Show()
            ArrangeWindows()
        End If
    End Sub

    Private Sub HideCompanion(window As Form)
        If window Is Nothing Then Return
        ' Removing it from the queue keeps a later restore from showing it again.
        _hiddenWithArena.Remove(window)
        If Not window.IsDisposed Then window.Hide()
    End Sub

    '  A side window hands the keyboard back to the Arena.
    Friend Sub TakeKeyboardBack()
        ' For 600 ms an activation of the Arena counts as this hand-back (see KeyboardComingBack
        ' in OnActivated), not as the operator choosing it.
        _keyboardBackUntilUtc = DateTime.UtcNow.AddMilliseconds(600)
        LogWindowOrder("keyboard back to the Arena")
        Activate()
        ArrangeWindows()
        ArrangeWindowsSoon()
    End Sub

    Friend ReadOnly Property KeyboardComingBack As Boolean
        Get
            Return DateTime.UtcNow < _keyboardBackUntilUtc
        End Get
    End Property

    Private Sub ArrangeWindowsSoon()
        If Not IsHandleCreated OrElse IsDisposed Then Return
        ' Arrange again once the activation has gone through, and once more later.
        Try
            ' BeginInvoke queues the rearrangement behind the pending activation messages. If the
            ' handle is already gone, the InvalidOperationException is dropped.
            BeginInvoke(New Action(AddressOf ArrangeWindows))
        Catch ex As InvalidOperationException
        End Try
        If _restackTimer Is Nothing Then
            _restackTimer = New Timer With {.Interval = RestackDelayMs}
            AddHandler _restackTimer.Tick, AddressOf RestackTimer_Tick
        End If
        _restackTimer.Stop()
        _restackTimer.Start()
    End Sub

    Private Sub RestackTimer_Tick(sender As Object, e As EventArgs)
        ' The timer fires only once. It is restarted by ArrangeWindowsSoon for each hand-back.
        _restackTimer.Stop()
        If Not IsDisposed Then
            ArrangeWindows()
            LogWindowOrder("stacked again after the keyboard came back")
        End If
    End Sub

    '    The window order in the log: the logical order and, where it
    '    differs, the order actually on the screen.

    Private Sub LogWindowOrder(reason As String, Optional always As Boolean = False)
        If _windowOrder.Count < 2 Then Return
        ' The common title prefix is stripped to keep the log line short.
        Dim label = Function(w As Form) If(w Is Me, "ARENA", w.Text.Replace("CW DX ARENA — ", ""))
        Dim logical = _windowOrder.Where(Function(w) Not w.IsDisposed AndAlso w.Visible).ToList()
        Dim actual = ActualWindowOrder()
        ' The screen order is appended only when it differs from the logical order, or when always
        ' is set.
        Dim deviates = Not logical.SequenceEqual(actual)
        Dim hand = If(HoldsKeyboard, "the Arena", If(Form.ActiveForm Is Nothing, "another program", label(Form.ActiveForm)))
        _engine.LogDiagnostic($"windows: {reason} — front to back: {String.Join(", ", logical.Select(label))}" &
            If(deviates, " — ON THE SCREEN: " & String.Join(", ", actual.Select(label)),
            If(always, " — the screen agrees", "")) & $" — keyboard: {hand}")
    End Sub

    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        If KeyboardComingBack Then
            ' The hand-back is consumed here, so a later activation within the 600 ms is treated
            ' as a normal choice.
            _keyboardBackUntilUtc = DateTime.MinValue
            ArrangeWindows()
            ArrangeWindowsSoon()
            LogWindowOrder("the Arena activated: the keyboard came back")
        Else
            If _windowOrder.Count > 1 AndAlso _windowOrder(0) IsNot Me Then
                _engine.LogDiagnostic("windows: the Arena activated without a hand-back (mouse buttons: " &
                    $"{Control.MouseButtons}) — it comes in front")
            End If
            ' An activation that is not a hand-back counts as the operator choosing the Arena.
            ArenaChosen()
        End If
        ' With the VFO chosen, the Arena takes the VFO knob hotkeys.
        If VfoSelected() Then ClassVfoKnobHotkeys.Claim(Me)
    End Sub

    Private Sub ArenaChosen()
        ' If the Arena already leads, only the stacking is refreshed, without logging or the
        ' timer.
        If _windowOrder.Count > 0 AndAlso _windowOrder(0) Is Me Then
            ArrangeWindows()
        Else
            WindowChosen(Me)
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The hand check runs only while a side window leads the order. Otherwise the Arena is
        ' already in front and nothing needs to change.
        If Not ClassDesignerHelper.IsInDesignerHost() AndAlso
           _windowOrder.Count > 1 AndAlso _windowOrder(0) IsNot Me Then
            Dim hand =
                m.Msg = WM_NCLBUTTONDOWN OrElse m.Msg = WM_LBUTTONDOWN OrElse
                m.Msg = WM_RBUTTONDOWN OrElse m.Msg = WM_MBUTTONDOWN
            If Not hand AndAlso m.Msg = WM_PARENTNOTIFY Then
                ' For WM_PARENTNOTIFY the low word of wParam names the child's event. A click on a
                ' child control reaches the form only this way, not as a button-down message of
                ' its own.
                Dim lo = CInt(m.WParam.ToInt64() And &HFFFFL)
                hand = lo = WM_LBUTTONDOWN OrElse lo = WM_RBUTTONDOWN OrElse lo = WM_MBUTTONDOWN
            End If
            ' This runs before MyBase.WndProc, so the Arena is already at the front of the order
            ' when the click itself is handled.
            If hand Then WindowChosen(Me)
        End If
        MyBase.WndProc(m)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Dim nowMinimized = WindowState = FormWindowState.Minimized
        ' Only the change into or out of the minimized state matters. Ordinary resizes return
        ' here.
        If nowMinimized = _arenaMinimized Then Return
        _arenaMinimized = nowMinimized
        If nowMinimized Then
            ' The loop walks over a copy of the list.
            For Each w In _windowOrder.ToList()
                If w Is Me OrElse w.IsDisposed OrElse Not w.Visible Then Continue For
                _hiddenWithArena.Add(w) : w.Hide()
            Next
        Else
            For Each w In _hiddenWithArena.ToList()
                If Not w.IsDisposed Then w.Show()
            Next
            ' The queue is emptied after the restore, so the next minimize starts fresh.
            _hiddenWithArena.Clear()
            ArrangeWindows()
        End If
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        If ClassDesignerHelper.IsInDesignerHost() Then Return

        ' Stop the window timers
        _restackTimer?.Stop() : _restackTimer?.Dispose()
        _lookAgainTimer?.Stop() : _lookAgainTimer?.Dispose()

        ' Close all side windows of the Arena
        For Each w In New Form() {_waterfall, _checkWindow, _clusterWindow}
            If w IsNot Nothing AndAlso Not w.IsDisposed Then
                Try
                    ' A failing Dispose is ignored, so the remaining windows are still closed.
                    w.Dispose()
                Catch
                End Try
            End If
        Next

        _windowOrder.Clear()
        _hiddenWithArena.Clear()
    End Sub

    ' A click in the waterfall tunes the VFO to that frequency.
    Private Sub Waterfall_TuneRequested(hz As Long)
        If Not VfoSelected() Then Return
        _engine.VfoHz = hz
        _engine.LogDiagnostic($"VFO -> {ClassArenaVfo.Format(_engine.VfoHz)} (waterfall click)")
        SyncVfoReadout()
        UpdateStatus()
    End Sub

    '  A click on a spot in the waterfall puts its call into the call box.
    Private Sub Waterfall_SpotClicked(hz As Long, callsign As String)
        If String.IsNullOrWhiteSpace(callsign) Then Return
        PutSpotCallIntoEntry(callsign)
        _engine.LogDiagnostic($"spot click -> call {TxtCall.Text} @ {ClassArenaVfo.Format(hz)}")
    End Sub

    Private Sub PutSpotCallIntoEntry(callsign As String)
        Dim cs = If(callsign, "").Trim().ToUpperInvariant()
        If cs.Length = 0 Then Return
        ' Another call than the one in the box: its name, QTH and zone are cleared.
        If Not String.Equals(TxtCall.Text.Trim(), cs, StringComparison.OrdinalIgnoreCase) Then
            _applyingAutoFields = True
            Try
                TxtName.Text = ""
                TxtQth.Text = ""
            Finally
                _applyingAutoFields = False
            End Try
            _prefilledZone = ""
        End If
        PutPickedCallIntoEntry(cs)
        PrefillFromDatabases()
    End Sub

    Private Sub PutPickedCallIntoEntry(callsign As String)
        _applyingAutoFields = True
        Try
            TxtCall.Text = callsign.Trim().ToUpperInvariant()
            TxtCall.ForeColor = ClassTrainerConsoleTheme.EntryText
        Finally
            _applyingAutoFields = False
        End Try
        ' A picked call is treated like a typed one.
        _callTypedByUser = True
        SyncAutoLogEntryCall()
        ' The caret goes to the end of the call, so further typing appends.
        TxtCall.SelectionStart = TxtCall.Text.Length
        TxtCall.SelectionLength = 0
        UpdateEsmGlow()
        UpdateDupeTint()
        UpdateCheckPartial()
    End Sub

    '    The CHECK switch shows or hides the partial check window.
    Private Function CheckPartialAvailable() As Boolean
        '  CHECK is available on a licensed band outside competition.
        Return BandLicensed AndAlso SelectedArenaMode() <> ContestArenaMode.Competition
    End Function

    Private Sub ChkPartial_CheckedChanged(sender As Object, e As EventArgs) _
            Handles ChkPartial.CheckedChanged
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        _engine.LogDiagnostic("CHECK switch -> " & If(ChkPartial.Checked, "ON", "OFF"))
        ShowCheckPartial(ChkPartial.Checked AndAlso CheckPartialAvailable())
    End Sub

    Private Sub ApplyCheckPartialUi()
        ChkPartial.Visible =
          (SelectedArenaMode() <> ContestArenaMode.Competition)
        ' The switch shows outside competition but can be used only on a licensed band.
        ChkPartial.Enabled = BandLicensed
        ' The state of the checkbox and the actual visibility of the window
        ' are coupled; the checkbox leads.
        Dim shown = ChkPartial.Checked AndAlso CheckPartialAvailable()
        ' A window held back by a minimized Arena counts as open, so restoring the Arena does not
        ' open it a second time.
        Dim open = _checkWindow IsNot Nothing AndAlso Not _checkWindow.IsDisposed AndAlso
                   (_checkWindow.Visible OrElse _hiddenWithArena.Contains(_checkWindow))
        If shown <> open Then
            '  Before the Arena has a handle, the window is only hidden, never shown.
            If IsHandleCreated OrElse Not shown Then ShowCheckPartial(shown)
        End If
    End Sub

End Class
End Namespace
