Imports System.Globalization

Namespace CW1
''' <summary>
''' The rotator window of one ROTATOR_ slot: a compass rose with the bearing the host reports,
''' hold-to-turn buttons either side of the bearing readout, a bearing box with GO and STOP, and
''' a status line. A held turn button sends TURN=CW or TURN=CCW, a keep-alive TURN=HOLD every
''' second, and TURN=STOP once on release; the glow of the buttons and the movement LED follow
''' only what the host reports. The compact view keeps the rose, the bearing and a small STOP.
''' </summary>
Public Class FormRemoteConnectRotator
    Inherits ClassRemoteControlV2FormBase

    Private Const TitleHeight As Integer = 40
    Private Const Margin As Integer = 16
    Private Const Gap As Integer = 6
    Private Shared ReadOnly FullSize As New Size(272, 432)
    Private Shared ReadOnly CompactSize As New Size(200, 230)

    Private ReadOnly _slotNr As Integer
    Private ReadOnly _session As IAuxDevCommandSink
    Private _chromeBar As ClassRemoteControlV2ChromeBar
    Private ReadOnly _compass As New ClassRotatorCompassControl()
    Private ReadOnly _movingLed As New ClassRemoteControlV2Led()
    Private ReadOnly _turnCcwButton As New ClassRemoteControlV2RigButton() With {.Caption = "↺", .CaptionFontSize = 18.0F}
    Private ReadOnly _bearingDisplay As New ClassRemoteControlV2SegmentDisplay() With {.DisplayText = "---"}
    Private ReadOnly _turnCwButton As New ClassRemoteControlV2RigButton() With {.Caption = "↻", .CaptionFontSize = 18.0F}
    Private ReadOnly _gotoCaption As New Label() With {.Text = "GO TO", .AutoSize = False}
    Private ReadOnly _statusLabel As New Label() With {.AutoSize = False, .TextAlign = ContentAlignment.TopRight}
    Private ReadOnly _targetInput As New TextBox()
    Private ReadOnly _goButton As New ClassRemoteControlV2RigButton() With {.Caption = "GO"}
    Private ReadOnly _stopButton As New ClassRemoteControlV2RigButton() With {.Caption = "STOP"}
    Private ReadOnly _compactBearingLabel As New Label() With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleCenter, .Text = "---°"}
    Private ReadOnly _compactStopButton As New ClassRemoteControlV2RigButton() With {.Caption = "STOP"}
    Private ReadOnly _turnKeepAliveTimer As New Timer() With {.Interval = 1000}
    Private ReadOnly _fullOnlyControls As New List(Of Control)

    Private _model As AuxRotatorModel
    ''' <summary>The turn button held down, Nothing when none is.</summary>
    Private _heldButton As ClassRemoteControlV2RigButton
    ''' <summary>The host has reported the held turn, so a report without it means it ended.</summary>
    Private _hostTurnSeen As Boolean
    ''' <summary>The host ended the held turn (end stop or timeout): no more keep-alives.</summary>
    Private _hostEndedHold As Boolean
    Private _compact As Boolean

    Public Sub New(slotNr As Integer, session As IAuxDevCommandSink)
        _slotNr = slotNr
        _session = session
        SuspendLayout()
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = False
        BackColor = ClassRemoteControlV2Theme.PanelBase
        DoubleBuffered = True
        Text = "Rotator"
        ClientSize = FullSize
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, TitleHeight),
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right,
            .BrandText = "ROTATOR"
        }
        Dim smallFont As New Font("Segoe UI", 11.0F, FontStyle.Regular, GraphicsUnit.Pixel)
        _gotoCaption.Font = smallFont
        _statusLabel.Font = New Font("Segoe UI", 10.5F, FontStyle.Regular, GraphicsUnit.Pixel)
        _gotoCaption.ForeColor = ClassRemoteControlV2Theme.EngravedDim
        _statusLabel.ForeColor = ClassRemoteControlV2Theme.LedAmberOn
        _compactBearingLabel.Font = New Font("Segoe UI", 20.0F, FontStyle.Bold, GraphicsUnit.Pixel)
        _compactBearingLabel.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        _targetInput.Font = New Font("Segoe UI", 14.0F, FontStyle.Regular, GraphicsUnit.Pixel)
        _stopButton.FaceColor = ClassRemoteControlV2Theme.LedRedOff
        _compactStopButton.FaceColor = ClassRemoteControlV2Theme.LedRedOff
        _movingLed.OnColor = ClassRemoteControlV2Theme.LedGreenOn
        _movingLed.OffColor = ClassRemoteControlV2Theme.LedGreenOff
        _fullOnlyControls.AddRange(New Control() {_movingLed, _turnCcwButton, _bearingDisplay, _turnCwButton,
                                                  _gotoCaption, _statusLabel, _targetInput, _goButton, _stopButton})
        Controls.Add(_chromeBar)
        Controls.Add(_compass)
        Controls.AddRange(_fullOnlyControls.ToArray())
        Controls.Add(_compactBearingLabel)
        Controls.Add(_compactStopButton)
        AddHandler _turnCcwButton.MouseDown, AddressOf TurnButton_MouseDown
        AddHandler _turnCwButton.MouseDown, AddressOf TurnButton_MouseDown
        For Each b In {_turnCcwButton, _turnCwButton}
            AddHandler b.MouseUp, AddressOf TurnButton_Released
            AddHandler b.MouseCaptureChanged, AddressOf TurnButton_Released
            AddHandler b.MouseLeave, AddressOf TurnButton_Released
        Next
        AddHandler _turnKeepAliveTimer.Tick, AddressOf TurnKeepAliveTimer_Tick
        AddHandler _goButton.Click, Sub() ParseAndSendTargetFromTextBox()
        AddHandler _targetInput.KeyDown, AddressOf TargetInput_KeyDown
        AddHandler _stopButton.Click, AddressOf StopButton_Click
        AddHandler _compactStopButton.Click, AddressOf StopButton_Click
        AddHandler _compass.DoubleClick, Sub() SetCompactMode(Not _compact, True)
        AddHandler _compactBearingLabel.DoubleClick, Sub() SetCompactMode(Not _compact, True)
        UpdateTurnButtons()
        SetCompactMode(ClassRotatorViewSettingsStore.LoadCompact(WindowStateKey()), False)
        ResumeLayout(False)
        ClassWindowStateManager.RestoreWindowState(Me, WindowStateKey(), False)
    End Sub

    Private Function WindowStateKey() As String
        Return If(TypeOf _session Is ClassAuxDevHostCommandSink, "HOST_ROT_", "ROT_") & _slotNr.ToString()
    End Function

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        If _chromeBar IsNot Nothing Then
            Dim t As String = If(Text, "").Trim()
            _chromeBar.BrandText = If(t.Length = 0, "ROTATOR", t.ToUpperInvariant())
        End If
    End Sub

    ''' <summary>The status text of an end stop in the given sense (CW or CCW).</summary>
    Public Shared Function EndStopText(direction As String) As String
        Return $"End stop reached ({If(direction = "CCW", "counterclockwise", "clockwise")})."
    End Function

#Region "Layout"

    ''' <summary>Full view: rose, LED, ↺ readout ↻, then the GO TO row; compact view: rose,
    ''' bearing and a small STOP.</summary>
    Private Sub SetCompactMode(compact As Boolean, save As Boolean)
        _compact = compact
        For Each c In _fullOnlyControls
            c.Visible = Not compact
        Next
        _compactBearingLabel.Visible = compact
        _compactStopButton.Visible = compact
        MinimumSize = Size.Empty
        MaximumSize = Size.Empty
        If compact Then
            ClientSize = CompactSize
            _compass.Bounds = New Rectangle(30, TitleHeight + 6, 140, 140)
            _compactBearingLabel.Bounds = New Rectangle(_compass.Left + _compass.Width \ 2 - 40, _compass.Bottom + 6, 80, 28)
            _compactStopButton.Bounds = New Rectangle(_compactBearingLabel.Right + 6, _compactBearingLabel.Top, 44, 28)
        Else
            ClientSize = FullSize
            Dim width = FullSize.Width - 2 * Margin
            _compass.Bounds = New Rectangle(Margin, TitleHeight + 10, width, width)
            Dim rowTop = _compass.Bottom + 22
            _turnCcwButton.Bounds = New Rectangle(Margin, rowTop, 48, 44)
            _turnCwButton.Bounds = New Rectangle(_compass.Right - 48, rowTop, 48, 44)
            _bearingDisplay.Bounds = Rectangle.FromLTRB(_turnCcwButton.Right + Gap, rowTop, _turnCwButton.Left - Gap, rowTop + 44)
            _movingLed.Bounds = New Rectangle(_bearingDisplay.Left + _bearingDisplay.Width \ 2 - 5, _compass.Bottom + 6, 10, 10)
            Dim captionTop = _bearingDisplay.Bottom + 8
            _gotoCaption.Bounds = New Rectangle(Margin, captionTop, 34, 16)
            _statusLabel.Bounds = Rectangle.FromLTRB(_gotoCaption.Right + Gap, captionTop, _compass.Right, captionTop + 16)
            Dim goTop = captionTop + 18
            _targetInput.Bounds = New Rectangle(Margin, goTop, 70, 40)
            _goButton.Bounds = New Rectangle(_targetInput.Right + Gap, goTop, 72, 40)
            _stopButton.Bounds = Rectangle.FromLTRB(_goButton.Right + Gap, goTop, _compass.Right, goTop + 40)
        End If
        MinimumSize = Size
        MaximumSize = Size
        If save Then ClassRotatorViewSettingsStore.SaveCompact(WindowStateKey(), compact)
    End Sub

#End Region

#Region "Status from the host"

    ''' <summary>Feed a ROTATOR_{slot}:STATUS payload from the host.</summary>
    Public Sub UpdateFromPayload(payload As String)
        If String.IsNullOrWhiteSpace(payload) Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf UpdateFromPayload), payload)
            Return
        End If
        If Not payload.StartsWith($"ROTATOR_{_slotNr}:STATUS:", StringComparison.OrdinalIgnoreCase) Then Return
        Dim m = ClassAuxDevicePayload.ParseRotator(payload)
        If m Is Nothing Then Return
        _model = m
        If Not String.IsNullOrWhiteSpace(m.DeviceName) Then Text = m.DeviceName
        If m.HasAzimuth Then
            Dim shown = m.Azimuth.ToString("0.0", CultureInfo.InvariantCulture)
            _bearingDisplay.DisplayText = shown
            _compactBearingLabel.Text = $"{CInt(Math.Round(m.Azimuth)) Mod 360}°"
            _compass.Azimuth = m.Azimuth
        End If
        Dim held As String = HeldDirection()
        If held.Length > 0 AndAlso Not _hostEndedHold Then
            If m.TurnDirection = held Then
                _hostTurnSeen = True
            ElseIf m.LimitDirection = held Then
                EndHoldByHost(EndStopText(held))
            ElseIf _hostTurnSeen AndAlso m.TurnDirection = "" Then
                EndHoldByHost("The station stopped the turn.")
            End If
        ElseIf held.Length = 0 AndAlso m.LimitDirection.Length > 0 AndAlso m.TurnDirection = "" Then
            _statusLabel.Text = EndStopText(m.LimitDirection)
        End If
        _turnCwButton.IsActive = m.TurnDirection = "CW"
        _turnCcwButton.IsActive = m.TurnDirection = "CCW"
        _movingLed.IsOn = m.MoveDirection.Length > 0
        UpdateTurnButtons()
    End Sub

    Private Sub EndHoldByHost(text As String)
        _hostEndedHold = True
        _turnKeepAliveTimer.Stop()
        _statusLabel.Text = text
    End Sub

    ''' <summary>Turning needs a bearing from the host.</summary>
    Private Sub UpdateTurnButtons()
        Dim known = _model IsNot Nothing AndAlso _model.HasAzimuth
        _turnCcwButton.Enabled = known
        _turnCwButton.Enabled = known
    End Sub

#End Region

#Region "Turn buttons"

    Private Function HeldDirection() As String
        If _heldButton Is Nothing Then Return ""
        Return If(_heldButton Is _turnCwButton, "CW", "CCW")
    End Function

    Private Sub TurnButton_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse _heldButton IsNot Nothing Then Return
        _heldButton = CType(sender, ClassRemoteControlV2RigButton)
        _hostTurnSeen = False
        _hostEndedHold = False
        _statusLabel.Text = ""
        Send("TURN=" & HeldDirection())
        _turnKeepAliveTimer.Start()
    End Sub

    ''' <summary>Mouse up, a lost capture and the pointer leaving the button each end the press;
    ''' together they send one TURN=STOP.</summary>
    Private Sub TurnButton_Released(sender As Object, e As EventArgs)
        If _heldButton Is Nothing OrElse sender IsNot _heldButton Then Return
        _heldButton = Nothing
        _turnKeepAliveTimer.Stop()
        Send("TURN=STOP")
    End Sub

    Private Sub TurnKeepAliveTimer_Tick(sender As Object, e As EventArgs)
        If _heldButton Is Nothing OrElse _hostEndedHold Then
            _turnKeepAliveTimer.Stop()
            Return
        End If
        Send("TURN=HOLD")
    End Sub

#End Region

#Region "Bearing box, GO and STOP"

    Private Sub TargetInput_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        ParseAndSendTargetFromTextBox()
    End Sub

    Private Sub ParseAndSendTargetFromTextBox()
        Dim deg As Double
        Dim text = _targetInput.Text.Trim().Replace(","c, "."c).TrimEnd("°"c)
        If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, deg) OrElse deg < 0 OrElse deg > 360 Then
            _statusLabel.Text = "Enter a bearing from 0 to 360."
            Return
        End If
        SetTarget(deg)
    End Sub

    Private Sub SetTarget(deg As Double)
        _statusLabel.Text = ""
        _compass.TargetAzimuth = deg
        Send("STEER=" & deg.ToString("0.#", CultureInfo.InvariantCulture))
    End Sub

    Private Sub StopButton_Click(sender As Object, e As EventArgs)
        _compass.TargetAzimuth = Nothing
        Send("STOP")
    End Sub

    Private Async Sub Send(command As String)
        If _session Is Nothing Then Return
        Try
            Await _session.SendAuxDevAsync($"ROTATOR_{_slotNr}:CMD:{command}")
        Catch
        End Try
    End Sub

#End Region

    Private Sub FormRemoteConnectRotator_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If _heldButton IsNot Nothing Then TurnButton_Released(_heldButton, EventArgs.Empty)
        _turnKeepAliveTimer.Stop()
        ClassWindowStateManager.SaveWindowState(Me, WindowStateKey())
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then _turnKeepAliveTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
