' Keeps a chat window in step with the shared chat-safety block list, and routes its context-menu
' safety actions. While the window handle exists, the form listens for BlocksChanged on
' ClassChatSafety.Current. Each change is moved onto the UI thread. There the form stops or
' removes playback, symbol rows, grid rows, queued Morse items and Box audio that belong to
' senders who are now blocked. The menu items pass the captured user and row to ClassChatSafetyUi.
' The form also exposes the current frequency, a disconnect callback and a closing flag.
Namespace CW1
Partial Public Class FormChat
    Inherits ClassRemoteControlV2FormBase

    Friend WithEvents DataGridViewParticipants As DataGridView
    Friend WithEvents ButtonSend As ClassRemoteControlV2RigButton
    Friend WithEvents CheckBoxPrivate As ClassRemoteControlV2CheckBox
    Friend WithEvents LabelParticipants As Label
    Friend WithEvents DataGridViewChat As DataGridView
    Friend WithEvents ColumnUtc As DataGridViewTextBoxColumn
    Friend WithEvents ColumnCallsign As DataGridViewTextBoxColumn
    Friend WithEvents ColumnText As DataGridViewTextBoxColumn
    Friend WithEvents BtnCQ As ClassRemoteControlV2RigButton
    Friend WithEvents ComboBoxFrequency As ComboBox
    Friend WithEvents LabelFrequency As Label
    Friend WithEvents CBPlayMessagesAsCW As ClassRemoteControlV2CheckBox
    Friend WithEvents CBNoMessageOutput As ClassRemoteControlV2CheckBox
    Friend WithEvents ComboBoxWPM As ComboBox
    Friend WithEvents ComboBoxFarnsworth As ComboBox
    Friend WithEvents LabelFarnsworth As Label
    Friend WithEvents LabelWPM As Label
    Friend WithEvents LblLogHeader As Label
    Friend WithEvents BtnStop As ClassRemoteControlV2RigButton
    Friend WithEvents BtnShare As ClassRemoteControlV2RigButton
    Friend WithEvents BtnDisconnect As ClassRemoteControlV2RigButton
    Friend WithEvents ChatContextMenu As ContextMenuStrip
    Friend WithEvents MenuItemQsy As ToolStripMenuItem
    Friend WithEvents MenuItemSafety As ToolStripMenuItem
    Friend WithEvents MenuItemReport As ToolStripMenuItem
    Friend WithEvents MenuItemBlock As ToolStripMenuItem
    Friend WithEvents ColumnParticipantCallsign As DataGridViewTextBoxColumn
    Friend WithEvents ColumnParticipantStatus As DataGridViewTextBoxColumn
    Friend WithEvents ColumnParticipantTone As DataGridViewTextBoxColumn
    Friend WithEvents CBAdminAllOthersListen As ClassRemoteControlV2CheckBox
    Friend WithEvents BtnRoomSettings As ClassRemoteControlV2RigButton
    Friend WithEvents CBUseBoxAudio As ClassRemoteControlV2CheckBox
    Friend WithEvents TextBoxMessage As TextBox
    Friend WithEvents TrafficCard As ClassRemoteControlV2CardPanel
    Friend WithEvents ParticipantsCard As ClassRemoteControlV2CardPanel
    Friend WithEvents ControlsCard As ClassRemoteControlV2CardPanel
    Friend WithEvents BoxKeyerPanel As ClassBoxKeyerPanel
    Friend WithEvents DecodedTextToolTip As ToolTip

    ''' <summary>
    ''' Subscribes only outside the designer host, and only once a handle exists, so the handler
    ''' always has a handle to marshal onto.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            AddHandler ClassChatSafety.Current.BlocksChanged, AddressOf SafetyBlocksChanged
        End If
    End Sub

    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        ' Detaches from the shared ClassChatSafety.Current instance, so its event no longer holds
        ' a reference to this destroyed window.
        RemoveHandler ClassChatSafety.Current.BlocksChanged, AddressOf SafetyBlocksChanged
        MyBase.OnHandleDestroyed(e)
    End Sub

    Private Sub SafetyBlocksChanged()
        ' BeginInvoke needs a live handle, so calls that arrive after disposal or before the
        ' handle exists are dropped.
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            ' The event may be raised on any thread, so the method re-enters itself asynchronously
            ' on the UI thread before touching grids, the tooltip or the player.
            BeginInvoke(New Action(Sub() SafetyBlocksChanged()))
            Return
        End If

        Dim safety = ClassChatSafety.Current

        If safety.IsBlocked(_activePlaybackSender) Then
            SetParticipantRowHighlight(_activePlaybackSender, False)
        End If

        ' ToList copies the matching keys first, so the loop does not enumerate the live key
        ' collection while each render is cancelled.
        For Each key In _textSymbolRenders.Keys.Where(Function(sender) safety.IsBlocked(sender)).ToList()
            CancelTextSymbolRender(key)
        Next

        SyncLock _symbolRowsLock
            ' Symbol rows are keyed by log key, so the sender is derived from each key. Every
            ' blocked row is closed in the renderer, if one exists, and dropped from both
            ' dictionaries under the same lock.
            For Each key In _symbolRows.Keys.Where(Function(logKey) safety.IsBlocked(ClassChatSafetyUi.SenderFromLogKey(logKey))).ToList()
                _symbolRenderer?.CloseRow(key)
                _symbolRows.Remove(key)
                _symbolBlanked.Remove(key)
            Next
        End SyncLock
        ClassChatSafetyUi.RemoveBlockedRows(DataGridViewChat, 1)
        ' The hovered row may have just been removed from the grid, so the hover reference is
        ' cleared and its tooltip hidden.
        _decodedHoverRow = Nothing
        DecodedTextToolTip.Hide(DataGridViewChat)

        SyncLock _morseQueueLock
            ' A Queue cannot remove items by condition, so the unblocked items are copied out, the
            ' queue is cleared and then refilled in their original order. For example, a queue of
            ' A, B, A with A blocked leaves only B.
            Dim kept = _morseQueue.Where(Function(item) Not safety.IsBlocked(item.User)).ToList()
            _morseQueue.Clear()
            For Each item In kept
                _morseQueue.Enqueue(item)
            Next
            ' If a block was added for the user currently holding the key-down
            ' ("Your Message") path, stop that actual audio rather than only
            ' clearing the pending queue.
            If safety.IsBlocked(_activeMessageUser) Then
                _activeMessageCts?.Cancel()
                _morsePlayer.StopPlayback()
                If _boxMessageActive Then
                    _boxMessageActive = False
                    ' The previous stop task is passed in and the returned task replaces it, so
                    ' stops run in a chain rather than being lost.
                    _boxStopTask = StopBoxAnnouncementAsync(_boxStopTask)
                End If
            End If
        End SyncLock

        ' Cancel pending playback first, then stop the Box Timings audio.
        If safety.IsBlocked(_boxTimingSender) AndAlso _boxTimingAudio IsNot Nothing Then
            _activeMessageCts?.Cancel()
            _boxStopTask = StopBoxTimingsSafelyAsync(_boxTimingAudio)
        End If
    End Sub

    Private Sub OpenSafety(sender As Object, e As EventArgs) Handles MenuItemSafety.Click
        ' Shows the safety rules for the current callsign.
        ClassChatSafetyUi.ShowRules(Me, _currentCallsign, False)
    End Sub

    Private Sub ReportParticipant(sender As Object, e As EventArgs) Handles MenuItemReport.Click
        ' Reports the user and row last stored in _safetyMenuUser and _safetyMenuRow, together
        ' with the current callsign and frequency.
        ClassChatSafetyUi.Report(Me, _safetyMenuUser, _currentCallsign, _currentFrequency, _safetyMenuRow)
    End Sub

    Private Sub BlockParticipant(sender As Object, e As EventArgs) Handles MenuItemBlock.Click
        ClassChatSafetyUi.ToggleBlock(Me, _safetyMenuUser, _currentCallsign)
    End Sub

    Public ReadOnly Property CurrentFrequency As String
        Get
            ' Callers get an empty string rather than Nothing when no frequency has been set.
            Return If(_currentFrequency, "")
        End Get
    End Property

    ''' <summary>
    ''' Hidden from designer serialization, so the delegate is assigned in code and never written
    ''' into designer-generated code.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Friend Property DisconnectSession As Func(Of Task)

    ' True while the chat room is shutting down.
    Friend ReadOnly Property IsClosingChat As Boolean
        Get
            ' Closing is detected purely by whether a shutdown task has been assigned.
            Return _shutdownTask IsNot Nothing
        End Get
    End Property

End Class
End Namespace
