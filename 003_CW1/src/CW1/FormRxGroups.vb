' Runs a one-minute Morse copying test: dropdown settings are saved as they change, and START
' builds a RunRecord with a random message and its timing. The message plays through the computer
' player or is queued on the external keyer box, and the typed sheet is then scored, written to a
' result file and, if valid, recorded as a personal best. Control moves through RunState from Idle
' to Playing to Copying to Result, and SetState enables controls to match each state. _runId is
' bumped on stop, failure and close, so awaited playback from an older run finds a mismatch and
' changes nothing. _loading mutes change handlers while combos are filled by code.
Imports System.IO

Namespace CW1
''' <summary>
''' The Rx-Groups test: each run sends VVV =, one minute of fitting groups and
''' AR, after which the copy is scored. Through the OpenShack Box a requested
''' Farnsworth speed is sent as a lower effective keyer speed: the characters
''' keep their speed.
''' </summary>
Public Class FormRxGroups

    ''' <summary>
    ''' Mode key under which valid results are stored as personal-best entries.
    ''' </summary>
    Public Const PersonalBestMode As String = "RX Groups"

    ''' <summary>
    ''' Farnsworth dropdown layout: index 0 is this label, then 30 to 390 in steps of 10 (37
    ''' entries); LoadSettingsIntoControls and SelectedFarnsworth convert between index and value
    ''' with the same step.
    ''' </summary>
    Private Const FarnsworthOff As String = "Off"
    Private Const FarnsworthMin As Integer = 30
    Private Const FarnsworthMax As Integer = 390

    ''' <summary>
    ''' Tone dropdown ranges: 400 to 1000 Hz (61 entries) for computer audio, 550 to 750 Hz (21
    ''' entries) for the box; DefaultTone is used when the saved tone lies outside the computer
    ''' range or a label fails to parse.
    ''' </summary>
    Private Const ComputerToneMin As Integer = 400
    Private Const ComputerToneMax As Integer = 1000
    Private Const BoxToneMin As Integer = 550
    Private Const BoxToneMax As Integer = 750
    Private Const DefaultTone As Integer = 700

    Private ReadOnly _player As New ClassMorsePlayer
    Private ReadOnly _bluetoothKeepAlive As New ClassBluetoothCwKeepAlive(PersonalBestMode)
    Private ReadOnly _boxService As ClassRenredexBoxService = ClassRenredexBoxService.Instance
    Private ReadOnly _rnd As New Random
    ''' <summary>
    ''' Restarted when playback begins; its elapsed milliseconds are compared with the
    ''' Transmission's millisecond marks for the clock, the status and the stop position.
    ''' </summary>
    Private ReadOnly _clock As New Stopwatch

    Private _state As RunState = RunState.Idle
    Private _run As RunRecord
    ''' <summary>
    ''' Run generation counter; a captured copy that no longer matches means the run was stopped,
    ''' failed or the form closed.
    ''' </summary>
    Private _runId As Integer
    ''' <summary>
    ''' Starts True so handlers fired during InitializeComponent and LoadSettingsIntoControls do not
    ''' write settings back.
    ''' </summary>
    Private _loading As Boolean = True
    ''' <summary>
    ''' Set only by FallBackToComputer while it unticks Box audio, so that forced change is not
    ''' saved as the user's preference.
    ''' </summary>
    Private _keepBoxPreference As Boolean
    ''' <summary>
    ''' True only after this form connected to the box; aborting, disabling training mode and
    ''' disconnecting happen only then.
    ''' </summary>
    Private _boxConnectedHere As Boolean

    ' Result file of the last checked run; comment edits are saved into it
    ' after a short pause.
    Private _commentResultPath As String

    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ''' <summary>
    ''' Idle and Result allow changing settings; Playing and Copying allow typing on the sheet.
    ''' </summary>
    Private Enum RunState
        Idle
        Playing
        Copying
        Result
    End Enum

    ''' <summary>Everything a run needs: category, speed, planned transmission and audio.</summary>
    Private NotInheritable Class RunRecord

        Public Category As String
        ''' <summary>
        ''' Requested speed in marks, the unit shown as CpM.
        ''' </summary>
        Public SpeedMarks As Integer
        ''' <summary>
        ''' Generated message text that Transmission is built from.
        ''' </summary>
        Public Candidate As String
        Public ToneHz As Integer
        Public SelectedFarnsworth As Integer
        ''' <summary>
        ''' The chosen Farnsworth value, or 0 when FarnsworthSpaceDotMs gave no spacing for it.
        ''' </summary>
        Public FarnsworthMarks As Integer
        Public UseBox As Boolean
        Public BoxWpm As Integer
        Public BoxFarnsworthWpm As Integer
        ''' <summary>
        ''' Speed actually played; on the box it is derived from the keyer WPM and can differ from
        ''' SpeedMarks.
        ''' </summary>
        Public PlayedMarks As Double
        Public Transmission As ClassRxGroupsTiming.Transmission
        ''' <summary>
        ''' Set only when the run is stopped while the message is still playing; Nothing means the
        ''' full minute was played.
        ''' </summary>
        Public StoppedAtSeconds As Double?

        Public ReadOnly Property Message As String
            Get
                ' Empty rather than Nothing before Transmission is built, so scoring always
                ' receives a string.
                Return If(Transmission?.Message, "")
            End Get
        End Property

    End Class

    ''' <summary>Speed dropdown entry; ToString yields the label.</summary>
    Private NotInheritable Class SpeedItem

        Public ReadOnly Marks As Integer

        Public Sub New(speedMarks As Integer)
            Me.Marks = speedMarks
        End Sub

        Public Overrides Function ToString() As String
            Return ClassRxGroupsText.SpeedLabel(Marks)
        End Function

    End Class

    ''' <summary>
    ''' The shell and chrome bar are built only at run time, not inside the designer host.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Me.Sizable = True
            InitializeV2Shell()
        End If

    End Sub

    Private Sub InitializeV2Shell()

        ' A 40-pixel bar across the full client width, anchored left and right so it stretches
        ' when the form is resized.
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0),
            .Size = New Size(Me.ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "RX GROUPS"
        }

        Controls.Add(_chromeBar)
        ' Brought to the front so it draws above any designer control that overlaps the top strip.
        _chromeBar.BringToFront()
        _chromeBar.StatusText = Me.Text

        StyleControlsRecursive(Me)

    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)

        ' The bar is Nothing in the designer and before InitializeV2Shell, and text changes can
        ' fire during InitializeComponent.
        If _chromeBar IsNot Nothing Then _chromeBar.StatusText = Me.Text
    End Sub

    Private Sub StyleControlsRecursive(parent As Control)

        For Each child As Control In parent.Controls

            ' Select Case True takes the first matching branch. LinkLabel derives from Label, so
            ' its empty case must come before Label for link labels to keep their colours.
            Select Case True

                Case TypeOf child Is LinkLabel
                    ' LinkLabels keep their own colours.

                Case TypeOf child Is Label
                    Dim styledLabel = DirectCast(child, Label)
                    styledLabel.BackColor = Color.Transparent

                    ' Only labels still on a default text colour are recoloured; colours set
                    ' explicitly in the designer are kept.
                    If styledLabel.ForeColor = SystemColors.ControlText OrElse
                       styledLabel.ForeColor = Control.DefaultForeColor Then

                        styledLabel.ForeColor = ClassRemoteControlV2Theme.EngravedLight

                    End If

                Case TypeOf child Is CheckBox
                    child.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    child.BackColor = Color.Transparent

                Case TypeOf child Is ComboBox
                    Dim combo = DirectCast(child, ComboBox)
                    combo.FlatStyle = FlatStyle.Flat
                    combo.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    combo.ForeColor = ClassRemoteControlV2Theme.ButtonText

                Case TypeOf child Is TextBox
                    Dim styledTextBox = DirectCast(child, TextBox)
                    styledTextBox.BorderStyle = BorderStyle.FixedSingle
                    styledTextBox.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    ' Read-only boxes get the button text colour and editable ones the active
                    ' digit colour.
                    styledTextBox.ForeColor = If(styledTextBox.ReadOnly,
                                                 ClassRemoteControlV2Theme.ButtonText,
                                                 ClassRemoteControlV2Theme.DigitActive)

            End Select

            ' Recurses into containers so controls inside panels and group boxes get the theme
            ' too.
            If child.HasChildren Then StyleControlsRecursive(child)

        Next

    End Sub

    Private Sub FormRxGroups_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub

        ' The form may shrink by at most 200 pixels in height below its designed size.
        Me.MinimumSize = New Size(Me.Width, Me.Height - 200)
        ClassWindowStateManager.RestoreWindowState(Me, Nothing, True)

        ' Filled while _loading is still True; clearing it afterwards lets later user changes
        ' reach the settings store.
        LoadSettingsIntoControls()
        _loading = False

        SetState(RunState.Idle)
        SetStatus("Choose category and speed, then START.")

    End Sub

    Private Sub LoadSettingsIntoControls()

        CmbCategory.Items.Clear()
        CmbCategory.Items.AddRange(ClassRxGroupsText.Categories)
        Dim category = ClassRxGroupsText.NormalizeCategory(ClassGeneralSettingsStore.RxGroupsCategory)
        CmbCategory.SelectedItem = category

        CmbFarnsworth.Items.Clear()
        CmbFarnsworth.Items.Add(FarnsworthOff)
        For cpm = FarnsworthMin To FarnsworthMax Step 10
            CmbFarnsworth.Items.Add(ClassRxGroupsText.FarnsworthLabel(cpm))
        Next
        Dim savedFarnsworth = ClassGeneralSettingsStore.RxGroupsFarnsworthCpm
        ' Converts the saved value to an index: 120 gives (120 - 30) \ 10 + 1 = 10, the "120"
        ' entry; 125 also gives 10. Zero or any out-of-range value selects Off.
        CmbFarnsworth.SelectedIndex = If(savedFarnsworth >= FarnsworthMin AndAlso savedFarnsworth <= FarnsworthMax,
                                         (savedFarnsworth - FarnsworthMin) \ 10 + 1, 0)

        ChkBoxAudio.Checked = ClassGeneralSettingsStore.RxGroupsUseBoxAudio

        FillSpeedItems(ClassGeneralSettingsStore.RxGroupsSpeed)

        ' The tone setting is shared through MorseFrequency. A value outside 400 to 1000 Hz is
        ' replaced by DefaultTone, and FillToneItems then narrows it to the box range when Box
        ' audio is ticked.
        Dim savedTone = CInt(ClassGeneralSettingsStore.MorseFrequency)
        FillToneItems(ChkBoxAudio.Checked,
                      If(savedTone >= ComputerToneMin AndAlso savedTone <= ComputerToneMax,
                         savedTone, DefaultTone))

        Sheet.SetCategory(category)
        UpdateSpeedNote()

    End Sub

    ''' <summary>
    ''' The previous _loading value is saved and restored in Finally, so a call during loading
    ''' leaves it True and a later call leaves it False.
    ''' </summary>
    Private Sub FillSpeedItems(selectedMarks As Integer)

        Dim previous = _loading
        _loading = True

        Try
            CmbSpeed.BeginUpdate()
            CmbSpeed.Items.Clear()

            ' 36 entries from 50 to 400 marks; index = (marks - 50) \ 10.
            For marks = 50 To ComputerToneMin Step 10
                CmbSpeed.Items.Add(New SpeedItem(marks))
            Next

            ' The index formula needs the clamped speed within 50 to 400; for example 120 selects
            ' index 7.
            CmbSpeed.SelectedIndex = (ClassRxGroupsText.ClampSpeed(selectedMarks) - 50) \ 10

        Finally
            CmbSpeed.EndUpdate()
            _loading = previous
        End Try

        ' Runs after _loading is restored, using the new selection to enable or disable the arrow
        ' buttons.
        UpdateSpeedButtons()

    End Sub

    Private Sub FillToneItems(useBox As Boolean, selectedHz As Integer)

        Dim min = If(useBox, BoxToneMin, ComputerToneMin)
        Dim max = If(useBox, BoxToneMax, ComputerToneMax)
        ' Rounds to the nearest ten and clamps to the path's range. CInt rounds halves to even, so
        ' 705 Hz gives 700 and 715 Hz gives 720; 900 Hz on the box clamps to 750.
        Dim hz = Math.Max(min, Math.Min(max, CInt(selectedHz / 10) * 10))

        Dim previous = _loading
        _loading = True

        Try
            CmbTone.BeginUpdate()
            CmbTone.Items.Clear()

            For tone = min To max Step 10
                CmbTone.Items.Add(tone.ToString(System.Globalization.CultureInfo.InvariantCulture) & " Hz")
            Next

            ' Same index rule as the list: 700 Hz on the computer range is (700 - 400) \ 10 = 30.
            CmbTone.SelectedIndex = (hz - min) \ 10

        Finally
            CmbTone.EndUpdate()
            _loading = previous
        End Try

    End Sub

    Private ReadOnly Property SelectedCategory As String
        Get
            Return ClassRxGroupsText.NormalizeCategory(If(CmbCategory.SelectedItem?.ToString(), ""))
        End Get
    End Property

    Private ReadOnly Property SelectedSpeed As Integer
        Get
            Dim item = TryCast(CmbSpeed.SelectedItem, SpeedItem)
            ' Falls back to 80 when nothing is selected.
            Return If(item Is Nothing, 80, item.Marks)
        End Get
    End Property

    Private ReadOnly Property SelectedFarnsworth As Integer
        Get
            ' Index 10 maps to 30 + 9 * 10 = 120; index 0 (Off) maps to 0.
            Return If(CmbFarnsworth.SelectedIndex > 0,
                      FarnsworthMin + (CmbFarnsworth.SelectedIndex - 1) * 10, 0)
        End Get
    End Property

    Private ReadOnly Property SelectedTone As Integer
        Get
            Dim hz As Integer
            ' Reads the number back out of labels such as "700 Hz", using the invariant culture
            ' that FillToneItems wrote them with.
            Return If(Integer.TryParse(If(CmbTone.SelectedItem?.ToString(), "").Replace(" Hz", ""),
                                       System.Globalization.NumberStyles.Integer,
                                       System.Globalization.CultureInfo.InvariantCulture, hz),
                      hz, DefaultTone)
        End Get
    End Property

    Private Sub CmbCategory_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbCategory.SelectedIndexChanged

        If _loading Then Exit Sub

        Dim category = SelectedCategory
        Sheet.SetCategory(category)
        ' Each settings change is saved at once rather than when the form closes.
        ClassGeneralSettingsStore.RxGroupsCategory = category
        ClassGeneralSettingsStore.Save()
        UpdateSpeedNote()

    End Sub

    Private Sub CmbSpeed_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbSpeed.SelectedIndexChanged

        If _loading Then Exit Sub

        UpdateSpeedButtons()
        ClassGeneralSettingsStore.RxGroupsSpeed = SelectedSpeed
        ClassGeneralSettingsStore.Save()
        UpdateSpeedNote()

    End Sub

    Private Sub BtnSpeedDown_Click(sender As Object, e As EventArgs) Handles BtnSpeedDown.Click

        StepSpeed(-1)

    End Sub

    Private Sub BtnSpeedUp_Click(sender As Object, e As EventArgs) Handles BtnSpeedUp.Click

        StepSpeed(1)

    End Sub

    Private Sub StepSpeed(direction As Integer)

        ' The arrows do nothing while a run locks the speed dropdown.
        If Not CmbSpeed.Enabled OrElse CmbSpeed.Items.Count = 0 Then Exit Sub

        ' Clamps to the list ends; at either end the index does not change, so no selection event
        ' or save happens.
        Dim index = Math.Max(0, Math.Min(CmbSpeed.Items.Count - 1, CmbSpeed.SelectedIndex + direction))
        If index <> CmbSpeed.SelectedIndex Then CmbSpeed.SelectedIndex = index

    End Sub

    Private Sub UpdateSpeedButtons()

        Dim speedEnabled = CmbSpeed.Enabled
        BtnSpeedDown.Enabled = speedEnabled AndAlso CmbSpeed.SelectedIndex > 0
        BtnSpeedUp.Enabled = speedEnabled AndAlso CmbSpeed.SelectedIndex < CmbSpeed.Items.Count - 1

    End Sub

    Private Sub CmbFarnsworth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbFarnsworth.SelectedIndexChanged

        If _loading Then Exit Sub

        ClassGeneralSettingsStore.RxGroupsFarnsworthCpm = SelectedFarnsworth
        ClassGeneralSettingsStore.Save()
        UpdateSpeedNote()

    End Sub

    Private Sub CmbTone_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbTone.SelectedIndexChanged

        If _loading Then Exit Sub

        ' Stored through the shared MorseFrequency setting, so other modes reading it see the new
        ' tone.
        ClassGeneralSettingsStore.MorseFrequency = CUInt(SelectedTone)
        ClassGeneralSettingsStore.Save()

    End Sub

    Private Sub UpdateSpeedNote()

        Dim category = SelectedCategory
        Dim speed = SelectedSpeed
        Dim farnsworth = SelectedFarnsworth
        ' The Farnsworth value counts only when FarnsworthSpaceDotMs returns a spacing for this
        ' category and speed; the group estimate then uses it instead of the character speed.
        Dim farnsworthApplies = ClassRxGroupsTiming.FarnsworthSpaceDotMs(category, speed, farnsworth).HasValue
        Dim effectiveSpeed = If(farnsworthApplies, farnsworth, 0)
        Dim parts As New List(Of String)

        parts.Add($"about {ClassRxGroupsText.GroupCount(If(effectiveSpeed > 0, effectiveSpeed, speed))} groups in 60 s")

        If ChkBoxAudio.Checked Then

            ' Nothing here means this speed cannot be played on the box; StartRunAsync refuses the
            ' run in the same case.
            Dim boxWpm As Integer? = ClassRxGroupsText.BoxWpm(category, speed)
            parts.Add(If(boxWpm.HasValue,
                         String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                       "Box plays {0:0.#} CpM",
                                       ClassRxGroupsText.BoxMarksPerMinute(category, boxWpm.Value)),
                         "too fast for the Box: untick Box audio"))

        End If

        If farnsworth > 0 AndAlso effectiveSpeed = 0 Then parts.Add("Farnsworth off (not below the speed)")

        LblSpeedNote.Text = String.Join("   ·   ", parts)
        ' Also set as a tooltip because the note can be longer than the label shows.
        TipHelp.SetToolTip(LblSpeedNote, LblSpeedNote.Text)

    End Sub

    Private Sub SetState(state As RunState)

        _state = state

        Dim configurable = state = RunState.Idle OrElse state = RunState.Result
        For Each ctl As Control In New Control() {CmbCategory, CmbSpeed, CmbFarnsworth, CmbTone, ChkBoxAudio}
            ctl.Enabled = configurable
        Next

        ' Runs after the loop because UpdateSpeedButtons reads CmbSpeed.Enabled.
        UpdateSpeedButtons()

        BtnPlay.Enabled = configurable
        BtnStop.Enabled = state = RunState.Playing OrElse state = RunState.Copying
        BtnCheck.Enabled = state = RunState.Copying
        Sheet.Editable = state = RunState.Playing OrElse state = RunState.Copying
        LegendResult.Visible = (state = RunState.Result)

        ' Repaints the sheet so its new editable state and any result colours show.
        Sheet.Invalidate()

    End Sub

    Private Sub SetStatus(message As String)

        ' Assigns only on a change, because the clock timer calls SetStatus on every tick.
        If LblStatus.Text <> message Then LblStatus.Text = message

    End Sub

    ''' <summary>
    ''' Works out dot and space lengths for the chosen audio path. The characters
    ''' keep their speed; the Farnsworth spacing widens the gaps. On the Box the
    ''' spacing is sent as a lower keyer speed, and dropped when that speed is
    ''' below 5 WPM or not below the character speed.
    ''' </summary>
    Private Shared Sub PrepareAudio(run As RunRecord, useBox As Boolean)

        run.UseBox = useBox

        Dim farnsworthSpaceDot = ClassRxGroupsTiming.FarnsworthSpaceDotMs(run.Category, run.SpeedMarks,
                                                                          run.SelectedFarnsworth)
        ' Stays 0 when no spacing applies, so results and exports show no Farnsworth speed.
        run.FarnsworthMarks = If(farnsworthSpaceDot.HasValue, run.SelectedFarnsworth, 0)

        Dim dot, space As Double

        If useBox Then

            ' .Value needs a box speed; StartRunAsync returns before this point when none exists,
            ' and the computer fallback passes False.
            run.BoxWpm = ClassRxGroupsText.BoxWpm(run.Category, run.SpeedMarks).Value

            ' 1200 divided by WPM gives the dot length in milliseconds: 20 WPM gives 60 ms.
            dot = 1200 / run.BoxWpm

            run.BoxFarnsworthWpm = 0
            If farnsworthSpaceDot.HasValue Then

                ' Turns the spacing dot back into a keyer speed: a 150 ms spacing dot gives 8 WPM,
                ' kept only if it is at least 5 and below BoxWpm.
                Dim wpm = CInt(1200 / farnsworthSpaceDot.Value)
                If wpm >= 5 AndAlso wpm < run.BoxWpm Then run.BoxFarnsworthWpm = wpm

            End If

            space = If(run.BoxFarnsworthWpm > 0, 1200 / run.BoxFarnsworthWpm, dot)
            run.PlayedMarks = ClassRxGroupsText.BoxMarksPerMinute(run.Category, run.BoxWpm)

        Else

            run.BoxWpm = 0
            run.BoxFarnsworthWpm = 0
            dot = ClassRxGroupsText.DotMilliseconds(run.Category, run.SpeedMarks)
            ' Without Farnsworth, gaps use the same unit as the characters.
            space = If(farnsworthSpaceDot.HasValue, farnsworthSpaceDot.Value, dot)
            run.PlayedMarks = run.SpeedMarks

        End If

        ' The schedule is fitted to a 60,000 ms minute using these two unit lengths.
        run.Transmission = ClassRxGroupsTiming.Build(run.Candidate, dot, space, 60000.0)

    End Sub

    ''' <summary>
    ''' Unticking fires ChkBoxAudio_CheckedChanged, which reads _keepBoxPreference before its first
    ''' Await. The flag therefore stops the forced change from being saved, so Box audio is offered
    ''' again next time. Finally clears the flag even if the handler throws.
    ''' </summary>
    Private Sub FallBackToComputer(status As String)

        If ChkBoxAudio.Checked Then

            _keepBoxPreference = True
            Try
                ChkBoxAudio.Checked = False
            Finally
                _keepBoxPreference = False
            End Try

        End If

        SetStatus(status)

    End Sub

    Private Sub BtnStop_Click(sender As Object, e As EventArgs) Handles BtnStop.Click

        StopRun()

    End Sub

    Private Sub StopRun()

        ' Only a running run can be stopped.
        If (_state <> RunState.Playing AndAlso _state <> RunState.Copying) OrElse _run Is Nothing Then Exit Sub

        Dim run = _run
        Dim nowMs = _clock.ElapsedMilliseconds

        ' Records the stop point only while the message is still playing, clamped to 0 to 60 s. A
        ' stop at 25,300 ms with MessageStartMs at 3,000 records 22.3 s.
        If _state = RunState.Playing AndAlso nowMs < run.Transmission.MessageEndMs Then
            run.StoppedAtSeconds = Math.Max(0.0, Math.Min(60000.0,
                                                          nowMs - run.Transmission.MessageStartMs)) / 1000
        End If

        ' The new id makes the awaiting StartRunAsync skip its switch to Copying and ends
        ' PlayOnBoxAsync's wait loop.
        _runId += 1

        ClockTimer.Stop()
        StopAudio()
        _clock.Stop()

        ' Forces Copying so CheckCopy's guard passes and the copy is scored at once, even when
        ' stopped during playback.
        _state = RunState.Copying
        CheckCopy()

    End Sub

    Private Sub StopAudio()

        _player.StopPlayback()
        _bluetoothKeepAlive.Stop()

        If _boxConnectedHere Then _boxService.AbortAllAsync()

    End Sub

    Private Sub BtnCheck_Click(sender As Object, e As EventArgs) Handles BtnCheck.Click

        CheckCopy()

    End Sub

    Private Sub Sheet_CheckRequested() Handles Sheet.CheckRequested

        CheckCopy()

    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean

        ' Ctrl+Enter is taken form-wide and swallowed by returning True; CheckCopy ignores it
        ' outside Copying.
        If keyData = (Keys.Control Or Keys.Enter) Then

            CheckCopy()
            Return True

        End If

        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function

    Private Sub CheckCopy()

        ' After a check the state is Result, so a repeated check, button press or keystroke scores
        ' nothing again.
        If _state <> RunState.Copying OrElse _run Is Nothing Then Exit Sub

        Dim run = _run
        ' Compares the sent message with the sheet's typed text split into groups.
        Dim result = ClassRxGroupsScoring.Score(run.Category, run.SpeedMarks, run.Message,
                                                Sheet.Model.GroupedText())

        ClockTimer.Stop()
        _bluetoothKeepAlive.Stop()

        ' The sheet shows the per-column result before SetState makes it read-only and shows the
        ' legend.
        Sheet.ShowResult(result.Columns)
        SetState(RunState.Result)

        ShowResult(run, result)

        ' Write the result file; later comment edits are saved into it.
        Dim exportInfo As New ClassRxGroupsResultExporter.RunInfo With {
            .Timestamp = Date.Now,
            .FarnsworthMarks = run.FarnsworthMarks,
            .AudioSource = If(run.UseBox,
                              $"OpenShack Box, keyer {run.BoxWpm} WPM",
                              "Computer"),
            .FrequencyHz = run.ToneHz,
            .PlayedMarks = run.PlayedMarks,
            .DotMs = run.Transmission.DotMs,
            .LastCharacterSeconds = run.Transmission.MessageSeconds,
            .StoppedAtSeconds = run.StoppedAtSeconds,
            .Comment = TxtComment.Text}
        ' The current comment already goes into exportInfo, so a pending debounced save is dropped
        ' before the path is replaced by the new file's.
        CommentSaveTimer.Stop()
        ' Later edits to TxtComment are written into the file at this returned path.
        _commentResultPath = ClassRxGroupsResultExporter.Export(exportInfo, result)

        RecordPersonalBest(run, result)
        ' In Result the clock shows the stop point, or the full minute when the run was not
        ' stopped.
        UpdateClock()

    End Sub

    Private Sub ShowResult(run As RunRecord, result As ClassRxGroupsResult)

        LblResult.Text = ClassRxGroupsScoring.ResultLine(result)
        LblResult.ForeColor = If(result.Valid, ClassRemoteControlV2Theme.StatusGreenText, ClassRemoteControlV2Theme.StatusRedText)

        Dim playedText As String = String.Format(System.Globalization.CultureInfo.InvariantCulture,
            "Played {0:0.#} CpM on the {1}{2}",
            run.PlayedMarks,
            If(run.UseBox, "OpenShack Box", "computer"),
            If(run.FarnsworthMarks > 0,
               $", Farnsworth effective {run.FarnsworthMarks} CpM", ""))

        TxtDetails.Text = ClassRxGroupsScoring.DetailLines(result) & Environment.NewLine & playedText

        ' A stopped run gets this status instead of the pass or fail hint.
        If run.StoppedAtSeconds.HasValue Then
            SetStatus($"Stopped at {FormatClock(run.StoppedAtSeconds.Value * 1000)} and checked: " &
                      "the rest of the minute counts as missed.")
            Exit Sub
        End If

        SetStatus(If(result.Valid,
                     "Checked. + sets the next speed; START sends a new message.",
                     "Checked. More than five errors: try this speed again with START."))

    End Sub

    Private Sub RecordPersonalBest(run As RunRecord, result As ClassRxGroupsResult)

        ' Results the scoring marks invalid are never recorded as a personal best.
        If Not result.Valid Then Exit Sub

        ' Speed and error count go in the secondary and tertiary values, and FarnsworthWPM
        ' receives the Farnsworth value in marks.
        LnkLocalHighscores.RecordLocalEntry(New PersonalBestEntry With {
            .Mode = PersonalBestMode,
            .Category = result.Category,
            .Score = result.Score,
            .SecondaryValue = result.SpeedMarks,
            .TertiaryValue = result.Errors,
            .FarnsworthWPM = run.FarnsworthMarks,
            .NumberOfCharacters = result.SentMarks,
            .DurationSeconds = 60,
            .Timestamp = Date.Now})

    End Sub

    Private Sub ClockTimer_Tick(sender As Object, e As EventArgs) Handles ClockTimer.Tick

        UpdateClock()

        ' Status phases are shown only while playing, taken from where the clock stands against
        ' the transmission marks.
        If _state <> RunState.Playing OrElse _run Is Nothing Then Exit Sub

        If _clock.ElapsedMilliseconds < _run.Transmission.MessageStartMs Then
            SetStatus("Sending VVV =")
        ElseIf _clock.ElapsedMilliseconds >= _run.Transmission.MinuteEndMs Then
            SetStatus("The minute is over. Sending AR.")
        Else
            SetStatus("Sending the groups. Copy along, or on paper and type it in afterwards.")
        End If

    End Sub

    Private Sub UpdateClock()

        If _run Is Nothing Then
            LblClock.Text = ""
            Exit Sub
        End If

        Dim totalMs As Double = 60000
        ' When not playing, shows the stop point or the full 60 s. While playing, shows time since
        ' the message start clamped to 0 to 60,000 ms, so it stays at 0:00 during VVV =.
        Dim elapsedMs As Double = If(_state <> RunState.Playing,
                                     If(_run.StoppedAtSeconds, totalMs / 1000) * 1000,
                                     Math.Max(0.0, Math.Min(totalMs, _clock.ElapsedMilliseconds - _run.Transmission.MessageStartMs)))

        LblClock.Text = $"{FormatClock(elapsedMs)} / {FormatClock(totalMs)}"

    End Sub

    Private Shared Function FormatClock(milliseconds As Double) As String

        ' Floors to whole seconds and formats m:ss: 83,400 ms gives 83 s, shown as "1:23".
        Dim seconds = CInt(Math.Floor(milliseconds / 1000))
        Return $"{seconds \ 60}:{seconds Mod 60:00}"

    End Function

    ' Written out shortly after the last keystroke, and once more before close.
    Private Sub TxtComment_TextChanged(sender As Object, e As EventArgs) Handles TxtComment.TextChanged

        ' Before the first check there is no result file, and the comment text then goes into the
        ' next export instead.
        If _commentResultPath Is Nothing Then Exit Sub

        ' Restarting the timer on each keystroke delays the write until typing pauses.
        CommentSaveTimer.Stop()
        CommentSaveTimer.Start()

    End Sub

    Private Sub CommentSaveTimer_Tick(sender As Object, e As EventArgs) Handles CommentSaveTimer.Tick

        SavePendingComment()

    End Sub

    ' Saves a pending comment edit right away.
    Private Sub SavePendingComment()

        ' A running timer marks an unsaved edit; with none pending nothing is written.
        If Not CommentSaveTimer.Enabled Then Exit Sub

        CommentSaveTimer.Stop()
        If _commentResultPath IsNot Nothing Then
            ClassRxGroupsResultExporter.UpdateComment(_commentResultPath, TxtComment.Text)
        End If

    End Sub

    ' A new run begins: commit the open result file's comment and start afresh.
    Private Sub ReleaseComment()

        ' Saves the open file's pending comment before the path and text are cleared for the next
        ' run.
        If _commentResultPath Is Nothing Then Exit Sub

        SavePendingComment()
        _commentResultPath = Nothing
        TxtComment.Text = ""

    End Sub

    Private Sub BtnOpenResults_Click(sender As Object, e As EventArgs) Handles BtnOpenResults.Click

        Try
            ' Creating the folder first lets it open even before any result has been exported.
            Directory.CreateDirectory(ClassRxGroupsResultExporter.Folder)
            ' UseShellExecute lets the shell open the folder in the file manager rather than try
            ' to run it.
            Process.Start(New ProcessStartInfo(ClassRxGroupsResultExporter.Folder) With {.UseShellExecute = True})
        Catch ex As Exception
            SetStatus("The results folder could not be opened: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Async Sub, so failures are caught here; the new id stops any continuation of the failed run,
    ''' and the form returns to Idle.
    ''' </summary>
    Private Async Sub BtnPlay_Click(sender As Object, e As EventArgs) Handles BtnPlay.Click

        Try
            Await StartRunAsync()
        Catch ex As Exception
            _runId += 1
            ClockTimer.Stop()
            SetState(RunState.Idle)
            SetStatus("Playback failed: " & ex.Message)
        End Try

    End Sub

    Private Async Function StartRunAsync() As Task

        ' A second START during a run is ignored.
        If _state = RunState.Playing OrElse _state = RunState.Copying Then Exit Function

        ReleaseComment()

        Dim category = SelectedCategory
        Dim speed = SelectedSpeed
        Dim useBox = ChkBoxAudio.Checked

        ' Refused before any state changes, so the previous result stays on screen.
        If useBox AndAlso Not ClassRxGroupsText.BoxWpm(category, speed).HasValue Then

            SetStatus($"{speed} CpM is too fast for the OpenShack Box. Untick Box audio for this speed.")
            Exit Function

        End If

        Dim run As New RunRecord With {.Category = category, .SpeedMarks = speed, .ToneHz = SelectedTone,
            .SelectedFarnsworth = SelectedFarnsworth}
        run.Candidate = ClassRxGroupsText.GenerateMessage(category, speed, _rnd)
        PrepareAudio(run, useBox)

        ' The id captured here is compared after each Await to tell whether this run is still
        ' current.
        _runId += 1
        Dim runId = _runId
        _run = run

        LblResult.Text = ""
        TxtDetails.Text = ""
        ' Clears the previous completed highscore entry before the new run.
        LnkLocalHighscores.CompletedEntry = Nothing
        Sheet.SetCategory(category)
        Sheet.Clear()
        SetState(RunState.Playing)

        Sheet.Focus()
        ' Restarted just before playback so clock times line up with the Transmission's
        ' millisecond marks.
        _clock.Restart()
        ClockTimer.Start()
        UpdateClock()

        If useBox Then

            ' Falls back only if box playback returned False while this run is still current and
            ' playing. A stopped or superseded run, or a True result, skips the fallback.
            If Not (Await PlayOnBoxAsync(run, runId) OrElse runId <> _runId OrElse _state <> RunState.Playing) Then
                FallBackToComputer("OpenShack Box unavailable. Computer audio is used.")
                ' The timing is rebuilt for computer audio and the clock restarted, because the
                ' failed box attempt already used time.
                PrepareAudio(run, False)
                _clock.Restart()
                Await PlayOnComputerAsync(run)
            End If

        Else

            Await PlayOnComputerAsync(run)

        End If

        ' Awaits can finish after a stop, a newer run or closing, so Copying is set only if this
        ' run is still current, still playing and the form still exists.
        If runId = _runId AndAlso _state = RunState.Playing AndAlso Not Me.IsDisposed Then

            SetState(RunState.Copying)
            UpdateClock()
            SetStatus("The minute is over. Finish your copy, then CHECK (Ctrl+Enter).")

        End If

    End Function

    Private Async Function PlayOnComputerAsync(run As RunRecord) As Task(Of Boolean)

        _player.Frequency = run.ToneHz
        ' The keep-alive starts before playback at the player's volume and is stopped by
        ' StopAudio, CheckCopy and FormClosing.
        _bluetoothKeepAlive.Start(_player.Volume)
        Await _player.PlayChatScheduleAsync(ClassRxGroupsTiming.ToPlayerSchedule(run.Transmission), True)
        Return True

    End Function

    Private Async Function PlayOnBoxAsync(run As RunRecord, runId As Integer) As Task(Of Boolean)

        If Not Await EnsureBoxAudioReadyAsync() Then Return False

        ' Timed from before queueing, so the wait below covers the whole transmission on the box.
        Dim start = DateTime.UtcNow
        Dim queued = Await _boxService.QueueMorseTextAsync(
            run.Transmission.Text, False, run.BoxWpm, run.ToneHz, run.BoxFarnsworthWpm)

        ' Reports True when superseded during queueing, so the caller does not fall back to
        ' computer audio.
        If runId <> _runId Then Return True
        If Not queued Then Return False

        ' The box plays by itself; this polls every 100 ms until TotalMs has passed or the run is
        ' superseded. A TotalMs of 68,000 means about 680 polls.
        Do While runId = _runId AndAlso (DateTime.UtcNow - start).TotalMilliseconds < run.Transmission.TotalMs
            Await Task.Delay(100)
        Loop

        Return True

    End Function

    Private Async Function EnsureBoxAudioReadyAsync() As Task(Of Boolean)

        If Not Await _boxService.EnsureConnectedAsync() Then Return False

        ' Marked before training mode is enabled, so cleanup still runs if enabling fails.
        _boxConnectedHere = True
        Await _boxService.EnableTrainingModeAsync()

        Return True

    End Function

    Private Async Sub FormRxGroups_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub

        Try

            ' Focus goes to the sheet so typing can start without a click.
            Sheet.Focus()

            ' With Box audio saved as the preference, the connection is tried as soon as the form
            ' appears.
            If ChkBoxAudio.Checked AndAlso Not Await EnsureBoxAudioReadyAsync() Then
                FallBackToComputer("No OpenShack Box found. Computer audio is used.")
            End If

        Catch
            FallBackToComputer("OpenShack Box unavailable. Computer audio is used.")
        End Try

    End Sub

    ''' <summary>The Box preference follows the active connection and is stored persistently.</summary>
    Private Async Sub ChkBoxAudio_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBoxAudio.CheckedChanged

        If _loading Then Exit Sub

        Dim useBox = ChkBoxAudio.Checked

        ' Skipped for FallBackToComputer's forced untick, keeping the saved preference on the box.
        If Not _keepBoxPreference Then
            ClassGeneralSettingsStore.RxGroupsUseBoxAudio = useBox
            ClassGeneralSettingsStore.Save()
        End If

        ' Rebuilds the tone list for the new path's range, keeping the nearest allowed tone.
        FillToneItems(useBox, SelectedTone)
        UpdateSpeedNote()

        Try

            If useBox Then

                If Not Await EnsureBoxAudioReadyAsync() Then
                    FallBackToComputer("No OpenShack Box found. Computer audio is used.")
                Else
                    SetStatus("OpenShack Box audio ready.")
                End If

            ElseIf _boxConnectedHere Then

                Await _boxService.DisableTrainingModeAsync()
                _boxService.Disconnect()
                _boxConnectedHere = False

            End If

        Catch
            FallBackToComputer("OpenShack Box unavailable. Computer audio is used.")
        End Try

    End Sub

    Private Sub FormRxGroups_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub

        ' Bumping the id makes any awaiting playback finish without touching the closing form's
        ' state.
        _runId += 1
        ClockTimer.Stop()
        ' Writes a comment edit still waiting on the debounce timer.
        SavePendingComment()
        _bluetoothKeepAlive.Stop()
        _player.StopPlayback()

        ClassWindowStateManager.SaveWindowState(Me, Nothing)

        If _boxConnectedHere Then
            Try
                ' The async box calls run off the UI thread with ConfigureAwait(False), so waiting
                ' here cannot deadlock. The wait is capped at 2.5 s, and errors are swallowed so
                ' closing continues.
                Task.Run(Async Function()
                             Try
                                 Await _boxService.AbortAllAsync().ConfigureAwait(False)
                                 Await _boxService.DisableTrainingModeAsync().ConfigureAwait(False)
                             Catch
                             End Try
                         End Function).Wait(2500)
            Catch
            End Try
            ' Disconnects whether or not the cleanup above finished in time.
            _boxService.Disconnect()
            _boxConnectedHere = False
        End If

    End Sub

End Class
End Namespace
