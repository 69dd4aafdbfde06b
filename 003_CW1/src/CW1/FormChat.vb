' Handles the chat window's message display, its Bluetooth keep-alive, its morse playback speed
' and its room-admin state. The keep-alive runs only while the window is visible and joined to the
' current room. The speed controls switch between the user's own choice and a managed room's
' settings. Room-access updates from the chat service may arrive on any thread and are moved to
' the UI thread before they set admin state. Load wires the service events and opens the decoder
' when hardware is present. JoinFromSelectionAsync stores callsign and frequency before connecting
' and joining, so later handlers use the new room.
Imports Newtonsoft.Json.Linq

Namespace CW1
Partial Public Class FormChat
    Inherits ClassRemoteControlV2FormBase

    Private _chatService As ChatService
    Private _currentCallsign As String
    Private _currentFrequency As String
    ''' <summary>
    ''' The keep-alive state last applied by the tick or a join, so the tick acts only when the
    ''' joined state changes.
    ''' </summary>
    Private _bluetoothListening As Boolean
    ''' <summary>
    ''' While True the tick counts the room as not joined and keeps the keep-alive stopped; a
    ''' successful join clears it.
    ''' </summary>
    Private _bluetoothStoppedByUser As Boolean
    ''' <summary>
    ''' True only while SetPlayback refills the speed combo boxes.
    ''' </summary>
    Private _updatingPlayback As Boolean
    Private _playbackChangePending As Boolean
    ''' <summary>
    ''' True while a managed room's playback settings are overriding the user's own selection.
    ''' </summary>
    Private _classroomPlaybackApplied As Boolean
    ''' <summary>
    ''' The user's own speeds, saved when a room override begins and put back when it ends.
    ''' </summary>
    Private _localPlayback As ClassChatPlayback
    Private _managedRoomActive As Boolean


    ''' <summary>
    ''' Checks run in order: blank text and the user's own messages are always returned unchanged,
    ''' then the hide-all checkbox applies, then the admin's messages are masked only when
    ''' listen-only and hide-text are both active. Example: user "ab1" with admin "AB1", the
    ''' checkbox off and both admin flags on gives "&lt;...&gt;", because the comparison ignores
    ''' case.
    ''' </summary>
    Private Function GetDisplayText(user As String, text As String) As String
        If String.IsNullOrWhiteSpace(text) Then
            Return text
        End If
        If String.Equals(user, _currentCallsign, StringComparison.OrdinalIgnoreCase) Then
            Return text
        End If
        If CBNoMessageOutput.Checked Then
            Return "<...>"
        End If
        If _adminListenOnlyActive AndAlso _adminNoMessageOutputActive AndAlso String.Equals(user, _channelAdminCallsign, StringComparison.OrdinalIgnoreCase) Then
            Return "<...>"
        End If
        Return text
    End Function

    Private Sub SwitchToPcAudioFallback(statusText As String)
        _useBoxAudio = False
        ' The checkbox is changed only when it is checked, so an unchecked box is left alone.
        If CBUseBoxAudio IsNot Nothing AndAlso CBUseBoxAudio.Checked Then
            CBUseBoxAudio.Checked = False
        End If
    End Sub

    Private Sub BluetoothRoom_Tick(sender As Object, e As EventArgs) Handles _bluetoothTimer.Tick
        ' Every condition must hold for the room to count as joined; for example, minimizing the
        ' window makes this False, and the next tick stops the keep-alive once.
        Dim isJoined As Boolean = Not _bluetoothStoppedByUser AndAlso Not IsClosingChat AndAlso Visible AndAlso WindowState <> FormWindowState.Minimized AndAlso _chatService IsNot Nothing AndAlso _chatService.IsJoinedRoom(_currentFrequency)
        If isJoined = _bluetoothListening Then Return
        _bluetoothListening = isJoined
        If isJoined Then
            _bluetoothKeepAlive.Start(1.0F)
        Else
            _bluetoothKeepAlive.Stop()
        End If
    End Sub

    Private Function SelectedPlayback() As ClassChatPlayback
        Dim farnsworthWpm As Integer
        ' "Off" does not parse, so farnsworthWpm stays 0, which SetPlayback maps back to "Off".
        Integer.TryParse(CStr(ComboBoxFarnsworth.SelectedItem), farnsworthWpm)
        Return New ClassChatPlayback(GetSelectedWpm(), farnsworthWpm)
    End Function

    Private Sub SetPlayback(value As ClassChatPlayback)
        _updatingPlayback = True
        ComboBoxWPM.SelectedItem = value.Wpm
        ' The Farnsworth list is rebuilt for the new speed with values from 5 up to one below it.
        ' For example, 20 WPM offers Off and 5 through 19.
        ComboBoxFarnsworth.Items.Clear()
        ComboBoxFarnsworth.Items.Add("Off")
        For i As Integer = 5 To value.Wpm - 1
            ComboBoxFarnsworth.Items.Add(i.ToString())
        Next
        ComboBoxFarnsworth.SelectedItem = If(value.FarnsworthWpm = 0, "Off", value.FarnsworthWpm.ToString())
        _updatingPlayback = False
    End Sub

    Private Sub ApplyClassroomPlayback(enabled As Boolean)
        ' The user's speeds are saved only on the first apply. Re-applying while an override is
        ' active reloads the room settings without replacing that saved choice.
        Dim shouldApply = enabled AndAlso _managedRoomActive
        If shouldApply AndAlso Not _classroomPlaybackApplied Then _localPlayback = SelectedPlayback()
        If shouldApply Then
            SetPlayback(ClassChatPlayback.FromSettings(TryCast(_chatService.RoomAccess("settings"), JObject)))
        ElseIf _classroomPlaybackApplied AndAlso _localPlayback IsNot Nothing Then
            SetPlayback(_localPlayback)
        End If
        _classroomPlaybackApplied = shouldApply
        ' In a managed room only an admin may change speeds, and nobody may while a playback
        ' change is pending.
        ComboBoxWPM.Enabled = Not _playbackChangePending AndAlso (Not shouldApply OrElse _isAdmin)
        ComboBoxFarnsworth.Enabled = ComboBoxWPM.Enabled
    End Sub

    Private Sub Chat_RoomAccessChanged(access As JObject)
        If IsDisposed OrElse Disposing OrElse IsClosingChat Then Return
        If InvokeRequired Then
            ' Re-enters this handler on the UI thread and returns, because every step below
            ' touches controls.
            BeginInvoke(New Action(Sub() Chat_RoomAccessChanged(access)))
            Return
        End If

        ' A missing "managed" key counts as unmanaged, which hides the room settings button and
        ' clears admin context if a managed room was active.
        Dim managed = access?("managed") IsNot Nothing AndAlso CBool(access("managed"))
        BtnRoomSettings.Visible = managed
        BtnRoomSettings.Enabled = managed
        If Not managed Then
            If _managedRoomActive Then ResetAdminContext()
            _managedRoomActive = False
            Return
        End If
        _managedRoomActive = True

        Dim isAdmin = CStr(access("role")) = "admin"
        ' Non-admins take the first callsign in the room's admin list as the channel admin; a
        ' missing list gives Nothing, stored below as "".
        Dim adminCallsign = If(isAdmin, _currentCallsign, CStr(TryCast(access("admins"), JArray)?.FirstOrDefault()))
        ' The room's play, hide and listen-only settings are copied into admin state before
        ' ApplyAdminStatus and UpdateAdminControls read it.
        _adminPlayMessagesAsCwActive = CBool(access("settings")("play_cw"))
        _adminNoMessageOutputActive = CBool(access("settings")("hide_text"))
        _channelAdminCallsign = If(adminCallsign, "")
        _isAdmin = isAdmin
        _chatService.RememberRoomAdmin(_currentFrequency, _channelAdminCallsign)
        ApplyAdminStatus()
        ApplyAdminListenOnlyState(CBool(access("settings")("listen_only")))
        UpdateAdminControls()
    End Sub

    Private Function IsRoomAdminCall(callsign As String) As Boolean
        ' In a managed room, any callsign in the admin list counts, ignoring case. Otherwise only
        ' the single remembered channel admin matches.
        If _chatService?.RoomAccess?("managed") IsNot Nothing AndAlso CBool(_chatService.RoomAccess("managed")) Then
            Dim admins = TryCast(_chatService.RoomAccess("admins"), JArray)
            Return admins?.Any(Function(value) String.Equals(value.ToString(), callsign, StringComparison.OrdinalIgnoreCase)) = True
        End If
        Return String.Equals(callsign, _channelAdminCallsign, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub RoomSettings_Click(sender As Object, e As EventArgs) Handles BtnRoomSettings.Click
        If _chatService?.RoomAccess Is Nothing Then Return
        ' The dialog is modal and is disposed when it closes.
        Using roomAccessForm As New FormChatRoomAccess(_chatService, _currentFrequency, _currentCallsign, _chatService.RoomAccess, False)
            ClassChatSafetyUi.ShowModal(roomAccessForm, Me)
        End Using
    End Sub

    ''' <summary>
    ''' Holds the state for stepping through one sender's morse elements: the elements, the dot
    ''' length in milliseconds, the index of the next element, a stopwatch and a timer.
    ''' </summary>
    Private NotInheritable Class TextSymbolRender
        Public Property Sender As String
        Public Property Elements As List(Of ClassMorseSymbolRenderer.TextMorseElement)
        Public Property DotMs As Double
        Public Property NextIndex As Integer
        Public Property Clock As Stopwatch
        Public Property Ticker As Timer
    End Class

    Private Class MorseQueueItem
        Public Property User As String
        Public Property Text As String
        Public Property Profile As ClassChatPlayback
        Public Property IsLocalMonitor As Boolean
        Public Property Timings As List(Of ClassTiming)
        ''' <summary>
        ''' Defaults to the UTC time at which the item was created.
        ''' </summary>
        Public Property Enqueued As Date = Date.UtcNow
    End Class

    Private Async Sub FormChat_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If ClassDesignerHelper.IsInDesignerHost() Then
            Return
        End If
        ' Declining the rules dialog closes the window before any service events are wired.
        If _chatService IsNot Nothing AndAlso Not ClassChatSafetyUi.ShowRules(Me, _currentCallsign, True) Then
            Close()
            Return
        End If

        Dim initialMinimumSize = MinimumSize
        ' When no minimum size is set, the starting size becomes the minimum.
        If initialMinimumSize.IsEmpty Then
            MinimumSize = Size
        End If

        ' Adding the timer to components ties its disposal to the form's.
        components.Add(_bluetoothTimer)
        _bluetoothTimer.Start()
        ClassWindowStateManager.RestoreWindowState(Me, Nothing, True)
        ColumnText.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        DataGridViewChat.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        ColumnText.CellTemplate = New ClassChatMorseMarksCell()

        If _chatService IsNot Nothing Then
            AddHandler _chatService.OnMessageWithPlayback, AddressOf Chat_OnMessageWithPlayback
            AddHandler _chatService.OnPresenceChange, AddressOf Chat_OnPresenceChange
            AddHandler _chatService.OnQsyReceived, AddressOf Chat_OnQsyReceived
            AddHandler _chatService.OnAdminInfoReceived, AddressOf Chat_OnAdminInfoReceived
            AddHandler _chatService.OnAdminListenOnlyReceived, AddressOf Chat_OnAdminListenOnlyReceived
            AddHandler _chatService.OnAdminPlayMessagesAsCwReceived, AddressOf Chat_OnAdminPlayMessagesAsCwReceived
            AddHandler _chatService.OnAdminNoMessageOutputReceived, AddressOf Chat_OnAdminNoMessageOutputReceived
            AddHandler _chatService.OnRoomAccessChanged, AddressOf Chat_RoomAccessChanged
            ' A prompt that is already set is kept; otherwise the room-key dialog is shown over
            ' this window.
            If _chatService.RoomKeyPrompt Is Nothing Then
                _chatService.RoomKeyPrompt = Function(room As String, callsign As String) FormChatRoomAccess.PromptAsync(Me, _chatService, room, callsign)
            End If
            InitializeMorseSettings()

            InitializeTimingPipeline()

            ' Disable admin listen-only checkbox until a channel is selected
            CBAdminAllOthersListen.Enabled = False
            If IsHardwareConnected() Then
                ' The checkbox follows the decoder's real connection state, not just the hardware
                ' check above.
                Await OpenFormSimpleDecoder()
                ' Sync checkbox with actual decoder state
                CBUseBoxAudio.Checked = _decodingForm IsNot Nothing AndAlso _decodingForm.IsHardwareConnected
            Else
                SwitchToPcAudioFallback("No BrateNia Box detected. Using sound card output.")
            End If
            If _connectOnLoad Then
                ' The connection flow runs on a thread pool thread without being awaited, so Load
                ' finishes at once.
                Task.Run(AddressOf StartConnectionFlow)
            End If
        End If
    End Sub

    Private Async Function OpenFormSimpleDecoder() As Task
        Try
            ' An existing decoder form is reused unless it was disposed; box status handlers are
            ' attached only when a new form is created.
            If _decodingForm Is Nothing OrElse _decodingForm.IsDisposed Then
                _decodingForm = New FormDecoding()
                AddHandler _decodingForm.BoxConnectionStatusChanged, AddressOf Decoder_BoxConnectionStatusChanged
                AddHandler _decodingForm.BoxDiagnosticReceived, AddressOf Decoder_BoxDiagnosticReceived
                _decodingForm.StartPosition = FormStartPosition.WindowsDefaultLocation
                _decodingForm.AllowClose = True ' can be closed independently
                _decodingForm.Show()
            Else
                _decodingForm.AllowClose = True ' reset flag when reopened
                _decodingForm.Show()
            End If
            ' The decoder is cleared each time it is opened or reused, before training mode is
            ' enabled.
            _decodingForm.ClearData(True)

            AddHandler _decodingForm.SignalDetected, AddressOf Decoder_SignalDetected

            Await _decodingForm.EnableTrainingModeAsync()

        Catch ex As Exception

        End Try


    End Function

    Public Async Function JoinFromSelectionAsync(callsign As String, frequency As String, Optional adminCallsign As String = "", Optional adminListenOnly As Boolean = False, Optional isAdmin As Boolean = False) As Task
        If IsClosingChat Then Return
        ' Room access is prepared before the form is disabled; the Finally block below re-enables
        ' the form unless the chat is closing.
        Await _chatService.PrepareRoomAccessAsync(frequency, callsign, False)
        Enabled = False
        Try
            _currentCallsign = callsign
            _currentFrequency = frequency
            _originalFrequency = frequency
            _isPrivate = False
            If String.IsNullOrWhiteSpace(adminCallsign) Then
                ResetAdminContext()
            Else
                ApplyAdminContext(adminCallsign, isAdmin, adminListenOnly)
            End If
            ' The suppress flag is set around the reset of the private checkbox, so the checkbox
            ' handler can tell this change came from code.
            _suppressPrivateToggle = True
            CheckBoxPrivate.Checked = False
            _suppressPrivateToggle = False

            Await _chatService.ConnectAsync()
            Await _chatService.JoinRoomAsync(_currentFrequency, _currentCallsign)
            ' After the awaits the form may have been closed, so the keep-alive starts only if it
            ' is still alive.
            If Not IsDisposed AndAlso Not Disposing AndAlso Not IsClosingChat Then
                _bluetoothStoppedByUser = False
                _bluetoothKeepAlive.Start(1.0F)
                _bluetoothListening = True
            End If


            ' Admin info and listen-only state are sent only after the join completes, so they
            ' reach the joined room.
            If _isAdmin Then
                Await _chatService.SendAdminInfoAsync()
                If _adminListenOnlyActive Then
                    Await _chatService.SendAdminListenOnlyAsync(True)
                End If
            End If
            Dim updateTitle = Sub() Text = $"{ClassChatRoomNames.DisplayName(_currentFrequency)} - {_currentCallsign}"
            ' After the awaits this may run off the UI thread, so the title is set through Invoke
            ' when needed.
            If InvokeRequired Then
                Invoke(updateTitle)
            Else
                updateTitle()
            End If
        Finally
            If Not IsDisposed Then
                Enabled = Not IsClosingChat
            End If
        End Try
    End Function
End Class
End Namespace
