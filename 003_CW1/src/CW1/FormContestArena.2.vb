Namespace CW1
Partial Public Class FormContestArena
	Inherits ClassRemoteControlV2FormBase
	Implements IVfoKnobListener

#Region "MORE_RX_CONTROLS"
	' only relevant in Box Audio mode
	Private Sub UpdateBoxAudioAvailability()
		Dim available As Boolean = CanUseBoxAudio() ' true when box audio is currently available
		If Not available Then ChkBoxAudio.Checked = False ' when not available, disable Box Audio mode
		ChkBoxAudio.Visible = available ' Box-Audio Checkbox only visible when applicable
		' The mode cannot be toggled while the engine runs.
		ChkBoxAudio.Enabled = available AndAlso Not ActiveEngine.IsRunning
		UpdateRxControlsVisibility()
	End Sub

	Private Sub UpdateRxControlsVisibility()
		' RIT matters in QSO, but hides in Box Audio mode, where the operator's receiver hears the on-air audio directly
		Dim visible As Boolean = Not SelectedStyleIsQso() OrElse Not ChkBoxAudio.Checked
		For Each c In {CType(LblRit, Control), SegRit, BtnRitUp, BtnRitDown, LblBw, SegBw, BtnBwUp, BtnBwDown}
			c.Visible = visible
		Next
	End Sub

	Private Sub ChkBoxAudio_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxAudio.CheckedChanged
		UpdateRxControlsVisibility()
	End Sub
#End Region

#Region "BANDSWITCHES"
	Private Sub CmbMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbMode.SelectedIndexChanged
		' MODE is the contest-day setting: locked while a contest runs, but QSO-Style (Calling CQ) may switch freely
		If _engine.IsRunning AndAlso Not _engine.IsQsoStyleSession AndAlso
		   CmbMode.SelectedIndex <> ContestModeIndex(_engine.SessionMode) Then
			CmbMode.SelectedIndex = ContestModeIndex(_engine.SessionMode)
			Return
		End If

		_competitionSelected = SelectedArenaMode() = ContestArenaMode.Competition
		ApplySpotsUi()
		' a competition contest set of styles only allows for PILEUP
		If _competitionSelected AndAlso Not IsCompetitionStyle(CmbStyle.SelectedIndex) Then
			' If no competition style is found, the handler falls through and keeps the current
			' style.
			Dim index As Integer = _styles.FindIndex(Function(st As QsoStyleDefinition) st.Id = CompetitionStyleIds(0))
			If index >= 0 AndAlso index < CmbStyle.Items.Count Then
				AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", "COMPETITION RANKS PILE-UP 5NN, CQ WW AND CQ WPX — STYLE SET TO PILE-UP 5NN")
				CmbStyle.SelectedIndex = index
				' This returns before the condition locks, the F-key row and the start hint are
				' updated.
				Return
			End If
		End If
		UpdateConditionLocks()
		' the F-key labels follow the mode again
		If SelectedStyleIsQso() Then UpdateFKeyRow()
		ShowStartHint()
	End Sub

	Private Sub BandCondition_CheckedChanged(sender As Object, e As EventArgs) Handles _
			ChkQrn.CheckStateChanged, ChkQrm.CheckStateChanged, ChkQsb.CheckStateChanged,
			ChkFlutter.CheckStateChanged, ChkLids.CheckStateChanged, ChkNoise.CheckStateChanged
		If ClassDesignerHelper.IsInDesignerHost() OrElse _suppressBandConditionEvents Then Return
		If QsoSessionRunning AndAlso _engine.OwnTxSinkIsBox Then
			' Unchecking re-raises this event. That pass lands here again, but finds the switch
			' already off, so no further change follows.
			CType(sender, ClassRemoteControlV2CheckBox).CheckState = CheckState.Unchecked
			Return
		End If
		UpdateBoxAudioAvailability() ' full host conditions can make Box Audio unavailable

		If _engine.IsRunning Then
			If sender Is ChkQrn Then _engine.SetQrn(ChkQrn.Checked, IsHeavy(ChkQrn))
			If sender Is ChkQrm Then _engine.SetQrm(ChkQrm.Checked, IsHeavy(ChkQrm))
			If sender Is ChkQsb Then _engine.SetQsb(ChkQsb.Checked, IsHeavy(ChkQsb))
			If sender Is ChkFlutter Then _engine.SetFlutter(ChkFlutter.Checked, IsHeavy(ChkFlutter))
			If sender Is ChkLids Then _engine.SetLids(ChkLids.Checked, IsHeavy(ChkLids))
			If sender Is ChkNoise Then _engine.SetNoiseFloor(ChkNoise.Checked, IsHeavy(ChkNoise))

		End If
	End Sub

	Private Function OfferedBandPresets() As BandPreset()
		Return {BandPreset.Clean, BandPreset.Calm, BandPreset.Real, BandPreset.Wild, BandPreset.Custom}
	End Function

	''' <summary>Picks a BAND preset (CLEAN, CALM, REAL, WILD or CUSTOM) as the BAND list does.</summary>
	Private Sub ApplySwitchGroup(preset As String)
		Dim p As BandPreset
		If [Enum].TryParse(preset, True, p) Then CmbBand.SelectedIndex = Array.IndexOf(OfferedBandPresets(), p)
	End Sub

	''' <summary>Whether BAND shows this preset for the switches as they stand.</summary>
	Private Function SwitchPresetMatches(preset As String) As Boolean
		Return String.Equals(BandPresetAt(CmbBand.SelectedIndex).ToString(), preset, StringComparison.OrdinalIgnoreCase)
	End Function

	Private Function BandPresetAt(index As Integer) As BandPreset
		Dim presets = OfferedBandPresets()
		' A missing selection (-1) or any index past the list maps to CUSTOM.
		If index < 0 OrElse index >= presets.Length Then Return BandPreset.Custom
		Return presets(index)
	End Function

	''' <summary> Keeps the BAND combo contents in sync with the offered presets. </summary>
	Private Sub RefreshBandComboItems()
		Dim expected = OfferedBandPresets().Select(Function(p As BandPreset) p.ToString().ToUpperInvariant()).ToArray()
		' When the items already match, the list is left alone, because clearing it would drop the
		' selection.
		If (From o As Object In CmbBand.Items).Select(Function(o As Object) CStr(o)).SequenceEqual(expected) Then Return
		_syncingBandCombo = True
		Try
			CmbBand.Items.Clear()
			CmbBand.Items.AddRange(expected)
		Finally
			_syncingBandCombo = False
		End Try
	End Sub

	Private ReadOnly Property BandSwitchHints As (Switch As ClassRemoteControlV2CheckBox, Normal As String, Heavy As String)()
		Get
			Return {
				(ChkNoise, "Receiver hiss.", "weaker callers"),
				(ChkQrn, "Static crashes, local QRN.", "stormy band"),
				(ChkQrm, "QRM: other ops, carriers, digital.", "3x as often"),
				(ChkQsb, "QSB.", "most callers fade"),
				(ChkFlutter, "Flutter on some paths.", "twice as many"),
				(ChkLids, "Lids: sloppy fists, busted exchanges, impatient callers.", "3x as many")}
		End Get
	End Property

	''' <summary> The band-condition switches are three-state: click cycles off -> LOW -> HEAVY. </summary>
	Private Sub UpdateBandSwitchLevels()
		For Each item In BandSwitchHints
			item.Switch.ThreeState = True
			' For example: "Receiver hiss. Click again: HEAVY, weaker callers."
			SetControlToolTip(item.Switch, $"{item.Normal} Click again: HEAVY, {item.Heavy}.", Nothing)
		Next
	End Sub

	''' <summary> The switch states one band preset stands for: CLEAN off, CALM QRN/QSB/noise low, REAL all low, WILD all heavy. </summary>
	Private Function BandPresetSwitches(preset As BandPreset) As Dictionary(Of ClassRemoteControlV2CheckBox, CheckState)
		Dim map As New Dictionary(Of ClassRemoteControlV2CheckBox, CheckState)
		' Only the preset whose numeric value is 0 leaves the low switches off.
		Dim low As CheckState = If(CInt(preset) = 0, CheckState.Unchecked, CheckState.Checked)
		Dim heavy As CheckState = If(preset = BandPreset.Wild, CheckState.Indeterminate, If(preset = BandPreset.Real, CheckState.Checked, CheckState.Unchecked))
		' REAL and WILD set all six switches alike: REAL all Checked, WILD all Indeterminate
		' (HEAVY). CALM keeps QRN, QSB and noise Checked and the rest off.
		If preset = BandPreset.Wild OrElse preset = BandPreset.Real Then low = heavy
		map(ChkQrn) = low
		map(ChkQsb) = low
		map(ChkQrm) = heavy
		map(ChkFlutter) = heavy
		map(ChkNoise) = low
		map(ChkLids) = heavy
		Return map
	End Function

	''' <summary> Which preset the switches currently stand for (CUSTOM if none match). </summary>
	Private Function CurrentBandPreset() As BandPreset
		' CUSTOM cannot be matched here. The first preset whose six states all match wins.
		For Each p As BandPreset In OfferedBandPresets() _
				.Where(Function(candidate As BandPreset) candidate <> BandPreset.Custom)
			Dim map = BandPresetSwitches(p)
			If map.All(Function(kv As KeyValuePair(Of ClassRemoteControlV2CheckBox, CheckState)) kv.Key.CheckState = kv.Value) Then Return p
		Next
		Return BandPreset.Custom
	End Function

	''' <summary> The BAND combo tracks the switches automatically unless CUSTOM was chosen. </summary>
	Private Sub SyncBandComboFromSwitches()
		If CmbBand Is Nothing Then Return
		UpdateBandSwitchLevels()
		RefreshBandComboItems()
		' Once CUSTOM was picked, the combo stays on CUSTOM even if the switches happen to match a
		' preset.
		Dim preset As BandPreset = If(_bandCustomChosen, BandPreset.Custom, CurrentBandPreset())
		Dim index As Integer = Array.IndexOf(OfferedBandPresets(), preset)
		_syncingBandCombo = True
		Try
			If CmbBand.SelectedIndex <> index Then CmbBand.SelectedIndex = index
		Finally
			_syncingBandCombo = False
		End Try
		UpdateBandSwitchVisibility()
	End Sub

	Private Sub UpdateBandSwitchVisibility()
		Dim qso As Boolean = SelectedStyleIsQso()
		' the inline switches show in CUSTOM band mode, for QSO-Style and outside competition mode
		Dim visible As Boolean = BandPresetAt(CmbBand.SelectedIndex) = BandPreset.Custom AndAlso
			(qso OrElse SelectedArenaMode() <> ContestArenaMode.Competition)
		For Each c In {ChkNoise, ChkQrn, ChkQrm, ChkQsb, ChkFlutter, ChkLids}.Cast(Of Control)
			c.Visible = visible
		Next
		' When the switches show, the audio picker moves right of them with at least a 12 px gap,
		' but never left of the volume control.
		CmbAudioOutput.Left = If(visible, Math.Max(NudVolume.Left, ChkLids.Right + 12), NudVolume.Left)
		LblAudioOutput.Left = CmbAudioOutput.Left
	End Sub

	Private Sub CmbBand_SelectedIndexChanged(sender As Object, e As EventArgs)
		If ClassDesignerHelper.IsInDesignerHost() OrElse _syncingBandCombo OrElse CmbBand.SelectedIndex < 0 Then Return
		Dim preset As BandPreset = BandPresetAt(CmbBand.SelectedIndex)
		_bandCustomChosen = preset = BandPreset.Custom
		If Not _bandCustomChosen Then
			' Each switch change fires CheckStateChanged, which pushes the condition to a running
			' engine and re-syncs the combo. The sync flag keeps that from re-entering this
			' handler.
			For Each kv In BandPresetSwitches(preset)
				kv.Key.CheckState = kv.Value
			Next
		End If
		_engine.LogDiagnostic($"BAND -> {CmbBand.Text}")
		SyncBandComboFromSwitches()
	End Sub

	Private Sub BandSwitch_SyncCombo(sender As Object, e As EventArgs) Handles _
			ChkQrn.CheckStateChanged, ChkQrm.CheckStateChanged, ChkQsb.CheckStateChanged,
			ChkFlutter.CheckStateChanged, ChkLids.CheckStateChanged, ChkNoise.CheckStateChanged
		If Not ClassDesignerHelper.IsInDesignerHost() Then SyncBandComboFromSwitches()
	End Sub
#End Region

#Region "MY-STATION"
	Private Sub TxtMyCall_LeaveAutoFill(sender As Object, e As EventArgs) Handles TxtMyCall.Leave
		If Not ClassDesignerHelper.IsInDesignerHost() Then FillMyStationFromCall()
	End Sub

	''' <summary> Own call resolved -> the matching cty.dat prefix presets the CQ/ITU zones, and club membership presets the
	'''           club number (NR-*); each only while the box still holds a default or a previous preset. Non-members get their
	'''           state or - for DX - a power class. DOK, oblast and ARRL DX exchange follow the selected contest. </summary>
	Private Sub FillMyStationFromCall()
		' Station data is not changed while a session runs.
		If ClassDesignerHelper.IsInDesignerHost() OrElse ActiveEngine.IsRunning Then Return
		Dim myCall As String = TxtMyCall.Text.Trim().ToUpperInvariant
		' Nothing is filled until HasCompletePrefix accepts the typed call.
		If Not HasCompletePrefix(myCall) Then Return
		Try
			Dim match As CtyMatch = ClassCtyDat.Instance.Resolve(myCall)
			If match.Resolved Then
				' A zone of 0 or less counts as unknown. "14" and "28" are the factory values,
				' which may still be replaced.
				If match.CqZone > 0 Then AutoFillMy(TxtMyZone, "ZONE", match.CqZone.ToString, "14")
				If match.ItuZone > 0 Then AutoFillMy(TxtMyItu, "ITU", match.ItuZone.ToString, "28")
			End If
			Dim con As ClassContestDefinition = SelectedContest()
			Dim roster As ClassClubRosterService = con?.ClubRoster
			If roster IsNot Nothing AndAlso roster.Count > 0 Then
				Dim rosterCall As String = ""
				Dim rosterNumber As Integer = 0
				' In FOC only roster members get a number. Elsewhere, non-members get their state
				' or power-class exchange instead.
				If con.IsFocContest Then
					If roster.TryGet(myCall, rosterCall, rosterNumber) Then AutoFillMy(TxtMyNumber, "NR-FOC", rosterNumber.ToString, "")
				ElseIf roster.TryGet(myCall, rosterCall, rosterNumber) Then
					AutoFillMy(TxtMyNumber, "NR-CWOPS", rosterNumber.ToString, "1")
				Else
					AutoFillMy(TxtMyNumber, "NR-CWOPS", OwnCwtNonMemberExchange(myCall, match), "1")
				End If
			End If
			If con IsNot Nothing AndAlso con.UsesDok AndAlso ClassDarcDokService.IsGermanCall(myCall) Then
				Dim dok As String = ""
				If ClassDarcDokService.TryGetDok(myCall, dok) Then AutoFillMy(TxtMyDok, "WAG-DOK", dok, "")
			End If
			If con IsNot Nothing AndAlso con.Kind = ContestExchangeKind.Rdxc AndAlso ClassRdxcService.IsRussianCall(myCall) Then
				Dim oblast As String = ""
				If ClassRdxcService.TryGetOblast(myCall, oblast) Then AutoFillMy(TxtMyOblast, "RDXC-OBL", oblast, "")
			End If
			If con IsNot Nothing AndAlso con.Kind = ContestExchangeKind.ArrlDx Then  ' for ARRL DX a state for WVE callers, a power class elsewhere
				Dim exch As String = ""
				Dim wve As Boolean = ClassArrlDxService.IsWveCall(myCall)
				' The exchange is used only when it is a state code for a W/VE call, or a
				' non-state value for any other call. A mismatch leaves both boxes untouched.
				If ClassArrlDxService.TryGetExchange(myCall, exch) AndAlso ClassArrlDxService.StateCodes.Contains(exch) = wve Then AutoFillMy(If(wve, TxtMyState, TxtMyPower), If(wve, "ARRL-STATE", "ARRL-POWER"), exch, "")
			End If
		Catch ex As Exception
			_engine.LogDiagnostic($"MY STATION auto-fill failed: {ex.Message}")
		End Try
	End Sub

	Private Sub AutoFillMy(box As TextBox, key As String, value As String, factoryDefault As String)
		If String.IsNullOrEmpty(value) Then Return
		Dim current As String = box.Text.Trim.ToUpperInvariant
		Dim lastAuto As String = Nothing
		_myAutoValues.TryGetValue(key, lastAuto)
		' A box is overwritten only when it is empty, still holds the factory default or this
		' key's last preset, or already equals the new value. A zone of "3" typed by hand stays;
		' "14" becomes the resolved zone.
		If current.Length > 0 AndAlso current <> factoryDefault AndAlso
				current <> lastAuto AndAlso current <> value Then Return  ' a manual edit wins
		' The value is recorded even when the box already held it, so a later preset may replace
		' it.
		_myAutoValues(key) = value
		If current <> value Then
			box.Text = value
			_engine.LogDiagnostic($"MY STATION {key} ← {value} (from {TxtMyCall.Text.Trim.ToUpperInvariant})")
		End If
	End Sub

	''' <summary> Own non-CWO op: the exchange they send — a US state for WAS, a DX power class for DX. </summary>
	Private Shared Function OwnCwtNonMemberExchange(myCall As String, match As CtyMatch) As String
		Dim state As String = ""
		Dim name As String = ""
		' The name-service state counts only if it is a valid state code. Otherwise the ARRL DX
		' exchange is tried under the same rule, and if that fails too the state stays empty.
		If Not ClassCallsignNameService.TryGet(myCall, name, state) OrElse
				Not ClassArrlDxService.StateCodes.Contains(state) Then
			Dim exchange As String = ""
			state = If(ClassArrlDxService.TryGetExchange(myCall, exchange) AndAlso ClassArrlDxService.StateCodes.Contains(exchange), exchange, "")
		End If
		Return ClassQsoContentGenerator.CwtNonMemberExch(New QsoPersona With {.Callsign = myCall, .DxccPrefix = If(match.Resolved, match.DxccPrefix, ""), .State = state})
	End Function

	''' <summary> The panel's visible and enabled input boxes, left to right. </summary>
	Private Function StationFieldRing() As TextBox()
		Return _
			{TxtMyCall, TxtMyName, TxtMyZone, TxtMyItu, TxtMyNumber, TxtMyQth, TxtMyLoc,
			TxtMyState, TxtMyPower, TxtMyOblast, TxtMyDok}.
			Where(Function(b As TextBox) b.Visible AndAlso b.Enabled).OrderBy(Function(b As TextBox) b.Left).ToArray()
	End Function
#End Region

#Region "STATION-PANEL_resize-toggle"
	Private Sub PanelStation_Paint(sender As Object, e As PaintEventArgs) Handles PanelStation.Paint
		If ClassDesignerHelper.IsInDesignerHost() Then Return
		Using line As New Pen(ClassTrainerConsoleTheme.EngravedDim)
			Dim lineRight As Integer = PanelStation.ClientSize.Width - 13 ' lines end before the elevator
			e.Graphics.DrawLine(line, 12, 0, lineRight, 0)
			e.Graphics.DrawLine(line, 12, PanelStation.ClientSize.Height - 1,
				lineRight, PanelStation.ClientSize.Height - 1)
		End Using
	End Sub

	Private Sub PanelStation_Resize(sender As Object, e As EventArgs) Handles PanelStation.Resize
		PanelStation.Invalidate()
	End Sub

	''' <summary> What the layout needs to keep the transcript readable: header, margins, a three line minimum plus the station panel
	'''           compact. Also the floor of the log-fitting backoff. </summary>
	Friend Function MinTranscriptHeight() As Integer
		Dim needed As Integer = PanelShowBar.Height + PanelConversation.Padding.Vertical + 6
		Dim minLines As Integer = 3 * RtbConversation.Font.Height
		' An expanded station panel counts against the three-line minimum. With a 15 px font and a
		' 60 px panel, 45 - 60 is floored to 0.
		If _stationPanelExpanded Then minLines -= PanelStation.Height
		Return needed + Math.Max(0, minLines)
	End Function

	''' <summary> Hands rows to the transcript when layout overflows. Window minimize parks at 0, the station toggle at the remembered
	'''           height. </summary>
	Private Function FitLogToTranscript() As Boolean
		' A preferred height of 0 or less means none has been set, and no fitting happens then.
		If ClassDesignerHelper.IsInDesignerHost() OrElse _fittingLog OrElse _preferredLogHeight <= 0 OrElse Me.WindowState = FormWindowState.Minimized Then Return False
		Dim spare As Integer = PanelConversation.Height - MinTranscriptHeight()
		' The log takes its current height plus the spare space, capped at the preferred height
		' and floored at the splitter minimum. For example, preferred 300, current 200 and spare
		' 40 give 240. A negative spare shrinks the log.
		Dim newHeight As Integer = Math.Max(SplitterLog.MinSize, Math.Min(_preferredLogHeight, PanelLog.Height + spare))
		If newHeight = PanelLog.Height Then Return False
		' This flag stops the resulting layout and splitter events from re-entering the fit or
		' being taken as a user drag.
		_fittingLog = True
		Try
			PanelLog.Height = newHeight
		Finally
			_fittingLog = False
		End Try
		Return True
	End Function

	''' <summary> Remembers how the vertical space is shared between log, transcript and station panel, so the log keeps its size relative
	'''           to them when the window is resized. Called whenever the log pane gets exactly the height its anchor says it should have. </summary>
	Private Sub AnchorLogShare()
		Dim total As Integer = PanelLog.Height + PanelConversation.Height + If(_stationPanelExpanded, PanelStation.Height, 0)
		If total <= 0 OrElse _preferredLogHeight <= 0 Then Return
		' The share is capped at 0.9. For example, a preferred height of 200 in a total of 800
		' gives 0.25.
		_logShare = Math.Min(0.9, Math.Max(CqRepeatMinSeconds, CDbl(_preferredLogHeight) / total))
		_logShareClientHeight = Me.ClientSize.Height
		' A new baseline starts with no carried remainder.
		_logShareCarry = 0
	End Sub

	''' <summary> Keeps the log pane's share constant while the form's client height changes, carrying the rounding remainder over so the
	'''           share cannot drift; stops once the log reaches its floor or ceiling. </summary>
	Private Sub ScaleLogWithWindow()
		If ClassDesignerHelper.IsInDesignerHost() OrElse _preferredLogHeight <= 0 OrElse _logShareClientHeight <= 0 OrElse Me.WindowState = FormWindowState.Minimized Then Return
		Dim change As Integer = Me.ClientSize.Height - _logShareClientHeight
		If change = 0 Then Return
		' The baseline moves before scaling, so a repeated layout at the same size sees no change.
		_logShareClientHeight = Me.ClientSize.Height
		' The rounding remainder is carried into the next resize. With share 0.25, two 10 px
		' growths give 2.5, which CInt rounds to 2 with 0.5 carried, and then 3.0, which gives 3:
		' 5 px in total, with no drift.
		Dim scaled As Double = change * _logShare + _logShareCarry
		Dim delta As Integer = CInt(scaled)
		_logShareCarry = scaled - delta
		_preferredLogHeight = Math.Max(SplitterLog.MinSize, _preferredLogHeight + delta)
	End Sub

	''' <summary> Fits the layout: re-scale the log first (the station panel shrink in the same pass then falls to the transcript floor),
	'''           and reset the share after an exact fit so a minimize bounce cannot clip a panel. </summary>
	Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
		' Rescaling runs before the base layout so that this pass already uses the new preferred
		' log height.
		ScaleLogWithWindow()
		MyBase.OnLayout(levent)
		' The first layout has no baseline yet, so it records the share from the heights just laid
		' out.
		If _logShareClientHeight <= 0 Then AnchorLogShare()
		' A second layout pass runs only when the fit actually changed the log height.
		If FitLogToTranscript() Then MyBase.OnLayout(levent)
	End Sub

	''' <summary> The user dragged the log divider: the new height is the operator's wish, and its share follows there. </summary>
	Private Sub SplitterLog_SplitterMoved(sender As Object, e As SplitterEventArgs)
		If ClassDesignerHelper.IsInDesignerHost() OrElse _fittingLog Then Return
		_preferredLogHeight = PanelLog.Height
		AnchorLogShare()
	End Sub

	Private Sub BtnStation_Click(sender As Object, e As EventArgs)
		If ClassDesignerHelper.IsInDesignerHost() Then Return
		SetStationPanelExpanded(Not _stationPanelExpanded)
		If _stationPanelExpanded AndAlso TxtMyCall.Text.Trim.Length = 0 Then TxtMyCall.Focus()
	End Sub

	Private Sub SetStationPanelExpanded(expanded As Boolean)
		' The output list is rebuilt only when the panel opens, not when it is already open.
		If expanded AndAlso Not _stationPanelExpanded Then PopulateAudioOutputPicker()
		_stationPanelExpanded = expanded
		PanelStation.Visible = expanded
		BtnStation.GlowActive = expanded
		PinDockOrder()
	End Sub

	''' <summary> Lists the audio outputs and selects the saved one. </summary>
	Private Sub PopulateAudioOutputPicker()
		' This flag keeps the save handler from storing the selection the refill itself makes.
		_populatingAudioOutput = True
		Try
			Dim selected As Integer
			Dim choices = ClassPCAudioOutput.GetOutputChoices(selected)
			CmbAudioOutput.BeginUpdate()
			CmbAudioOutput.Items.Clear()
			CmbAudioOutput.Items.AddRange(choices.ToArray)
			CmbAudioOutput.SelectedIndex = selected
			CmbAudioOutput.EndUpdate()
		Catch ex As Exception
			_engine.LogDiagnostic($"Audio output list failed: {ex.Message}")
		Finally
			_populatingAudioOutput = False
		End Try
	End Sub

	''' <summary> Saves the audio output the user picked. </summary>
	Private Sub CmbAudioOutput_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbAudioOutput.SelectedIndexChanged
		If ClassDesignerHelper.IsInDesignerHost() OrElse _populatingAudioOutput Then Return
		ClassPCAudioOutput.SaveChoice(TryCast(CmbAudioOutput.SelectedItem, ClassPCAudioOutput.PCAudioOutputChoice), False)
	End Sub

	''' <summary> Keeps the docked panels stacked: header on top, then station, VFO, bands and entry. </summary>
	Private Sub PinDockOrder()
		If Me.IsDisposed Then Return
		' WinForms docks children from the highest child index down. Putting the header last makes
		' it dock first, at the top, and each following panel goes one index below the one before.
		Me.Controls.SetChildIndex(PanelHeader, Me.Controls.Count - 1)
		Me.Controls.SetChildIndex(PanelStation, Math.Max(0, Me.Controls.GetChildIndex(PanelHeader) - 1))
		Me.Controls.SetChildIndex(PanelVfo, Math.Max(0, Me.Controls.GetChildIndex(PanelStation) - 1))
		Me.Controls.SetChildIndex(PanelBands, Math.Max(0, Me.Controls.GetChildIndex(PanelVfo) - 1))
		Me.Controls.SetChildIndex(PanelEntry, Math.Max(0, Me.Controls.GetChildIndex(PanelBands) - 1))
	End Sub

	Private Sub TxtMyDok_Leave(sender As Object, e As EventArgs) Handles TxtMyDok.Leave
		If ClassDesignerHelper.IsInDesignerHost() Then Return
		Dim normalized As String = ClassDarcDokService.NormalizeUserDok(TxtMyDok.Text)
		' The text is assigned only when normalizing changed it.
		If normalized <> TxtMyDok.Text Then TxtMyDok.Text = normalized
	End Sub
#End Region

	''' <summary> Settings-key pair for a pile-up style: the shared keys hold the classic styles, QsoCrowd the calling-CQ family — so
	'''           they never clobber each other. </summary>
	Private Sub SwitchPileUpFamily(qso As Boolean)
		If _pileUpFamilyIsQso.HasValue AndAlso _pileUpFamilyIsQso.Value = qso Then Return
		' This store must come before the flag flips, since StorePileUpFamily reads the flag to
		' pick which keys the current values belong to.
		If _pileUpFamilyIsQso.HasValue Then StorePileUpFamily()
		_pileUpFamilyIsQso = qso
		' Saved values are clamped into 1..9, 1..6 and 1..9 before they reach the spinners, so an
		' out-of-range setting cannot be assigned as is.
		NudActivity.Value = Math.Min(9, Math.Max(1, If(qso, _settings.QsoActivity, _settings.Activity)))
		NudVoices.Value = Math.Min(6, Math.Max(1, If(qso, _settings.QsoMaxVoices, _settings.MaxVoices)))
		NudCrowd.Value = Math.Min(9, Math.Max(1, If(qso, _settings.QsoCrowd, _settings.Crowd)))
	End Sub

	Private Sub StorePileUpFamily()
		If _pileUpFamilyIsQso.GetValueOrDefault Then
			_settings.QsoActivity = CInt(NudActivity.Value)
			_settings.QsoMaxVoices = CInt(NudVoices.Value)
			_settings.QsoCrowd = CInt(NudCrowd.Value)
		Else ' the competition demotion parked the classic values
			' When the competition demotion parked the classic values, those values are saved
			' instead of the demoted ones in the spinners. Index 0 is activity, 1 is voices, 2 is
			' crowd.
			_settings.Activity = If(_preCompetitionPileSettings Is Nothing, CInt(NudActivity.Value), _preCompetitionPileSettings(0))
			_settings.MaxVoices = If(_preCompetitionPileSettings Is Nothing, CInt(NudVoices.Value), _preCompetitionPileSettings(1))
			_settings.Crowd = If(_preCompetitionPileSettings Is Nothing, CInt(NudCrowd.Value), _preCompetitionPileSettings(2))
		End If
	End Sub

	Private Sub NudActivity_ValueChanged(sender As Object, e As EventArgs) Handles NudActivity.ValueChanged
		' Activity reaches the engine only while it runs.
		If ClassDesignerHelper.IsInDesignerHost() OrElse Not _engine.IsRunning Then Return
		_engine.SetActivity(CInt(NudActivity.Value))
	End Sub

	Private Sub NudVoices_ValueChanged(sender As Object, e As EventArgs) Handles NudVoices.ValueChanged
		If ClassDesignerHelper.IsInDesignerHost() Then Return
		' Availability is rechecked before the running test, so the Box Audio switch follows the
		' voice count even when idle.
		UpdateBoxAudioAvailability() ' full host conditions can make Box Audio unavailable
		If Not _engine.IsRunning Then Return
		_engine.SetMaxVoices(CInt(NudVoices.Value))
	End Sub

	''' <summary> Mirrors the engine's RIT/BW into the infopads. </summary>
	Private Sub SyncRxControls()
		SegRit.DisplayText = _engine.RitHz.ToString(Globalization.CultureInfo.InvariantCulture)
		SegBw.DisplayText = _engine.RxBandwidthHz.ToString(Globalization.CultureInfo.InvariantCulture)
	End Sub

	''' <summary> Adjusts RIT by one detent and shows it in the infopad. </summary>
	Private Sub StepRit(deltaHz As Integer, source As String)
		_engine.RitHz += deltaHz
		_engine.LogDiagnostic($"RIT -> {_engine.RitHz} Hz ({source})")
		UpdateStatus()
	End Sub

	''' <summary> Adjusts the receive bandwidth by one detent and shows it in the infopad. </summary>
	Private Sub StepBw(deltaHz As Integer, source As String)
		_engine.RxBandwidthHz += deltaHz
		_engine.LogDiagnostic($"RX BW -> {_engine.RxBandwidthHz} Hz ({source})")
		UpdateStatus()
	End Sub

End Class
End Namespace
