Imports System.Threading

Namespace CW1
' The chat window's room at run time: the message grid and its symbol rows, the participants,
' the admin state, the CW playback queue (PC sound card or the Box) and the received keying.
Partial Public Class FormChat
    Inherits ClassRemoteControlV2FormBase

    Private Const FrequencyMinHz As Integer = 400
    Private Const FrequencyMaxHz As Integer = 1000
    Private Const FrequencyDefaultHz As Integer = 600
    Private Const WpmMax As Integer = 60
    ' Rows kept in the message grid; the designer also takes it as the window's width.
    Private Const ChatTrimCount As Integer = 1000
    Private Const MorseMessagePauseMs As Integer = 1000
    ' Live keying edges merged into one queued item at most.
    Private Const MaxMergedTimings As Integer = 128
    ' A sender silent this long may restart its sequence numbers.
    Private Const SequenceIdleSeconds As Double = 3

    Private components As System.ComponentModel.IContainer
    Private _decodingForm As FormDecoding
    Private _chromeBar As ClassRemoteControlV2ChromeBar
    Private _boxTimingAudio As ClassChatBoxAudio
    Private _originalFrequency As String
    Private _symbolRenderer As ClassMorseSymbolRenderer
    Private _timingPlayback As TimingPlaybackService
    Private _timingTransport As TimingTransport
    Private _timingSendCts As CancellationTokenSource
    Private _activeMessageCts As CancellationTokenSource
    Private _shutdownTask As Task
    Private _closeReady As Boolean
    Private _messageSendPending As Boolean
    Private _boxAudioChosen As Boolean
    Private _boxAudioGeneration As Integer
    Private _boxAudioRestoreFailed As Boolean
    Private _boxMessageActive As Boolean
    ' Local keying on the Box holds received audio until this time (UTC).
    Private _boxInputUntil As Date
    Private _decodedHoverRow As DataGridViewRow
    Private _safetyMenuRow As DataGridViewRow
    Private ReadOnly _symbolReceiveHeld As New Dictionary(Of String, SortedList(Of Long, ClassTiming))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Sends the operator's keyed edges to the room and hands the room's received
    ''' keying to the window, until it is stopped.</summary>
    Private NotInheritable Class TimingTransport
        Private ReadOnly _chat As ChatService
        Private ReadOnly _handler As ChatService.OnTimingReceivedEventHandler
        Private ReadOnly _stop As CancellationToken

        Public Sub New(chat As ChatService, handler As ChatService.OnTimingReceivedEventHandler, stopToken As CancellationToken)
            _chat = chat
            _handler = handler
            _stop = stopToken
            AddHandler _chat.OnTimingReceived, _handler
        End Sub

        Public Sub Send(timings As List(Of ClassTiming))
            If _stop.IsCancellationRequested Then Return
            Dim unused = _chat.SendTimingsAsync(timings)
        End Sub

        Public Sub StopTransport()
            RemoveHandler _chat.OnTimingReceived, _handler
        End Sub
    End Class

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then components?.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeTimingPipeline()
        _timingPlayback = New TimingPlaybackService(New TimingJitterBuffer(2000))
        AddHandler _timingPlayback.PlaybackStarted, AddressOf TimingPlayback_PlaybackStarted
        AddHandler _timingPlayback.PlaybackEnded, AddressOf TimingPlayback_PlaybackEnded
        _symbolRenderer = New ClassMorseSymbolRenderer(True, Me)
        AddHandler _symbolRenderer.RowUpdated, AddressOf SymbolRenderer_RowUpdated
        AddHandler _symbolRenderer.RowDecodedUpdated, AddressOf SymbolRenderer_RowDecodedUpdated
        _timingSendCts = New CancellationTokenSource()
        _timingTransport = New TimingTransport(_chatService, AddressOf TimingTransport_TimingsReceived, _timingSendCts.Token)
        _boxReceiveTimer.Start()
    End Sub

#Region "Messages"

    Private Sub AddToChat(user As String, text As String, Optional ts As Date = Nothing)
        AddToChatReturningIndex(user, text, ts)
    End Sub

    Private Sub TrimChatGridRows()
        While DataGridViewChat.Rows.Count > ChatTrimCount
            Dim oldest = DataGridViewChat.Rows(0)
            SyncLock _symbolRowsLock
                For Each key In _symbolRows.Where(Function(entry) entry.Value Is oldest).Select(Function(entry) entry.Key).ToList()
                    _symbolRows.Remove(key)
                Next
            End SyncLock
            DataGridViewChat.Rows.RemoveAt(0)
        End While
    End Sub

    Private Function GetQsyTargetFromRow(rowIndex As Integer) As String
        If rowIndex < 0 OrElse rowIndex >= DataGridViewChat.Rows.Count Then Return ""
        Return TryCast(DataGridViewChat.Rows(rowIndex).Tag, String)
    End Function

    Private Function GetSelectedWpm() As Integer
        Return If(ComboBoxWPM.SelectedItem Is Nothing, 20, CInt(ComboBoxWPM.SelectedItem))
    End Function

    Private Function GetToneForMessage(user As String) As Integer
        Dim own = If(ComboBoxFrequency.SelectedItem Is Nothing, FrequencyDefaultHz, CInt(ComboBoxFrequency.SelectedItem))
        If String.Equals(user, _currentCallsign, StringComparison.OrdinalIgnoreCase) Then Return own
        SyncLock _participantDataLock
            Dim tone As Integer
            If Not _participantFrequencies.TryGetValue(user, tone) Then
                ' Each other operator gets a tone of their own, apart from the local one.
                Do
                    tone = ClassChatBoxAudio.ClampFrequency(550 + 10 * _toneRandom.Next(0, 21))
                Loop While tone = own AndAlso _participantFrequencies.Count < 20
                _participantFrequencies(user) = tone
            End If
            Return tone
        End SyncLock
    End Function

    Private Sub UpdateParticipantStatusFromBroadcast(user As String, text As String)
        Dim status = If(text, "").Trim().ToUpperInvariant()
        If status <> "QRV" AndAlso status <> "QSY" AndAlso status <> "QRL" AndAlso status <> "QRT" Then Return
        SyncLock _participantDataLock
            _participantStatuses(user) = status
        End SyncLock
        RenderParticipants()
    End Sub

    Private Sub Chat_OnPresenceChange(users As List(Of String))
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Chat_OnPresenceChange(users)))
            Return
        End If
        SyncLock _participantDataLock
            For Each gone In _participantStatuses.Keys.Where(Function(u) Not users.Contains(u)).ToList()
                _participantStatuses.Remove(gone)
            Next
            For Each user In users
                If Not _participantStatuses.ContainsKey(user) Then _participantStatuses(user) = "QRV"
            Next
        End SyncLock
        RenderParticipants()
    End Sub

    Private Sub RenderParticipants()
        If DataGridViewParticipants Is Nothing OrElse DataGridViewParticipants.IsDisposed Then Return
        Dim entries As List(Of KeyValuePair(Of String, String))
        SyncLock _participantDataLock
            entries = _participantStatuses.Where(Function(p) Not ClassChatSafety.Current.IsBlocked(p.Key)).OrderBy(Function(p) p.Key).ToList()
        End SyncLock
        DataGridViewParticipants.Rows.Clear()
        For Each entry In entries
            Dim name = If(IsRoomAdminCall(entry.Key), entry.Key & " (admin)", entry.Key)
            Dim index = DataGridViewParticipants.Rows.Add(name, entry.Value, GetToneForMessage(entry.Key) & " Hz")
            DataGridViewParticipants.Rows(index).Tag = entry.Key
        Next
        SetParticipantRowHighlight(_activePlaybackSender, _activePlaybackSender <> "")
    End Sub

    Private Sub SetParticipantRowHighlight(user As String, active As Boolean)
        If String.IsNullOrEmpty(user) OrElse DataGridViewParticipants Is Nothing Then Return
        For Each row As DataGridViewRow In DataGridViewParticipants.Rows
            If String.Equals(TryCast(row.Tag, String), user, StringComparison.OrdinalIgnoreCase) Then
                row.DefaultCellStyle.BackColor = If(active, ClassRemoteControlV2Theme.SurfaceSelected, Color.Empty)
            End If
        Next
    End Sub

    Private Sub UpdateTitleForPrivate()
        Text = If(_isPrivate, $"Private QSO - {_currentCallsign}", $"{ClassChatRoomNames.DisplayName(_currentFrequency)} - {_currentCallsign}")
    End Sub

#End Region

#Region "Admin"

    Private Sub ApplyAdminContext(adminCallsign As String, isAdmin As Boolean, listenOnly As Boolean)
        _channelAdminCallsign = If(adminCallsign, "")
        _isAdmin = isAdmin
        ApplyAdminStatus()
        ApplyAdminListenOnlyState(listenOnly)
        UpdateAdminControls()
    End Sub

    Private Sub ResetAdminContext()
        _channelAdminCallsign = ""
        _isAdmin = False
        _adminPlayMessagesAsCwActive = False
        _adminNoMessageOutputActive = False
        ApplyAdminListenOnlyState(False)
        UpdateAdminControls()
    End Sub

    Private Sub ApplyAdminStatus()
        ' The room's owner is published in the lobby under the name the room retained.
        If _chatService IsNot Nothing AndAlso _channelAdminCallsign <> "" Then _chatService.RememberRoomAdmin(_currentFrequency, _channelAdminCallsign)
        RenderParticipants()
    End Sub

    ''' <summary>Listen-only: the others hear the admin only, with the admin's CW and hidden-text
    ''' choices; the own choices come back when it ends.</summary>
    Private Sub ApplyAdminListenOnlyState(enabled As Boolean)
        Dim wasActive = _adminListenOnlyActive
        _adminListenOnlyActive = enabled
        _suppressAdminListenChange = True
        CBAdminAllOthersListen.Checked = enabled
        _suppressAdminListenChange = False
        Dim listener = enabled AndAlso Not _isAdmin
        If listener AndAlso Not wasActive Then
            _previousPlayMessagesAsCw = CBPlayMessagesAsCW.Checked
            _previousNoMessageOutput = CBNoMessageOutput.Checked
        End If
        _suppressAdminCwChange = True
        _suppressNoMessageOutputChange = True
        If listener Then
            CBPlayMessagesAsCW.Checked = _adminPlayMessagesAsCwActive
            CBNoMessageOutput.Checked = _adminNoMessageOutputActive
        ElseIf wasActive AndAlso Not enabled AndAlso Not _isAdmin Then
            CBPlayMessagesAsCW.Checked = _previousPlayMessagesAsCw
            CBNoMessageOutput.Checked = _previousNoMessageOutput
        End If
        _suppressAdminCwChange = False
        _suppressNoMessageOutputChange = False
        TextBoxMessage.Enabled = Not listener
        ButtonSend.Enabled = Not listener AndAlso Not _messageSendPending
        CBPlayMessagesAsCW.Enabled = Not listener
        ApplyClassroomPlayback(enabled)
        UpdateAdminNoMessageOutputAccess()
    End Sub

    Private Sub UpdateAdminControls()
        CBAdminAllOthersListen.Enabled = _isAdmin
        CBAdminAllOthersListen.Visible = _isAdmin
        UpdateAdminNoMessageOutputAccess()
    End Sub

    Private Sub UpdateAdminNoMessageOutputAccess()
        CBNoMessageOutput.Enabled = Not (_adminListenOnlyActive AndAlso Not _isAdmin)
    End Sub

#End Region

#Region "Playback queue"

    Private Sub EnqueueMorseMessage(user As String, text As String, isLocalMonitor As Boolean)
        EnqueueMorseMessageProfile(user, text, isLocalMonitor, Nothing)
    End Sub

    Private Sub EnqueueMorseMessageProfile(user As String, text As String, isLocalMonitor As Boolean, profile As ClassChatPlayback)
        If String.IsNullOrWhiteSpace(text) OrElse ClassChatSafety.Current.IsBlocked(user) Then Return
        Enqueue(New MorseQueueItem With {.User = user, .Text = text, .IsLocalMonitor = isLocalMonitor, .Profile = profile})
    End Sub

    Private Sub Enqueue(item As MorseQueueItem)
        SyncLock _morseQueueLock
            _morseQueue.Enqueue(item)
            If _morseQueueRunning Then Return
            _morseQueueRunning = True
            _morseQueueTask = ProcessMorseQueueAsync(_morseQueueCts.Token)
        End SyncLock
    End Sub

    ''' <summary>The next item; live keying of one sender that waits in a row is merged into one
    ''' item of at most MaxMergedTimings edges.</summary>
    Private Function DequeueMorseItem() As MorseQueueItem
        SyncLock _morseQueueLock
            If _morseQueue.Count = 0 Then Return Nothing
            Dim first = _morseQueue.Dequeue()
            If first.Timings Is Nothing Then Return first
            Dim merged As New List(Of ClassTiming)(first.Timings)
            While _morseQueue.Count > 0
                Dim [next] = _morseQueue.Peek()
                If [next].Timings Is Nothing OrElse Not String.Equals([next].User, first.User, StringComparison.OrdinalIgnoreCase) OrElse
                   merged.Count + [next].Timings.Count > MaxMergedTimings Then Exit While
                merged.AddRange(_morseQueue.Dequeue().Timings)
            End While
            Return New MorseQueueItem With {.User = first.User, .Timings = merged, .Profile = first.Profile, .Enqueued = first.Enqueued}
        End SyncLock
    End Function

    Private Function BoxInputHoldActive() As Boolean
        Return Date.UtcNow < _boxInputUntil
    End Function

    Private Function GetBoxTimingAudio() As ClassChatBoxAudio
        If _boxTimingAudio Is Nothing Then
            Dim decoder = _decodingForm
            _boxTimingAudio = New ClassChatBoxAudio(AddressOf decoder.SendCommandAsync, AddressOf decoder.RequestBoxReplyAsync,
                                                    Function() Not decoder.IsDisposed AndAlso decoder.IsHardwareConnected)
        End If
        Return _boxTimingAudio
    End Function

    Private Async Function StopMessagePlaybackAsync() As Task
        SyncLock _morseQueueLock
            _morseQueue.Clear()
            _morseQueueCts.Cancel()
            _morseQueueCts = New CancellationTokenSource()
            _morseQueueRunning = False
        End SyncLock
        _activeMessageCts?.Cancel()
        _morsePlayer.StopPlayback()
        SyncLock _boxReceivePending
            _boxReceivePending.Clear()
        End SyncLock
        If _boxTimingAudio IsNot Nothing Then
            _boxStopTask = StopBoxTimingsSafelyAsync(_boxTimingAudio)
        End If
        If _boxMessageActive Then
            _boxMessageActive = False
            _boxStopTask = StopBoxAnnouncementAsync(_boxStopTask)
        End If
        Await _boxStopTask
    End Function

    Private Sub TimingPlayback_PlaybackStarted(sender As String)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() TimingPlayback_PlaybackStarted(sender)))
            Return
        End If
        _activePlaybackSender = sender
        SetParticipantRowHighlight(sender, True)
    End Sub

    Private Sub TimingPlayback_PlaybackEnded(sender As String)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() TimingPlayback_PlaybackEnded(sender)))
            Return
        End If
        If String.Equals(_activePlaybackSender, sender, StringComparison.OrdinalIgnoreCase) Then _activePlaybackSender = ""
        SetParticipantRowHighlight(sender, False)
    End Sub

    ''' <summary>Live keying waiting for the Box goes to the queue every tick.</summary>
    Private Sub BoxReceiveTimer_Tick(sender As Object, e As EventArgs) Handles _boxReceiveTimer.Tick
        Dim items As New List(Of MorseQueueItem)
        SyncLock _boxReceivePending
            For Each entry In _boxReceivePending.Where(Function(p) p.Value.Count > 0)
                items.Add(New MorseQueueItem With {.User = entry.Key, .Timings = entry.Value})
            Next
            _boxReceivePending.Clear()
        End SyncLock
        For Each item In items
            Enqueue(item)
        Next
    End Sub

#End Region

#Region "Received keying and symbols"

    Private Sub TimingTransport_TimingsReceived(sender As String, timings As List(Of ClassTiming), sequenceStart As Long)
        If ClassChatSafety.Current.IsBlocked(sender) OrElse timings Is Nothing Then Return
        If _adminListenOnlyActive AndAlso Not IsRoomAdminCall(sender) Then Return
        Dim accepted = AcceptSymbolTimings(sender, timings)
        If accepted.Count = 0 Then Return
        If _useBoxAudio AndAlso _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed AndAlso _decodingForm.IsHardwareConnected Then
            SyncLock _boxReceivePending
                Dim pending As List(Of ClassTiming) = Nothing
                If Not _boxReceivePending.TryGetValue(sender, pending) Then
                    pending = New List(Of ClassTiming)
                    _boxReceivePending(sender) = pending
                End If
                pending.AddRange(accepted)
                _boxReceiveLast(sender) = Date.UtcNow
            End SyncLock
        ElseIf _timingPlayback IsNot Nothing Then
            _timingPlayback.SetUserTone(sender, GetToneForMessage(sender))
            _timingPlayback.Push(sender, accepted)
        End If
        _symbolRenderer?.AddTimings(sender, accepted)
    End Sub

    ''' <summary>The valid edges of a packet in sequence order: repeats and late edges are
    ''' dropped, an early edge waits for the ones before it, an idle sender may start again, and
    ''' unnumbered (-1) edges keep their arrival order.</summary>
    Private Function AcceptSymbolTimings(sender As String, timings As List(Of ClassTiming)) As List(Of ClassTiming)
        Dim accepted As New List(Of ClassTiming)
        SyncLock _symbolReceiveSequences
            For Each timing In timings
                If timing Is Nothing OrElse (timing.TimingType <> 0 AndAlso timing.TimingType <> 1) OrElse timing.TimingMicroSeconds < 0 Then Continue For
                If timing.SequenceNumber < 0 Then
                    accepted.Add(timing)
                    Continue For
                End If
                Dim last As (Long, Date) = Nothing
                Dim known = _symbolReceiveSequences.TryGetValue(sender, last)
                If known AndAlso (Date.UtcNow - last.Item2).TotalSeconds > SequenceIdleSeconds Then
                    known = False
                    _symbolReceiveHeld.Remove(sender)
                End If
                If known AndAlso timing.SequenceNumber <= last.Item1 Then Continue For
                If Not known OrElse timing.SequenceNumber = last.Item1 + 1 Then
                    accepted.Add(timing)
                    Dim lastSequence = timing.SequenceNumber
                    Dim held As SortedList(Of Long, ClassTiming) = Nothing
                    If _symbolReceiveHeld.TryGetValue(sender, held) Then
                        While held.Count > 0 AndAlso held.Keys(0) <= lastSequence + 1
                            If held.Keys(0) = lastSequence + 1 Then
                                accepted.Add(held.Values(0))
                                lastSequence += 1
                            End If
                            held.RemoveAt(0)
                        End While
                    End If
                    _symbolReceiveSequences(sender) = (lastSequence, Date.UtcNow)
                Else
                    Dim held As SortedList(Of Long, ClassTiming) = Nothing
                    If Not _symbolReceiveHeld.TryGetValue(sender, held) Then
                        held = New SortedList(Of Long, ClassTiming)
                        _symbolReceiveHeld(sender) = held
                    End If
                    held(timing.SequenceNumber) = timing
                End If
            Next
        End SyncLock
        Return accepted
    End Function

    Private Sub RenderLocalTimingSymbols(timings As List(Of ClassTiming))
        If _symbolRenderer Is Nothing OrElse timings Is Nothing OrElse timings.Count = 0 Then Return
        Dim wpm = If(_decodingForm IsNot Nothing AndAlso _decodingForm.LastKnownKeyerWpm > 0, _decodingForm.LastKnownKeyerWpm, GetSelectedWpm())
        Dim ditUs = CLng(1200000 / wpm)
        _symbolRenderer.AddTimings(If(_currentCallsign, ""), timings.Select(Function(t)
                                                                               Dim copy = t.Clone()
                                                                               copy.DitMicroseconds = ditUs
                                                                               Return copy
                                                                           End Function).ToList())
    End Sub

    Private Function ShouldDrawTextAsSymbols(user As String, text As String) As Boolean
        Return _symbolRenderer IsNot Nothing AndAlso CBPlayMessagesAsCW.Checked AndAlso Not String.IsNullOrWhiteSpace(text) AndAlso
            Not ClassChatSafety.Current.IsBlocked(user)
    End Function

    Private Sub SymbolRow_Opened(user As String, ts As Date)
        If ClassChatSafety.Current.IsBlocked(user) Then Return
        Dim index = AddToChatReturningIndex(user, "", ts)
        If index < 0 Then Return
        SyncLock _symbolRowsLock
            _symbolRows(user) = DataGridViewChat.Rows(index)
            _symbolBlanked.Remove(user)
        End SyncLock
    End Sub

    ''' <summary>Draws a typed message's marks as they play: every tick hands the renderer the
    ''' elements whose time has come.</summary>
    Private Sub RenderTextAsSymbols(user As String, schedule As ClassMorseSymbolRenderer.TextMorseSchedule)
        CancelTextSymbolRender(user)
        Dim render As New TextSymbolRender With {.Sender = user, .Elements = schedule.Elements, .DotMs = schedule.DotMs,
            .Clock = Stopwatch.StartNew(), .Ticker = New System.Windows.Forms.Timer() With {.Interval = 20}}
        AddHandler render.Ticker.Tick, Sub()
                                           Dim due As New List(Of ClassTiming)
                                           While render.NextIndex < render.Elements.Count AndAlso render.Elements(render.NextIndex).AtMs <= render.Clock.Elapsed.TotalMilliseconds
                                               Dim timing = render.Elements(render.NextIndex).Timing.Clone()
                                               timing.DitMicroseconds = CLng(render.DotMs * 1000)
                                               timing.SequenceNumber = -1
                                               due.Add(timing)
                                               render.NextIndex += 1
                                           End While
                                           If due.Count > 0 Then _symbolRenderer?.AddTimings(user, due)
                                           If render.NextIndex >= render.Elements.Count Then CancelTextSymbolRender(user)
                                       End Sub
        _textSymbolRenders(user) = render
        render.Ticker.Start()
    End Sub

    Private Sub CancelTextSymbolRender(user As String)
        Dim render As TextSymbolRender = Nothing
        If user Is Nothing OrElse Not _textSymbolRenders.TryGetValue(user, render) Then Return
        _textSymbolRenders.Remove(user)
        render.Ticker.Stop()
        render.Ticker.Dispose()
        render.Clock.Stop()
    End Sub

    Private Sub CancelAllTextSymbolRenders()
        For Each user In _textSymbolRenders.Keys.ToList()
            CancelTextSymbolRender(user)
        Next
    End Sub

    Private Sub SymbolRenderer_RowUpdated(logKey As String, glyphs As String)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() SymbolRenderer_RowUpdated(logKey, glyphs)))
            Return
        End If
        Dim row As DataGridViewRow = Nothing
        SyncLock _symbolRowsLock
            If _symbolBlanked.Contains(logKey) Then Return
            If Not _symbolRows.TryGetValue(logKey, row) OrElse row.DataGridView Is Nothing Then
                Dim sender = ClassChatSafetyUi.SenderFromLogKey(logKey)
                If ClassChatSafety.Current.IsBlocked(sender) Then Return
                Dim index = AddToChatReturningIndex(sender, "", Date.UtcNow)
                If index < 0 Then Return
                row = DataGridViewChat.Rows(index)
                _symbolRows(logKey) = row
            End If
        End SyncLock
        row.Cells(2).Value = glyphs.Replace("●", ".").Replace("▬", "-")
    End Sub

    Private Sub SymbolRenderer_RowDecodedUpdated(logKey As String, text As String)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() SymbolRenderer_RowDecodedUpdated(logKey, text)))
            Return
        End If
        Dim row As DataGridViewRow = Nothing
        SyncLock _symbolRowsLock
            If Not _symbolRows.TryGetValue(logKey, row) Then Return
        End SyncLock
        ' The decoded text shows as the row's tooltip, unless text output is hidden.
        row.Cells(2).Tag = If(CBNoMessageOutput.Checked, "", text)
    End Sub

    Private Sub HideActiveSymbolAnswers()
        HideDecodedHover()
    End Sub

    Private Sub HideDecodedHover()
        _decodedHoverRow = Nothing
        _decodedHoverText = ""
        DecodedTextToolTip?.Hide(DataGridViewChat)
    End Sub

    Private Sub DataGridViewChat_CellMouseMove(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewChat.CellMouseMove
        If e.RowIndex < 0 Then
            HideDecodedHover()
            Return
        End If
        Dim row = DataGridViewChat.Rows(e.RowIndex)
        Dim decoded = TryCast(row.Cells(2).Tag, String)
        If String.IsNullOrEmpty(decoded) Then
            HideDecodedHover()
        ElseIf row IsNot _decodedHoverRow OrElse decoded <> _decodedHoverText Then
            _decodedHoverRow = row
            _decodedHoverText = decoded
            DecodedTextToolTip.Show(decoded, DataGridViewChat, DataGridViewChat.PointToClient(Cursor.Position) + New Size(12, 16))
        End If
    End Sub

    Private Sub DataGridViewChat_MouseLeave(sender As Object, e As EventArgs) Handles DataGridViewChat.MouseLeave, DataGridViewChat.Scroll, Me.Deactivate
        HideDecodedHover()
    End Sub

    ''' <summary>The Box's keying lines (TX:seq type µs) are the local operator's keying: they go
    ''' to the room, numbered in the window's own sequence, hold received Box audio and draw the
    ''' own symbol row.</summary>
    Private Sub Decoder_BoxDiagnosticReceived(line As String)
        Dim match = System.Text.RegularExpressions.Regex.Match(If(line, ""), "^TX:\s*(\d+)\s+(\d+)\s+(\d+)")
        If Not match.Success Then Return
        _boxInputUntil = Date.UtcNow.AddSeconds(2)
        Dim timing As New ClassTiming With {.SequenceNumber = Interlocked.Increment(_outgoingSequenceNumber) - 1,
            .TimingType = CInt(match.Groups(2).Value), .TimingMicroSeconds = CLng(match.Groups(3).Value)}
        If Not IsClosingChat Then _timingTransport?.Send(New List(Of ClassTiming) From {timing})
        If IsDisposed OrElse Not IsHandleCreated Then Return
        BeginInvoke(New Action(Sub() RenderLocalTimingSymbols(New List(Of ClassTiming) From {timing})))
    End Sub

#End Region

#Region "Controls"

    Private Async Sub BtnCQ_Click(sender As Object, e As EventArgs) Handles BtnCQ.Click
        If _chatService Is Nothing OrElse _messageSendPending Then Return
        Dim cq = $"CQ CQ DE {_currentCallsign} {_currentCallsign} K"
        _messageSendPending = True
        Try
            Await _chatService.TrySendMessageAsync(cq)
        Finally
            _messageSendPending = False
        End Try
    End Sub

    Private Sub BtnShare_Click(sender As Object, e As EventArgs) Handles BtnShare.Click
        Using share As New FormShareUrl()
            share.SetRoom(_originalFrequency)
            ClassChatSafetyUi.ShowModal(share, Me)
        End Using
    End Sub

    Private Async Sub BtnStop_Click(sender As Object, e As EventArgs) Handles BtnStop.Click
        Await StopMessagePlaybackAsync()
        CancelAllTextSymbolRenders()
    End Sub

    Private Sub ComboBoxWPM_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBoxWPM.SelectionChangeCommitted, ComboBoxFarnsworth.SelectionChangeCommitted
        If _updatingPlayback Then Return
        Dim playback = SelectedPlayback()
        ' Farnsworth stays below the character speed; a higher choice is turned off.
        SetPlayback(New ClassChatPlayback(playback.Wpm, If(playback.FarnsworthWpm < playback.Wpm, playback.FarnsworthWpm, 0)))
        ClassGeneralSettingsStore.FormChatWPM = CUInt(playback.Wpm)
        ClassGeneralSettingsStore.FormChatFarnsworthWPM = CUInt(SelectedPlayback().FarnsworthWpm)
    End Sub

    Private Sub ChatContextMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ChatContextMenu.Opening
        Dim target = If(_safetyMenuRow Is Nothing, "", GetQsyTargetFromRow(_safetyMenuRow.Index))
        MenuItemQsy.Visible = Not String.IsNullOrWhiteSpace(target)
        Dim canTarget = ClassChatSafetyUi.CanTarget(_safetyMenuUser, _currentCallsign)
        MenuItemReport.Enabled = canTarget
        MenuItemBlock.Enabled = canTarget
        MenuItemBlock.Text = If(canTarget AndAlso ClassChatSafety.Current.IsBlocked(_safetyMenuUser), "Unblock", "Block")
    End Sub

    Private Sub DataGridViewChat_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewChat.CellMouseDown
        If e.Button <> MouseButtons.Right Then Return
        If e.RowIndex < 0 Then
            ' A click on empty space targets nobody.
            DataGridViewChat.ClearSelection()
            _safetyMenuRow = Nothing
            _safetyMenuUser = ""
            Return
        End If
        DataGridViewChat.ClearSelection()
        _safetyMenuRow = DataGridViewChat.Rows(e.RowIndex)
        _safetyMenuRow.Selected = True
        _safetyMenuUser = Convert.ToString(_safetyMenuRow.Cells(1).Value)
    End Sub

    Private Sub DataGridViewParticipants_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewParticipants.CellMouseDown
        If e.Button <> MouseButtons.Right Then Return
        _safetyMenuRow = Nothing
        DataGridViewParticipants.ClearSelection()
        If e.RowIndex < 0 Then
            _safetyMenuUser = ""
            Return
        End If
        DataGridViewParticipants.Rows(e.RowIndex).Selected = True
        _safetyMenuUser = If(TryCast(DataGridViewParticipants.Rows(e.RowIndex).Tag, String), "")
    End Sub

    Private Sub TextBoxMessage_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBoxMessage.KeyDown
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        ButtonSend.PerformClick()
    End Sub

#End Region

End Class
End Namespace
