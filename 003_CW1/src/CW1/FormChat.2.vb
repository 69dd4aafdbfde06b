' Connects the chat form to its room, follows QSY requests picked from the chat grid, and drains
' the Morse playback queue. StartConnectionFlow connects, joins the room for the current frequency
' and callsign, and starts the Bluetooth keep-alive only if the form is still open. Both grid
' triggers resolve a target room from a row and pass it to FollowQsyRequestAsync, which sets the
' private checkbox and switches rooms. ProcessMorseQueueAsync plays queued items one at a time,
' either through box timing audio or the local Morse player, and restarts itself if items remain
' when it exits.
Imports System.Threading
Imports CW1.ClassBluetoothKeepAlive
Imports CW1.ClassChatBluetooth
Imports NAudio.CoreAudioApi


Namespace CW1
Partial Public Class FormChat
    Inherits ClassRemoteControlV2FormBase

    ''' <summary>
    ''' Join runs only after ConnectAsync completes; a failure in either step is shown on the chrome
    ''' bar instead of being rethrown.
    ''' </summary>
    Private Async Function StartConnectionFlow() As Task
        Try
            Await _chatService.ConnectAsync()
            Await _chatService.JoinRoomAsync(_currentFrequency, _currentCallsign)
            ' The form may have started closing during the awaits, so the Bluetooth keep-alive
            ' starts only while it is still open.
            If Not IsDisposed AndAlso Not Disposing AndAlso Not IsClosingChat Then
                _bluetoothStoppedByUser = False
                _bluetoothKeepAlive.Start(1.0F)
                _bluetoothListening = True
            End If
        Catch ex As Exception
            If _chromeBar IsNot Nothing AndAlso Not IsDisposed Then
                _chromeBar.StatusText = "Chat connection failed: " & ex.Message
            End If
        End Try
    End Function

    Private Async Sub DataGridViewChat_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewChat.CellDoubleClick
        ' A negative row index means the header row was double-clicked.
        If e.RowIndex < 0 Then Return
        Dim target As String = GetQsyTargetFromRow(e.RowIndex)
        If String.IsNullOrWhiteSpace(target) Then Return
        Await FollowQsyRequestAsync(target)
    End Sub

    Private Async Sub MenuItemQsy_Click(sender As Object, e As EventArgs) Handles MenuItemQsy.Click
        ' Only the first selected row is used.
        If DataGridViewChat.SelectedRows Is Nothing OrElse DataGridViewChat.SelectedRows.Count = 0 Then Exit Sub
        Dim selectedRowIndex As Integer = DataGridViewChat.SelectedRows(0).Index
        Dim target As String = GetQsyTargetFromRow(selectedRowIndex)
        If String.IsNullOrWhiteSpace(target) Then Exit Sub
        Await FollowQsyRequestAsync(target)
    End Sub

    Private Async Function FollowQsyRequestAsync(targetRoom As String) As Task
        If String.IsNullOrWhiteSpace(targetRoom) OrElse _chatService Is Nothing Then Return
        ' The room counts as private when it differs, ignoring case, from the original frequency,
        ' so returning to the original room clears the private checkbox.
        Dim wantsPrivate As Boolean = Not String.Equals(targetRoom, _originalFrequency, StringComparison.OrdinalIgnoreCase)
        ' The flag is raised only around the programmatic checkbox change, and SwitchRoom gets the
        ' private decision directly.
        _suppressPrivateToggle = True
        CheckBoxPrivate.Checked = wantsPrivate
        _suppressPrivateToggle = False
        Await SwitchRoom(targetRoom, wantsPrivate)
    End Function

    Private Async Function ProcessMorseQueueAsync(token As CancellationToken) As Task
        Try
            Do
                token.ThrowIfCancellationRequested()
                Dim queued = DequeueMorseItem()
                If queued Is Nothing Then Exit Do
                ' Text-only remote messages are skipped when playing messages as CW is off, but
                ' local monitor items still play.
                If queued.Timings Is Nothing AndAlso Not queued.IsLocalMonitor AndAlso Not CBPlayMessagesAsCW.Checked Then
                    Continue Do
                End If
                ' Timing items enqueued more than 10 seconds ago are dropped; one queued 12
                ' seconds ago is skipped.
                If queued.Timings IsNot Nothing AndAlso (DateTime.UtcNow - queued.Enqueued).TotalSeconds > 10 Then
                    Continue Do
                End If
                If ClassChatSafety.Current.IsBlocked(queued.User) Then
                    Continue Do
                End If
                If _adminListenOnlyActive AndAlso Not IsRoomAdminCall(queued.User) Then
                    Continue Do
                End If

                ' The linked source lets a single message be cancelled through _activeMessageCts
                ' while the queue keeps running, and cancelling the outer token still ends the
                ' whole loop.
                Dim messageCts As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(token)
                Try
                    _activeMessageUser = queued.User
                    _activeMessageCts = messageCts
                    Dim messageToken As CancellationToken = messageCts.Token
                    ' Waits for any earlier background box stop to finish before new audio starts.
                    Await _boxStopTask
                    messageToken.ThrowIfCancellationRequested()

                    Dim playback As ClassChatPlayback = If(queued.Profile, SelectedPlayback())
                    Dim playbackWpm As Integer = playback.Wpm
                    Dim messageTone As Integer = GetToneForMessage(queued.User)

                    If queued.Timings IsNot Nothing Then
                        ' When another sender's box timing audio is still active, it is finished
                        ' before this sender's timings play.
                        If _boxTimingAudio IsNot Nothing AndAlso _boxTimingSender <> "" AndAlso Not String.Equals(_boxTimingSender, queued.User, StringComparison.OrdinalIgnoreCase) Then
                            Await FinishBoxTimingAsync(messageToken)
                        End If
                        messageToken.ThrowIfCancellationRequested()
                        ' Timing items play only through connected box hardware and are otherwise
                        ' dropped; Continue Do also skips the _lastMorseEndUtc update.
                        If _useBoxAudio AndAlso Not BoxInputHoldActive() AndAlso _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed AndAlso _decodingForm.IsHardwareConnected Then
                            _boxTimingSender = queued.User
                            _decodingForm.ReceivedAudioActive = True
                            TimingPlayback_PlaybackStarted(queued.User)
                            Await GetBoxTimingAudio().PlayAsync(queued.Timings, messageTone, messageToken)
                        End If
                        Continue Do
                    Else
                        If _boxTimingAudio IsNot Nothing Then
                            Await FinishBoxTimingAsync(messageToken)
                        End If

                        ' Enforces a gap between messages: if the last one ended 200 ms ago, it
                        ' waits MorseMessagePauseMs minus 200. With no earlier message, lastEndMs
                        ' equals the pause, so there is no wait.
                        Dim lastEndMs As Integer = If(_lastMorseEndUtc <> DateTime.MinValue, CType((DateTime.UtcNow - _lastMorseEndUtc).TotalMilliseconds, Integer), MorseMessagePauseMs)
                        If lastEndMs < MorseMessagePauseMs Then
                            Await Task.Delay(MorseMessagePauseMs - lastEndMs, messageToken)
                        End If

                        messageToken.ThrowIfCancellationRequested()
                        ' If box input hold began during the wait, this text message is discarded.
                        If BoxInputHoldActive() Then
                            Continue Do
                        End If

                        If _useBoxAudio AndAlso _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed AndAlso _decodingForm.IsHardwareConnected Then
                            _boxTimingSender = queued.User
                            _decodingForm.ReceivedAudioActive = True
                            TimingPlayback_PlaybackStarted(queued.User)
                            ' The text is built into a schedule and only its element timings are
                            ' sent to the box, then box timing is finished right away.
                            Await GetBoxTimingAudio().PlayAsync(playback.BuildSchedule(queued.Text).Elements.Select(Function(e) e.Timing).ToList(), messageTone, messageToken)
                            Await FinishBoxTimingAsync(messageToken)
                        Else
                            _morsePlayer.Frequency = messageTone
                            Await _morsePlayer.PlayChatScheduleAsync(playback.BuildSchedule(queued.Text), queued.IsLocalMonitor)
                        End If
                    End If
                    messageToken.ThrowIfCancellationRequested()

                    _lastMorseEndUtc = DateTime.UtcNow
                Catch ex As OperationCanceledException When Not token.IsCancellationRequested
                    If _boxTimingAudio IsNot Nothing Then
                        _boxStopTask = StopBoxTimingsSafelyAsync(_boxTimingAudio)
                    End If
                Finally
                    ' Clears the active message only if no newer message has replaced it.
                    If _activeMessageCts Is messageCts Then
                        _activeMessageUser = ""
                        _activeMessageCts = Nothing
                    End If
                    If messageCts IsNot Nothing Then messageCts.Dispose()
                End Try
            Loop
            If _boxTimingAudio IsNot Nothing Then
                Await FinishBoxTimingAsync(token)
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If _chromeBar IsNot Nothing Then
                _chromeBar.StatusText = "Box audio stopped: " & ex.Message
            End If
            StopMessagePlaybackAsync()
        Finally
            ' Under _morseQueueLock, the running flag is cleared and the queue is checked again,
            ' so items added after the final dequeue start a new run instead of waiting.
            If Not token.IsCancellationRequested Then
                SyncLock _morseQueueLock
                    _morseQueueRunning = False
                    If _morseQueue.Count > 0 Then
                        _morseQueueRunning = True
                        _morseQueueTask = ProcessMorseQueueAsync(_morseQueueCts.Token)
                    End If
                End SyncLock
            End If
        End Try
    End Function

End Class

End Namespace
