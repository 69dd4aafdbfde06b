' Tears down a chat session and returns the form to its logged-out state. Pending private QSO
' state, any in-flight session operation, the open chat and the chat service are shut down in
' turn, then the session collections and grids are cleared. The disconnect button and form closing
' both go through DisconnectSessionAsync.
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports NAudio.CoreAudioApi
Imports NAudio.Dsp
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports Supabase.Gotrue

Namespace CW1
Partial Public Class FormChatSelection
    Inherits ClassRemoteControlV2FormBase

    Private Async Function DisconnectSessionCoreAsync() As Task
        ClearOutgoingPrivateQso()
        HidePrivateQsoBanner()
        _pendingPrivateQsoRequests.Clear()

        If _sessionOperation IsNot Nothing Then
            ' Awaiting the pending session operation first keeps teardown from racing an operation
            ' still in progress.
            Await _sessionOperation.Task
        End If

        If _activeChat IsNot Nothing AndAlso Not _activeChat.IsDisposed Then
            Await _activeChat.CloseChatAsync()
        End If

        If _chatService IsNot Nothing Then
            ' Handlers are detached before LeaveAsync, so lobby events raised while leaving do not
            ' reach this form.
            RemoveHandler _chatService.OnLobbyPresenceChange, AddressOf Chat_OnLobbyPresenceChange
            RemoveHandler _chatService.OnLobbyMessageReceived, AddressOf Chat_OnLobbyMessageReceived
            RemoveHandler _chatService.OnLobbyPrivateQsoReceived, AddressOf Chat_OnLobbyPrivateQsoReceived
            RemoveHandler _chatService.OnLobbyStatusReceived, AddressOf Chat_OnLobbyStatusReceived
            Await _chatService.LeaveAsync()
            _chatService = Nothing
        End If

        _isLoggedIn = False
        _participantStatuses.Clear()
        _dynamicChannels.Clear()
        _dynamicChannelAdmins.Clear()
        _occupiedRooms.Clear()
        _createdChannels.Clear()
        DataGridViewParticipants.Rows.Clear()
        DataGridViewLobbyChat.Rows.Clear()
        TBSend.Clear()
        InitializeFrequencyItems()
        _disconnectRequested = False
        SetChatSessionControlsEnabled()
        TextBoxCallsign.Focus()
    End Function

    Private Async Sub BtnDisconnect_Click(sender As Object, e As EventArgs) Handles BtnDisconnect.Click
        Await DisconnectSessionAsync()
    End Sub

    Private Async Sub FormChatSelection_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If _allowClose Then
            Return
        End If

        ' The close is cancelled because the async disconnect cannot finish inside this event.
        ' Once it completes, _allowClose is set and Close re-enters this handler, which then
        ' returns at once and lets the form close.
        e.Cancel = True
        ClassWindowStateManager.SaveWindowState(Me, Nothing)
        Await DisconnectSessionAsync()
        _allowClose = True
        Close()
    End Sub

End Class
End Namespace
