' A dialog that turns one reported chat message into a report draft the user can open as an email
' or copy. SetReport stores the message context in fields and renders the draft; each change to
' the reason box re-renders it from those same fields. Both the mail and copy actions use the
' draft text as currently displayed, and each falls back to a status hint if it fails. Captions
' are given as English and German pairs through ClassChatSafety.Current.Say.
Namespace CW1
Partial Public Class FormChatReport

    Private _participant As String
    Private _reporter As String
    Private _room As String
    Private _message As String
    Private _utc As DateTime

    Public Sub New()
        InitializeComponent()
        ' Runtime setup only; inside the designer host the form keeps its designed properties.
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            Sizable = False
            Maximizable = False
            Dim safety As ClassChatSafety = ClassChatSafety.Current
            Text = safety.Say("Report", "Melden")
            ClassChatSafetyUi.StyleDialog(Me)
            PromptText.Text = safety.Say("To: ", "An: ") & "support@helpdesk.example" & vbCrLf & safety.Say("Review the draft. Your mail app opens it; you decide whether to send.", "Prüfe den Entwurf. Er öffnet sich im Mailprogramm. Du entscheidest, ob du ihn sendest.")
            ReasonLabel.Text = safety.Say("Reason (optional)", "Grund (freiwillig)")
            MailButton.Caption = safety.Say("Open email draft", "Mailentwurf öffnen")
            CopyButton.Caption = safety.Say("Copy report", "Meldung kopieren")
            CloseButtonControl.Caption = safety.Say("Close", "Schließen")
        End If
    End Sub

    ''' <summary>
    ''' Call before showing the dialog. Until then, UpdateDraft passes Nothing strings and a default
    ''' DateTime to ReportBody.
    ''' </summary>
    Public Sub SetReport(participant As String, reporter As String, room As String, utc As DateTime, message As String)
        _participant = participant
        _reporter = reporter
        _room = room
        _utc = utc
        _message = message
        UpdateDraft()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole draft, so hand edits to DraftText are lost whenever the reason text
    ''' changes.
    ''' </summary>
    Private Sub UpdateDraft() Handles ReasonText.TextChanged
        DraftText.Text = ClassChatSafety.ReportBody(_participant, _reporter, _room, _utc, _message, ReasonText.Text)
    End Sub

    Private Sub OpenMail(sender As Object, e As EventArgs) Handles MailButton.Click
        Try
            ' UseShellExecute must be True so the mailto URI goes to the system's default handler
            ' instead of being started as an executable.
            Process.Start(New ProcessStartInfo(ClassChatSafety.ReportMailto(DraftText.Text)) With {.UseShellExecute = True})
            ' Start returning does not prove a draft window appeared, hence "requested".
            StatusText.Text = ClassChatSafety.Current.Say("Mail draft requested. If nothing opens, copy the report.", "Mailentwurf angefordert. Öffnet sich nichts, kopiere die Meldung.")
        Catch ex As Exception
            StatusText.Text = ClassChatSafety.Current.Say("No mail app available. Copy the report and email it to support@helpdesk.example.", "Kein Mailprogramm verfügbar. Kopiere die Meldung und sende sie an support@helpdesk.example.")
        End Try
    End Sub

    Private Sub CopyReport(sender As Object, e As EventArgs) Handles CopyButton.Click
        Try
            Clipboard.SetText(DraftText.Text)
            StatusText.Text = ClassChatSafety.Current.Say("Copied. Send to support@helpdesk.example.", "Kopiert. Sende die Meldung an support@helpdesk.example.")
        Catch ex As Exception
            ' The clipboard can throw, for example when another process holds it, so the draft is
            ' selected for manual copying instead.
            DraftText.Focus()
            DraftText.SelectAll()
            StatusText.Text = ClassChatSafety.Current.Say("Select and copy the draft with Ctrl+C.", "Markiere den Entwurf und kopiere ihn mit Strg+C.")
        End Try
    End Sub

    Private Sub CloseDialog(sender As Object, e As EventArgs) Handles CloseButtonControl.Click
        Me.Close()
    End Sub

End Class
End Namespace
