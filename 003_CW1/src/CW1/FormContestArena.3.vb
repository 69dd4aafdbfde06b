' Drives the arena form's station panel. It handles RIT and bandwidth steps from the buttons, the
' mouse wheel and the arrow keys, and decides which VFO, band, waterfall and logger controls are
' shown and enabled. It also runs the unlicensed lock-out, which dims the switches and shows their
' tooltips from the parent row, along with the RUN/S&P choice, a clock override and QSY from a
' frequency typed in the CALL box. ApplyVfoUi is the central refresh, called by the switch
' handlers, by time changes and, via BeginInvoke, by licence changes. It calls SyncVfoReadout,
' which lays out the VFO row and entry line, and then ApplyBandLicenseLock. Shared fields carry
' state between handlers: saved tooltips in _bandControlHints, the last applied lock in
' _bandLockShown, the controls currently owning a lock-out tip, and the overridden hour and month.
Imports System.Text.RegularExpressions

Namespace CW1
Partial Public Class FormContestArena
    Inherits ClassRemoteControlV2FormBase
    Implements IVfoKnobListener

#Region "RIT/BW steps"

    ''' <summary>
    ''' RIT always moves in fixed 10 Hz steps and bandwidth in BwStepHz steps; every caller passes a
    ''' source label ("key", "wheel", "clear", "arrow") along with the signed delta.
    ''' </summary>
    Private Sub BtnRitUp_Click(sender As Object, e As EventArgs) Handles BtnRitUp.Click
        StepRit(10, "key")
    End Sub

    Private Sub BtnRitDown_Click(sender As Object, e As EventArgs) Handles BtnRitDown.Click
        StepRit(-10, "key")
    End Sub

    Private Sub BtnBwUp_Click(sender As Object, e As EventArgs) Handles BtnBwUp.Click
        StepBw(BwStepHz, "key")
    End Sub

    Private Sub BtnBwDown_Click(sender As Object, e As EventArgs) Handles BtnBwDown.Click
        StepBw(-BwStepHz, "key")
    End Sub

    Private Sub SegRit_MouseWheel(sender As Object, e As MouseEventArgs) Handles SegRit.MouseWheel
        ' Only the wheel direction counts: Math.Sign turns a delta of 120 or -240 into +1 or -1,
        ' so each wheel event gives exactly one 10 Hz step however fast the spin.
        If e.Delta <> 0 Then StepRit(Math.Sign(e.Delta) * 10, "wheel")
    End Sub

    Private Sub SegBw_MouseWheel(sender As Object, e As MouseEventArgs) Handles SegBw.MouseWheel
        If e.Delta <> 0 Then StepBw(Math.Sign(e.Delta) * BwStepHz, "wheel")
    End Sub

    ''' <summary>
    ''' Stepping by the negative of the current offset lands exactly on zero, e.g. a RIT of +30 Hz
    ''' is stepped by -30.
    ''' </summary>
    Private Sub SegRit_DoubleClick(sender As Object, e As EventArgs) Handles SegRit.DoubleClick
        ' RIT back to zero on a double-click
        StepRit(-_engine.RitHz, "clear")
    End Sub

#End Region

#Region "VFO fixture"

    ''' <summary>
    ''' The VFO is in use only when the band is licensed and the style permits bands; a DX-side
    ''' split contest selects it without the checkbox being ticked.
    ''' </summary>
    Private Function VfoSelected() As Boolean
        Return BandLicensed AndAlso StyleAllowsBand() AndAlso (ChkVfo.Checked OrElse StyleIsDxSide())
    End Function

    ''' <summary>
    ''' A QSO style or any selected contest permits the band fixture; StyleIsDxSide is the narrower
    ''' case of a contest whose SplitDxSide flag is set.
    ''' </summary>
    Private Function StyleAllowsBand() As Boolean
        Return SelectedStyleIsQso() OrElse SelectedContest() IsNot Nothing
    End Function

    Private Function StyleIsDxSide() As Boolean
        Dim contest = SelectedContest()
        Return contest IsNot Nothing AndAlso contest.SplitDxSide
    End Function

    ''' <summary>
    ''' Recomputes every visibility and enabled flag from current state, so it can be re-run after
    ''' any change. SyncNextBand runs before PanelBands reads BandsSelected, and
    ''' ApplyBandLicenseLock runs near the end so its forced disabling overrides the Enabled values
    ''' set above.
    ''' </summary>
    Private Sub ApplyVfoUi()
        Dim isQso = SelectedStyleIsQso()
        Dim licensed = BandLicensed
        ' On a DX-side style the VFO is selected regardless, so its checkbox is hidden.
        ChkVfo.Visible = StyleAllowsBand() AndAlso Not StyleIsDxSide()
        PanelStation.Height = If(StyleAllowsBand() OrElse StyleIsDxSide(), 150, 100)
        ' The VFO switch is frozen while the active engine runs.
        ChkVfo.Enabled = licensed AndAlso Not ActiveEngine.IsRunning AndAlso Not StyleIsDxSide()
        Dim vfoSel = VfoSelected()
        ' a locked VFO row is shown dimmed, never hidden
        Dim bandsLocked = BandRowsLocked()
        ' With the VFO not selected, the panel still shows when the band rows are locked, so the
        ' dimmed row can carry its lock-out hints.
        PanelVfo.Visible = If(vfoSel, True, bandsLocked)
        For Each vfoControl In VfoRowControls()
            ' Enabled here tracks only the lock state, not whether the VFO is selected.
            vfoControl.Enabled = Not bandsLocked
        Next
        LblCrowd.Visible = vfoSel
        NudCrowd.Visible = vfoSel
        LayoutRunRow(vfoSel)
        ' BANDS switch — licensed, not running, VFO selected and not in competition
        ChkBands.Visible = StyleAllowsBand() AndAlso StyleBandMeters().Length > 0
        ' BANDS can never be toggled in Competition mode or during a run, and needs the VFO
        ' selected.
        ChkBands.Enabled = licensed AndAlso Not ActiveEngine.IsRunning AndAlso vfoSel AndAlso
            SelectedArenaMode() <> ContestArenaMode.Competition
        SyncNextBand()
        ' A locked bands row is shown dimmed, the same as the VFO row, but not in Competition mode
        ' or on a style without band meters.
        PanelBands.Visible = BandsSelected() OrElse
            (bandsLocked AndAlso StyleBandMeters().Length > 0 AndAlso
             SelectedArenaMode() <> ContestArenaMode.Competition)
        ' CONDX, LOC and UTC are shown only when bands are switched on
        For Each ctl In New Control() {LblCondx, CmbCondx, LblBandLoc, TxtBandLoc, LblUtc, LblUtcValue}
            ctl.Visible = BandsSelected()
        Next
        UpdateBandKeys()
        ' The mode combo hides only when a QSO style has the VFO selected.
        CmbMode.Visible = Not isQso OrElse Not vfoSel
        LblMode.Visible = CmbMode.Visible
        UpdateBoxAudioAvailability()
        PinDockOrder()
        ' claim the VFO knob hotkeys while the VFO is shown; release them otherwise
        If vfoSel Then ClassVfoKnobHotkeys.Claim(Me) Else ClassVfoKnobHotkeys.Release(Me)
        ' WATERFALL toggle — greyed out while unlicensed
        Dim wfAvailable = WaterfallAvailable()
        ' On band styles the waterfall toggle stays visible while unlicensed, so it appears greyed
        ' rather than vanishing.
        ChkWaterfall.Visible = wfAvailable OrElse (Not licensed AndAlso StyleAllowsBand())
        ChkWaterfall.Enabled = licensed
        _engine.LogDiagnostic(String.Format("Waterfall {0} for this style",
            If(wfAvailable, If(ChkWaterfall.Checked, "on", "available, switched off"), "not available")))
        ' A waterfall already open is hidden when the style offers none.
        If Not wfAvailable AndAlso _waterfall IsNot Nothing Then HideCompanion(_waterfall)
        If wfAvailable AndAlso ChkWaterfall.Checked Then
            ' ShowWaterfall is called only when the companion is missing or hidden, so a refresh
            ' does not re-show an open one.
            If _waterfall Is Nothing OrElse Not _waterfall.Visible Then
                ShowWaterfall(True)
            End If
        End If
        ApplySpotsUi()
        ' the logger's freq column follows the VFO
        If DgvLog.Columns.Count > 0 AndAlso DgvLog.Columns.Contains("ColFreq") Then
            DgvLog.Columns("ColFreq").Visible = vfoSel
        End If
        SyncVfoReadout()
        ApplyCheckPartialUi()
        ApplyClusterUi()
        ' the logger switch is licensed-only
        ApplyLoggerVisibility(licensed, SelectedArenaMode() = ContestArenaMode.Competition, LoggerDrivesArena)
        ApplyBandLicenseLock()
        If _engine IsNot Nothing Then UpdateStatus()
    End Sub

#End Region

#Region "Unlicensed lock-out"

    ''' <summary>LOGGER stands beside N1MM+ LINK on the station row: shown outside Competition (as
    ''' N1MM+ LINK), and while its link is on, so it can be switched off; locked and unticked without
    ''' the CW licence.</summary>
    Private Sub ApplyLoggerVisibility(licensed As Boolean, competition As Boolean, linkActive As Boolean)
        ' ChkLogger.Visible is true outside Competition, and inside Competition only while the
        ' link is active.
        ChkLogger.Visible = Not competition OrElse linkActive
        ChkLogger.Enabled = licensed
        ' Disabling does not untick a box, so the tick is cleared explicitly when unlicensed.
        If Not licensed AndAlso ChkLogger.Checked Then ChkLogger.Checked = False
    End Sub

    ''' <summary>
    ''' These switches are disabled, unticked and given locked hints by ApplyBandLicenseLock, and
    ''' they are hit-tested by the station-row hover handler.
    ''' </summary>
    Private Function BandLicenseControls() As Control()
        ' disabled while unlicensed
        Return New Control() {ChkVfo, ChkBands, ChkWaterfall, ChkSpots, ChkPartial, ChkCluster, ChkLogger}
    End Function

    ''' <summary>
    ''' These controls keep their Enabled state; only their tooltips are wrapped by LockedHint.
    ''' </summary>
    Private Function BandLicenseHintOnlyControls() As Control()
        ' only their tooltips change while unlicensed
        Return New Control() {BtnOpRun, BtnOpSp, ChkAutoLog, KnobVfo, LblVfo, SegVfo,
            BtnVfoUp, BtnVfoDown, BtnVfoStep, MeterS}
    End Function

    ''' <summary>
    ''' Same test as unlicensedDx in SyncVfoReadout; it also makes TuneVfo ignore input and
    ''' LockedRowControlAt return hits.
    ''' </summary>
    Friend Function BandRowsLocked() As Boolean
        ' rows shown dimmed (never hidden) while unlicensed on a style with bands;
        ' a DX-side panel has nothing to lock
        Return Not BandLicensed AndAlso StyleAllowsBand() AndAlso Not StyleIsDxSide()
    End Function

    Private Function VfoRowControls() As Control()
        ' the controls locked together with the VFO row
        Return New Control() {KnobVfo, SegVfo, BtnVfoUp, BtnVfoDown, BtnVfoStep, MeterS}
    End Function

    ''' <summary>
    ''' Hit-tests the row's direct children in the row's client coordinates and returns the first
    ''' visible, disabled child under the point that has tooltip text; it returns Nothing when rows
    ''' are not locked.
    ''' </summary>
    Friend Function LockedRowControlAt(row As Control, location As Point) As Control
        ' a disabled control without a tooltip shows none
        If row Is Nothing OrElse Not BandRowsLocked() Then Return Nothing
        For Each ctl As Control In row.Controls
            If ctl.Visible AndAlso Not ctl.Enabled AndAlso ctl.Bounds.Contains(location) Then
                If Not String.IsNullOrEmpty(_toolTip.GetToolTip(ctl)) Then Return ctl
            End If
        Next
        Return Nothing
    End Function

    Private Sub LockedRow_MouseMove(sender As Object, e As MouseEventArgs) Handles PanelVfo.MouseMove, PanelBands.MouseMove
        ' disabled controls get no mouse events, so the lock-out tooltip is shown from the row
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        Dim row = CType(sender, Control)
        Dim over = LockedRowControlAt(row, e.Location)
        ' The tip is re-shown only when the hovered control changes, not on every mouse move; it
        ' appears 2 px below the control for 6000 ms.
        If over IsNot _rowLockTipOver Then
            ' The previous control's parent is the row the tip was shown on, because
            ' LockedRowControlAt only returns a row's direct children.
            If _rowLockTipOver IsNot Nothing Then _bandLockTip.Hide(_rowLockTipOver.Parent)
            _rowLockTipOver = over
            If over IsNot Nothing Then
                _bandLockTip.Show(_toolTip.GetToolTip(over), row, over.Left, over.Bottom + 2, 6000)
            End If
        End If
    End Sub

    Private Sub LockedRow_MouseLeave(sender As Object, e As EventArgs) Handles PanelVfo.MouseLeave, PanelBands.MouseLeave
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        If _rowLockTipOver IsNot Nothing Then
            _bandLockTip.Hide(_rowLockTipOver.Parent)
            _rowLockTipOver = Nothing
        End If
    End Sub

    ''' <summary>
    ''' _bandLockShown holds the last applied lock state (Nothing before the first call), so
    ''' tooltips are swapped only on a transition. Repeat calls while locked just force the switches
    ''' off again, undoing any Enabled or Checked value set since.
    ''' </summary>
    Private Sub ApplyBandLicenseLock()
        Dim locked = Not BandLicensed
        If _bandLockShown.HasValue AndAlso _bandLockShown.Value = locked Then
            ' no change; while locked keep the switches disabled and off
            If locked Then
                For Each ctl In BandLicenseControls()
                    ctl.Enabled = False
                    Dim chk = TryCast(ctl, CheckBox)
                    If chk IsNot Nothing AndAlso chk.Checked Then chk.Checked = False
                Next
            End If
            Exit Sub
        End If
        _bandLockShown = locked
        For Each ctl In BandLicenseHintOnlyControls()
            If locked Then
                ' The original hint is saved only once, so LockedHint is never applied on top of
                ' an already locked hint; a null tooltip is stored as an empty string.
                If Not _bandControlHints.ContainsKey(ctl) Then _bandControlHints(ctl) = If(_toolTip.GetToolTip(ctl), "")
                _toolTip.SetToolTip(ctl, LockedHint(_bandControlHints(ctl)))
            ElseIf _bandControlHints.ContainsKey(ctl) Then
                _toolTip.SetToolTip(ctl, _bandControlHints(ctl))
            End If
        Next
        For Each ctl In BandLicenseControls()
            If locked Then
                If Not _bandControlHints.ContainsKey(ctl) Then _bandControlHints(ctl) = If(_toolTip.GetToolTip(ctl), "")
                ' The logger's saved hint is replaced by LoggerTooltip() on each lock, so its
                ' locked hint wraps that text rather than the current tooltip.
                If ctl Is ChkLogger Then _bandControlHints(ctl) = LoggerTooltip()
                _toolTip.SetToolTip(ctl, LockedHint(_bandControlHints(ctl)))
                ctl.Enabled = False
                Dim chk = TryCast(ctl, CheckBox)
                If chk IsNot Nothing Then chk.Checked = False
            ElseIf _bandControlHints.ContainsKey(ctl) Then
                _toolTip.SetToolTip(ctl, _bandControlHints(ctl))
            End If
        Next
        ' On unlock the logger tooltip is always reset from LoggerTooltip(), whether or not a hint
        ' was saved.
        If Not locked Then _toolTip.SetToolTip(ChkLogger, LoggerTooltip())
        ' on unlocking, forget the saved hints and restore the switches from the settings
        If Not locked AndAlso _bandControlHints.Count > 0 Then
            _bandControlHints.Clear()
            ChkVfo.Checked = _settings.VfoEnabled
            ChkBands.Checked = _settings.BandsEnabled
            ChkWaterfall.Checked = _settings.WaterfallOpen
            ChkSpots.Checked = _settings.SpotsOn
            ChkPartial.Checked = _settings.CheckPartialOpen
            ChkCluster.Checked = _settings.ClusterOpen
        End If
    End Sub

    ''' <summary>
    ''' While unlicensed, finds the first visible, disabled licence switch or auto-log box under the
    ''' cursor on the station row and shows its tooltip from the panel; BandLockTipTarget exposes
    ''' the current target.
    ''' </summary>
    Private Sub PanelStation_MouseMoveForLock(sender As Object, e As MouseEventArgs) Handles PanelStation.MouseMove
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        Dim over As Control = Nothing
        If Not BandLicensed Then
            For Each ctl As Control In BandLicenseControls().Concat(New Control() {ChkAutoLog})
                ' in competition mode the auto-log box keeps its own hint
                If ctl Is ChkAutoLog AndAlso SelectedArenaMode() = ContestArenaMode.Competition Then Continue For
                If ctl.Visible AndAlso Not ctl.Enabled AndAlso ctl.Bounds.Contains(e.Location) Then
                    over = ctl
                    Exit For
                End If
            Next
        End If
        ' An unchanged target returns early, so the tip is not re-shown on every move; once
        ' licensed, over stays Nothing and any tip is hidden.
        If over Is _bandLockTipOver Then Exit Sub
        _bandLockTipOver = over
        If over Is Nothing Then
            _bandLockTip.Hide(PanelStation)
        Else
            _bandLockTip.Show(_toolTip.GetToolTip(over), PanelStation, over.Left, over.Bottom + 2, 6000)
        End If
    End Sub

    Private Sub PanelStation_MouseLeaveForLock(sender As Object, e As EventArgs) Handles PanelStation.MouseLeave
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        If _bandLockTipOver Is Nothing Then Exit Sub
        _bandLockTipOver = Nothing
        _bandLockTip.Hide(PanelStation)
    End Sub

    Private Sub PanelEntry_MouseMoveForLock(sender As Object, e As MouseEventArgs) Handles PanelEntry.MouseMove
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        ' the RUN/S&P buttons live in PnlOpMode; the lock-out shows while the group is disabled
        Dim over As Control = Nothing
        ' The whole PnlOpMode group is disabled, so the hit test runs on PanelEntry.
        If Not BandLicensed AndAlso PnlOpMode.Visible AndAlso Not PnlOpMode.Enabled Then
            If PnlOpMode.Bounds.Contains(e.Location) Then
                ' The point is converted to group-local coordinates for the button bounds, e.g. a
                ' group at (400, 5) and a mouse at (430, 12) give (30, 7); anywhere in the group
                ' off the S&P button counts as RUN.
                Dim localPos = New Point(e.X - PnlOpMode.Left, e.Y - PnlOpMode.Top)
                over = If(BtnOpSp.Bounds.Contains(localPos), CType(BtnOpSp, Control), BtnOpRun)
            End If
        End If
        If over Is _opModeLockTipOver Then Exit Sub
        _opModeLockTipOver = over
        If over IsNot Nothing Then
            ' The tip is anchored under the group's left edge whichever button is hovered.
            _bandLockTip.Show(_toolTip.GetToolTip(over), PanelEntry, PnlOpMode.Left, PnlOpMode.Bottom + 2, 6000)
        Else
            _bandLockTip.Hide(PanelEntry)
        End If
    End Sub

    Private Sub PanelEntry_MouseLeaveForLock(sender As Object, e As EventArgs) Handles PanelEntry.MouseLeave
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        If _opModeLockTipOver Is Nothing Then Exit Sub
        _opModeLockTipOver = Nothing
        _bandLockTip.Hide(PanelEntry)
    End Sub

    Friend ReadOnly Property BandLockTipTarget As Control
        Get
            Return _bandLockTipOver
        End Get
    End Property

    Private Sub LicenseService_StateChanged()
        ' Skips the update when the form is disposed or its handle is not yet created, since
        ' BeginInvoke needs a handle.
        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
        ' may be raised off the UI thread — marshal onto it
        Try
            BeginInvoke(Sub()
                            ' The form can close between queuing and running, so disposal is
                            ' checked again inside the queued call.
                            If IsDisposed Then Exit Sub
                            CmbStyle.Invalidate()
                            ApplyVfoUi()
                            UpdateConditionLocks()
                            ' Auto-log is restored from the settings only when licensed and
                            ' outside Competition; otherwise its current tick is left alone.
                            If BandLicensed AndAlso SelectedArenaMode() <> ContestArenaMode.Competition AndAlso
                               _settings IsNot Nothing Then ChkAutoLog.Checked = _settings.AutoLogEnabled
                        End Sub)
        Catch ex As InvalidOperationException
            ' handle closed between the check and the marshal — nothing to apply
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the VFO readouts, lays out the VFO row and entry line, and sets the RUN/S&amp;P
    ''' group from the engine. _opModeShown must be set before LayoutEntryLine, which reads it.
    ''' </summary>
    Private Sub SyncVfoReadout()
        Dim rx, tx As Long
        Dim split = SplitReadouts(rx, tx)
        SegVfo.DisplayText = ClassArenaVfo.Format(rx)
        LblVfo.Text = If(split, "RX", "VFO")
        ' the STEP button shows the engine's current VFO step
        BtnVfoStep.Text = $"STEP {_engine.VfoStepHz}"
        LblVfoTx.Visible = split
        SegVfoTx.Visible = split
        If split Then SegVfoTx.DisplayText = ClassArenaVfo.Format(tx)
        LayoutVfoRow(split)
        ' SPLIT LED — shown and lit together with the TX readout
        LedSplit.Visible = split
        LedSplit.IsLit = split
        Dim unlicensedDx = Not BandLicensed AndAlso StyleAllowsBand() AndAlso Not StyleIsDxSide()
        ' Equivalent to a plain OrElse: the buttons show when the VFO is in use without split on a
        ' non-DX style, or on an unlicensed band style, where the Enabled line below keeps them
        ' disabled.
        _opModeShown = If(VfoSelected() AndAlso Not split AndAlso Not StyleIsDxSide(), True, unlicensedDx)
        PnlOpMode.Visible = _opModeShown
        LayoutEntryLine()
        Dim run = _engine.EffectiveRunMode
        ' The RUN/S&P click handlers return early while this flag is set.
        _syncingOpMode = True
        BtnOpRun.Checked = run
        BtnOpSp.Checked = Not run
        _syncingOpMode = False
        ' The group is disabled during split or without an active band, so the mode cannot be
        ' switched there.
        PnlOpMode.Enabled = BandLicensed AndAlso _engine.BandActive AndAlso Not split
    End Sub

#Region "CALL line — the RUN/S&P buttons join it"

    Private Sub LayoutEntryLine()
        ' The designer positions are captured on the first call, so later calls can return to
        ' them. The tuple items are the name width, the QTH left and width, the comment left and
        ' width, and the RIT label left.
        If _entryHome Is Nothing Then _entryHome = (TxtName.Width, TxtQth.Left, TxtQth.Width,
            TxtComment.Left, TxtComment.Width, LblRit.Left)
        Dim h = _entryHome.Value
        Dim style = SelectedStyle()
        ' with the RUN/S&P buttons shown, the boxes share what the buttons leave of the line
        If _opModeShown AndAlso style.ShowComment Then
            ' E.g. RIT label home at 700 and a 120 px group give boxRight 570; the name box takes
            ' 150 px, the QTH box 110 px, and the comment box fills to 12 px short of 570.
            Dim boxRight = h.Item6 - 10 - PnlOpMode.Width
            TxtName.Width = 150
            TxtQth.Left = TxtName.Right + 10
            TxtQth.Width = 110
            TxtComment.Left = TxtQth.Right + 10
            TxtComment.Width = boxRight - 12 - TxtComment.Left
        Else
            TxtName.Width = h.Item1
            TxtQth.Left = h.Item2
            TxtQth.Width = h.Item3
            TxtComment.Left = h.Item4
            TxtComment.Width = h.Item5
        End If
        LblQth.Left = TxtQth.Left
        LblComment.Left = TxtComment.Left
        ' the RUN/S&P buttons follow the last entry box the style shows
        Dim lastVisible As Control = TxtCall
        ' Later flags override earlier ones, so the rightmost shown box in the order Call, RST,
        ' Name, QTH, Comment wins.
        If style.ShowRst Then lastVisible = TxtRstR
        If style.ShowName Then lastVisible = TxtName
        If style.ShowQth Then lastVisible = TxtQth
        If style.ShowComment Then lastVisible = TxtComment
        PnlOpMode.Left = lastVisible.Right + 12
        PnlOpMode.Top = TxtCall.Top + (TxtCall.Height - PnlOpMode.Height) \ 2
        ' the RIT/BW controls move along after the buttons (or the last box)
        Dim shift = (If(_opModeShown, PnlOpMode.Right, lastVisible.Right) + 10) - LblRit.Left
        For Each ctl In New Control() {LblRit, SegRit, BtnRitUp, BtnRitDown, LblBw, SegBw, BtnBwUp, BtnBwDown}
            ctl.Left += shift
        Next
        ' level the RIT/BW controls with the call entry box
        For Each ctl In New Control() {SegRit, BtnRitDown, BtnRitUp, SegBw, BtnBwDown, BtnBwUp}
            ctl.Top = TxtCall.Top
            ctl.Height = TxtCall.Height
        Next
        LblRit.Top = LblCall.Top
        LblBw.Top = LblCall.Top
    End Sub

#End Region

    ''' <summary>
    ''' Fills both ByRef outputs in every branch. A running engine with a VFO reports its own split.
    ''' A DX-side style listens SplitStartOffsetHz above SplitTxHz, e.g. TX 14025000 and offset 5000
    ''' give RX 14030000. Otherwise RX and TX are both the engine's VfoHz.
    ''' </summary>
    Private Function SplitReadouts(ByRef rxHz As Long, ByRef txHz As Long) As Boolean
        ' a real VFO reports its own split in a run; a DX-side panel uses the band's split
        Dim vfo = _engine.Vfo
        If vfo IsNot Nothing AndAlso _engine.IsRunning Then
            rxHz = vfo.RxHz
            txHz = vfo.TxHz
            Return vfo.Split
        ElseIf StyleIsDxSide() Then
            Dim band = _engine.CurrentBandPlan
            txHz = band.SplitTxHz
            rxHz = band.SplitTxHz + band.SplitStartOffsetHz
            Return True
        Else
            rxHz = _engine.VfoHz
            txHz = rxHz
            Return False
        End If
    End Function

    Private Sub LayoutVfoRow(split As Boolean)
        ' x walks left to right: step buttons 6 px after the readout, the TX group 12 px further
        ' when split, then the STEP button, then the S-meter 16 px after it; without split, STEP
        ' takes the TX group's place.
        Dim x = SegVfo.Left + SegVfo.Width + 6
        ' step column
        BtnVfoUp.Left = x
        BtnVfoDown.Left = x
        BtnVfoUp.Top = SegVfo.Top
        BtnVfoDown.Top = SegVfo.Top + SegVfo.Height - BtnVfoDown.Height
        x += BtnVfoUp.Width + 12
        If split Then
            LblVfoTx.Left = x
            SegVfoTx.Left = x
            LedSplit.Left = x + 36
            LedSplit.Top = LblVfoTx.Top - 2
            x += SegVfoTx.Width + 16
        End If
        BtnVfoStep.Left = x
        x += BtnVfoStep.Width + 16
        MeterS.Left = x
    End Sub

#End Region

#Region "RUN / S&P"

    Private Sub BtnOpRun_Click(sender As Object, e As EventArgs) Handles BtnOpRun.Click
        If ClassDesignerHelper.IsInDesignerHost() OrElse _syncingOpMode Then Exit Sub
        If Not BandLicensed OrElse Not _engine.BandActive Then Exit Sub
        ' The engine offers only a toggle, so it is called just when the mode differs; clicking
        ' the already active button still re-syncs and refocuses CALL.
        If Not _engine.EffectiveRunMode Then _engine.ToggleOperatingMode()
        SyncVfoReadout()
        TxtCall.Focus()
    End Sub

    Private Sub BtnOpSp_Click(sender As Object, e As EventArgs) Handles BtnOpSp.Click
        If ClassDesignerHelper.IsInDesignerHost() OrElse _syncingOpMode Then Exit Sub
        If Not BandLicensed OrElse Not _engine.BandActive Then Exit Sub
        If _engine.EffectiveRunMode Then _engine.ToggleOperatingMode()
        SyncVfoReadout()
        TxtCall.Focus()
    End Sub

    Private Sub Engine_OperatingModeChanged()
        ' Once the arena is closing or disposed, no UI is touched.
        If IsDisposed OrElse _closingArena Then Exit Sub
        UpdateFKeyRow()
        UpdateEsmGlow()
        SyncVfoReadout()
        UpdateStatus()
        AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ",
            If(_engine.EffectiveRunMode, "RUN — YOUR FREQUENCY, CALL CQ", "S&P — CALL THE STATION YOU HEAR (F4 / ENTER)"))
    End Sub

#End Region

#Region "VFO tuning"

    Private Sub TuneVfo(clicks As Integer, source As String)
        ' Zero clicks and locked rows are ignored; the logged frequency is read back from the
        ' engine after tuning.
        If clicks = 0 OrElse BandRowsLocked() Then Exit Sub
        _engine.TuneVfo(clicks)
        _engine.LogDiagnostic($"VFO -> {ClassArenaVfo.Format(_engine.VfoHz)} ({source})")
        SyncVfoReadout()
        UpdateStatus()
    End Sub

    ' the arrow rule: in S&P with an active band the arrows tune the VFO (RIT cleared
    ' first); otherwise they move RIT

    Private Function ArrowTune(direction As Integer) As Boolean
        ' The result tells whether the arrow was used: False while no run is active, True
        ' otherwise.
        If Not _engine.IsRunning Then Return False
        If _engine.BandActive AndAlso Not _engine.EffectiveRunMode Then
            ' RIT is cleared first so the receive frequency matches the VFO that is then tuned.
            If _engine.RitHz <> 0 Then StepRit(-_engine.RitHz, "S&P arrow: RIT off")
            TuneVfo(direction, "arrow")
        Else
            StepRit(direction * 10, "arrow")
        End If
        Return True
    End Function

#End Region

#Region "Operator switches — VFO / BANDS"

    Private Sub ChkVfo_CheckedChanged(sender As Object, e As EventArgs) _
        Handles ChkVfo.CheckedChanged
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        _engine.LogDiagnostic($"VFO switch -> {If(ChkVfo.Checked, "ON", "OFF")}")
        ApplyVfoUi()
    End Sub

    Private Sub ChkBands_CheckedChanged(sender As Object, e As EventArgs) _
        Handles ChkBands.CheckedChanged
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        _engine.LogDiagnostic($"BANDS switch -> {If(ChkBands.Checked, "ON", "OFF")}")
        ' a toggle resets the operator's band choice
        _bandChosenByOperator = False
        ApplyVfoUi()
    End Sub

#End Region

#Region "TIME — band conditions depend on the hour and month"

    Private Function SelectedSunSetting() As ClassArenaSolarService.SunSetting
        ' A missing selection falls back to "LIVE".
        Return ClassArenaSolarService.ParseSetting(CStr(If(CmbCondx.SelectedItem, "LIVE")))
    End Function

    Private Function PreviewConditions() As ClassArenaBandConditions
        ' the wall clock's bucket is part of the key, so a time-only change shows at once
        Dim callUp = TxtMyCall.Text.Trim().ToUpperInvariant()
        Dim setting = SelectedSunSetting()
        Dim readback = Not SelectedStyleIsQso()
        ' The key holds every input of the preview, so conditions are rebuilt only when one
        ' changes; the UTC bucket term changes the key when the wall clock enters a new bucket.
        Dim key = $"{callUp}|{TxtMyLoc.Text.Trim()}|{_locTyped}|{setting}|{readback}|{_timeHour}|{_timeMonth}|{ClassArenaBandConditions.BucketOf(DateTime.UtcNow)}"
        If key = _previewKey Then Return _previewConditions
        _previewKey = key
        Dim userPoint = ClassArenaBandConditions.UserPoint(callUp, TxtMyLoc.Text, _locTyped)
        ' When UserPoint reports failure (Item1 False), Nothing is returned and cached under the
        ' same key until an input changes.
        _previewConditions = If(Not userPoint.Item1, Nothing,
            New ClassArenaBandConditions(userPoint.Item2, userPoint.Item3,
            New ClassArenaClock(_timeHour, _timeMonth, Nothing), ClassArenaSolarService.Current(setting), readback))
        Return _previewConditions
    End Function

    Private Sub ShowUtc()
        ' A running engine's conditions supply the clock; otherwise one is built from the override
        ' fields.
        Dim clock = If(_engine IsNot Nothing AndAlso _engine.Conditions IsNot Nothing,
            _engine.Conditions.Clock, New ClassArenaClock(_timeHour, _timeMonth, Nothing))
        LblUtcValue.Text = clock.Readout()
        ' an overridden time shows in the TX colour; the wall clock in the entry colour
        LblUtcValue.ForeColor = If(clock.IsOverridden, ClassTrainerConsoleTheme.TxText, ClassTrainerConsoleTheme.EntryText)
    End Sub

    Private Sub LblUtcValue_MouseWheel(sender As Object, e As MouseEventArgs) _
        Handles LblUtcValue.MouseWheel
        If ClassDesignerHelper.IsInDesignerHost() OrElse e.Delta = 0 OrElse ActiveEngine.IsRunning Then Exit Sub
        Dim now = DateTime.UtcNow
        ' Brackets are needed because Step is a VB keyword.
        Dim [step] = Math.Sign(e.Delta)
        If (ModifierKeys And Keys.Shift) = Keys.Shift Then
            ' month wraps 1..12
            _timeMonth = ((If(_timeMonth, now.Month) - 1 + [step] + 12) Mod 12) + 1
            ' Changing one field pins the other to the current UTC value, so hour and month are
            ' always set together.
            If Not _timeHour.HasValue Then _timeHour = now.Hour
        Else
            ' E.g. hour 0 with step -1 gives 23 Mod 24 = 23.
            _timeHour = (If(_timeHour, now.Hour) + [step] + 24) Mod 24
            If Not _timeMonth.HasValue Then _timeMonth = now.Month
        End If
        TimeChanged()
    End Sub

    Private Sub LblUtcValue_DoubleClick(sender As Object, e As EventArgs) _
        Handles LblUtcValue.DoubleClick
        If ClassDesignerHelper.IsInDesignerHost() OrElse ActiveEngine.IsRunning Then Exit Sub
        ' Clearing both fields returns to the live clock, which logs as "NOW".
        _timeHour = Nothing
        _timeMonth = Nothing
        TimeChanged()
    End Sub

    Private Sub TimeChanged()
        ' The default month of 1 is only a fallback; the wheel handler always sets month with
        ' hour.
        _engine.LogDiagnostic($"TIME -> {If(_timeHour.HasValue, $"{_timeHour:00}Z {ClassArenaClock.MonthName(_timeMonth.GetValueOrDefault(1))}", "NOW")}")
        _bandChosenByOperator = False   ' a new clock resets the operator's band choice
        ShowUtc()
        ApplyVfoUi()
    End Sub

#End Region

#Region "QSY — a frequency typed in the CALL box"

    Private Function TryQsyFromCall() As Boolean
        ' Works only with the VFO in use; a parsed 0 means the text is not a frequency, and CALL
        ' is cleared only after a successful QSY.
        If Not VfoSelected() Then Return False
        Dim hz = ParseTypedFrequencyHz(TxtCall.Text)
        If hz <= 0 Then Return False
        If Not QsyTo(hz, "typed in CALL") Then Return False
        TxtCall.Clear()
        Return True
    End Function

    Private Function QsyTo(hz As Long, source As String) As Boolean
        If Not VfoSelected() Then Return False
        ' A frequency outside every band plan is rejected.
        Dim plan = ClassArenaBandPlan.ForFrequency(hz)
        If plan Is Nothing Then Return False
        Dim current = _engine.CurrentBandPlan
        If plan IsNot current Then
            ' another band only when BANDS is on and the style has that band
            If Not BandsSelected() OrElse Not StyleBandMeters().Contains(plan.Meters) Then Return False
            If ActiveEngine.IsRunning Then
                If Not _engine.ChangeBand(plan.Meters, hz) Then Return False
            Else
                SelectBand(plan.Meters, source)
                _engine.VfoHz = hz
            End If
        Else
            _engine.VfoHz = hz
        End If
        _engine.LogDiagnostic($"QSY -> {ClassArenaVfo.Format(hz)} ({source})")
        UpdateBandKeys()
        SyncVfoReadout()
        UpdateStatus()
        Return True
    End Function

    ''' <summary>
    ''' Accepts 4–5 digit kHz with an optional 1–2 decimals, parsed with the invariant culture so
    ''' '.' is always the decimal point. It returns 0 for text that fails the pattern, e.g. "144300"
    ''' (six digits), or falls outside 1800–30000 kHz, e.g. "1799".
    ''' </summary>
    Friend Shared Function ParseTypedFrequencyHz(text As String) As Long
        Dim trimmed = If(text, "").Trim()
        Dim digits = Regex.Match(trimmed, "^(\d{4,5})(\.\d{1,2})?$")
        If Not digits.Success Then Return 0
        Dim value = 0.0
        If Not Double.TryParse(trimmed, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Return 0
        If value < 1800 OrElse value > 30000 Then Return 0
        ' E.g. "14025.5" gives 14025500 and "3500.75" gives 3500750; two kHz decimals are already
        ' 10 Hz steps, so the rounding mainly absorbs floating-point error.
        Return CLng(Math.Round(value * 1000.0 / 10.0) * 10.0)   ' kHz to Hz, rounded to the nearest 10 Hz
    End Function

#End Region

End Class
End Namespace
