' Handles the form's login, create-room, join-room and lobby-send buttons. Login, create and join
' share one guard: each returns at once if a disconnect is requested or a session operation is
' running. Each also wraps its awaited work in BeginSessionOperation and EndSessionOperation, so
' only one of them runs at a time. Create and join both need a completed login and refuse while a
' decoder-dependent window is open. Both reuse the active chat window when it has already joined
' the room; otherwise they prepare room access, make sure the chat window exists and join through
' it. Sending uses its own pending flag, so it can overlap a session operation.
Imports System.Collections.Concurrent
Imports System.ComponentModel

Namespace CW1
Partial Public Class FormChatSelection
    Inherits ClassRemoteControlV2FormBase

    Private Async Sub btnLogin_Click(sender As Object, e As EventArgs) Handles BtnLogin.Click
        ' A second click while logged in, disconnecting or mid-operation is ignored without a
        ' message.
        If _isLoggedIn OrElse _disconnectRequested OrElse _sessionOperation IsNot Nothing Then Return
        Dim callsign = Me.TextBoxCallsign.Text
        ' The short-circuit order means the rules dialog appears only for a valid callsign. The
        ' session operation starts only after the rules are accepted, so an early return here
        ' leaves nothing for EndSessionOperation to close.
        If Not ValidateCallsignInput(callsign) OrElse
           Not ClassChatSafetyUi.ShowRules(Me, callsign, True) OrElse
           Not BeginSessionOperation() Then
            Return
        End If
        _disconnectTask = Nothing
        If _chatService Is Nothing Then CreateChatService()
        ' The flag is raised only around this write-back, so code reading it can tell the
        ' assignment was not typed by the user.
        _suppressCallsignTextChange = True
        Me.TextBoxCallsign.Text = callsign
        _suppressCallsignTextChange = False
        Me.BtnLogin.Enabled = False
        Try
            Await _chatService.ConnectLobbyAsync(Nothing)
            Dim users = Await GetLobbyUsersAsync()
            ' The match ignores case, so "Ab1" and "AB1" clash. This Return still passes through
            ' Finally, which ends the session operation, but the lobby connection made above is
            ' not closed.
            If users.Any(Function(u) String.Equals(u, callsign, StringComparison.OrdinalIgnoreCase)) Then
                MessageBox.Show("This callsign is already in use.")
                Me.BtnLogin.Enabled = True
                Return
            End If
            Await _chatService.UpdateLobbyUserAsync(callsign)
            _isLoggedIn = True
            Me.ButtonJoin.Enabled = True
            Me.BtnSend.Enabled = True
            Me.TBSend.Enabled = True
            Me.BtnCreateAndJoin.Enabled = True
            Me.TBNewChannelName.Enabled = True
            Me.TextBoxCallsign.ReadOnly = True
            Me.ComboBoxFrequency.Focus()
            SetChatSessionControlsEnabled()
            ' Settings are not saved inside the designer host. A save error is swallowed so that a
            ' login that has already succeeded is not reported as "Login failed".
            Try
                If Not ClassDesignerHelper.IsInDesignerHost() Then
                    ClassGeneralSettingsStore.ChatCallsign = callsign
                    ClassGeneralSettingsStore.Save()
                End If
            Catch
            End Try
        Catch ex As Exception
            MessageBox.Show("Login failed: " & ex.Message)
            Me.BtnLogin.Enabled = True
        Finally
            EndSessionOperation()
        End Try
    End Sub

    Private Async Sub BtnCreateAndJoin_Click(sender As Object, e As EventArgs) Handles BtnCreateAndJoin.Click
        If _disconnectRequested OrElse _sessionOperation IsNot Nothing Then Return
        If Not _isLoggedIn Then
            MessageBox.Show("Please login first.")
            Return
        End If
        If IsDecoderDependentFormOpen() Then
            MessageBox.Show("Another decoder-dependent window is already open. Please close it first.",
                            "Decoder busy", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim callsign = Me.TextBoxCallsign.Text
        If Not ValidateCallsignInput(callsign) Then Return
        Me.SelectedCallsign = callsign
        Dim roomName = ClassChatRoomNames.Normalize(Me.TBNewChannelName.Text)
        ' A name that normalizes to empty, or that is the same room as "Lobby", is rejected before
        ' any network call.
        If String.IsNullOrEmpty(roomName) OrElse ClassChatRoomNames.SameRoom(roomName, "Lobby") Then
            MessageBox.Show("Enter a room name of up to 128 characters. Lobby and the room: prefix are reserved; control characters are not allowed.")
            Return
        End If
        ' An occupied channel whose display name matches the typed name, ignoring case, is reused
        ' as is, so creating "net" while "Net" exists joins the existing channel string instead of
        ' making a new one.
        Me.SelectedFrequency = _occupiedRooms.FirstOrDefault(Function(f) String.Equals(ClassChatRoomNames.DisplayName(ClassChatRoomNames.NameFromChannel(f)), roomName, StringComparison.OrdinalIgnoreCase))
        If Me.SelectedFrequency Is Nothing Then Me.SelectedFrequency = ClassChatRoomNames.DisplayName(roomName)
        Me.SelectedDescription = "Custom"
        If _activeChat IsNot Nothing AndAlso Not _activeChat.IsDisposed AndAlso _chatService.IsJoinedRoom(Me.SelectedFrequency) Then
            _activeChat.Activate()
            Return
        End If
        If Not BeginSessionOperation() Then Return
        Try
            ' An empty retained admin means nobody holds the room. The third argument is True when
            ' the room is free or already held by this callsign.
            Dim retainedAdmin = RetainedRoomAdmin(Me.SelectedFrequency)
            Await _chatService.PrepareRoomAccessAsync(Me.SelectedFrequency, Me.SelectedCallsign,
                retainedAdmin.Length = 0 OrElse String.Equals(retainedAdmin, Me.SelectedCallsign, StringComparison.OrdinalIgnoreCase))
            ' Only a free room is announced to the lobby. It is recorded in _createdChannels, so a
            ' later join from the frequency list still treats this callsign as admin.
            If retainedAdmin.Length = 0 Then
                retainedAdmin = Me.SelectedCallsign
                Await _chatService.SendLobbyChannelCreatedAsync(Me.SelectedFrequency)
                _createdChannels.Add(Me.SelectedFrequency)
                UpdateChannelDisplay(Me.SelectedFrequency, Me.SelectedCallsign)
            End If
            EnsureActiveChat(Me.SelectedCallsign, Me.SelectedFrequency)
            Await _activeChat.JoinFromSelectionAsync(Me.SelectedCallsign, Me.SelectedFrequency, retainedAdmin, False,
                                                     String.Equals(retainedAdmin, Me.SelectedCallsign, StringComparison.OrdinalIgnoreCase))
            _activeChat.Activate()
            SaveLastChannel(Me.SelectedFrequency)
            ' The last channel and the last created channel are saved only after the join has
            ' succeeded.
            SaveLastCreatedChannel(Me.SelectedFrequency)
        Catch ex As OperationCanceledException
            Return
        Catch ex As Exception
            MessageBox.Show("Create failed: " & ex.Message)
        Finally
            EndSessionOperation()
        End Try
    End Sub

    Private Async Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        If _messageSendPending OrElse _disconnectRequested Then Return
        If Not _isLoggedIn Then
            MessageBox.Show("Please login first.")
            Return
        End If
        Dim message = Me.TBSend.Text
        Dim messageToSend = message.Trim()
        ' The 50-character limit applies to the trimmed text, so leading and trailing spaces do
        ' not count toward it.
        If String.IsNullOrWhiteSpace(messageToSend) OrElse messageToSend.Length > 50 OrElse
           Not ClassChatSafetyUi.ValidateTypedDraft(Me, messageToSend) Then Return
        _messageSendPending = True
        Me.BtnSend.Enabled = False
        Try
            Dim delivered = Await _chatService.SendLobbyMessageAsync(messageToSend)
            If delivered Then
                ' The box is cleared only if its text still equals what was sent, so anything
                ' typed while the send was awaited is kept.
                If Not Me.IsDisposed AndAlso Me.TBSend.Text = message Then Me.TBSend.Clear()
            ElseIf Not Me.IsDisposed Then
                MessageBox.Show(Me,
                    "The server did not confirm this message. It may have arrived. Your draft has been kept.",
                    "Message not confirmed")
            End If
        Catch ex As Exception
            MessageBox.Show("Send failed: " & ex.Message)
        Finally
            ' Instead of simply re-enabling BtnSend, Finally recalculates all session controls,
            ' which respects a logout or disconnect that happened during the send.
            _messageSendPending = False
            SetChatSessionControlsEnabled()
        End Try
    End Sub

    Private Async Sub ButtonJoin_Click(sender As Object, e As EventArgs) Handles ButtonJoin.Click
        If _disconnectRequested OrElse _sessionOperation IsNot Nothing Then Return
        If Not _isLoggedIn Then
            MessageBox.Show("Please login first.")
            Return
        End If
        If IsDecoderDependentFormOpen() Then
            MessageBox.Show("Another decoder-dependent window is already open. Please close it first.",
                            "Decoder busy", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim callsign = Me.TextBoxCallsign.Text
        If Not ValidateCallsignInput(callsign) Then Return
        Me.SelectedCallsign = callsign
        Dim freq As String = ""
        Dim desc As String = ""
        ' freq and desc are filled by reference from the combo box text.
        ParseFrequencySelection(Me.ComboBoxFrequency.Text, freq, desc)
        Me.SelectedFrequency = freq
        Me.SelectedDescription = desc
        Dim retainedAdmin = RetainedRoomAdmin(Me.SelectedFrequency)
        ' With no retained admin, a room this form created earlier still makes the current
        ' callsign its admin.
        If retainedAdmin.Length = 0 AndAlso _createdChannels.Contains(Me.SelectedFrequency) Then
            retainedAdmin = Me.SelectedCallsign
        End If
        ' isAdmin is worked out before the early return below, although only the join path uses
        ' it.
        Dim isAdmin = String.Equals(retainedAdmin, Me.SelectedCallsign, StringComparison.OrdinalIgnoreCase)
        If _activeChat IsNot Nothing AndAlso Not _activeChat.IsDisposed AndAlso _chatService.IsJoinedRoom(Me.SelectedFrequency) Then
            _activeChat.Activate()
            Return
        End If
        If Not BeginSessionOperation() Then Return
        Try
            ' Unlike create, a join always passes False for the third argument, whatever isAdmin
            ' is.
            Await _chatService.PrepareRoomAccessAsync(Me.SelectedFrequency, Me.SelectedCallsign, False)
            EnsureActiveChat(Me.SelectedCallsign, Me.SelectedFrequency)
            Await _activeChat.JoinFromSelectionAsync(Me.SelectedCallsign, Me.SelectedFrequency, retainedAdmin, False, isAdmin)
            _activeChat.Activate()
            SaveLastChannel(Me.SelectedFrequency)
        Catch ex As OperationCanceledException
            Return
        Catch ex As Exception
            MessageBox.Show("Join failed: " & ex.Message)
        Finally
            EndSessionOperation()
        End Try
    End Sub

End Class
End Namespace
