Namespace CW1
''' <summary>
''' AI Chat: the operator's message goes to the AI partner through ClassAIChatService; the reply
''' is shown and played as CW. Each answered chat counts towards the demo key's limit.
''' </summary>
Public Class FormMorseChat
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents TxtConversation As TextBox
    Friend WithEvents TxtMessage As TextBox
    Friend WithEvents NudWpm As NumericUpDown
    Friend WithEvents BtnSend As ClassRemoteControlV2RigButton
    Friend WithEvents BtnStop As ClassRemoteControlV2RigButton
    Private _chromeBar As ClassRemoteControlV2ChromeBar

    Private ReadOnly _service As New ClassAIChatService()
    Private ReadOnly _history As New List(Of ClassAIChatService.ChatMessage)
    Private ReadOnly _player As New ClassMorsePlayer()

    Public Sub New()
        Text = "AI Chat"
        ClientSize = New Size(520, 420)
        TxtConversation = New TextBox With {.Location = New Point(12, 52), .Size = New Size(496, 276), .Multiline = True,
            .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        TxtMessage = New TextBox With {.Location = New Point(12, 340), .Width = 496, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        NudWpm = New NumericUpDown With {.Location = New Point(12, 378), .Width = 60, .Minimum = 5, .Maximum = 50, .Value = 20, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        BtnSend = New ClassRemoteControlV2RigButton With {.Text = "Send", .Location = New Point(388, 372), .Size = New Size(120, 36), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        BtnStop = New ClassRemoteControlV2RigButton With {.Text = "Stop", .Location = New Point(262, 372), .Size = New Size(120, 36), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Controls.AddRange(New Control() {TxtConversation, TxtMessage, NudWpm, BtnSend, BtnStop})
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            _chromeBar = New ClassRemoteControlV2ChromeBar() With {
                .Location = New Point(0, 0), .Size = New Size(ClientSize.Width, 40),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .BrandText = "AI CHAT"}
            Controls.Add(_chromeBar)
            _chromeBar.BringToFront()
        End If
    End Sub

    ''' <summary>Sends one message to the AI partner and returns its reply (an "Error:" text when
    ''' there is none); an empty message is not sent and gives Nothing.</summary>
    Friend Async Function SendAsync(message As String) As Task(Of String)
        Dim text = If(message, "").Trim()
        If text.Length = 0 Then Return Nothing
        _history.Add(New ClassAIChatService.ChatMessage("user", text))
        Dim reply = Await _service.GetResponseAsync(_history)
        If reply.StartsWith("Error:") Then
            _history.RemoveAt(_history.Count - 1)
            Return reply
        End If
        _history.Add(New ClassAIChatService.ChatMessage("assistant", reply))
        ClassGeneralSettingsStore.ChatTotalChats += 1
        ClassGeneralSettingsStore.Save()
        Return reply
    End Function

    Private Async Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        Dim message = TxtMessage.Text.Trim()
        If message.Length = 0 Then Return
        TxtConversation.AppendText("DE " & message & Environment.NewLine)
        TxtMessage.Clear()
        BtnSend.Enabled = False
        Try
            Dim reply = Await SendAsync(message)
            TxtConversation.AppendText("AI " & reply & Environment.NewLine)
            If Not reply.StartsWith("Error:") Then Await _player.PlayTextAsync(reply.ToUpperInvariant(), CInt(NudWpm.Value), 0, False)
        Catch ex As Exception
            TxtConversation.AppendText("Error: " & ex.Message & Environment.NewLine)
        Finally
            BtnSend.Enabled = True
        End Try
    End Sub

    Private Sub BtnStop_Click(sender As Object, e As EventArgs) Handles BtnStop.Click
        _player.StopPlayback()
    End Sub

    Private Sub TxtMessage_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtMessage.KeyDown
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        BtnSend.PerformClick()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        _player.StopPlayback()
        MyBase.OnFormClosed(e)
    End Sub

End Class
End Namespace
