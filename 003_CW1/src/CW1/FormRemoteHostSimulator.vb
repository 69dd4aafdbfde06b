' Remote Host Simulator. A small operator console that stands a simulated
' DX Arena station behind the Remote Station host: CQ WW CW on 20 m, behind
' a public Station-ID + secret. While it runs Remote Connect serves as the
' demo host, but no Box is keyed.
' Stop restores the station settings Remote Connect was opened with.
Namespace CW1
Public Class FormRemoteHostSimulator
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Created only at run time by InitializeV2Shell, so it stays Nothing while the form is hosted
    ''' in the designer.
    ''' </summary>
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    Private _settings As SimHostSettings
    ''' <summary>
    ''' Exists only between a START that gets past validation and the next stop; StopSimulatorAsync
    ''' clears it before any await, so Nothing means no simulator is attached or being torn down by
    ''' this form.
    ''' </summary>
    Private _controller As ClassSimHostController
    Private _statusTimer As Timer
    Private _secretShown As Boolean
    ''' <summary>
    ''' True for the whole of BtnStart_Click, including its awaited waits, so START cannot re-enter
    ''' and UpdateStatus keeps start-up messages instead of the idle text.
    ''' </summary>
    Private _starting As Boolean

    Public Sub New()
        InitializeComponent()
        ' The designer gets only the generated layout; the chrome bar and theming need the running
        ' theme classes.
        If Not ClassDesignerHelper.IsInDesignerHost Then
            InitializeV2Shell()
        End If
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0),
            .Size = New Size(Me.ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "HOST  SIMULATOR",
            .StatusText = Me.Text
        }

        ' The chrome bar is added before StyleControlsRecursive runs, so any labels, text boxes or
        ' panels inside it are themed along with the designer controls.
        Me.Controls.Add(_chromeBar)
        _chromeBar.BringToFront()

        Me.Sizable = False
        Me.Maximizable = False
        StyleControlsRecursive(Me)
    End Sub

    Private Sub StyleControlsRecursive(parent As Control)
        For Each ctl As Control In parent.Controls
            ' Select Case True takes the first branch whose type test matches, so each control
            ' gets at most one styling branch.
            Select Case True
                Case TypeOf ctl Is Panel
                    ctl.BackColor = ClassRemoteControlV2Theme.CardFace
                Case TypeOf ctl Is Label
                    Dim lbl As Label = CType(ctl, Label)
                    lbl.BackColor = Color.Transparent
                    ' Caption labels get the green accent, headline and status get strong text,
                    ' and every other label falls back to the dim engraved colour.
                    If lbl Is LblKicker OrElse lbl Is LblStationIdCaption OrElse lbl Is LblSecretCaption _
                        OrElse lbl Is LblPresetCaption OrElse lbl Is LblStatusCaption Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.StatusGreenText
                    ElseIf lbl Is LblHeadline OrElse lbl Is LblStatus Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.TextStrong
                    Else
                        lbl.ForeColor = ClassRemoteControlV2Theme.EngravedDim
                    End If
                Case TypeOf ctl Is TextBox
                    Dim txt As TextBox = CType(ctl, TextBox)
                    txt.BorderStyle = BorderStyle.FixedSingle
                    txt.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    txt.ForeColor = ClassRemoteControlV2Theme.ButtonText
                Case TypeOf ctl Is NumericUpDown
                    Dim num As NumericUpDown = CType(ctl, NumericUpDown)
                    num.BorderStyle = BorderStyle.FixedSingle
                    num.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    num.ForeColor = ClassRemoteControlV2Theme.ButtonText
            End Select

            ' Recursion reaches controls nested in panels and group containers, whatever their
            ' depth.
            If ctl.HasChildren Then
                StyleControlsRecursive(ctl)
            End If
        Next

    End Sub

    Private Sub FormRemoteHostSimulator_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If ClassDesignerHelper.IsInDesignerHost Then Return

        ClassWindowStateManager.RestoreWindowState(Me, Nothing, False)
        _settings = ClassSimHostSettingsStore.Load()
        ' A blank stored secret is replaced and saved at once, so the same secret is shown and
        ' used on every later open until the user changes it.
        If _settings.Secret.Length = 0 Then
            _settings.Secret = New ClassRemoteAudioChannelHelper().GenerateSecret(16)
            ClassSimHostSettingsStore.Save(_settings)
        End If
        SettingsToControls()

        _statusTimer = New Timer With {.Interval = 1000}
        ' The lambda ignores the Tick arguments; the timer only drives the once-a-second readout
        ' refresh.
        AddHandler _statusTimer.Tick, Sub() UpdateStatus()
        _statusTimer.Start()
        ' Called once directly so the buttons and readout are correct before the first tick, one
        ' second later.
        UpdateStatus()
    End Sub

    Private Sub FormRemoteHostSimulator_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If ClassDesignerHelper.IsInDesignerHost Then Return

        ClassWindowStateManager.SaveWindowState(Me, Nothing)
        _statusTimer?.Stop()
        ' While running, the preset is locked and was already saved by START, so the controls are
        ' only saved when the simulator is stopped.
        If Not IsRunning Then
            ControlsToSettings()
            ClassSimHostSettingsStore.Save(_settings)
        End If
        ' Starts the asynchronous shutdown without awaiting it; StopSimulator returns at once when
        ' no controller exists.
        StopSimulator()
    End Sub

    ''' <summary>
    ''' Reflects the persisted preset in the controls.
    ''' </summary>
    Private Sub SettingsToControls()
        TxtStationId.Text = _settings.StationId
        TxtSecret.Text = _settings.Secret
        ' A freshly loaded secret always starts masked.
        ShowSecret(False)
        NumActivity.Value = _settings.Activity
        NumVoices.Value = _settings.MaxVoices
        NumWpm.Value = _settings.Wpm
        ChkNoise.Checked = _settings.NoiseEnabled
        ChkQrn.Checked = _settings.QrnEnabled
        ChkQrm.Checked = _settings.QrmEnabled
        ChkQsb.Checked = _settings.QsbEnabled
        ChkFlutter.Checked = _settings.FlutterEnabled
        ChkLids.Checked = _settings.LidsEnabled
    End Sub

    ''' <summary>
    ''' Pulls the control values into the settings object (sanitized).
    ''' </summary>
    Private Sub ControlsToSettings()
        ' The sanitized ID is written back into the text box at the end of this method, so the
        ' user sees the value that will actually be used and copied.
        _settings.StationId = ClassRemoteAudioChannelHelper.SanitizeStationId(TxtStationId.Text)
        _settings.Secret = If(TxtSecret.Text, "").Trim()
        _settings.Activity = CInt(NumActivity.Value)
        _settings.MaxVoices = CInt(NumVoices.Value)
        _settings.Wpm = CInt(NumWpm.Value)
        _settings.NoiseEnabled = ChkNoise.Checked
        _settings.QrnEnabled = ChkQrn.Checked
        _settings.QrmEnabled = ChkQrm.Checked
        _settings.QsbEnabled = ChkQsb.Checked
        _settings.FlutterEnabled = ChkFlutter.Checked
        _settings.LidsEnabled = ChkLids.Checked
        ' Normalize runs after all fields are set; the text box is refreshed only for the station
        ' ID.
        _settings.Normalize()
        TxtStationId.Text = _settings.StationId
    End Sub

    Private Sub ShowSecret(show As Boolean)
        _secretShown = show
        ' Masking uses the system password character; the secret is stored unmasked in the text
        ' box either way.
        TxtSecret.UseSystemPasswordChar = Not show
        BtnShowSecret.Caption = If(show, "HIDE", "SHOW")
    End Sub

    Private Sub SetPresetEnabled(enabled As Boolean)
        ' The preset belongs to a live station — lock it while the sim runs.
        For Each ctl As Object In New Object() {TxtStationId, TxtSecret, NumActivity, NumVoices, NumWpm,
                ChkNoise, ChkQrn, ChkQrm, ChkQsb, ChkFlutter, ChkLids,
                BtnNewSecret}
            ' The array holds TextBoxes, NumericUpDowns, check boxes and the new-secret button,
            ' all treated as Control for the Enabled switch.
            CType(ctl, Control).Enabled = enabled
        Next
    End Sub

    Private ReadOnly Property IsRunning As Boolean
        Get
            ' A controller that exists but is not yet attached counts as not running, which is the
            ' case between its creation and Attach in BtnStart_Click.
            Return _controller IsNot Nothing AndAlso _controller.IsAttached
        End Get
    End Property

    ''' <summary>
    ''' Request entry for the programmatic "Test host" start: brings the
    ''' simulator up once the window is alive — the same effect as pressing
    ''' START in that moment.
    ''' </summary>
    Friend Sub BeginAutoStart()
        If Me.IsDisposed Then Return
        ' Before the window handle exists BeginInvoke cannot be used, so the request is re-issued
        ' from the Shown event, which then takes the BeginInvoke path.
        If Not Me.IsHandleCreated Then
            AddHandler Me.Shown, Sub() BeginAutoStart()
            Return
        End If
        ' Posting the click lets the current message finish first; BtnStart_Click's own guards
        ' then decide whether anything starts.
        Me.BeginInvoke(New Action(Sub() BtnStart_Click(Me, EventArgs.Empty)))
    End Sub

    ''' <summary>
    ''' Shuts the simulator down only when it is actually running.
    ''' </summary>
    Private Sub StopSimulator()
        If _controller Is Nothing Then Return
        StopSimulatorAsync()
    End Sub

    ''' <summary>
    ''' The controller reports status from another thread — marshal
    ''' onto the form thread for the readout.
    ''' </summary>
    Private Sub Controller_StatusChanged()
        ' The Try below covers the gap where the handle is destroyed between this check and
        ' BeginInvoke; a lost refresh is harmless because the timer redraws within a second.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        Try
            Me.BeginInvoke(New Action(Sub() UpdateStatus()))
        Catch
        End Try
    End Sub

    Private Sub SetStatus(text As String)
        LblStatus.Text = text
    End Sub

    Private Sub UpdateStatus()
        If Me.IsDisposed Then Return
        ' START stays disabled both while running and while a start is in progress; BtnStart_Click
        ' repeats the check for callers that bypass the button.
        BtnStart.Enabled = Not IsRunning AndAlso Not _starting
        BtnStop.Enabled = IsRunning
        If Not IsRunning Then
            ' While stopped and idle, the timer rewrites this text every second, so messages from
            ' copy or validation are replaced at the next tick.
            If Not _starting Then
                SetStatus("Stopped. START opens Remote Connect as the demo host with the Station-ID and secret above." & vbCrLf &
                          "Testers connect with those two values; the band starts when an operator is on the air.")
            End If
            Return
        End If

        ' While active the readout follows both sides: the host (Remote
        ' Connect) and the simulator's band player.
        Dim hostForm As FormRemoteConnect = FormRemoteConnect.ActiveInstance
        Dim lines As New List(Of String)
        ' The host window's title text serves as its status line in the readout.
        lines.Add(If(hostForm Is Nothing, "Remote Connect closed.", hostForm.Text))
        With _controller
            ' An empty operator callsign is the condition for the no-operator line; otherwise
            ' engine state, contest, session, QSO count and VFO are shown.
            If .OperatorCallsign.Length > 0 Then
                lines.Add($"Operator {.OperatorCallsign}: {If(.EngineRunning, "band running", "waiting for the engine")} — " &
                          $"{.ActiveContestName}, session {.SessionCount}, {.QsoCount} QSOs, VFO {ClassArenaVfo.Format(.FrequencyHz)}")
            Else
                lines.Add($"No operator connected — VFO {ClassArenaVfo.Format(.FrequencyHz)}")
            End If
            lines.Add($"Audio {If(.AudioRunning, $"streaming ({.AudioFramesSent} frames)", "idle")} · " &
                      $"scope {If(.ScopeStreaming, "streaming", "off")}")
            ' The RTT suffix is added only when LastRttMs is above zero.
            lines.Add($"Keying {.SessionWpm} WPM — {.EdgesReceived} edges from the operator, {.TextsKeyed} texts ({.EdgesKeyed} edges) keyed" &
                      If(.LastRttMs > 0, $", RTT {.LastRttMs} ms", ""))
            lines.Add($"Spots {.SpotsOnCluster} on the cluster, {.SpotSnapshotsSent} snapshots sent")
            If .LastLine.Length > 0 Then lines.Add(.LastLine)
        End With
        SetStatus(String.Join(vbCrLf, lines))
    End Sub

    Private Sub BtnShowSecret_Click(sender As Object, e As EventArgs) Handles BtnShowSecret.Click
        ShowSecret(Not _secretShown)
    End Sub

    Private Sub BtnNewSecret_Click(sender As Object, e As EventArgs) Handles BtnNewSecret.Click
        ' The button is also disabled while running; this guard covers the click anyway.
        If IsRunning Then Return
        _settings.Secret = New ClassRemoteAudioChannelHelper().GenerateSecret(16)
        TxtSecret.Text = _settings.Secret
        ClassSimHostSettingsStore.Save(_settings)
        ' A new secret is shown unmasked so it can be read or copied straight away.
        ShowSecret(True)
    End Sub

    Private Sub BtnCopy_Click(sender As Object, e As EventArgs) Handles BtnCopy.Click
        Try
            ' Copying first syncs and sanitizes the controls, so the clipboard carries the same ID
            ' and secret that START would use.
            ControlsToSettings()
            Clipboard.SetText($"Station-ID: {_settings.StationId}{vbCrLf}Secret: {_settings.Secret}")
            SetStatus("Station-ID and secret copied to the clipboard.")
        Catch ex As Exception
            SetStatus("Copy failed: " & ex.Message)
        End Try
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Turns Remote Connect into the demo host and lets the simulator run
    ''' behind it.
    ''' </summary>
    Private Async Sub BtnStart_Click(sender As Object, e As EventArgs) Handles BtnStart.Click
        ' The early Returns below still pass through Finally, so _starting is reset on every exit
        ' path.
        If IsRunning OrElse _starting Then Return
        _starting = True
        Try
            ControlsToSettings()
            ' The check runs on the sanitized ID, so an entry of one usable character, or one
            ' reduced to a single character by sanitizing, is refused.
            If _settings.StationId.Length < 2 Then
                SetStatus("Enter a Station-ID (callsign characters) first.")
                Return
            End If
            ' An empty secret is generated on the spot, while a typed one of 1 to 7 characters,
            ' such as "abc" with length 3, is rejected and the text box gets focus.
            If _settings.Secret.Length = 0 Then
                _settings.Secret = New ClassRemoteAudioChannelHelper().GenerateSecret(16)
                TxtSecret.Text = _settings.Secret
                ShowSecret(True)
            ElseIf _settings.Secret.Length < 8 Then
                SetStatus("The secret needs at least 8 characters.")
                TxtSecret.Focus()
                Return
            End If
            ' Saved before Remote Connect is opened, so the persisted preset matches what the
            ' running host uses.
            ClassSimHostSettingsStore.Save(_settings)

            ' STOP hides Remote Connect again if the simulator brought it up —
            ' a window the user opened himself is left alone.
            If FormRemoteConnect.ActiveInstance Is Nothing Then
                FormRemoteConnect.OpenedForHostSimulator = True
            End If
            ' ActiveInstance is read again afterwards because EnsureInstanceAvailable may have
            ' created the instance.
            FormRemoteConnect.EnsureInstanceAvailable()
            Dim hostForm As FormRemoteConnect = FormRemoteConnect.ActiveInstance
            If hostForm Is Nothing Then
                SetStatus("Remote Connect could not be opened.")
                Return
            End If

            ' Give a host that never connected the chance to load its own
            ' station settings first.
            Dim waited As Integer = 0
            ' Polls every 50 ms for at most 10000 ms, that is 200 checks; after the limit the
            ' start continues and CanAttachHostSimulator decides.
            While Not hostForm.IsSettingsLoadComplete AndAlso waited < 10000
                Await Task.Delay(50)
                waited += 50
            End While
            ' The form may have been closed during the awaited wait, and nothing further may touch
            ' its controls.
            If Me.IsDisposed Then Return

            Dim blocker As String = ""
            ' CanAttachHostSimulator returns its reason through the ByRef blocker text, which
            ' becomes the status line.
            If Not hostForm.CanAttachHostSimulator(blocker) Then
                SetStatus(blocker)
                Return
            End If

            _controller = New ClassSimHostController(_settings)
            ' The handler is subscribed before Attach so status changes raised during attachment
            ' already reach the readout.
            AddHandler _controller.StatusChanged, AddressOf Controller_StatusChanged
            _controller.Attach(hostForm)
            ' The preset is locked before the host connects, so the values cannot change under a
            ' live station.
            SetPresetEnabled(False)
            Await hostForm.SimulatorConnectAsync()
            UpdateStatus()
        Catch ex As Exception
            SetStatus("Start failed: " & ex.Message)
            ' Cleans up a controller created before the failure; StopSimulator returns at once if
            ' none exists.
            StopSimulator()
        Finally
            _starting = False
        End Try
    End Sub

    Private Async Sub BtnStop_Click(sender As Object, e As EventArgs) Handles BtnStop.Click
        Await StopSimulatorAsync()
        UpdateStatus()
    End Sub

    ''' <summary>
    ''' Shuts the simulator down and relieves Remote Connect of its host
    ''' role — returning to its own machine is therefore part of shutdown.
    ''' </summary>
    Private Async Function StopSimulatorAsync() As Task
        ' The field is cleared before any await, so a second stop returns at the Nothing check and
        ' IsRunning turns false at once.
        Dim controller As ClassSimHostController = _controller
        _controller = Nothing
        If controller Is Nothing Then Return
        ' No status posts arrive from this controller once it is unhooked, even while shutdown is
        ' still waiting.
        RemoveHandler controller.StatusChanged, AddressOf Controller_StatusChanged

        Dim hostForm As FormRemoteConnect = FormRemoteConnect.ActiveInstance
        Try
            ' Return to our own machine first and let the reconfiguration
            ' run its course before the controller lets go.
            If hostForm IsNot Nothing Then hostForm.SimulatorDisconnect()
            Dim waited As Integer = 0
            ' Polls every 100 ms for at most 6000 ms, 60 checks, until signaling is down or the
            ' host form is gone.
            While hostForm IsNot Nothing AndAlso Not hostForm.IsDisposed AndAlso hostForm.IsSignalingUp AndAlso waited < 6000
                Await Task.Delay(100)
                waited += 100
            End While
        Catch
        End Try

        ' Dispose has its own Try so the preset is unlocked even if disposal throws.
        Try
            controller.Dispose()
        Catch
        End Try
        SetPresetEnabled(True)
    End Function

End Class
End Namespace
