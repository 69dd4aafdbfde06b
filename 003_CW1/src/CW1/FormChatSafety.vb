' Shows the chat rules either as an agreement the user must accept before connecting, or with a
' list of blocked callsigns that can be unblocked. The constructor picks the mode from
' requireAcceptance. In agreement mode the block controls are removed and disposed, so every later
' use of them is guarded by that flag. All text comes from ClassChatSafety.Current through Say,
' and ApplyLanguage runs again whenever the language box changes. When SetLanguage, SetBlocked or
' AcceptRules return False, the user sees the session-only notice.
Namespace CW1
Partial Public Class FormChatSafety
    Inherits ClassRemoteControlV2FormBase

    Private ReadOnly _safety As ClassChatSafety
    Private ReadOnly _requireAcceptance As Boolean
    Private ReadOnly _ownCallsign As String
    Private _chrome As ClassRemoteControlV2ChromeBar

    Public Sub New()
        ' Opens in the non-agreement mode with an empty own callsign.
        Me.New(False, "")
    End Sub

    Public Sub New(ByVal requireAcceptance As Boolean, ByVal ownCallsign As String)
        InitializeComponent()
        ' In the designer host the fields stay unset, so _safety is Nothing; LanguageChanged
        ' checks for that.
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If

        _safety = ClassChatSafety.Current
        _requireAcceptance = requireAcceptance
        _ownCallsign = ownCallsign
        Me.Sizable = False
        Me.Maximizable = False

        ' ApplyLanguage and RefreshBlocks both skip the removed block controls when
        ' _requireAcceptance is True.
        If _requireAcceptance Then
            ApplyAgreementLayout()
        End If

        _chrome = ClassChatSafetyUi.StyleDialog(Me)
        ' Index 1 means German and 0 means any other language. _chrome must already exist, because
        ' changing the index can raise LanguageChanged, which calls ApplyLanguage.
        LanguageBox.SelectedIndex = If(_safety.Language = "de", 1, 0)
        ApplyLanguage()
        If Not _requireAcceptance Then
            RefreshBlocks()
        End If
    End Sub

    ' Agreement-only dialog: drop the blocked-callsign controls entirely and
    ' shift the status text and buttons up into the freed space.
    Private Sub ApplyAgreementLayout()
        ' The offset is taken before the controls are removed. For example, StatusText.Top 200 and
        ' BlockedTitle.Top 80 give a shift of 120, so the status text moves up to 80 and the
        ' client height shrinks by 120.
        Dim shift As Integer = StatusText.Top - BlockedTitle.Top
        For Each removed As Control In New Control() {BlockedTitle, BlockedList, UnblockButton}
            Controls.Remove(removed)
            removed.Dispose()
        Next removed
        For Each movedControl As Control In New Control() {StatusText, AcceptButtonControl, CloseButtonControl}
            movedControl.Top -= shift
        Next movedControl
        ClientSize = New Size(ClientSize.Width, ClientSize.Height - shift)
    End Sub

    Private Sub ApplyLanguage()
        Text = If(_requireAcceptance, _safety.Say("Chat rules", "Chat-Regeln"),
                                        _safety.Say("Chat rules & safety", "Chat-Regeln & Sperren"))
        _chrome.StatusText = Me.Text
        RulesText.Text = _safety.Say("Keep it friendly. No harassment, threats, hateful or sexual content, or spam. Respect other operators.",
                                     "Bleib freundlich. Keine Belästigung, Drohungen, Hass, sexuellen Inhalte oder Spam. Nimm Rücksicht auf andere OMs und YLs.")
        ContactText.Text = _safety.Say("Contact: ", "Kontakt: ") & "support@ham-chat.example" &
                           vbCrLf & _safety.Say("Right-click a participant or message to block or report. You review and send reports yourself.",
                                                "Rufzeichen oder Nachricht rechts anklicken: sperren oder melden. Du prüfst und sendest die Meldung selbst.")
        If Not _requireAcceptance Then
            BlockedTitle.Text = _safety.Say("Blocked callsigns — only on this PC. Names are not verified identities.",
                                            "Gesperrte Rufzeichen — nur auf diesem PC. Namen sind nicht geprüft.")
            UnblockButton.Caption = _safety.Say("Unblock", "Freigeben")
        End If
        AcceptButtonControl.Caption = _safety.Say("I agree — connect", "Einverstanden — verbinden")
        ' The accept button is only visible in agreement mode; otherwise only Close is offered.
        AcceptButtonControl.Visible = _requireAcceptance
        CloseButtonControl.Caption = If(_requireAcceptance, _safety.Say("Cancel", "Abbrechen"),
                                                             _safety.Say("Close", "Schließen"))
    End Sub

    Private Sub RefreshBlocks()
        BlockedList.Items.Clear()
        BlockedList.Items.AddRange(_safety.BlockedCallsigns().Cast(Of Object)().ToArray())
        ' After Clear nothing is selected, so Unblock is disabled until SelectionChanged enables
        ' it.
        UnblockButton.Enabled = BlockedList.SelectedIndex >= 0
    End Sub

    Private Sub LanguageChanged(ByVal sender As Object, ByVal e As EventArgs) Handles LanguageBox.SelectedIndexChanged
        If _safety Is Nothing Then Return
        If Not _safety.SetLanguage(If(LanguageBox.SelectedIndex = 1, "de", "en")) Then
            StatusText.Text = ClassChatSafetyUi.SessionOnlyText()
        End If
        ApplyLanguage()
    End Sub

    Private Sub SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles BlockedList.SelectedIndexChanged
        UnblockButton.Enabled = BlockedList.SelectedIndex >= 0
    End Sub

    Private Sub Unblock(ByVal sender As Object, ByVal e As EventArgs) Handles UnblockButton.Click
        If BlockedList.SelectedItem Is Nothing Then Return
        ' Passing False removes the block. The list is rebuilt even when this returns False,
        ' because the change still applies to the session.
        If Not _safety.SetBlocked(BlockedList.SelectedItem.ToString(), False, _ownCallsign) Then
            StatusText.Text = ClassChatSafetyUi.SessionOnlyText()
        End If
        RefreshBlocks()
    End Sub

    Private Sub AcceptRules(ByVal sender As Object, ByVal e As EventArgs) Handles AcceptButtonControl.Click
        ' The dialog still closes with OK when acceptance could not be saved; the user is only
        ' warned.
        If Not _safety.AcceptRules() Then ClassChatSafetyUi.WarnSessionOnly(Me)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub CloseDialog(ByVal sender As Object, ByVal e As EventArgs) Handles CloseButtonControl.Click
        ' Cancel in both modes, so in agreement mode closing this way means the rules were not
        ' accepted.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
End Namespace
