' Handles the chat service's room presence, acknowledged message sending and room access.
' SendConfirmedMessageAsync checks a message, builds a broadcast envelope and passes it to
' ConfirmBroadcastAsync. That method tags the push with a fresh message reference and waits for a
' reply carrying that reference. PrepareRoomAccessAsync asks RoomAuthority for join or create
' access and keeps the result in the three pending access fields. ApplyRoomAccessChangeAsync
' either publishes a newer access response at once or stores it in those same fields and rejoins
' the room.
Imports System.Net.WebSockets
Imports System.Threading.Channels
Imports NAudio.Wave
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CW1

Partial Public Class ChatService

    '───────────────────────────────────────────────────────────
    '  PRESENCE UNTRACK
    '───────────────────────────────────────────────────────────

    Private Async Function UntrackPresenceAsync() As Task
        ' With no tracker there is nothing to untrack, so the method finishes without doing
        ' anything.
        If _presenceTracker Is Nothing Then Exit Function
        ' Untrack failures are logged and swallowed, so callers never see them.
        Try
            Await _presenceTracker.Untrack().ConfigureAwait(False)
        Catch ex As Exception
            Log("Room untrack error: " & ex.Message)
        End Try
    End Function

    '───────────────────────────────────────────────────────────
    '  SEND WITH BROADCAST ACK
    '───────────────────────────────────────────────────────────

    Private Async Function SendConfirmedMessageAsync(client As Supabase.Client,
                                                     channel As Supabase.Realtime.RealtimeChannel,
                                                     message As String,
                                                     maxLength As Integer) As Task(Of Boolean)
        ' Blocked text or an open safety modal refuses the send with the same False result as
        ' invalid input.
        If ClassChatSafety.HasBlockedText(message) OrElse ClassChatSafety.Current.ModalOpen Then Return False
        If String.IsNullOrWhiteSpace(message) OrElse message.Length > maxLength OrElse
           String.IsNullOrWhiteSpace(_currentUser) OrElse client Is Nothing OrElse
           channel Is Nothing OrElse Not channel.IsJoined Then Return False

        Dim payload = New With {
            .type = "broadcast",
            .[event] = "message",
            .payload = New With {
                .user = _currentUser,
                .text = message,
                .ts = DateTime.UtcNow.ToString("o"),
                .classroom = If(channel Is _channel, ClassroomPlaybackSnapshot(), Nothing)
            }
        }

        Try
            ' False means no matching reply came within 5000 ms. The message may still have
            ' arrived, so the caller keeps the draft and nothing is retried.
            Dim confirmed = Await ConfirmBroadcastAsync(client.Realtime.Socket, channel.Topic, payload, 5000).ConfigureAwait(False)
            If Not confirmed Then Log("Message not confirmed by server; draft retained. It may have arrived. No automatic retry.")
            Return confirmed
        Catch ex As Exception
            Log("Message send failed: " & ex.Message)
            Return False
        End Try

    End Function

    Friend Shared Async Function ConfirmBroadcastAsync(socket As Supabase.Realtime.Interfaces.IRealtimeSocket,
                                                        topic As String,
                                                        payload As Object,
                                                        Optional timeoutMs As Integer = 5000) As Task(Of Boolean)
        Dim acknowledgement As MessageAcknowledgement = Nothing
        Dim handler As Supabase.Realtime.Interfaces.IRealtimeSocket.MessageEventHandler = Nothing
        Dim reference As String = ""
        If socket Is Nothing OrElse Not socket.IsConnected Then Return False
        ' The unique reference is what links the server's reply to this particular push.
        reference = socket.MakeMsgRef()

        acknowledgement = New MessageAcknowledgement(topic, reference)
        handler = AddressOf acknowledgement.OnMessageReceived
        ' The handler is registered before the push so a fast reply cannot be missed.
        socket.AddMessageReceivedHandler(handler)
        Try
            ' The connection is checked again because it may have dropped after the first check.
            If Not socket.IsConnected Then Return False

            socket.Push(New Supabase.Realtime.Socket.SocketRequest() With {
                .Topic = topic,
                .Event = "broadcast",
                .Type = "broadcast",
                .Payload = payload,
                .Ref = reference
            })

            Dim confirmed = Await acknowledgement.WaitAsync(timeoutMs).ConfigureAwait(False)
            Return confirmed
        Finally
            ' Every exit path removes the handler, including the early return and a timeout, so
            ' handlers never pile up on the shared socket.
            socket.RemoveMessageReceivedHandler(handler)
        End Try
    End Function

    Public Async Function PrepareRoomAccessAsync(room As String, callsign As String, Optional create As Boolean = False) As Task(Of JObject)
        ' Nothing is returned when authority is disabled or the room needs no access check.
        If Not _authorityEnabled OrElse Not ClassChatRoomAccess.Applies(room) Then Return Nothing
        ' A join for the same room and callsign reuses the cached access and makes no request.
        If Not create AndAlso _pendingAccess IsNot Nothing AndAlso
           ClassChatRoomNames.SameRoom(room, _pendingAccessRoom) AndAlso
           callsign = _pendingAccessUser Then Return _pendingAccess
        Dim access As JObject = Nothing
        Dim accessError As ClassChatRoomAccess.AccessException = Nothing
        Try
            access = Await RoomAuthority.RequestAsync(room, callsign, If(create, "create", "join"), Nothing)
        Catch ex As ClassChatRoomAccess.AccessException
            accessError = ex
        End Try
        ' If a create finds the room already exists, the call is retried as a plain join.
        If accessError IsNot Nothing AndAlso accessError.Code = "room_exists" Then
            Return Await PrepareRoomAccessAsync(room, callsign, False)
        End If
        ' When a key is required, the prompt supplies the access. A Nothing result from the prompt
        ' means the user cancelled. Any other error, or key_required with no prompt, is rethrown.
        If accessError IsNot Nothing AndAlso accessError.Code = "key_required" AndAlso RoomKeyPrompt IsNot Nothing Then
            access = Await RoomKeyPrompt.Invoke(room, callsign)
            If access Is Nothing Then Throw New OperationCanceledException("Room entry cancelled.")
        ElseIf accessError IsNot Nothing Then
            Throw accessError
        End If
        ' This check comes after the awaits, so a session that closed meanwhile never caches
        ' access.
        If _isLeaving Then Throw New OperationCanceledException("Chat session closed.")
        _pendingAccessRoom = room
        _pendingAccessUser = callsign
        _pendingAccess = access
        Return access
    End Function

    Public Async Function ApplyRoomAccessChangeAsync(response As JObject) As Task
        If response Is Nothing OrElse _isLeaving Then Return
        Dim current = RoomAccess
        ' A stale update is ignored: same room_id with a lower revision, for example current 7 and
        ' response 6. An equal revision still goes through.
        If current?("room_id") IsNot Nothing AndAlso CStr(current("room_id")) = CStr(response("room_id")) AndAlso
           CLng(response("revision")) < CLng(current("revision")) Then Return
        ' The "room:" prefix is stripped, so "room:lobby" becomes "lobby". With no current room
        ' the update is dropped.
        Dim room = If(_currentRoom, "").Replace("room:", "")
        If room.Length = 0 Then Return
        ' AndAlso binds tighter than OrElse. The response is published directly when there is no
        ' current access, or when both transport_epoch and require_key are unchanged.
        If current Is Nothing OrElse CStr(current("transport_epoch")) = CStr(response("transport_epoch")) AndAlso CStr(current("require_key")) = CStr(response("require_key")) Then
            PublishRoomAccess(response)
            Return
        End If
        ' A changed epoch or key rule needs a rejoin, so the response is cached as pending for
        ' this room and user first.
        _pendingAccessRoom = room
        _pendingAccessUser = _currentUser
        _pendingAccess = response
        Await JoinRoomAsync(room, _currentUser)
    End Function

End Class

End Namespace
