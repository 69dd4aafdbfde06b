' Handles box audio shutdown, sending a typed chat message, and pushing admin classroom options to
' the chat service. Both box timing paths clear the decoding form's received-audio flag, report
' playback end for _boxTimingSender, and then reset that sender to empty. The checkbox handlers
' check suppress flags so that changes made in code are not persisted or sent again. They also
' check the admin state before sending anything.
Imports System.Threading

Namespace CW1
Partial Public Class FormChat
    Inherits ClassRemoteControlV2FormBase

    Private Async Function StopBoxTimingsSafelyAsync(player As ClassChatBoxAudio) As Task
        Try
            Await player.StopAsync()
            If _decodingForm IsNot Nothing Then
                _decodingForm.ReceivedAudioActive = False
            End If
        Catch ex As Exception
            ' The failure is recorded and shown, but execution continues below, so playback end is
            ' still reported and the sender is still cleared.
            _boxAudioRestoreFailed = True
            If _chromeBar IsNot Nothing Then _chromeBar.StatusText = "Box audio stopped: " & ex.Message
        End Try

        ' This runs after the Try block whether or not StopAsync succeeded.
        TimingPlayback_PlaybackEnded(_boxTimingSender)
        _boxTimingSender = ""
    End Function
    Private Async Function FinishBoxTimingAsync(token As CancellationToken) As Task
        ' An exception or cancellation here propagates, which skips the flag reset and sender
        ' reset below.
        Await _boxTimingAudio.FinishAsync(token)
        If _decodingForm IsNot Nothing Then
            _decodingForm.ReceivedAudioActive = False
        End If
        TimingPlayback_PlaybackEnded(_boxTimingSender)
        _boxTimingSender = ""
    End Function
    Private Async Function StopBoxAnnouncementAsync(previousStop As Task) As Task
        Try
            ' The earlier stop is awaited first so that STOP:ALL goes out after it. Errors from
            ' either step are swallowed.
            Await previousStop
            If _decodingForm IsNot Nothing AndAlso
               Not _decodingForm.IsDisposed AndAlso
               _decodingForm.IsHardwareConnected Then
                Await _decodingForm.SendCommandAsync("STOP:ALL")
            End If
        Catch ex As Exception
        End Try
    End Function
Private Async Sub ButtonSend_Click(sender As Object, e As EventArgs) Handles ButtonSend.Click
        ' _messageSendPending blocks a second click while a send is still awaiting confirmation.
        If _messageSendPending OrElse _chatService Is Nothing Then Return
        Dim message As String = TextBoxMessage.Text
        Dim trimmedMessage As String = message.Trim()
        ' Empty drafts and drafts over 500 characters after trimming are ignored silently. For
        ' example, a 501-character draft returns here with no message.
        If String.IsNullOrEmpty(trimmedMessage) OrElse trimmedMessage.Length > 500 Then Return
        If Not ClassChatSafetyUi.ValidateTypedDraft(Me, trimmedMessage) Then Return
        _messageSendPending = True
        ButtonSend.Enabled = False
        Try
            Dim confirmed = Await _chatService.TrySendMessageAsync(trimmedMessage)
            If confirmed Then
                ' The box is cleared only if its text still equals the untrimmed original.
                ' Anything typed during the await is therefore kept.
                If Not IsDisposed AndAlso TextBoxMessage.Text = message Then TextBoxMessage.Clear()
            ElseIf Not IsDisposed Then
                MessageBox.Show(Me, "The server did not confirm this message. It may have arrived. Your draft has been kept.", "Message not confirmed")
            End If
        Finally
            ' The Finally block resets the pending flag even if the send throws, so the button
            ' cannot stay disabled.
            _messageSendPending = False
            If Not IsDisposed Then ButtonSend.Enabled = True
        End Try
    End Sub

    Private Async Sub CBPlayMessagesAsCW_CheckedChanged(sender As Object, e As EventArgs) Handles CBPlayMessagesAsCW.CheckedChanged
        ' The setting is persisted only after the initial load and only for user-driven changes.
        If _playMessagesAsCwLoaded AndAlso Not _suppressAdminCwChange Then
            Try
                ClassGeneralSettingsStore.FormChatPlayMessagesAsCw = CBPlayMessagesAsCW.Checked
            Catch
            End Try
        End If
        ' Unchecking stops playback for every user, before any admin check.
        If Not CBPlayMessagesAsCW.Checked Then Await StopMessagePlaybackAsync()
        If _suppressAdminCwChange OrElse Not _isAdmin OrElse Not _adminListenOnlyActive Then Return
        Try
            Await _chatService.SendAdminPlayMessagesAsCwAsync(CBPlayMessagesAsCW.Checked)
            ' The no-output state is resent together with the CW state, and then its control
            ' access is refreshed.
            Await _chatService.SendAdminNoMessageOutputAsync(CBNoMessageOutput.Checked)
            UpdateAdminNoMessageOutputAccess()
        Catch ex As Exception
            If _chromeBar IsNot Nothing Then _chromeBar.StatusText = "Admin CW setting not sent: " & ex.Message
        End Try
    End Sub

    Private Async Sub CBNoMessageOutput_CheckedChanged(sender As Object, e As EventArgs) Handles CBNoMessageOutput.CheckedChanged
        HideActiveSymbolAnswers()
        ' HideActiveSymbolAnswers has already run at this point, even for suppressed or non-admin
        ' changes.
        If _suppressNoMessageOutputChange OrElse Not _isAdmin OrElse Not _adminListenOnlyActive Then Return
        Try
            Await _chatService.SendAdminNoMessageOutputAsync(CBNoMessageOutput.Checked)
        Catch ex As Exception
            If _chromeBar IsNot Nothing Then _chromeBar.StatusText = "No-output setting not sent: " & ex.Message
        End Try
    End Sub

    Private Async Sub CBAdminAllOthersListen_CheckedChanged(sender As Object, e As EventArgs) Handles CBAdminAllOthersListen.CheckedChanged
        If _suppressAdminListenChange OrElse Not _isAdmin Then Return
        ' The box is disabled during the awaits to prevent overlapping sends. The Finally block
        ' re-enables it.
        CBAdminAllOthersListen.Enabled = False
        Try
            If _managedRoomActive Then
                Dim playback = SelectedPlayback()
                ' In a managed room, the requested state is captured and the box is reverted to
                ' _adminListenOnlyActive under suppression. The request is then saved through
                ' SaveClassroomPlaybackAsync instead of being sent directly.
                Dim activeChanged = CBAdminAllOthersListen.Checked
                _suppressAdminListenChange = True
                CBAdminAllOthersListen.Checked = _adminListenOnlyActive
                _suppressAdminListenChange = False
                Await _chatService.SaveClassroomPlaybackAsync(playback, activeChanged, CBPlayMessagesAsCW.Checked, CBNoMessageOutput.Checked)
                Return
            End If
            Await _chatService.SendAdminListenOnlyAsync(CBAdminAllOthersListen.Checked)
            ' The CW playback option is sent only when listen-only is being turned on.
            If CBAdminAllOthersListen.Checked Then Await _chatService.SendAdminPlayMessagesAsCwAsync(CBPlayMessagesAsCW.Checked)
            Await _chatService.SendAdminNoMessageOutputAsync(CBNoMessageOutput.Checked)
        Catch ex As Exception
            If _chromeBar IsNot Nothing Then _chromeBar.StatusText = "Listen-only setting not sent: " & ex.Message
        Finally
            CBAdminAllOthersListen.Enabled = True
        End Try
    End Sub

End Class
End Namespace
