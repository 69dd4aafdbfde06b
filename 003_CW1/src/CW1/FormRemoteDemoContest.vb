Namespace CW1
''' <summary>
''' Pre-start picker shown when a Remote Control client opens the DXSIM
''' room: the guest operator chooses which contest the demo station
''' hosts. Mirrors the desktop ComboBox --
''' same data (id, display name, description), different face.
''' </summary>
Partial Public Class FormRemoteDemoContest
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Seconds without a choice after which the window closes by
    ''' itself, keeping the running contest. Also drives the footnote countdown.
    ''' </summary>
    Public Const AutoCloseSeconds As Integer = 30

    Private _chromeBar As ClassRemoteControlV2ChromeBar

    Private ReadOnly _contests As New List(Of (id As String, name As String, description As String))
    Private ReadOnly _activeId As String = ""
    Private _selectedId As String = ""

    ' Seconds left on the auto-close countdown; -1 = disarmed (an
    ' explicit radio choice was made), and the tick then does nothing more.
    Private _secondsLeft As Integer = AutoCloseSeconds

    ''' <summary>
    ''' The chosen contest id, or "" when the user left the countdown
    ''' to close the window (dialog result = Cancel; keep the running contest).
    ''' </summary>
    Public ReadOnly Property SelectedContestId As String
        Get
            Return _selectedId
        End Get
    End Property

    Public Sub New(ByVal stationId As String,
                   ByVal activeId As String,
                   ByVal contests As IReadOnlyList(Of (id As String, name As String, description As String))
                  )
        InitializeComponent()

        ' In the designer the list stays empty and the timer is never started.
        If ClassDesignerHelper.IsInDesignerHost() Then Return

        _activeId = If(activeId, "")
        If contests IsNot Nothing Then _contests.AddRange(contests)

        Dim station As String = (If(stationId, "")).Trim()
        LblHeadline.Text = If(station.Length > 0,
                              $"{station} is a DX Arena host",
                              "This is a DX Arena host")

        ' V2 chrome: a bar replaces the OS title, so this window is one
        ' stack (bar + panel) with the title on the bar.
        InitializeV2Shell()

        BuildContestList()
    End Sub

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar()
        _chromeBar.Location = New Point(0, 0)
        ' The 40 px bar sits inside the 46 px top padding, above the card at y = 58.
        _chromeBar.Size = New Size(Me.ClientSize.Width, 40)
        _chromeBar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        _chromeBar.BrandText = "DEMO  STATION"
        _chromeBar.StatusText = Me.Text
        Me.Controls.Add(_chromeBar)
        ' Brought to the front so the card panel cannot cover it.
        _chromeBar.BringToFront()

        Sizable = False
        Maximizable = False

        StyleControlsRecursive(Me)
    End Sub

    Private Sub StyleControlsRecursive(ByVal parent As Control)
        For Each c As Control In parent.Controls
            ' Select Case True takes the first matching case, so FlowLayoutPanel must stay above
            ' Panel, which it derives from; swapped, the list would get the card colour.
            Select Case True
                Case TypeOf c Is FlowLayoutPanel
                    c.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                Case TypeOf c Is Panel
                    c.BackColor = ClassRemoteControlV2Theme.CardFace
                Case TypeOf c Is Label
                    Dim lbl = CType(c, Label)
                    lbl.BackColor = Color.Transparent
                    If lbl Is LblKicker Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.StatusGreenText
                    ElseIf lbl Is LblHeadline Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.TextStrong
                    Else
                        lbl.ForeColor = ClassRemoteControlV2Theme.EngravedDim
                    End If
            End Select
            If c.HasChildren Then StyleControlsRecursive(c)
        Next
    End Sub

    Private Sub BuildContestList()
        FlowContests.SuspendLayout()
        FlowContests.Controls.Clear()

        For Each contest In _contests
            Dim desc As String = (If(contest.description, "")).Trim()
            Dim rb As New ClassRemoteControlV2RadioButton()
            rb.Text = If(desc.Length > 0, $"{contest.name}  —  {desc}", contest.name)
            rb.Tag = contest.id
            rb.AutoSize = True
            rb.Font = New Font("Segoe UI", 10.0F)
            rb.ForeColor = ClassRemoteControlV2Theme.TextStrong
            rb.BackColor = Color.Transparent
            rb.Margin = New Padding(4, 3, 4, 3)
            ' Checked is set before the handlers are attached, so the initial check of the live
            ' contest does not count as a choice and does not disarm the countdown.
            rb.Checked = String.Equals(contest.id, _activeId, StringComparison.OrdinalIgnoreCase)
            ' single click chooses (the Click->Checked default); the
            ' second click of a double click also confirms
            AddHandler rb.DoubleClick, AddressOf Radio_DoubleClick
            ' an explicit choice disarms the auto-close countdown
            AddHandler rb.CheckedChanged, AddressOf Radio_CheckedChanged
            FlowContests.Controls.Add(rb)
        Next

        FlowContests.ResumeLayout()
        ' This overwrites the designer placeholder text with the live contest's name and the
        ' current seconds.
        UpdateCountdownText()
    End Sub

    ' Display name of the live contest.
    Private Function ActiveContestName() As String
        For Each contest In _contests
            If String.Equals(contest.id, _activeId, StringComparison.OrdinalIgnoreCase) Then Return contest.name
        Next
        ' Used when the live id is empty or not in the list.
        Return "the current contest"
    End Function

    Private Sub UpdateCountdownText()
        If _secondsLeft >= 0 Then
            BtnUse.Caption = $"USE  ({_secondsLeft} s)"
            LblCountdown.Text = $"No choice: this window closes in {_secondsLeft} s and {ActiveContestName()} keeps running."
        Else
            BtnUse.Caption = "USE"
            LblCountdown.Text = ""
        End If
    End Sub

    Private Sub Radio_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim rb = TryCast(sender, RadioButton)
        ' Only a switch to a contest other than the live one disarms; unchecking, or going back to
        ' the live contest, leaves the countdown running.
        If rb IsNot Nothing AndAlso rb.Checked AndAlso _secondsLeft >= 0 _
            AndAlso Not String.Equals(TryCast(rb.Tag, String), _activeId, StringComparison.OrdinalIgnoreCase) Then
            _secondsLeft = -1
            UpdateCountdownText()
        End If
    End Sub

    Private Sub TmrSecond_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrSecond.Tick
        If IsDisposed OrElse Not Visible Then Return
        ' This runs on every tick, even once disarmed, so the dialog keeps reclaiming the
        ' foreground until it closes.
        Dim frontForm = Form.ActiveForm
        If frontForm IsNot Nothing AndAlso Not ReferenceEquals(frontForm, Me) AndAlso CanFocus Then
            BringToFront()
            Activate()
        End If
        ' Disarmed: the timer keeps ticking only for the foreground check above.
        If _secondsLeft < 0 Then Return
        ' Armed, it starts at 30, and the 30th tick brings it to 0 and closes the window, which is
        ' the 30 s shown.
        _secondsLeft -= 1
        If _secondsLeft <= 0 Then
            ' Stopped before closing so no further tick reaches a closing form.
            TmrSecond.Stop()
            CloseWithoutChoice()
        Else
            UpdateCountdownText()
        End If
    End Sub

    Private Sub FormRemoteDemoContest_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        ' Everything focused up front: keyboard navigation with
        ' space works from the start.
        Dim firstRadio = FlowContests.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked)
        If firstRadio IsNot Nothing Then firstRadio.Focus()
    End Sub

    Private Sub FormRemoteDemoContest_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        ' It must win the foreground right away, so the desktop window
        ' collapsing behind does not rip activation from it.
        BringToFront()
        Activate()
        ' Double focus: radio focused (keyboard navigation with space),
        ' and the timer armed.
        Dim firstRadio = FlowContests.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked)
        If firstRadio IsNot Nothing Then firstRadio.Focus()
        ' The timer starts only once the window is shown, so the countdown matches what the guest
        ' sees.
        TmrSecond.Start()
    End Sub

    ' The checked radio of the list. Both Nothing and a foreign control
    ' yield "" (tag could be anything).
    Private Function CheckedContestId() As String
        Dim rb = FlowContests.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked)
        If rb Is Nothing Then Return ""
        Return If(TryCast(rb.Tag, String), "")
    End Function

    ' USE button, Enter, double-click: take the radio selection.
    Private Sub UseChoice()
        TmrSecond.Stop()
        _selectedId = CheckedContestId()
        ' With no radio checked, for example an empty list, this is Cancel with an empty id, just
        ' like the countdown running out.
        DialogResult = If(_selectedId.Length > 0, DialogResult.OK, DialogResult.Cancel)
        Close()
    End Sub

    ' Countdown elapsed or Esc pressed: the window closes without a
    ' choice, the running contest stays.
    Private Sub CloseWithoutChoice()
        TmrSecond.Stop()
        _selectedId = ""
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub BtnUse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnUse.Click
        UseChoice()
    End Sub

    ' Double-click checks the radio and takes it.
    Private Sub Radio_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim rb = TryCast(sender, RadioButton)
        ' The radio is checked before UseChoice reads it. Double-clicking the live contest
        ' therefore returns OK with the live id, not Cancel.
        If rb IsNot Nothing Then rb.Checked = True
        UseChoice()
    End Sub

    Private Sub FormRemoteDemoContest_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' KeyPreview is on, so Enter and Esc reach the form even while a radio has focus.
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            UseChoice()
        ElseIf e.KeyCode = Keys.Escape Then
            e.Handled = True
            CloseWithoutChoice()
        End If
    End Sub

End Class
End Namespace
