Namespace CW1
Public Class FormRemoteConnectUrlSwitcher
    Inherits ClassRemoteControlV2FormBase

    Public Event DebugMessageRaised(message As String)
    Private ReadOnly _slotNr As Integer
    Private ReadOnly _session As IAuxDevCommandSink

    Public Sub New(slotNr As Integer, session As IAuxDevCommandSink)
        InitializeComponent()
        ' In the designer the fields stay unset: slot 0, no session.
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If
        InitializeV2Shell()
        _slotNr = slotNr
        _session = session
        Text = "URL Switcher"
        ' Buttons appear only once a config arrives — hide them until then.
        For Each b As ClassRemoteControlV2RigButton In {btnSwitch1, btnSwitch2, btnSwitch3, btnSwitch4, btnSwitch5, btnSwitch6, btnSwitch7, btnSwitch8, btnSwitch9, btnSwitch10}
            b.Visible = False
        Next
        lblStatus.Text = ""
        ClassWindowStateManager.RestoreWindowState(Me, WindowStateKey(), False)
    End Sub

    Private Function WindowStateKey() As String
        ' Host sessions get a "HOST_" prefix, so host slot 3 ("HOST_3") and plain slot 3 ("3")
        ' remember separate window positions.
        Return If(TypeOf _session Is ClassAuxDevHostCommandSink, "HOST_", "") & _slotNr.ToString()
    End Function

    Private _model As AuxSwitchModel = Nothing
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ''' <summary>
    ''' This constructor leaves the session unset, so button presses are dropped.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            InitializeV2Shell()
        End If
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "SWITCHES"
        }
        Controls.Add(_chromeBar)
        ' The chrome bar is added last, so it must be raised above the card and status label it
        ' overlaps.
        _chromeBar.BringToFront()
        _chromeBar.StatusText = Text
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' TextChanged fires during InitializeComponent, before the chrome bar exists.
        If _chromeBar IsNot Nothing Then
            Dim t = If(Text, "").Trim()
            _chromeBar.BrandText = If(t.Length = 0, "SWITCHES", t.ToUpperInvariant())
        End If
    End Sub

    ''' <summary>
    ''' Feed a SWITCH_{slot}:... payload from the server.
    ''' </summary>
    Public Sub UpdateFromPayload(payload As String)
        If String.IsNullOrWhiteSpace(payload) Then Return
        Dim statusPrefix As String = $"SWITCH_{_slotNr}:STATUS:"
        Dim resultPrefix As String = $"SWITCH_{_slotNr}:RESULT:"

        ' Only payloads for this slot are handled, matched case-insensitively; anything else is
        ' ignored.
        If payload.StartsWith(statusPrefix, StringComparison.OrdinalIgnoreCase) Then
            _model = ClassAuxDevicePayload.ParseSwitch(payload)
            ApplyLabels()
        ElseIf payload.StartsWith(resultPrefix, StringComparison.OrdinalIgnoreCase) Then
            Dim rv = ClassAuxDevicePayload.ParseSwitchResult(payload)
            ShowResult(rv.Item1, rv.Item2)
        End If
    End Sub

    Private Sub ApplyLabels()
        If _model Is Nothing Then Return
        If Not String.IsNullOrWhiteSpace(_model.DeviceName) Then
            Text = _model.DeviceName
        End If
        ' Show/hide + retext buttons based on label presence, and compact the card
        ' so empty slots don't sit as ghost gaps above Status.
        Dim buttons = {btnSwitch1, btnSwitch2, btnSwitch3, btnSwitch4, btnSwitch5, btnSwitch6, btnSwitch7, btnSwitch8, btnSwitch9, btnSwitch10}
        Dim labels = {_model.Label1, _model.Label2, _model.Label3, _model.Label4, _model.Label5,
                       _model.Label6, _model.Label7, _model.Label8, _model.Label9, _model.Label10}
        Dim visibleCount As Integer = 0
        For i As Integer = 0 To 9
            Dim btn = buttons(i)
            ' A missing label counts as empty and hides its button.
            Dim labelText = If(labels(i), "")
            If String.IsNullOrWhiteSpace(labelText) Then
                btn.Visible = False
            Else
                btn.Caption = labelText
                ' Visible buttons are packed from the top in 48 px steps (36 px height plus the 6
                ' px top and bottom margins), so hidden slots leave no gaps.
                btn.Top = 18 + visibleCount * 48
                btn.Visible = True
                ApplyButtonState(btn, i + 1)
                visibleCount += 1
            End If
        Next

        ' When every button is hidden, CardPanel's AutoSize looks at the bounds
        ' of visible children only — empty card shrinks to just its padding.
        ' Compute the card height ourselves so the form never collapses to an
        ' empty strip just under the chrome.
        Const pad As Integer = 18
        Dim cardHeight As Integer
        If visibleCount > 0 Then
            ' For example, 3 visible buttons give 18 + 48 * 2 + 36 + 18 = 168 px.
            cardHeight = pad + (48 * (visibleCount - 1)) + 36 + pad
        Else
            ' No visible buttons — reserve enough room for at least one button
            ' height (36 px) plus a text line for status feedback.
            cardHeight = 60
        End If

        ' Clear both limits first: the form is locked to its last size, so the new ClientSize
        ' below would be clamped to the old height.
        MinimumSize = Size.Empty
        MaximumSize = Size.Empty
        cardButtons.Height = cardHeight
        lblStatus.Top = cardButtons.Bottom + 6
        ClientSize = New Size(ClientSize.Width, lblStatus.Bottom + 8)
        ' Lock min and max to the new size so the window cannot be resized by hand; it only
        ' changes when a new status arrives.
        MinimumSize = Size
        MaximumSize = Size
    End Sub

    ''' <summary>
    ''' Use IsActive for the latched state; the LED is shown only when the
    ''' status carries button states.
    ''' </summary>
    Private Sub ApplyButtonState(btn As ClassRemoteControlV2RigButton, buttonNr As Integer)
        Dim hasStatus As Boolean = Not String.IsNullOrEmpty(_model?.States)
        btn.ShowActiveLed = hasStatus
        btn.LedColor = ClassRemoteControlV2Theme.LedGreenOn
        ' An unknown state shows the button as inactive.
        btn.IsActive = _model.GetButtonState(buttonNr).GetValueOrDefault()
    End Sub

    Private Sub ShowResult(buttonNr As Integer, status As String)
        Dim trimmed As String = (If(status, "")).Trim()
        ' Prefix with the button number so a string of presses clearly advances
        ' the status line even when the underlying status text matches.
        If buttonNr >= 1 AndAlso buttonNr <= 10 Then
            lblStatus.Text = $"Btn {buttonNr}: {trimmed}"
        Else
            lblStatus.Text = trimmed
        End If
        lblStatus.ForeColor = If(IsOkStatus(trimmed),
                                  ClassRemoteControlV2Theme.LedGreenOn,
                                  ClassRemoteControlV2Theme.LedRedOn)
        RaiseEvent DebugMessageRaised($"UrlSwitcher slot {_slotNr}: BTN_{buttonNr} result: {trimmed}")
        ' Restart the 3 s fade so back-to-back presses keep feedback visible
        ' while the user is actively pressing.
        tmrStatusFade.Stop()
        tmrStatusFade.Start()
    End Sub

    Private Shared Function IsOkStatus(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        ' Only "OK" (any case, after trimming) turns green; every other text, including empty,
        ' turns red.
        Return String.Equals(text, "OK", StringComparison.OrdinalIgnoreCase)
    End Function

    ' ── Button events ─────────────────────────────────────────

    Private Sub btnSwitch1_Click(sender As Object, e As EventArgs) Handles btnSwitch1.Click
        SendButtonClick(1, btnSwitch1.Caption)
    End Sub

    Private Sub btnSwitch2_Click(sender As Object, e As EventArgs) Handles btnSwitch2.Click
        SendButtonClick(2, btnSwitch2.Caption)
    End Sub

    Private Sub btnSwitch3_Click(sender As Object, e As EventArgs) Handles btnSwitch3.Click
        SendButtonClick(3, btnSwitch3.Caption)
    End Sub

    Private Sub btnSwitch4_Click(sender As Object, e As EventArgs) Handles btnSwitch4.Click
        SendButtonClick(4, btnSwitch4.Caption)
    End Sub

    Private Sub btnSwitch5_Click(sender As Object, e As EventArgs) Handles btnSwitch5.Click
        SendButtonClick(5, btnSwitch5.Caption)
    End Sub

    Private Sub btnSwitch6_Click(sender As Object, e As EventArgs) Handles btnSwitch6.Click
        SendButtonClick(6, btnSwitch6.Caption)
    End Sub

    Private Sub btnSwitch7_Click(sender As Object, e As EventArgs) Handles btnSwitch7.Click
        SendButtonClick(7, btnSwitch7.Caption)
    End Sub

    Private Sub btnSwitch8_Click(sender As Object, e As EventArgs) Handles btnSwitch8.Click
        SendButtonClick(8, btnSwitch8.Caption)
    End Sub

    Private Sub btnSwitch9_Click(sender As Object, e As EventArgs) Handles btnSwitch9.Click
        SendButtonClick(9, btnSwitch9.Caption)
    End Sub

    Private Sub btnSwitch10_Click(sender As Object, e As EventArgs) Handles btnSwitch10.Click
        SendButtonClick(10, btnSwitch10.Caption)
    End Sub

    Private Sub tmrStatusFade_Tick(sender As Object, e As EventArgs) Handles tmrStatusFade.Tick
        ' Stopping here makes the timer one-shot, so each start clears the line once.
        tmrStatusFade.Stop()
        lblStatus.Text = ""
    End Sub

    Private Sub FormRemoteConnectUrlSwitcher_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Saved under the same key used for the restore in the constructor.
        ClassWindowStateManager.SaveWindowState(Me, WindowStateKey())
    End Sub

    ''' <summary>
    ''' Async Sub cannot be awaited by the click handlers, so every failure is caught here.
    ''' </summary>
    Private Async Sub SendButtonClick(buttonNr As Integer, label As String)
        ' Without a session, user clicks are dropped.
        If _session Is Nothing Then Return
        Try
            RaiseEvent DebugMessageRaised($"UrlSwitcher slot {_slotNr}: send BTN_{buttonNr} ('{label}')")
            lblStatus.ForeColor = ClassRemoteControlV2Theme.EngravedLight
            lblStatus.Text = $"Btn {buttonNr}: sending…"
            ' Stop any pending fade so "sending…" stays until a result arrives.
            tmrStatusFade.Stop()
            Await _session.SendAuxDevAsync($"SWITCH_{_slotNr}:CMD:BTN_{buttonNr}")
        Catch ex As Exception
            ' A failed send is reported as a debug message and shown in red on the status line,
            ' which then fades like a result.
            RaiseEvent DebugMessageRaised($"UrlSwitcher slot {_slotNr}: send BTN_{buttonNr} failed: {ex.Message}")
            ShowResult(buttonNr, "send failed")
        End Try
    End Sub

End Class
End Namespace
