' Handles the chat form's private-room toggle, its close sequence and the choice between box audio
' and sound-card audio. Turning private on or off sends a QSY through the chat service, then
' SwitchRoom joins the room, resets per-room state and updates the title on the UI thread. Closing
' goes through CloseChatAsync, which runs ShutdownChatAsync once and shares that task among
' callers, then sets _closeReady so the repeated Close is allowed. Shutdown detaches service
' handlers first, then stops playback, saves settings, closes the decoding form and leaves the
' room or the service.
Imports Supabase.Gotrue

Namespace CW1
Partial Public Class FormChat
    Inherits ClassRemoteControlV2FormBase

#Region "Checkboxes"
    Private Async Sub CheckBoxPrivate_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxPrivate.CheckedChanged
        ' The catch block sets this flag while it resets the checkbox, so that reset does not
        ' start another room switch.
        If _suppressPrivateToggle Then
            Return
        End If

        Dim roomName As String
        ' The checkbox is disabled across the awaits so a second click cannot start another QSY
        ' mid-switch, and Finally always re-enables it.
        CheckBoxPrivate.Enabled = False

        Try
            ' Comparing with _isPrivate means nothing happens when the checkbox already matches
            ' the current room.
            If CheckBoxPrivate.Checked AndAlso Not _isPrivate Then
                ' A fresh room name is created each time private mode is turned on, and turning it
                ' off returns to _originalFrequency.
                roomName = ClassPrivateRoomHelper.CreatePrivateRoomName()
                Await _chatService.SendQsyAsync(roomName)
                Await SwitchRoom(roomName, True)
            ElseIf Not CheckBoxPrivate.Checked AndAlso _isPrivate Then
                Await _chatService.SendQsyAsync(_originalFrequency)
                Await SwitchRoom(_originalFrequency, False)
            End If
        Catch ex As Exception
            ' _isPrivate is set only after a successful join, so on failure the checkbox goes back
            ' to the last working state.
            _suppressPrivateToggle = True
            CheckBoxPrivate.Checked = _isPrivate
            _suppressPrivateToggle = False
            AddToChat("System", $"QSY failed: {ex.Message}", DateTime.MinValue)
        Finally
            CheckBoxPrivate.Enabled = True
        End Try
    End Sub

    Private Async Function SwitchRoom(newRoom As String, isPrivate As Boolean) As Task
        AddToChat("System", $"QSY: {ClassChatRoomNames.DisplayName(newRoom)}", DateTime.MinValue)
        Await _chatService.JoinRoomAsync(newRoom, _currentCallsign)
        ' Symbol sequences from the previous room are discarded so they do not mix with the new
        ' room's.
        _symbolReceiveSequences.Clear()
        _currentFrequency = newRoom
        _isPrivate = isPrivate
        Dim uiUpdate As New TitleUpdateHandler(AddressOf UpdateTitleForPrivate)

        ' If the caller is off the UI thread, InvokeRequired routes the title update back onto it.
        If InvokeRequired Then
            Invoke(uiUpdate)
        Else
            uiUpdate()
        End If
    End Function

#End Region

#Region "Buttons and Closing"

    Private Async Sub FormChat_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The first close is cancelled because async shutdown cannot finish inside this event.
        ' CloseChatAsync later calls Close again with _closeReady set, and that call passes.
        If Not _closeReady Then
            e.Cancel = True
            Await CloseChatAsync()
        End If
    End Sub

    Friend Async Function CloseChatAsync() As Task
        If IsDisposed Then Return

        ' Only the first caller starts shutdown, and later callers await the same task. Enabled =
        ' False blocks input in the meantime.
        If _shutdownTask Is Nothing Then
            Enabled = False
            _shutdownTask = ShutdownChatAsync()
        End If

        Await _shutdownTask
        ' The form can be disposed during the await, and in that case Close is skipped.
        If IsDisposed Then Return

        _closeReady = True
        Close()
    End Function

    Private Async Sub BtnDisconnect_Click(sender As Object, e As EventArgs) Handles BtnDisconnect.Click
        ' When DisconnectSession is set, disconnecting is left to it. Otherwise _leaveOnClose
        ' makes shutdown call LeaveAsync instead of LeaveRoomAsync.
        If DisconnectSession IsNot Nothing Then
            Await DisconnectSession.Invoke()
        Else
            _leaveOnClose = True
            Await CloseChatAsync()
        End If
    End Sub

    Private Async Function ShutdownChatAsync() As Task
        _bluetoothTimer.Stop()
        _bluetoothKeepAlive.Stop()

        If _chatService IsNot Nothing Then
            ' Handlers are removed first so no service event reaches the form while it is being
            ' torn down.
            RemoveHandler _chatService.OnMessageWithPlayback, AddressOf Chat_OnMessageWithPlayback
            RemoveHandler _chatService.OnPresenceChange, AddressOf Chat_OnPresenceChange
            RemoveHandler _chatService.OnQsyReceived, AddressOf Chat_OnQsyReceived
            RemoveHandler _chatService.OnAdminInfoReceived, AddressOf Chat_OnAdminInfoReceived
            RemoveHandler _chatService.OnAdminListenOnlyReceived, AddressOf Chat_OnAdminListenOnlyReceived
            RemoveHandler _chatService.OnRoomAccessChanged, AddressOf Chat_RoomAccessChanged
            RemoveHandler _chatService.OnAdminPlayMessagesAsCwReceived, AddressOf Chat_OnAdminPlayMessagesAsCwReceived
            RemoveHandler _chatService.OnAdminNoMessageOutputReceived, AddressOf Chat_OnAdminNoMessageOutputReceived
            RemoveHandler _chatService.OnTimingReceived, AddressOf TimingTransport_TimingsReceived
        End If

        HideDecodedHover()
        Await StopMessagePlaybackAsync()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            ClassWindowStateManager.SaveWindowState(Me, Nothing)
            Try
                If _timingSendCts IsNot Nothing Then
                    _timingSendCts.Cancel()
                End If
                If ComboBoxFrequency.SelectedItem IsNot Nothing Then
                    ' Any exception in this block, including a failed conversion, goes to the
                    ' empty Catch and skips the rest, Save included.
                    ClassGeneralSettingsStore.FormChatFrequency = CUInt(CInt(ComboBoxFrequency.SelectedItem))
                End If
                ' While _classroomPlaybackApplied is set, the saved speeds come from
                ' _localPlayback rather than SelectedPlayback().
                Dim state As ClassChatPlayback = If(_classroomPlaybackApplied, _localPlayback, SelectedPlayback())
                If state IsNot Nothing Then
                    ClassGeneralSettingsStore.FormChatWPM = CUInt(state.Wpm)
                    ClassGeneralSettingsStore.FormChatFarnsworthWPM = CUInt(state.FarnsworthWpm)
                End If
                ClassGeneralSettingsStore.Save()
            Catch
            End Try
        End If

        If _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed Then
            Try
                ' Training mode is disabled only if an earlier box-audio restore did not fail.
                ' AllowClose lets the decoding form accept the Close call.
                If Not _boxAudioRestoreFailed Then
                    Await _decodingForm.DisableTrainingModeAsync()
                End If
            Catch
            End Try
            _decodingForm.AllowClose = True
            _decodingForm.Close()
        End If

        If _timingPlayback IsNot Nothing Then
            _timingPlayback.StopAll()
        End If
        If _timingTransport IsNot Nothing Then
            _timingTransport.StopTransport()
        End If
        CancelAllTextSymbolRenders()
        If _symbolRenderer IsNot Nothing Then
            _symbolRenderer.StopAll()
        End If
        _symbolReceiveSequences.Clear()
        If _chatService IsNot Nothing Then
            If _leaveOnClose Then
                Await _chatService.LeaveAsync()
            Else
                Await _chatService.LeaveRoomAsync()
            End If
        End If
    End Function
#End Region

    Private Async Sub CBUseBoxAudio_CheckedChanged(sender As Object, e As EventArgs) Handles CBUseBoxAudio.CheckedChanged
        ' Focus distinguishes a user click from a change made in code, and only a user click marks
        ' box audio as chosen.
        If CBUseBoxAudio.Focused Then
            _boxAudioChosen = True
        End If
        Await StopMessagePlaybackAsync()
        _timingPlayback?.StopAll()
        If CBUseBoxAudio.Checked Then
            ' Box audio needs a live decoding form with connected hardware. Without one, the
            ' sound-card fallback is used instead.
            If _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed AndAlso _decodingForm.IsHardwareConnected Then
                _useBoxAudio = True
            Else
                SwitchToPcAudioFallback("OpenShack Box unavailable. Using sound card output.")
            End If
        Else
            _useBoxAudio = False
        End If
    End Sub
End Class
End Namespace
