' Offers to publish one personal-best run to an online scoreboard under a callsign the user can
' edit. The constructor that takes an entry fills in the callsign and status text. Every change to
' the callsign, the busy flag or the published flag goes through UpdatePublishButton, which
' decides whether publishing is allowed. PublishAsync saves the callsign, locks the inputs, awaits
' SubmitScore and restores the controls in its Finally block. The closing handler refuses to close
' while a submission is running and otherwise saves the callsign.
Namespace CW1
Public Class FormDxArenaPublish
    Private Const LeaderboardUrl As String = "https://scores.example/leaderboard/#dxarena"
    Private ReadOnly _entry As PersonalBestEntry
    ''' <summary>
    ''' True only while PublishAsync awaits the submission; while set, it blocks cancelling, closing
    ''' and a second submission.
    ''' </summary>
    Private _publishing As Boolean
    ''' <summary>
    ''' Set by the constructor or by a successful result; once true, the publish button stays
    ''' disabled and the callsign box stays read-only.
    ''' </summary>
    Private _published As Boolean

    ''' <summary>
    ''' The default writes the callsign to the general settings and saves them at once;
    ''' RememberCallsign calls it only with a normalized callsign that passes validation.
    ''' </summary>
    Friend SaveCallsign As Action(Of String) = Sub(value)
                                                   ClassGeneralSettingsStore.CompetitionCallsign = value
                                                   ClassGeneralSettingsStore.Save()
                                               End Sub
    ''' <summary>
    ''' The default sends the entry, the callsign and a fixed category string to the online score
    ''' client; the result's Success, CategoryLabel and ErrorMessage decide the status text.
    ''' </summary>
    Friend SubmitScore As Func(Of PersonalBestEntry, String, Task(Of CwScoreApiResult)) = Function(entry, callsign) ClassCwOnlineScores.PublishAsync(entry, callsign, "class")

    Public Sub New()
        InitializeComponent()

        ' In the designer host the runtime theming and chrome bar are skipped, leaving only the
        ' designed controls.
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub

        Sizable = False
        Maximizable = False
        BackColor = ClassRemoteControlV2Theme.Surface

        Dim chromeBar As New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .BrandText = "DX  ARENA",
            .StatusText = "Publish this run?"
        }
        Controls.Add(chromeBar)

        For Each label In {LblSummary, LblCallsign, LblStatus}
            label.BackColor = Color.Transparent
            label.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        Next

        TxtCallsign.BackColor = ClassRemoteControlV2Theme.ReadoutWell
        TxtCallsign.ForeColor = ClassRemoteControlV2Theme.ButtonText
        TxtCallsign.BorderStyle = BorderStyle.FixedSingle
        LnkLeaderboard.BackColor = Color.Transparent
        LnkLeaderboard.LinkColor = ClassRemoteControlV2Theme.EngravedLight
        LnkLeaderboard.ActiveLinkColor = ClassRemoteControlV2Theme.DigitActive
        LnkLeaderboard.VisitedLinkColor = ClassRemoteControlV2Theme.EngravedLight
    End Sub

    Public Sub New(entry As PersonalBestEntry, leaderboardCall As String, myCall As String, Optional published As Boolean = False)
        ' Me.New() runs InitializeComponent and the theming first, so the controls exist before
        ' their text is assigned here.
        Me.New()

        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub

        _entry = entry
        _published = published
        TxtCallsign.Text = InitialCallsign(leaderboardCall, myCall)
        LblSummary.Text = $"{entry.Category}{Environment.NewLine}{entry.Score:0} correctly logged QSOs"
        ' An already published run takes precedence over the ineligibility message; an ineligible
        ' run with a blank reason gets the generic text.
        If published Then
            LblStatus.Text = "This run has already been published."
            BtnCancel.Caption = "CLOSE"
        ElseIf Not entry.OnlineEligible Then
            LblStatus.Text = If(String.IsNullOrWhiteSpace(entry.OnlineIneligibleReason), "This run has no score eligible for publication.", entry.OnlineIneligibleReason)
        End If
        UpdatePublishButton()
    End Sub

    ''' <summary>
    ''' Prefers the leaderboard callsign and falls back to myCall when that is blank or whitespace,
    ''' e.g. ("", "dl1abc") normalizes "dl1abc".
    ''' </summary>
    Friend Shared Function InitialCallsign(leaderboardCall As String, myCall As String) As String
        Return ClassCwOnlineScores.NormalizeCallsign(If(String.IsNullOrWhiteSpace(leaderboardCall), myCall, leaderboardCall))
    End Function

    Private Sub FormDxArenaPublish_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        UpdatePublishButton()
    End Sub

    Private Sub FormDxArenaPublish_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        ' Starting on Cancel means a bare Enter falls to the cancel branch of ProcessCmdKey.
        BtnCancel.Focus()
    End Sub

    Private Sub TxtCallsign_TextChanged(sender As Object, e As EventArgs) Handles TxtCallsign.TextChanged
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        UpdatePublishButton()
    End Sub

    Private Sub UpdatePublishButton()
        ' All conditions must hold, e.g. an eligible entry with an invalid callsign stays
        ' disabled, and the parameterless form has no entry, so its button is never enabled.
        BtnPublish.Enabled = Not _publishing AndAlso Not _published AndAlso _entry IsNot Nothing AndAlso _entry.OnlineEligible AndAlso
            ClassCwOnlineScores.IsValidCallsign(TxtCallsign.Text)
    End Sub

    Private Sub RememberCallsign()
        Dim callsign = ClassCwOnlineScores.NormalizeCallsign(TxtCallsign.Text)
        If ClassCwOnlineScores.IsValidCallsign(callsign) Then SaveCallsign(callsign)
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' Escape reaches this handler directly even while the button is disabled, so the busy
        ' check is needed here too.
        If _publishing Then Exit Sub
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub FormDxArenaPublish_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If ClassDesignerHelper.IsInDesignerHost() Then Exit Sub
        ' Cancelling the close keeps the form alive until the awaited submission finishes;
        ' otherwise a valid typed callsign is saved even on cancel.
        If _publishing Then
            e.Cancel = True
        Else
            RememberCallsign()
        End If
    End Sub

    Private Sub LnkLeaderboard_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLeaderboard.LinkClicked
        Try
            Process.Start(New ProcessStartInfo(LeaderboardUrl) With {.UseShellExecute = True})
        Catch ex As Exception
            ' A failure to launch the browser is reported in the status label with the address to
            ' visit by hand, instead of raising.
            LblStatus.Text = "Could not open the browser. Visit https://scores.example/leaderboard/#dxarena"
        End Try
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If ClassDesignerHelper.IsInDesignerHost() Then Return MyBase.ProcessCmdKey(msg, keyData)
        ' Escape and Enter are caught before the focused control sees them; Enter acts by focus:
        ' the link opens, Publish publishes, the callsign box moves focus to Publish, and anything
        ' else cancels.
        If keyData = Keys.Escape Then
            BtnCancel_Click(Me, EventArgs.Empty)
            Return True
        ElseIf keyData = Keys.Enter Then
            If LnkLeaderboard.Focused Then
                LnkLeaderboard_LinkClicked(Me, Nothing)
            ElseIf BtnPublish.Focused Then
                BtnPublish_Click(Me, EventArgs.Empty)
            ElseIf TxtCallsign.Focused Then
                BtnPublish.Focus()
            Else
                BtnCancel_Click(Me, EventArgs.Empty)
            End If
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Async Sub BtnPublish_Click(sender As Object, e As EventArgs) Handles BtnPublish.Click
        Await PublishAsync()
    End Sub

    Friend Async Function PublishAsync() As Task
        ' The enabled state is checked again because ProcessCmdKey and Friend callers reach this
        ' without a real click.
        If Not BtnPublish.Enabled OrElse _publishing Then Exit Function

        Dim callsign = ClassCwOnlineScores.NormalizeCallsign(TxtCallsign.Text)
        ' The callsign is saved before the network call, so it is kept even if the submission
        ' fails.
        RememberCallsign()
        _publishing = True
        UpdatePublishButton()
        TxtCallsign.ReadOnly = True
        BtnCancel.Enabled = False
        LblStatus.Text = $"Publishing {callsign}'s score..."
        Try
            Dim result = Await SubmitScore(_entry, callsign)
            ' A failed result leaves _published false, so the Finally block re-enables Publish for
            ' a retry; an exception takes the same route.
            _published = result.Success
            LblStatus.Text = If(result.Success,
                                $"Published for {callsign}.{Environment.NewLine}{result.CategoryLabel}",
                                $"Not published. You can retry here.{Environment.NewLine}{result.ErrorMessage}")
            If result.Success Then BtnCancel.Caption = "CLOSE"
        Catch ex As Exception
            LblStatus.Text = $"Not published. You can retry here.{Environment.NewLine}{ex.Message}"
        Finally
            _publishing = False
            ' The Finally block runs on success, failure and exception alike; the text box stays
            ' read-only only after a successful publish.
            TxtCallsign.ReadOnly = _published
            BtnCancel.Enabled = True
            UpdatePublishButton()
        End Try
    End Function
End Class
End Namespace
