' A window for one shutdown slot that sends shutdown and abort commands through an aux-device
' command sink and shows the countdown the remote side reports. Commands go out as
' "SHUTDOWN_<slot>:CMD:..." strings. Replies come back through UpdateFromPayload: a STATUS payload
' replaces the model and switches between the pending and idle layouts, and a RESULT payload
' becomes a status message. While pending, a local timer counts the reported seconds down until
' the next STATUS arrives, and a second timer clears the status line once no countdown is shown.
' The client height is refitted to whatever is visible, and window state is saved and restored
' under a key built from the slot and the sink type.
Namespace CW1
Public Class FormRemoteConnectShutdown
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Only appears in the countdown text; nothing waits on it.
    ''' </summary>
    Private Const PowerOffGraceSeconds As Integer = 10

    Private ReadOnly _slotNr As Integer
    Private ReadOnly _session As IAuxDevCommandSink
    ''' <summary>
    ''' Last parsed STATUS; Nothing means idle, and the countdown tick falls back to idle when it is
    ''' Nothing or not pending.
    ''' </summary>
    Private _model As AuxShutdownModel = Nothing
    ''' <summary>
    ''' Seconds left in the abort window, reseeded from each STATUS and lowered by one per tick,
    ''' never below zero.
    ''' </summary>
    Private _remaining As Integer = 0

    Private _chromeBar As ClassRemoteControlV2ChromeBar
    ''' <summary>
    ''' True while the countdown label is part of the layout; it sets the card height and stops the
    ''' fade tick from clearing the status line.
    ''' </summary>
    Private _countdownShown As Boolean = False

    Public Event DebugMessageRaised(message As String)

    Public Sub New(slotNr As Integer, session As IAuxDevCommandSink)
        InitializeComponent()

        ' In the designer only the InitializeComponent controls exist, and fields and window state
        ' stay unset.
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If

        InitializeV2Shell()

        _slotNr = slotNr
        _session = session

        Text = "Shutdown Host PC"
        ApplyIdleState()
        lblStatus.Text = ""
        ' Must come after _session and _slotNr are set, because the key is built from both.
        ClassWindowStateManager.RestoreWindowState(Me, WindowStateKey(), False)
    End Sub

    ''' <summary>
    ''' Leaves _session as Nothing, so both button handlers return without sending.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If
        InitializeV2Shell()
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right,
            .BrandText = "SHUTDOWN"
        }
        Me.Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' Skips updates before InitializeV2Shell has created the bar; for example, Text " pc-01 "
        ' shows "PC-01", and blank text shows "SHUTDOWN".
        If _chromeBar IsNot Nothing Then
            Dim t As String = (If(Text, "")).Trim()
            _chromeBar.BrandText = If(t.Length = 0, "SHUTDOWN", t.ToUpperInvariant())
        End If
    End Sub

    Private Function WindowStateKey() As String
        ' For slot 3 this gives "HOST_SD_3" for a host sink and "SD_3" otherwise, so the two kinds
        ' keep separate saved positions.
        Dim prefix As String = If(TypeOf _session Is ClassAuxDevHostCommandSink,
            "HOST_SD_", "SD_")
        Return prefix & _slotNr.ToString()
    End Function

    Public Sub UpdateFromPayload(payload As String)
        If String.IsNullOrWhiteSpace(payload) Then Return

        ' The slot number in the prefix filters out other slots: for slot 2, "SHUTDOWN_12:..."
        ' does not match "SHUTDOWN_2:". Any other payload is ignored.
        Dim statusPrefix As String = $"SHUTDOWN_{_slotNr}:STATUS:"
        Dim resultPrefix As String = $"SHUTDOWN_{_slotNr}:RESULT:"
        If payload.StartsWith(statusPrefix, StringComparison.OrdinalIgnoreCase) Then
            _model = ClassAuxDevicePayload.ParseShutdown(payload)
            ApplyState()
        ElseIf payload.StartsWith(resultPrefix, StringComparison.OrdinalIgnoreCase) Then
            ShowResult(ClassAuxDevicePayload.ParseShutdownResult(payload))
        End If
    End Sub

    Private Sub ApplyState()
        If _model Is Nothing Then
            ApplyIdleState()
            Return
        End If

        If Not String.IsNullOrWhiteSpace(_model.DeviceName) Then
            Text = _model.DeviceName
        End If

        If _model.Pending Then
            ' Each STATUS resyncs the local count to the remote value, clamping negatives to 0;
            ' the timer is started only if stopped, so its tick rhythm is not reset.
            _remaining = Math.Max(0, _model.RemainingSeconds)
            btnShutdown.Visible = False
            btnAbort.Visible = True
            lblCountdown.Visible = True
            _countdownShown = True
            UpdateCountdownLabel()
            If Not tmrCountdown.Enabled Then tmrCountdown.Start()
            UpdateAutoHeight()
        Else
            ApplyIdleState()
        End If
    End Sub

    Private Sub ApplyIdleState()
        ' Captured before clearing, so a message left from the pending phase starts fading only
        ' when the countdown is actually being left.
        Dim wasShowingCountdown As Boolean = _countdownShown

        tmrCountdown.Stop()
        _remaining = 0
        btnAbort.Visible = False
        lblCountdown.Visible = False
        lblCountdown.Text = ""
        btnShutdown.Visible = True
        _countdownShown = False
        If wasShowingCountdown AndAlso lblStatus.Text.Length > 0 Then
            tmrStatusFade.Stop()
            tmrStatusFade.Start()
        End If
        UpdateAutoHeight()
    End Sub

    Private Sub UpdateAutoHeight()
        ' Designer offsets serve as spacing. For example, with a button top of 12, a card left of
        ' 20 and a layout bottom of 60, the card height is 72, the status sits 10 below the card,
        ' and the form ends 20 below the last visible element.
        Dim pad As Integer = btnShutdown.Top
        Dim centerH As Integer = cardShutdown.Left

        Dim cardBottom As Integer
        If _countdownShown Then
            cardBottom = lblCountdown.Bottom
        Else
            cardBottom = btnShutdown.Bottom
        End If

        cardShutdown.Height = cardBottom + pad

        Dim showStatus As Boolean = (lblStatus.Text.Length > 0)
        lblStatus.Visible = showStatus
        lblStatus.Top = cardShutdown.Bottom + centerH \ 2
        Dim formHeight As Integer = (If(showStatus, lblStatus.Bottom, cardShutdown.Bottom)) + centerH
        If ClientSize.Height <> formHeight Then
            ClientSize = New Size(ClientSize.Width, formHeight)
        End If
    End Sub

    Private Sub lblStatus_TextChanged(sender As Object, e As EventArgs) Handles lblStatus.TextChanged
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        UpdateAutoHeight()
    End Sub

    Private Sub UpdateCountdownLabel()
        lblCountdown.ForeColor = ClassRemoteControlV2Theme.LedRedOn
        lblCountdown.Text = $"Abort window: {_remaining} s{Environment.NewLine}(PC powers off ~{PowerOffGraceSeconds} s after it ends)"
    End Sub

    Private Sub tmrCountdown_Tick(sender As Object, e As EventArgs) Handles tmrCountdown.Tick
        ' The count stops at 0 and stays there until a STATUS with Pending false ends the
        ' countdown.
        If _model Is Nothing OrElse Not _model.Pending Then
            ApplyIdleState()
            Return
        End If
        If _remaining > 0 Then _remaining -= 1
        UpdateCountdownLabel()
    End Sub

    Private Sub ShowResult(message As String)
        Dim flat As String = (If(message, "")).Trim()
        If flat.Length = 0 Then Return
        lblStatus.Text = flat
        ' Red for text that starts with ERROR or contains "failed", which covers the send-failure
        ' messages below.
        lblStatus.ForeColor = If(flat.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) OrElse flat.IndexOf("failed", StringComparison.OrdinalIgnoreCase) >= 0,
                                 ClassRemoteControlV2Theme.LedRedOn,
                                 ClassRemoteControlV2Theme.EngravedLight)
        RaiseEvent DebugMessageRaised($"Shutdown slot {_slotNr}: {flat}")
        tmrStatusFade.Stop()
        tmrStatusFade.Start()
    End Sub

    Private Sub tmrStatusFade_Tick(sender As Object, e As EventArgs) Handles tmrStatusFade.Tick
        tmrStatusFade.Stop()
        ' While a countdown is shown the message is kept, and ApplyIdleState restarts the fade
        ' when the countdown ends.
        If Not _countdownShown Then lblStatus.Text = ""
    End Sub

    Private Sub FormRemoteConnectShutdown_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ClassWindowStateManager.SaveWindowState(Me, WindowStateKey())
    End Sub

    ''' <summary>
    ''' Send errors are caught here and shown as a status message. Stopping the fade keeps
    ''' "Requesting shutdown…" visible until a RESULT or failure restarts it.
    ''' </summary>
    Private Async Sub btnShutdown_Click(sender As Object, e As EventArgs) Handles btnShutdown.Click
        If _session Is Nothing Then Return
        Try
            RaiseEvent DebugMessageRaised($"Shutdown slot {_slotNr}: send SHUTDOWN")
            lblStatus.ForeColor = ClassRemoteControlV2Theme.EngravedLight
            lblStatus.Text = "Requesting shutdown…"
            tmrStatusFade.Stop()
            Await _session.SendAuxDevAsync($"SHUTDOWN_{_slotNr}:CMD:SHUTDOWN")
        Catch ex As Exception
            ShowResult($"send SHUTDOWN failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' The layout leaves the countdown only when a later STATUS reports the slot as not pending,
    ''' not when this send completes.
    ''' </summary>
    Private Async Sub btnAbort_Click(sender As Object, e As EventArgs) Handles btnAbort.Click
        If _session Is Nothing Then Return
        Try
            RaiseEvent DebugMessageRaised($"Shutdown slot {_slotNr}: send ABORT")
            lblStatus.ForeColor = ClassRemoteControlV2Theme.EngravedLight
            lblStatus.Text = "Aborting…"
            tmrStatusFade.Stop()
            Await _session.SendAuxDevAsync($"SHUTDOWN_{_slotNr}:CMD:ABORT")
        Catch ex As Exception
            ShowResult($"send ABORT failed: {ex.Message}")
        End Try
    End Sub
End Class
End Namespace
