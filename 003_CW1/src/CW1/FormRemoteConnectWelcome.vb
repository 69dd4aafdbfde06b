Imports System.ComponentModel
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace CW1
''' <summary>
''' Welcome dialog for a new operator in two steps: the callsign and the audio
''' devices first, then an invitation to connect to a demo station.
''' </summary>
Partial Public Class FormRemoteConnectWelcome
    Inherits ClassRemoteControlV2FormBase

    Private _chromeBar As ClassRemoteControlV2ChromeBar

    ' Test-tone player for the output device: kept so a re-press restarts the
    ' tone rather than stacking players.
    Private _testPlayer As WasapiOut

    ' True while a demo-station search is running; Esc does not close the
    ' dialog then.
    Private _searching As Boolean

    Public ReadOnly Property Callsign As String
        Get
            ' If() turns a null Text into "" before sanitizing.
            Return ClassRemoteAudioChannelHelper.SanitizeStationId(If(Me.TxtCallsign.Text, ""))
        End Get
    End Property

    Public ReadOnly Property SelectedOutput As ClassRemoteAudioDevice
        Get
            Return TryCast(Me.CmbOutput.SelectedItem, ClassRemoteAudioDevice)
        End Get
    End Property

    Public ReadOnly Property SelectedInput As ClassRemoteAudioDevice
        Get
            Return TryCast(Me.CmbInput.SelectedItem, ClassRemoteAudioDevice)
        End Get
    End Property

    ''' <summary>
    ''' The demo station id the search found, or "" when no connect was
    ''' requested.
    ''' </summary>
    Private _ChosenDemoStationId As String = ""
    Public ReadOnly Property ChosenDemoStationId As String
        Get
            Return _ChosenDemoStationId
        End Get
    End Property

    ''' <summary>
    ''' Raised once the operator clicks NEXT on the setup step.
    ''' </summary>
    Public Event SetupCommitted As EventHandler

    ''' <summary>
    ''' When set, the demo page's connect button runs a search for a free demo
    ''' station and closes the dialog with <see cref="ChosenDemoStationId"/> set
    ''' when one is found; when it returns "", the page explains that no demo is
    ''' available and invites a retry.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DemoStationFinder As Func(Of Task(Of String))

    Public Sub New(callsign As String, outputs As IEnumerable(Of ClassRemoteAudioDevice), selectedOutputId As String, inputs As IEnumerable(Of ClassRemoteAudioDevice), selectedInputId As String)
        InitializeComponent()
        ' No device enumeration or Windows audio calls run in the designer.
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Me.TxtCallsign.Text = If(callsign, "")
        ' The current Windows default device wins over the caller's saved id; the saved id is used
        ' only when Windows reports no default, and the first device is the fallback when neither
        ' matches.
        FillDevices(Me.CmbOutput, outputs, If(WindowsDefaultDeviceId(DataFlow.Render), selectedOutputId))
        FillDevices(Me.CmbInput, inputs, If(WindowsDefaultDeviceId(DataFlow.Capture), selectedInputId))
        Me.InitializeV2Shell()
        UpdateNextButton()
    End Sub

    ''' <summary>
    ''' Applies the Remote World V2 window shell: the chrome bar and the
    ''' control colours.
    ''' </summary>
    Private Sub InitializeV2Shell()
        Me._chromeBar = New ClassRemoteControlV2ChromeBar() With {
            .Location = New Point(0, 0),
            .Size = New Size(Me.ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "REMOTE  WORLD",
            .StatusText = Me.Text
        }
        Me.Controls.Add(Me._chromeBar)
        ' Keeps the bar above the card panel in z-order.
        Me._chromeBar.BringToFront()
        Me.Sizable = False
        Me.Maximizable = False
        Me.StyleControlsRecursive(Me)
    End Sub

    Private Sub StyleControlsRecursive(parent As Control)
        For Each child As Control In parent.Controls
            ' The first matching type wins; every control with children is still visited below.
            Select Case True
                Case TypeOf child Is Panel
                    child.BackColor = ClassRemoteControlV2Theme.CardFace
                Case TypeOf child Is TextBox
                    Dim t As TextBox = CType(child, TextBox)
                    t.BorderStyle = BorderStyle.FixedSingle
                    t.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    t.ForeColor = ClassRemoteControlV2Theme.DigitActive
                Case TypeOf child Is ComboBox
                    child.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    child.ForeColor = ClassRemoteControlV2Theme.TextPrimary
                Case TypeOf child Is Label
                    Dim lbl As Label = CType(child, Label)
                    lbl.BackColor = Color.Transparent
                    If lbl Is LblKicker Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.StatusGreenText
                    ElseIf lbl Is LblHeadline OrElse lbl Is LblDemoHeadline Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.TextStrong
                    ElseIf lbl Is LblCallsign OrElse lbl Is LblOutput OrElse lbl Is LblInput Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.TextCardTitle
                    ElseIf lbl Is LblDemoStatus OrElse lbl Is LblSetupStatus Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.TextPrimary
                    Else
                        ' Any label not named above, including the intro and hint labels, gets the
                        ' dim colour.
                        lbl.ForeColor = ClassRemoteControlV2Theme.EngravedDim
                    End If
            End Select
            If child.HasChildren Then StyleControlsRecursive(child)
        Next
    End Sub

    Private Shared Function WindowsDefaultDeviceId(flow As DataFlow) As String
        Try
            Using enumerator As New MMDeviceEnumerator()
                ' With no default endpoint this returns Nothing, and the constructor falls back to
                ' the caller's id; any enumeration error does the same.
                If Not enumerator.HasDefaultAudioEndpoint(flow, Role.Multimedia) Then Return Nothing
                Return enumerator.GetDefaultAudioEndpoint(flow, Role.Multimedia).ID
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Sub FillDevices(cmb As ComboBox, devices As IEnumerable(Of ClassRemoteAudioDevice), selectedId As String)
        cmb.Items.Clear()
        If devices IsNot Nothing Then
            For Each d As ClassRemoteAudioDevice In devices
                ' Null devices are skipped, so every item is a ClassRemoteAudioDevice for the cast
                ' below.
                If d IsNot Nothing Then cmb.Items.Add(d)
            Next
        End If
        For i As Integer = 0 To cmb.Items.Count - 1
            ' Exact, case-sensitive match; a null selectedId matches only a device whose Id is "".
            If String.Equals(CType(cmb.Items(i), ClassRemoteAudioDevice).Id, If(selectedId, ""), StringComparison.Ordinal) Then
                cmb.SelectedIndex = i
                Return
            End If
        Next
        If cmb.Items.Count > 0 Then cmb.SelectedIndex = 0
    End Sub

    Private Sub FormRemoteConnectWelcome_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Me.TxtCallsign.Focus()
    End Sub

    Private Sub FormRemoteConnectWelcome_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        Me.BringToFront()
        Me.Activate()
        ' Focus only takes once the form is visible, so Shown repeats the Load call.
        Me.TxtCallsign.Focus()
    End Sub

    ' Only characters that are valid in a station id can be typed.
    Private Sub TxtCallsign_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TxtCallsign.KeyPress
        If Not Char.IsControl(e.KeyChar) AndAlso Not ClassRemoteAudioChannelHelper.IsValidStationIdChar(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    Private Sub TxtCallsign_TextChanged(sender As Object, e As EventArgs) Handles TxtCallsign.TextChanged
        UpdateNextButton()
    End Sub

    Private Sub UpdateNextButton()
        ' Measured on the sanitized callsign, so characters removed by SanitizeStationId do not
        ' count toward the 3-character minimum.
        Me.BtnNext.Enabled = Me.Callsign.Length >= 3
    End Sub

    Private Sub BtnTest_Click(sender As Object, e As EventArgs) Handles BtnTest.Click
        StopTestTone()
        Dim dev = Me.SelectedOutput
        If dev Is Nothing OrElse dev.IsOffline Then
            ShowSetupStatus("This device is not connected.", True)
            Return
        End If
        Try
            Dim mm As MMDevice
            Using enumerator As New MMDeviceEnumerator()
                mm = enumerator.GetDevice(dev.Id)
            End Using
            Dim tone As ISampleProvider = New SignalGenerator(48000, 1) With {
                .Frequency = 700,
                .Gain = 0.2,
                .Type = SignalGeneratorType.Sin
            }
            ' Shared mode with event sync and 100 ms latency; shared mode lets the tone play
            ' alongside other applications using the device.
            _testPlayer = New WasapiOut(mm, AudioClientShareMode.Shared, True, 100)
            ' Take limits the tone to one second, which is 48,000 mono samples at 48 kHz, so
            ' playback ends by itself.
            _testPlayer.Init(tone.Take(TimeSpan.FromSeconds(1)))
            ' Stopping is queued through BeginInvoke so the player is not disposed inside its own
            ' PlaybackStopped event. Only the player that raised the event is stopped, so a
            ' newer player started by a re-press keeps playing.
            Dim player As WasapiOut = _testPlayer
            AddHandler _testPlayer.PlaybackStopped,
                Sub() BeginInvoke(Sub()
                                      If _testPlayer Is player Then StopTestTone()
                                  End Sub)
            _testPlayer.Play()
            ShowSetupStatus("Playing a test tone. If you do not hear it, choose another device.", False)
        Catch ex As Exception
            ' Releases a player that was created but failed in Init or Play.
            StopTestTone()
            ShowSetupStatus("The test tone could not play on this device: " & ex.Message, True)
        End Try
    End Sub

    Private Sub StopTestTone()
        ' The field is cleared before Stop so that a PlaybackStopped callback, or a second call,
        ' finds no player and does nothing.
        Dim p = _testPlayer
        _testPlayer = Nothing
        If p IsNot Nothing Then
            Try
                p.Stop()
                p.Dispose()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shows a status line under the audio devices. Errors show in red.
    ''' </summary>
    Private Sub ShowSetupStatus(text As String, isError As Boolean)
        Me.LblSetupStatus.ForeColor = If(isError, ClassRemoteControlV2Theme.StatusRedText, ClassRemoteControlV2Theme.TextPrimary)
        Me.LblSetupStatus.Text = text
    End Sub

    Private Sub BtnNext_Click(sender As Object, e As EventArgs) Handles BtnNext.Click
        ' Repeats the button's rule for direct calls that skip the Enabled state.
        If Me.Callsign.Length < 3 Then Return
        ' Stops the tone before the setup page is hidden.
        StopTestTone()
        ' Subscribers see the callsign and devices before the demo page appears.
        RaiseEvent SetupCommitted(Me, EventArgs.Empty)
        Me.PnlSetup.Visible = False
        Me.PnlDemo.Visible = True
        Me.BtnDemoConnect.Focus()
    End Sub

    Private Sub BtnLater_Click(sender As Object, e As EventArgs) Handles BtnLater.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub BtnDemoNo_Click(sender As Object, e As EventArgs) Handles BtnDemoNo.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ' Esc closes the dialog unless a search is running; Enter presses the
    ' current step's main button.
    Private Sub FormRemoteConnectWelcome_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape AndAlso Not _searching Then
            e.Handled = True
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        ElseIf e.KeyCode = Keys.Enter AndAlso Not TypeOf Me.ActiveControl Is ComboBox Then
            e.Handled = True
            If Me.PnlSetup.Visible Then
                If Me.BtnNext.Enabled Then BtnNext_Click(Me.BtnNext, EventArgs.Empty)
            ElseIf Me.BtnDemoConnect.Enabled Then
                BtnDemoConnect_Click(Me.BtnDemoConnect, EventArgs.Empty)
            End If
        End If
    End Sub

    Private Async Sub BtnDemoConnect_Click(sender As Object, e As EventArgs) Handles BtnDemoConnect.Click
        ' Enter calls this handler directly, so the running-search guard is needed even though the
        ' button is disabled.
        If Me._searching OrElse Me.DemoStationFinder Is Nothing Then Return
        Me._searching = True
        Me.BtnDemoConnect.Enabled = False
        Me.BtnDemoNo.Enabled = False
        Me.LblDemoStatus.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        Me.LblDemoStatus.Text = "Looking for a free demo station…"
        Dim id As String = ""
        Try
            ' A failing finder is treated like an empty result, so the page offers a retry instead
            ' of the error.
            id = If(Await Me.DemoStationFinder.Invoke(), "")
        Catch ex As Exception
            id = ""
        End Try
        ' The flag is cleared before the dispose check so Esc works again whenever the form is
        ' still open.
        Me._searching = False
        ' The form can be closed and disposed while the search is awaited; no control may be
        ' touched then.
        If Me.IsDisposed Then Return
        If id.Length > 0 Then
            Me._ChosenDemoStationId = id
            Me.DialogResult = DialogResult.OK
            Me.Close()
            Return
        End If
        Me.LblDemoStatus.ForeColor = ClassRemoteControlV2Theme.StatusAmberText
        Me.LblDemoStatus.Text = "No demo station is available right now. Try again in a few minutes, or connect later from the station list when a light turns green."
        ' The caption stays "TRY AGAIN" for the rest of this dialog.
        Me.BtnDemoConnect.Caption = "TRY AGAIN"
        Me.BtnDemoConnect.Enabled = True
        Me.BtnDemoNo.Enabled = True
    End Sub

    'Stop the test tone when the dialog closes.
    Private Sub FormRemoteConnectWelcome_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        StopTestTone()
    End Sub

End Class
End Namespace
