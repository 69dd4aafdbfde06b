Namespace CW1
Partial Class FormContestArena

#Region "Entry line"

    ''' <summary>The entry fields the selected style shows, in Tab order.</summary>
    Private Function EntryFieldRing() As List(Of TextBox)
        Dim style = SelectedStyle()
        Dim ring As New List(Of TextBox) From {TxtCall}
        If style Is Nothing Then Return ring
        If style.ShowRst Then ring.AddRange({TxtRstS, TxtRstR})
        If style.ShowName Then ring.Add(TxtName)
        If style.ShowQth Then ring.Add(TxtQth)
        If style.ShowComment Then ring.Add(TxtComment)
        Return ring
    End Function

    ''' <summary>Tab's neighbour of a field in the style's ring; Shift+Tab goes the other way.</summary>
    Friend Function GetNextEntryField(field As TextBox, backwards As Boolean) As TextBox
        Dim ring = EntryFieldRing()
        Dim i = ring.IndexOf(field)
        If i < 0 Then Return TxtCall
        Return ring((i + If(backwards, ring.Count - 1, 1)) Mod ring.Count)
    End Function

    ''' <summary>Where the cursor goes once the own call is sent: the exchange field, else the
    ''' reference, else the report received.</summary>
    Friend Function GetEsmCursorTargetBox() As TextBox
        Dim style = SelectedStyle()
        If style Is Nothing Then Return TxtCall
        If style.ShowName Then Return TxtName
        If style.ShowQth Then Return TxtQth
        Return TxtRstR
    End Function

    Private Sub UpdateEntryVisibility()
        Dim style = SelectedStyle()
        If style Is Nothing Then Return
        For Each pair In {(CType(LblRstS, Control), TxtRstS, style.ShowRst), (LblRstR, TxtRstR, style.ShowRst),
                          (LblName, TxtName, style.ShowName), (LblQth, TxtQth, style.ShowQth),
                          (LblComment, TxtComment, style.ShowComment)}
            pair.Item1.Visible = pair.Item3
            pair.Item2.Visible = pair.Item3
        Next
        LblName.Text = style.NameLabel
        LblQth.Text = style.QthLabel
        LayoutEntryLine()
    End Sub

    Private Function Snapshot() As QsoEntryFieldsSnapshot
        Return New QsoEntryFieldsSnapshot With {
            .Callsign = TxtCall.Text.Trim().ToUpperInvariant(),
            .RstSent = If(TxtRstS.Text.Trim().Length > 0, TxtRstS.Text.Trim(), "599"),
            .RstRcvd = TxtRstR.Text.Trim(),
            .OpName = TxtName.Text.Trim().ToUpperInvariant(),
            .Qth = TxtQth.Text.Trim().ToUpperInvariant(),
            .Comment = TxtComment.Text.Trim(),
            .SerialSent = ActiveEngine.NextSerial,
            .CursorInExchange = ActiveControl IsNot TxtCall AndAlso ActiveControl IsNot Nothing AndAlso EntryFieldRing().Contains(TryCast(ActiveControl, TextBox))}
    End Function

    ''' <summary>Clears the entry line; with focus the cursor goes back to CALL.</summary>
    Private Sub WipeFields(keepReport As Boolean, focusCall As Boolean)
        CancelEsmFocus()
        _applyingAutoFields = True
        Try
            TxtCall.Clear() : TxtName.Clear() : TxtQth.Clear() : TxtComment.Clear() : TxtRstR.Clear()
            If Not keepReport Then TxtRstS.Text = "599"
        Finally
            _applyingAutoFields = False
        End Try
        _callTypedByUser = False
        SyncAutoLogEntryCall()
        _prefilledZone = ""
        TxtCall.BackColor = SystemColors.Window
        If focusCall Then TxtCall.Focus()
        UpdateEsmGlow()
        UpdateCheckPartial()
    End Sub

    Private _wipedFields As QsoEntryFieldsSnapshot

    ''' <summary>The wipe key: a filled line is wiped (and kept), an empty one gets it back.</summary>
    Private Sub WipeOrUnwipeFields()
        If TxtCall.Text.Trim().Length = 0 AndAlso _wipedFields IsNot Nothing Then
            Dim f = _wipedFields
            _wipedFields = Nothing
            TxtCall.Text = f.Callsign : TxtRstR.Text = f.RstRcvd : TxtName.Text = f.OpName : TxtQth.Text = f.Qth : TxtComment.Text = f.Comment
            TxtCall.Focus()
        Else
            _wipedFields = Snapshot()
            WipeFields(True, True)
        End If
    End Sub

    ''' <summary>PREFILL: the exchange the databases give the call (zones from the country file,
    ''' an IARU society's HQ), where the field is empty.</summary>
    Private Sub PrefillFromDatabases()
        Dim contest = SelectedContest()
        Dim callsign = TxtCall.Text.Trim().ToUpperInvariant()
        If Not ChkPrefill.Checked OrElse contest Is Nothing OrElse callsign.Length < 3 Then Return
        Dim match = ClassCtyDat.Instance.Resolve(callsign)
        If Not match.Resolved Then Return
        Dim persona As New QsoPersona With {.Callsign = callsign, .CqZone = match.CqZone, .ItuZone = match.ItuZone}
        Dim society As String = Nothing
        If ClassIaruHqService.TryGetSociety(callsign, society) Then persona.IaruHqText = society
        _applyingAutoFields = True
        Try
            ' A value typed for the same station stays; a prefill of another station is replaced.
            If contest.UsesField1 AndAlso (TxtName.Text.Trim().Length = 0 OrElse TxtName.Text = _prefilledZone) Then
                TxtName.Text = contest.ExpectedField1(persona)
                _prefilledZone = TxtName.Text
            End If
        Finally
            _applyingAutoFields = False
        End Try
    End Sub

    ''' <summary>After ESM sends the call: the cursor into the exchange field, once the call went out.</summary>
    Private Function PrepareEsmFocus(engine As ClassContestArenaEngine) As Action
        Dim target = GetEsmCursorTargetBox()
        Dim gen = _esmFocusGen
        Return Sub() PostToUi(Sub()
                                  If engine IsNot ActiveEngine OrElse target.IsDisposed OrElse gen <> _esmFocusGen Then Return
                                  target.Focus()
                                  target.SelectAll()
                              End Sub)
    End Function

    ' Counts the ESM focus moves called off: one prepared before a change no longer moves the cursor.
    Private _esmFocusGen As Integer

    ''' <summary>A pending ESM cursor move is called off: the operator left CALL, or the fields were wiped.</summary>
    Private Sub CancelEsmFocus()
        _esmFocusGen += 1
    End Sub

    Private Sub UpdateDupeTint()
        Dim callsign = TxtCall.Text.Trim()
        TxtCall.BackColor = If(callsign.Length > 2 AndAlso ActiveEngine.IsDupe(callsign), Color.MistyRose, SystemColors.Window)
    End Sub

    ''' <summary>AUTO LOG: a call the operator typed or picked stays; the engine's suggestions
    ''' fill only a call it read itself.</summary>
    Private Sub SyncAutoLogEntryCall()
        TxtCall.ForeColor = If(_callTypedByUser OrElse Not ChkAutoLog.Checked, ClassTrainerConsoleTheme.EntryText, ClassTrainerConsoleTheme.NoteText)
        ' The engine's AUTO LOG takes the box's call only where the operator typed or picked it.
        ActiveEngine.AutoLogEntryCall = If(_callTypedByUser, TxtCall.Text.Trim().ToUpperInvariant(), "")
    End Sub

    Private Sub Engine_AutoLogFieldsSuggested(callsign As String, field1 As String, field2 As String, rstRcvd As String, uncertain As Boolean, callJustKeyed As Boolean)
        PostToUi(Sub()
                     If Not ChkAutoLog.Checked Then Return
                     _applyingAutoFields = True
                     Try
                         ' The newest wins: a call just keyed replaces a typed one; an older keyed
                         ' copy fills only a call the engine filled itself.
                         If (callJustKeyed OrElse Not _callTypedByUser) AndAlso Not String.IsNullOrEmpty(callsign) Then
                             TxtCall.Text = callsign
                             _callTypedByUser = False
                         End If
                         If Not String.IsNullOrEmpty(field1) AndAlso TxtName.Text.Trim().Length = 0 Then TxtName.Text = field1
                         If Not String.IsNullOrEmpty(field2) AndAlso TxtQth.Text.Trim().Length = 0 Then TxtQth.Text = field2
                         If Not String.IsNullOrEmpty(rstRcvd) Then TxtRstR.Text = rstRcvd
                     Finally
                         _applyingAutoFields = False
                     End Try
                     SyncAutoLogEntryCall()
                     UpdateDupeTint()
                 End Sub)
    End Sub

    Private Sub TxtCall_TextChanged(sender As Object, e As EventArgs) Handles TxtCall.TextChanged
        If _applyingAutoFields Then Return
        _callTypedByUser = TxtCall.Text.Trim().Length > 0
        SyncAutoLogEntryCall()
        UpdateEsmGlow()
        UpdateDupeTint()
        UpdateCheckPartial()
    End Sub

    Private Sub EntryField_TextChanged(sender As Object, e As EventArgs) Handles TxtName.TextChanged, TxtQth.TextChanged, TxtRstR.TextChanged
        If Not _applyingAutoFields Then UpdateEsmGlow()
    End Sub

    Private Sub EntryField_Enter(sender As Object, e As EventArgs) Handles TxtCall.Enter, TxtRstS.Enter, TxtRstR.Enter,
            TxtName.Enter, TxtQth.Enter, TxtComment.Enter
        PlaceEntryCaret(DirectCast(sender, TextBox))
        UpdateEsmGlow()
    End Sub

    ''' <summary>The caret in a field entered: behind the call, on the S of a report, the whole
    ''' value elsewhere, so typing replaces it.</summary>
    Private Sub PlaceEntryCaret(box As TextBox)
        If box Is TxtCall Then
            box.Select(box.TextLength, 0)
        ElseIf (box Is TxtRstR OrElse box Is TxtRstS) AndAlso box.TextLength = 3 Then
            box.Select(1, 1)
        Else
            box.SelectAll()
        End If
    End Sub

    Private Sub EntryField_Leave(sender As Object, e As EventArgs) Handles TxtCall.Leave, TxtRstS.Leave, TxtRstR.Leave,
            TxtName.Leave, TxtQth.Leave, TxtComment.Leave
        If sender Is TxtCall Then PrefillFromDatabases() : CancelEsmFocus()
    End Sub

    ''' <summary>The wheel over an entry field tunes the VFO, as over the dial.</summary>
    Private Sub EntryField_MouseWheel(sender As Object, e As MouseEventArgs) Handles TxtCall.MouseWheel, TxtRstS.MouseWheel,
            TxtRstR.MouseWheel, TxtName.MouseWheel, TxtQth.MouseWheel, TxtComment.MouseWheel, SegVfo.MouseWheel
        WheelTune(e, If(sender Is SegVfo, "dial wheel", "entry wheel"))
    End Sub

    Private Sub TxtMyCall_TextChanged(sender As Object, e As EventArgs) Handles TxtMyCall.TextChanged
        _previewKey = Nothing
        ShowStartHint()
    End Sub

#End Region

#Region "ESM and function keys"

    Private Sub UpdateEsmIndicators()
        LedEsm.IsLit = _esmEnabled
        BtnEsm.GlowActive = _esmEnabled
    End Sub

    ''' <summary>With ESM, the F-key Enter would send now glows.</summary>
    Private Sub UpdateEsmGlow()
        For Each key In _fkeyButtons
            key.GlowActive = False
        Next
        If Not _esmEnabled OrElse Not ActiveEngine.IsRunning Then Return
        Dim index = ClassCwMessageMacros.FKeyIndexForAction(ClassCwMessageMacros.AdviseEnter(ActiveEngine.BuildEsmState(Snapshot())))
        If index >= 0 AndAlso index < _fkeyButtons.Length Then _fkeyButtons(index).GlowActive = True
    End Sub

    ''' <summary>The F-key captions follow the key set of the style and the run or S&amp;P side.</summary>
    Private Sub UpdateFKeyRow()
        If _fkeyButtons.Length = 0 OrElse SelectedStyle() Is Nothing Then Return
        Dim keySet = CurrentKeySet()
        For i = 0 To _fkeyButtons.Length - 1
            Dim label = If(i < keySet.Keys.Count, keySet.Keys(i).Label, "")
            _fkeyButtons(i).CapText = $"F{i + 1} {label}".Trim()
            _fkeyButtons(i).Enabled = label.Length > 0
        Next
    End Sub

    Private Sub FKey_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Return
        Dim index = Array.IndexOf(_fkeyButtons, sender)
        If index >= 0 Then SendFunctionKey(index)
    End Sub

    Private Sub BtnEsm_Click(sender As Object, e As EventArgs) Handles BtnEsm.Click
        _esmEnabled = Not _esmEnabled
        ActiveEngine.EsmEnabled = _esmEnabled
        UpdateEsmIndicators()
        UpdateEsmGlow()
        TxtCall.Focus()
    End Sub

    ''' <summary>The F-key texts of the style's run or S&amp;P side, one line a key.</summary>
    Private Sub BtnMacros_Click(sender As Object, e As EventArgs) Handles BtnMacros.Click
        Dim style = SelectedStyle()
        If style Is Nothing OrElse _macroSettings Is Nothing Then Return
        Dim keySet = CurrentKeySet()
        Dim runMode = Not ActiveEngine.IsRunning OrElse ActiveEngine.EffectiveRunMode
        Using editor As New Form With {.Text = $"F1-F12 — {style.DisplayName} ({If(runMode, "RUN", "S&P")})", .ClientSize = New Size(520, 300),
                                       .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent}
            Dim box As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill, .Font = ClassTrainerConsoleTheme.MonoFont(10.0F),
                                         .Text = String.Join(Environment.NewLine, keySet.Keys.Select(Function(k) k.Message))}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            editor.Controls.Add(box) : editor.Controls.Add(ok)
            If editor.ShowDialog(Me) <> DialogResult.OK Then Return
            _macroSettings.CustomMacros(QsoTrainerSettings.MacroKey(style.Id, runMode)) = box.Lines.ToList()
        End Using
        ClassQsoTrainerSettingsStore.Save(_macroSettings)
        UpdateFKeyRow()
    End Sub

    Private Sub BtnWpmDown_Click(sender As Object, e As EventArgs) Handles BtnWpmDown.Click
        SetWpm(_wpm - 1)
    End Sub

    Private Sub BtnWpmUp_Click(sender As Object, e As EventArgs) Handles BtnWpmUp.Click
        SetWpm(_wpm + 1)
    End Sub

    Private Sub BtnInput_Click(sender As Object, e As EventArgs) Handles BtnInputKeyboard.Click, BtnInputPaddle.Click
        _competitionPaddle = sender Is BtnInputPaddle
        If _settings IsNot Nothing Then _settings.CompetitionInput = If(_competitionPaddle, "paddle", "keyboard")
        UpdatePaddleReadoutMode()
    End Sub

    ''' <summary>The arena's keys, also when a companion window has the focus: F1-F12, Esc,
    ''' Insert, +, PgUp/PgDn, Alt+F9/F10, Ctrl+M, Alt+K. Typing keys stay where they are.</summary>
    Friend Function HandleKeyFromWaterfall(keyData As Keys) As Boolean
        Dim key = keyData And Keys.KeyCode
        Dim mods = keyData And Keys.Modifiers
        If mods = Keys.None AndAlso key >= Keys.F1 AndAlso key <= Keys.F12 Then
            SendFunctionKey(key - Keys.F1)
            Return True
        End If
        Select Case keyData
            Case Keys.Escape
                CancelCqRepeat("Esc")
                ActiveEngine.AbortTransmissions()
                _loggerLink?.AbortKeying()
                Return True
            Case Keys.Insert
                QuickHisCallExch() : Return True
            Case Keys.Add, Keys.Oemplus
                QuickTuLog() : Return True
            Case Keys.PageUp, Keys.Alt Or Keys.F10
                SetWpm(_wpm + 1) : Return True
            Case Keys.PageDown, Keys.Alt Or Keys.F9
                SetWpm(_wpm - 1) : Return True
            Case Keys.Control Or Keys.M
                BtnEsm_Click(BtnEsm, EventArgs.Empty) : Return True
            Case Keys.Alt Or Keys.K
                BtnMacros_Click(BtnMacros, EventArgs.Empty) : Return True
        End Select
        Return False
    End Function

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If TxtKeyboardSend.Focused Then
            If keyData = Keys.Enter Then FlushKeyboardSend() : Return True
            If keyData = Keys.Escape Then ClearKeyboardSend() : ActiveEngine.AbortTransmissions() : Return True
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
        If keyData = (Keys.Control Or Keys.K) Then
            If TxtKeyboardSend.Focused Then TxtCall.Focus() Else TxtKeyboardSend.Focus()
            Return True
        End If
        If HandleKeyFromWaterfall(keyData) Then Return True
        Dim field = TryCast(ActiveControl, TextBox)
        Dim inEntry = field IsNot Nothing AndAlso EntryFieldRing().Contains(field)
        If inEntry Then
            Select Case keyData
                Case Keys.Enter
                    If field Is TxtCall AndAlso TryQsyFromCall() Then Return True
                    If _esmEnabled Then RunEsmEnter() Else QuickTuLog()
                    Return True
                Case Keys.Control Or Keys.Enter
                    LogManually() : Return True
                Case Keys.Tab, Keys.Space
                    If keyData = Keys.Space AndAlso field IsNot TxtCall Then Exit Select
                    GetNextEntryField(field, False).Focus() : Return True
                Case Keys.Shift Or Keys.Tab
                    GetNextEntryField(field, True).Focus() : Return True
                Case Keys.Alt Or Keys.W, Keys.Control Or Keys.W
                    WipeOrUnwipeFields() : Return True
                Case Keys.Up, Keys.Down
                    If ArrowTune(If(keyData = Keys.Up, 1, -1)) Then Return True
            End Select
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

#End Region

#Region "CQ repeat"

    ''' <summary>In a run, F1's CQ comes again after the repeat delay until a caller is worked.</summary>
    Private Sub ArmCqRepeat()
        If _cqRepeatTimer Is Nothing OrElse _cqRepeatSeconds <= 0 Then Return
        _cqRepeatDueUtc = Date.UtcNow.AddSeconds(_cqRepeatSeconds)
        _cqRepeatTimer.Start()
    End Sub

    Private Sub CancelCqRepeat(reason As String)
        If _cqRepeatTimer Is Nothing OrElse Not _cqRepeatTimer.Enabled Then Return
        _cqRepeatTimer.Stop()
        _cqRepeatDueUtc = Date.MaxValue
        _engine.LogDiagnostic($"CQ repeat off ({reason})")
    End Sub

    Private Sub CqRepeatTimer_Tick(sender As Object, e As EventArgs)
        If Not ActiveEngine.IsRunning OrElse TxtCall.Text.Trim().Length > 0 Then
            CancelCqRepeat("a call in the entry")
            Return
        End If
        ' The next CQ waits for the band to be quiet: the repeat delay counts from the end of the
        ' last own or received transmission.
        If LedTx.IsLit OrElse LedRx.IsLit Then _cqRepeatDueUtc = Date.UtcNow.AddSeconds(_cqRepeatSeconds)
        If Date.UtcNow < _cqRepeatDueUtc Then Return
        _cqRepeatTimer.Stop()
        SendFunctionKey(0)
    End Sub

#End Region

#Region "Free TX and the paddle readout"

    Private Sub ClearKeyboardSend()
        _keyboardSendGeneration += 1
        _suppressKeyboardEvents = True
        Try
            TxtKeyboardSend.Clear()
        Finally
            _suppressKeyboardEvents = False
        End Try
    End Sub

    ''' <summary>A sign the decoder read while the paddle keys: the readout keeps the last 512. With
    ''' the straight key only the finished over shows; after one, a word gap keeps it and the next
    ''' sign starts a fresh line.</summary>
    Private Sub AppendPaddleDecodeSign(sign As String)
        PostToUi(Sub()
                     If _straightKeyEnabled OrElse String.IsNullOrEmpty(sign) Then Return
                     If _paddleOverShown Then
                         If sign.Trim().Length = 0 Then Return
                         TxtPaddleDecode.Clear()
                         _paddleOverShown = False
                     End If
                     Dim text = TxtPaddleDecode.Text & sign
                     If text.Length > PaddleReadoutChars Then text = text.Substring(text.Length - PaddleReadoutChars)
                     TxtPaddleDecode.Text = text
                     TxtPaddleDecode.SelectionStart = TxtPaddleDecode.TextLength
                 End Sub)
    End Sub

    ''' <summary>The finished own over replaces what the readout showed while it was keyed.</summary>
    Private Sub CompletePaddleReadout(text As String)
        TxtPaddleDecode.Text = If(text, "")
        TxtPaddleDecode.SelectionStart = TxtPaddleDecode.TextLength
        _paddleOverShown = True
    End Sub

    Private Sub ResetPaddleReadout()
        TxtPaddleDecode.Clear()
        LblPaddleHeard.Text = ""
        _paddleOverShown = False
    End Sub

    ''' <summary>The paddle line names what it reads: the straight key or the paddle.</summary>
    Private Sub UpdatePaddleReadoutMode()
        LblPaddleDecode.Text = If(_straightKeyEnabled, "KEY", "PADDLE")
        PanelPaddleDecode.Visible = Not KeyboardCompetitionSelected()
    End Sub

#End Region

#Region "VFO"

    Private Sub TuneVfoClicks(clicks As Integer)
        TuneVfo(clicks, "knob")
    End Sub

    ''' <summary>One wheel click is one STEP, Shift makes it ten.</summary>
    Private Sub WheelTune(e As MouseEventArgs, source As String)
        If e Is Nothing OrElse e.Delta = 0 OrElse Not VfoSelected() Then Return
        Dim clicks = Math.Sign(e.Delta) * Math.Max(1, Math.Abs(e.Delta) \ 120)
        If (ModifierKeys And Keys.Shift) = Keys.Shift Then clicks *= 10
        TuneVfo(clicks, source)
    End Sub

    Private _vfoRepeatDirection As Integer
    Private _vfoRepeatTimer As Timer

    ''' <summary>Holding an arrow button tunes on, one STEP per repeat.</summary>
    Private Sub BtnVfo_MouseDown(sender As Object, e As MouseEventArgs) Handles BtnVfoUp.MouseDown, BtnVfoDown.MouseDown
        If e.Button <> MouseButtons.Left Then Return
        _vfoRepeatDirection = If(sender Is BtnVfoUp, 1, -1)
        TuneVfo(_vfoRepeatDirection, "arrow")
        If _vfoRepeatTimer Is Nothing Then
            _vfoRepeatTimer = New Timer With {.Interval = 400}
            AddHandler _vfoRepeatTimer.Tick, Sub()
                                                 _vfoRepeatTimer.Interval = VfoRepeatIntervalMs
                                                 TuneVfo(_vfoRepeatDirection, "arrow held")
                                             End Sub
            components.Add(_vfoRepeatTimer)
        End If
        _vfoRepeatTimer.Interval = 400
        _vfoRepeatTimer.Start()
    End Sub

    Private Sub BtnVfo_MouseUp(sender As Object, e As EventArgs) Handles BtnVfoUp.MouseUp, BtnVfoDown.MouseUp,
            BtnVfoUp.MouseLeave, BtnVfoDown.MouseLeave
        _vfoRepeatTimer?.Stop()
    End Sub

    Private Sub BtnVfoStep_Click(sender As Object, e As EventArgs) Handles BtnVfoStep.Click
        _engine.CycleVfoStep()
        BtnVfoStep.CapText = $"{_engine.VfoStepHz} HZ"
        If _settings IsNot Nothing Then _settings.VfoStepHz = _engine.VfoStepHz
    End Sub

    Private Sub KnobVfo_TuneDelta(clicks As Integer) Handles KnobVfo.TuneDelta
        TuneVfo(clicks, "knob")
    End Sub

    Private Sub KnobVfo_MouseUp(sender As Object, e As MouseEventArgs) Handles KnobVfo.MouseUp
        TxtCall.Focus()
    End Sub

#End Region

#Region "Audio and run settings"

    Private Sub NudPitch_ValueChanged(sender As Object, e As EventArgs) Handles NudPitch.ValueChanged
        If _settings Is Nothing Then Return
        _settings.ToneHz = CDbl(NudPitch.Value)
        If _engine.IsRunning Then _engine.SetToneHz(_settings.ToneHz)
    End Sub

    Private Sub NudVolume_ValueChanged(sender As Object, e As EventArgs) Handles NudVolume.ValueChanged, NudSidetoneVolume.ValueChanged
        If _settings Is Nothing Then Return
        _settings.PcVolume = CSng(NudVolume.Value / 100D)
        _settings.SidetoneVolume = CSng(NudSidetoneVolume.Value / 100D)
    End Sub

    Private Sub CmbTxDelay_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbTxDelay.SelectedIndexChanged
        If _settings Is Nothing Then Return
        _settings.TxDelayMs = SelectedTxDelayMs()
    End Sub

    Private Sub CmbDuration_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbDuration.SelectedIndexChanged
        If _settings Is Nothing Then Return
        If SelectedArenaMode() = ContestArenaMode.Competition Then _settings.CompetitionDurationMinutes = SelectedDurationMinutes() Else _settings.DurationMinutes = SelectedDurationMinutes()
    End Sub

    Private Sub CmbStyle_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbStyle.SelectedIndexChanged
        _styleIsQso = SelectedStyle() IsNot Nothing AndAlso Not SelectedStyle().IsContest
        If _settings Is Nothing OrElse SelectedStyle() Is Nothing Then Return
        _settings.StyleId = SelectedStyle().Id
        SwitchPileUpFamily(SelectedStyleIsQso())
        If DgvLog.Columns.Count > 0 Then SetupLogGrid()
        UpdateEntryVisibility()
        ApplyVfoUi()
        UpdateConditionLocks()
        UpdateFKeyRow()
        UpdateEsmGlow()
        FillMyStationFromCall()
        UpdateCheckPartial()
        ShowStartHint()
    End Sub

    ''' <summary>Contests in the list show in the console's caption colour, QSO styles in the entry colour.</summary>
    Private Sub CmbStyle_DrawItem(sender As Object, e As DrawItemEventArgs) Handles CmbStyle.DrawItem
        If e.Index >= 0 AndAlso e.Index < _styles.Count Then
            ' In the open list a group's first style carries the group caption above it.
            Dim bounds = e.Bounds
            Dim caption = StyleGroupCaption(e.Index)
            If caption.Length > 0 AndAlso (e.State And DrawItemState.ComboBoxEdit) = 0 AndAlso bounds.Height >= CmbStyle.ItemHeight + StyleCaptionHeight Then
                Dim captionBounds As New Rectangle(bounds.X, bounds.Y, bounds.Width, StyleCaptionHeight)
                e.Graphics.FillRectangle(SystemBrushes.Window, captionBounds)
                TextRenderer.DrawText(e.Graphics, caption, e.Font, captionBounds, ClassTrainerConsoleTheme.NoteText, TextFormatFlags.VerticalCenter)
                bounds = New Rectangle(bounds.X, bounds.Y + StyleCaptionHeight, bounds.Width, bounds.Height - StyleCaptionHeight)
            End If
            Dim selected = (e.State And DrawItemState.Selected) = DrawItemState.Selected
            e.Graphics.FillRectangle(If(selected, SystemBrushes.Highlight, SystemBrushes.Window), bounds)
            Dim color = If(_styles(e.Index).IsContest, ClassTrainerConsoleTheme.TxText, ClassTrainerConsoleTheme.EntryText)
            If selected Then color = SystemColors.HighlightText
            TextRenderer.DrawText(e.Graphics, _styles(e.Index).DisplayName, e.Font, bounds, color, TextFormatFlags.VerticalCenter)
        Else
            e.DrawBackground()
        End If
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>Height of a group caption in the open STYLE list.</summary>
    Private Const StyleCaptionHeight As Integer = 16

    ''' <summary>A group's first style is taller by its caption; the closed box keeps its height.</summary>
    Private Sub CmbStyle_MeasureItem(sender As Object, e As MeasureItemEventArgs) Handles CmbStyle.MeasureItem
        e.ItemHeight = CmbStyle.ItemHeight + If(StyleGroupCaption(e.Index).Length > 0, StyleCaptionHeight, 0)
    End Sub

    ''' <summary>AUTO LOG: the engine logs a finished QSO itself.</summary>
    Private Sub ChkAutoLog_CheckedChanged(sender As Object, e As EventArgs) Handles ChkAutoLog.CheckedChanged
        ActiveEngine.AutoLogEnabled = ChkAutoLog.Checked AndAlso BandLicensed
        If _settings IsNot Nothing AndAlso BandLicensed Then _settings.AutoLogEnabled = ChkAutoLog.Checked
        SyncAutoLogEntryCall()
    End Sub

    ''' <summary>Competition keeps every condition on; the switches lock while it is chosen.</summary>
    Private Sub UpdateConditionLocks()
        Dim locked = SelectedArenaMode() = ContestArenaMode.Competition AndAlso Not SelectedStyleIsQso()
        _suppressBandConditionEvents = True
        Try
            For Each switch In {ChkNoise, ChkQrn, ChkQrm, ChkQsb, ChkFlutter, ChkLids}
                switch.Enabled = Not locked AndAlso Not ActiveEngine.IsRunning OrElse (Not locked AndAlso ActiveEngine.IsRunning)
            Next
            CmbBand.Enabled = Not locked
            If locked Then
                If _preCompetitionPileSettings Is Nothing Then _preCompetitionPileSettings = {CInt(NudActivity.Value), CInt(NudVoices.Value), CInt(NudCrowd.Value)}
            ElseIf _preCompetitionPileSettings IsNot Nothing Then
                _preCompetitionPileSettings = Nothing
            End If
            NudActivity.Enabled = Not locked
            NudVoices.Enabled = Not locked
            ChkAutoLog.Enabled = BandLicensed AndAlso Not locked
            If locked Then ChkAutoLog.Checked = False
        Finally
            _suppressBandConditionEvents = False
        End Try
        UpdateBandSwitchVisibility()
        ApplyLoggerVisibility(BandLicensed, SelectedArenaMode() = ContestArenaMode.Competition, LoggerDrivesArena)
        UpdatePaddleReadoutMode()
        PnlInput.Visible = SelectedArenaMode() = ContestArenaMode.Competition
        LblInput.Visible = PnlInput.Visible
    End Sub

    ''' <summary>The hint a locked band control shows: what it is and that the licence opens it.</summary>
    Private Shared Function LockedHint(hint As String) As String
        Return (If(hint, "").Trim() & " (needs OpenShack CW license)").Trim()
    End Function

    Private Shared Function LoggerTooltip() As String
        Return "Drive DX Arena from your logger (N1MM+, DXLog.net, Win-Test): TS-2000 CAT and WinKey on virtual COM port pairs, the arena's spots on telnet 127.0.0.1:7373."
    End Function

    ''' <summary>The ARRL DX side fields (state or power) show for the contest that asks them.</summary>
    Private Sub UpdateArrlSideUi()
        Dim arrl = SelectedContest() IsNot Nothing AndAlso SelectedContest().Kind = ContestExchangeKind.ArrlDx
        Dim w = ClassArrlDxService.IsWveCall(TxtMyCall.Text.Trim())
        LblMyState.Visible = arrl AndAlso w : TxtMyState.Visible = LblMyState.Visible
        LblMyPower.Visible = arrl AndAlso Not w : TxtMyPower.Visible = LblMyPower.Visible
        Dim dok = SelectedContest() IsNot Nothing AndAlso SelectedContest().UsesDok
        LblMyDok.Visible = dok : TxtMyDok.Visible = dok
        Dim rdxc = SelectedContest() IsNot Nothing AndAlso SelectedContest().Kind = ContestExchangeKind.Rdxc
        LblMyOblast.Visible = rdxc : TxtMyOblast.Visible = rdxc
    End Sub

    ''' <summary>ARRL DX: a W/VE station sends its state, every other station its power.</summary>
    Private Function EnsureArrlOwnExchange(callsign As String) As Boolean
        Dim w = ClassArrlDxService.IsWveCall(callsign)
        Dim box = If(w, TxtMyState, TxtMyPower)
        If box.Text.Trim().Length > 0 Then Return True
        AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ",
            If(w, "ARRL DX: ENTER YOUR STATE OR PROVINCE (MY STATE)", "ARRL DX: ENTER YOUR POWER (MY PWR), E.G. 100 OR KW"))
        SetStationPanelExpanded(True) : UpdateArrlSideUi() : box.Focus()
        Return False
    End Function

#End Region
End Class
End Namespace
