' Runs a chat window for CW rooms, covering its construction, dark-themed shell, Morse speed and
' tone settings, and the handlers for incoming chat, QSY and admin events. Service and decoder
' events may arrive off the UI thread, so each handler first re-enters itself on the UI thread,
' then drops blocked senders and adds a row to the chat grid. Chat messages can also schedule a
' symbol row and always queue Morse playback. Admin events update shared flags such as
' _adminListenOnlyActive, which ApplyAdminListenOnlyState reads. Checkbox writes made by code are
' wrapped in suppress flags so that change handlers can tell them apart from user clicks.
Imports System.Threading

Imports Newtonsoft.Json.Linq

Namespace CW1
Partial Public Class FormChat
    Inherits ClassRemoteControlV2FormBase

    Private _safetyMenuUser As String = ""
    Private _activeMessageUser As String = ""
    Private _isPrivate As Boolean = False
    Private _connectOnLoad As Boolean = True
    Private _leaveOnClose As Boolean = True
    ''' <summary>
    ''' Each suppress flag is set around a checkbox change made by code, as InitializeMorseSettings
    ''' does with _suppressAdminCwChange, so the matching handler can ignore that change.
    ''' </summary>
    Private _suppressPrivateToggle As Boolean = False
    Private _suppressAdminListenChange As Boolean = False
    Private _suppressAdminCwChange As Boolean = False
    Private _suppressNoMessageOutputChange As Boolean = False
    Private _channelAdminCallsign As String = ""
    Private _isAdmin As Boolean = False
    Private _adminListenOnlyActive As Boolean = False
    Private _adminPlayMessagesAsCwActive As Boolean = False
    Private _adminNoMessageOutputActive As Boolean = False
    Private _previousPlayMessagesAsCw As Boolean = False
    Private _previousNoMessageOutput As Boolean = False
    ''' <summary>
    ''' Participant maps use case-sensitive Ordinal keys, unlike the BOX and symbol maps below,
    ''' which ignore case, so callsigns differing only in case stay separate here.
    ''' </summary>
    Private _participantStatuses As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private _participantFrequencies As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Private _participantDataLock As Object = New Object()
    Private _morsePlayer As New ClassMorsePlayer()
    Private _bluetoothKeepAlive As New ClassBluetoothCwKeepAlive("CW Chat")
    ''' <summary>
    ''' A WinForms timer, so its Tick runs on the UI thread, every 500 ms.
    ''' </summary>
    Private WithEvents _bluetoothTimer As New System.Windows.Forms.Timer() With {.Interval = 500}
    Private _morseQueue As New Queue(Of MorseQueueItem)()
    Private _morseQueueLock As Object = New Object()
    Private _morseQueueRunning As Boolean = False
    Private _morseQueueCts As New CancellationTokenSource()
    ''' <summary>
    ''' Both tasks start already completed, so awaiting them before any playback has run returns at
    ''' once.
    ''' </summary>
    Private _morseQueueTask As Task = Task.CompletedTask
    Private _boxStopTask As Task = Task.CompletedTask
    ''' <summary>
    ''' Starts at DateTime.MinValue, so any elapsed-time check against it reads as very long until a
    ''' playback sets it.
    ''' </summary>
    Private _lastMorseEndUtc As DateTime = DateTime.MinValue
    Private _toneRandom As New Random()
    Private _useBoxAudio As Boolean = False
    Private _boxTimingSender As String = ""
    ''' <summary>
    ''' Ticks every 100 ms on the UI thread, with pending BOX timings kept per sender in the three
    ''' maps below.
    ''' </summary>
    Private WithEvents _boxReceiveTimer As New System.Windows.Forms.Timer() With {.Interval = 100}
    Private _boxReceivePending As New Dictionary(Of String, List(Of ClassTiming))(StringComparer.OrdinalIgnoreCase)
    Private _boxReceiveLast As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)
    Private _boxReceiveSequence As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
    Private _decoderTimingLock As Object = New Object()
    Private _lastTimingIndex As Integer = 0
    Private _outgoingSequenceNumber As Long = 0L
    Private _activePlaybackSender As String = ""
    Private _symbolRows As New Dictionary(Of String, DataGridViewRow)(StringComparer.OrdinalIgnoreCase)
    Private _symbolBlanked As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private _symbolRowsLock As Object = New Object()
    ''' <summary>
    ''' Holds a sequence number and a timestamp per sender, keyed without regard to case.
    ''' </summary>
    Private _symbolReceiveSequences As New Dictionary(Of String, (Long, DateTime))(StringComparer.OrdinalIgnoreCase)
    Private _decodedHoverText As String = ""
    Private _playMessagesAsCwLoaded As Boolean = False
    Private _textSymbolRenders As New Dictionary(Of String, TextSymbolRender)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Parameterless form: InitializeV2Shell is skipped inside the designer host so the designer
    ''' can render the form, and no callsign or service is set.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            InitializeV2Shell()
            Sizable = True
        End If
    End Sub

    ''' <summary>
    ''' Builds its own ChatService and leaves _connectOnLoad and _leaveOnClose at True.
    ''' </summary>
    Public Sub New(callsign As String, frequency As String)
        InitializeComponent()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            InitializeV2Shell()
            Sizable = True
            _currentCallsign = callsign
            _currentFrequency = frequency
            ' Both start equal; _originalFrequency is a separate field, so later reassignment of
            ' _currentFrequency leaves it unchanged.
            _originalFrequency = frequency
            _chatService = New ChatService()
            Text = $"{ClassChatRoomNames.DisplayName(_currentFrequency)} - {_currentCallsign}"
        End If
    End Sub

    ''' <summary>
    ''' Uses a ChatService passed in by the caller and sets _connectOnLoad and _leaveOnClose to
    ''' False, unlike the other constructors.
    ''' </summary>
    Public Sub New(callsign As String, frequency As String, chatService As ChatService)
        InitializeComponent()
        If Not ClassDesignerHelper.IsInDesignerHost() Then
            InitializeV2Shell()
            Sizable = True
            _currentCallsign = callsign
            _currentFrequency = frequency
            _originalFrequency = frequency
            _chatService = chatService
            _connectOnLoad = False
            _leaveOnClose = False
            Text = $"{ClassChatRoomNames.DisplayName(_currentFrequency)} - {_currentCallsign}"
        End If
    End Sub

    Private Sub InitializeV2Shell()
        ' The chrome bar is a 40 px strip at the top; its Top, Left and Right anchors make it
        ' stretch with the form's width.
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New System.Drawing.Point(0, 0),
            .Size = New System.Drawing.Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "MORSECHAT"
        }
        Controls.Add(_chromeBar)
        ' BringToFront keeps the bar above designer-placed controls that overlap the top 40 px.
        _chromeBar.BringToFront()
        ' Seeds the bar with the current title; from here on, OnTextChanged keeps the two in step.
        _chromeBar.StatusText = Text
        ClassRemoteControlV2MenuRenderer.Apply(ChatContextMenu)
        StyleControlsRecursive(Me)
        ' The lambdas are evaluated on demand, so BoxKeyerPanel always sees the current
        ' _decodingForm. The first two report not connected and 0 WPM when no live decoding form
        ' exists.
        BoxKeyerPanel.BindState(
            Function() _decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed AndAlso _decodingForm.IsHardwareConnected,
            Function() If(_decodingForm IsNot Nothing AndAlso Not _decodingForm.IsDisposed, _decodingForm.LastKnownKeyerWpm, 0),
            Function(wpm As Integer) _decodingForm.SetKeyerWpmAsync(wpm))
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' The null check covers Text changes made before the chrome bar exists, such as those set
        ' by InitializeComponent.
        If _chromeBar IsNot Nothing Then _chromeBar.StatusText = Text
    End Sub

    ''' <summary>
    ''' Walks the control tree depth first. Labels are recolored only while they still have a
    ''' default fore color, so colors set in the designer survive.
    ''' </summary>
    Private Sub StyleControlsRecursive(parent As Control)
        For Each child As Control In parent.Controls
            Select Case True
                Case TypeOf child Is Label
                    Dim lbl = DirectCast(child, Label)
                    lbl.BackColor = Color.Transparent
                    If lbl.ForeColor = SystemColors.ControlText OrElse lbl.ForeColor = Control.DefaultForeColor Then
                        lbl.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    End If
                Case TypeOf child Is CheckBox
                    child.ForeColor = ClassRemoteControlV2Theme.EngravedLight
                    child.BackColor = Color.Transparent
                Case TypeOf child Is ComboBox
                    Dim combo = DirectCast(child, ComboBox)
                    combo.FlatStyle = FlatStyle.Flat
                    combo.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    combo.ForeColor = ClassRemoteControlV2Theme.ButtonText
                Case TypeOf child Is TextBox
                    Dim textField = DirectCast(child, TextBox)
                    textField.BorderStyle = BorderStyle.FixedSingle
                    textField.BackColor = ClassRemoteControlV2Theme.ReadoutWell
                    textField.ForeColor = ClassRemoteControlV2Theme.DigitActive
                Case TypeOf child Is DataGridView
                    StyleGridDark(DirectCast(child, DataGridView))
            End Select

            ' Recurses into every container, whatever its type, so nested panels get the same
            ' styling.
            If child.HasChildren Then StyleControlsRecursive(child)
        Next
    End Sub

    Private Shared Sub StyleGridDark(grid As DataGridView)
        grid.BackgroundColor = ClassRemoteControlV2Theme.PanelBase
        grid.BorderStyle = BorderStyle.None
        ' Header colors set below take effect only with header visual styles turned off.
        grid.EnableHeadersVisualStyles = False
        grid.GridColor = ClassRemoteControlV2Theme.SurfaceDivider
        grid.ColumnHeadersDefaultCellStyle.BackColor = ClassRemoteControlV2Theme.ChromeBar
        grid.ColumnHeadersDefaultCellStyle.ForeColor = ClassRemoteControlV2Theme.EngravedLight
        grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = ClassRemoteControlV2Theme.ChromeBar
        grid.DefaultCellStyle.BackColor = ClassRemoteControlV2Theme.Surface
        grid.DefaultCellStyle.ForeColor = ClassRemoteControlV2Theme.TextPrimary
        grid.DefaultCellStyle.SelectionBackColor = ClassRemoteControlV2Theme.SurfaceSelected
        grid.DefaultCellStyle.SelectionForeColor = ClassRemoteControlV2Theme.TextStrong
        ' Copies the default back color to plain rows, so only alternate rows use
        ' SurfaceAlternate.
        grid.RowsDefaultCellStyle.BackColor = grid.DefaultCellStyle.BackColor
        grid.AlternatingRowsDefaultCellStyle.BackColor = ClassRemoteControlV2Theme.SurfaceAlternate
    End Sub

    ''' <summary>
    ''' Returns the flag of the first open FormMain found, or False when none is open.
    ''' </summary>
    Private Function IsHardwareConnected() As Boolean
        For Each form As Form In Application.OpenForms

            Dim mainForm = TryCast(form, FormMain)
            If mainForm IsNot Nothing Then
                Return mainForm.HardwareIsConnected
            End If

        Next form

        Return False
    End Function

    Private Sub Decoder_BoxConnectionStatusChanged(connected As Boolean, message As String)
        ' Checked before BeginInvoke so a closing form never posts work to a destroyed handle.
        If IsDisposed OrElse Disposing OrElse Not IsHandleCreated Then Return

        If InvokeRequired Then
            ' BeginInvoke does not block the caller; the call repeats on the UI thread and passes
            ' the check above.
            BeginInvoke(Sub() Decoder_BoxConnectionStatusChanged(connected, message))
            Return
        End If

        BoxKeyerPanel.RefreshBoxState()

        ' Kill any queued/in-flight audio the moment the BOX disconnects, so
        ' per-message "Send As Tones" and Play Tone playbacks stop. A reconnect
        ' must not resume a stale queue.
        If Not connected Then
            _boxAudioGeneration += 1
            StopMessagePlaybackAsync()

            ' The disconnect message replaces the title in the bar until the next Text change, and
            ' the Return skips the BOX audio auto-select below.
            If _chromeBar IsNot Nothing Then _chromeBar.StatusText = message
            Return
        End If

        ' A connect brings data over the BOX path; let it become the default
        ' output route unless the user has already made an explicit choice.
        If Not _boxAudioChosen Then CBUseBoxAudio.Checked = True
    End Sub

    Private Sub InitializeMorseSettings()
        ComboBoxFrequency.Items.Clear()
        ' Fills frequencies from FrequencyMinHz to FrequencyMaxHz in 10 Hz steps, and WPM from 5
        ' to WpmMax.
        For frequency = FrequencyMinHz To FrequencyMaxHz Step 10
            ComboBoxFrequency.Items.Add(frequency)
        Next

        ComboBoxWPM.Items.Clear()
        For wpm = 5 To WpmMax
            ComboBoxWPM.Items.Add(wpm)
        Next

        Dim selectedFrequency As Integer = FrequencyDefaultHz
        Dim selectedWpm As Integer = 20

        Try
            ' A stored value that can't convert, or that lies outside the range, falls back to the
            ' default.
            Dim savedFrequency As Integer = CInt(ClassGeneralSettingsStore.FormChatFrequency)
            If savedFrequency >= FrequencyMinHz AndAlso savedFrequency <= FrequencyMaxHz Then selectedFrequency = savedFrequency
        Catch
            selectedFrequency = FrequencyDefaultHz
        End Try

        Try
            Dim savedWpm As Integer = CInt(ClassGeneralSettingsStore.FormChatWPM)
            If savedWpm >= 5 AndAlso savedWpm <= WpmMax Then selectedWpm = savedWpm
        Catch
            selectedWpm = 20
        End Try

        ComboBoxFrequency.SelectedItem = selectedFrequency
        ' A saved value can pass the range check and still miss the 10 Hz grid, for example
        ' FrequencyMinHz + 5. SelectedItem then matches nothing, the index stays -1, and the
        ' default is selected instead.
        If ComboBoxFrequency.SelectedIndex = -1 Then ComboBoxFrequency.SelectedItem = FrequencyDefaultHz

        ComboBoxWPM.SelectedItem = selectedWpm
        If ComboBoxWPM.SelectedIndex = -1 Then ComboBoxWPM.SelectedItem = 20

        SetPlayback(New ClassChatPlayback(GetSelectedWpm(), CInt(ClassGeneralSettingsStore.FormChatFarnsworthWPM)))

        Try
            ' Raised while the saved value is loaded, so the checkbox handler treats this change
            ' as coming from code rather than from the user.
            _suppressAdminCwChange = True
            CBPlayMessagesAsCW.Checked = ClassGeneralSettingsStore.FormChatPlayMessagesAsCw
        Catch ex As Exception
        Finally
            _suppressAdminCwChange = False
        End Try
        ' Set even when loading threw, because the exception is swallowed; it marks that loading
        ' has finished.
        _playMessagesAsCwLoaded = True

        ' "Use BOX Audio" is never persisted; each session starts with it off.
        ' The connect handler turns it on once decode data is flowing over the
        ' BOX path.
        CBUseBoxAudio.Checked = False
    End Sub

    Private Sub Chat_OnMessageReceived(user As String, text As String, ts As DateTime)
        ' Passes Nothing as the room config, so playback timing comes from whatever TryRead
        ' returns for it or from SelectedPlayback.
        Chat_OnMessageWithPlayback(user, text, ts, Nothing)
    End Sub

    ' Displays the message AND starts CW playback in one hop. For the room
    ' admin, playback timing is read from the config of the room the message
    ' arrived in; otherwise the locally selected playback is used.
    Private Sub Chat_OnMessageWithPlayback(user As String, text As String, ts As DateTime, classroom As JObject)
        If InvokeRequired Then
            ' Invoke is synchronous, so the caller's thread waits until the UI thread has handled
            ' the message.
            Invoke(Sub() Chat_OnMessageWithPlayback(user, text, ts, classroom))
            Return
        End If
        ' Blocked senders get nothing: no row, no status update and no playback. Blocked text
        ' shows the filtered message only and then returns.
        If ClassChatSafety.Current.IsBlocked(user) Then Return
        If ClassChatSafety.HasBlockedText(text) Then
            AddToChat(user, ClassChatSafety.Current.FilteredMessage, ts)
            Return
        End If
        ' Any unfinished symbol render and open symbol row for this sender end before the new
        ' message begins.
        CancelTextSymbolRender(user)
        If _symbolRenderer IsNot Nothing Then _symbolRenderer.CloseRow(user)

        Dim symbolSchedule As ClassMorseSymbolRenderer.TextMorseSchedule = Nothing
        Dim playback As ClassChatPlayback = If(IsRoomAdminCall(user), ClassChatPlayback.TryRead(classroom), Nothing)
        If playback Is Nothing Then playback = SelectedPlayback()
        If ShouldDrawTextAsSymbols(user, text) Then
            symbolSchedule = playback.BuildSchedule(text)
            ' An empty schedule counts as none, so no symbol row is opened for text that produces
            ' no Morse elements.
            If symbolSchedule.Elements.Count = 0 Then symbolSchedule = Nothing
        End If

        ' The symbol row opens before the chat row is added, and rendering starts only after the
        ' chat row and status update.
        If symbolSchedule IsNot Nothing Then SymbolRow_Opened(user, ts)

        AddToChat(user, GetDisplayText(user, text), ts)
        UpdateParticipantStatusFromBroadcast(user, text)

        If symbolSchedule IsNot Nothing Then RenderTextAsSymbols(user, symbolSchedule)

        ' Playback is queued whether or not symbols are drawn, using the same playback chosen
        ' above.
        EnqueueMorseMessageProfile(user, text, False, playback)
    End Sub

    Private Sub Chat_OnQsyReceived(user As String, targetRoom As String)
        If InvokeRequired Then
            Invoke(Sub() Chat_OnQsyReceived(user, targetRoom))
            Return
        End If
        If ClassChatSafety.Current.IsBlocked(user) Then Return

        ' Display as a normal chat message; a private channel is not named.
        ' Tag the row with the target so a double-click jumps there.
        Dim body As String
        ' Targets starting with "PQ-", in any case, are shown without the room name; a null target
        ' takes the named branch.
        If targetRoom IsNot Nothing AndAlso targetRoom.StartsWith("PQ-", StringComparison.OrdinalIgnoreCase) Then
            body = "QSY REQUEST: private channel — double-click to follow"
        Else
            body = $"QSY REQUEST: {ClassChatRoomNames.DisplayName(targetRoom)}"
        End If

        ' The row is stamped with the local receive time in UTC, because the QSY event carries no
        ' timestamp.
        Dim addedRowIndex As Integer = AddToChatReturningIndex(user, body, DateTime.UtcNow)
        ' An index of -1 means the sender is blocked or the grid is unavailable, so no tag is set.
        If addedRowIndex >= 0 AndAlso addedRowIndex < DataGridViewChat.Rows.Count Then
            DataGridViewChat.Rows(addedRowIndex).Tag = targetRoom
        End If
    End Sub

    ''' <summary>
    ''' Returns the new row index, or -1 when the sender is blocked or the grid has no live handle.
    ''' </summary>
    Private Function AddToChatReturningIndex(user As String, text As String, Optional ts As Date = Nothing) As Integer
        If ClassChatSafety.Current.IsBlocked(user) Then Return -1
        If DataGridViewChat Is Nothing OrElse DataGridViewChat.IsDisposed OrElse Not DataGridViewChat.IsHandleCreated Then Return -1

        If DataGridViewChat.InvokeRequired Then
            Dim state As Integer = -1
            ' Calls itself again on the grid's thread and hands that call's index back to the
            ' caller.
            DataGridViewChat.Invoke(Sub()
                                        state = AddToChatReturningIndex(user, text, ts)
                                    End Sub)
            Return state
        End If
        ' An omitted ts arrives as Nothing, which is Date.MinValue, and is replaced by the current
        ' UTC time.
        If ts = Nothing Then ts = DateTime.UtcNow
        ' ToUniversalTime treats Local and Unspecified values as local time, so both display and
        ' tag hold UTC. A value of kind Utc is left unchanged.
        Dim clockText = ts.ToUniversalTime.ToString("HH:mm")
        Dim newIndex = DataGridViewChat.Rows.Add(clockText, user, text)
        DataGridViewChat.Rows(newIndex).Cells(0).Tag = ts.ToUniversalTime
        TrimChatGridRows()
        If newIndex >= 0 Then
            ' Scrolls to the last row so the newest message stays visible.
            DataGridViewChat.FirstDisplayedScrollingRowIndex = Math.Max(0, DataGridViewChat.Rows.Count - 1)
        End If
        Return newIndex
    End Function

    Private Sub Chat_OnAdminInfoReceived(adminUser As String)
        If InvokeRequired Then
            Invoke(Sub() Chat_OnAdminInfoReceived(adminUser))
            Return
        End If

        ' Admin rights come from a case-insensitive callsign match, and the current listen-only
        ' state is kept.
        ApplyAdminContext(adminUser, String.Equals(adminUser, _currentCallsign, StringComparison.OrdinalIgnoreCase), _adminListenOnlyActive)
    End Sub

    Private Sub Chat_OnAdminListenOnlyReceived(adminUser As String, enabled As Boolean)
        If InvokeRequired Then
            Invoke(Sub() Chat_OnAdminListenOnlyReceived(adminUser, enabled))
            Return
        End If

        ' A blank admin name is ignored, leaving the admin context unchanged.
        If String.IsNullOrWhiteSpace(adminUser) Then Return
        ApplyAdminContext(adminUser, String.Equals(adminUser, _currentCallsign, StringComparison.OrdinalIgnoreCase), enabled)
    End Sub

    Private Sub Chat_OnAdminPlayMessagesAsCwReceived(adminUser As String, enabled As Boolean)
        If InvokeRequired Then
            Invoke(Sub() Chat_OnAdminPlayMessagesAsCwReceived(adminUser, enabled))
            Return
        End If

        If String.IsNullOrWhiteSpace(adminUser) Then Return
        ' Stores the flag, then reapplies the listen-only state so the UI is recomputed with it;
        ' the next handler follows the same pattern.
        _adminPlayMessagesAsCwActive = enabled
        ApplyAdminListenOnlyState(_adminListenOnlyActive)
    End Sub

    Private Sub Chat_OnAdminNoMessageOutputReceived(adminUser As String, enabled As Boolean)
        If InvokeRequired Then
            Invoke(Sub() Chat_OnAdminNoMessageOutputReceived(adminUser, enabled))
            Return
        End If

        If String.IsNullOrWhiteSpace(adminUser) Then Return
        _adminNoMessageOutputActive = enabled
        ApplyAdminListenOnlyState(_adminListenOnlyActive)
    End Sub

    Private Sub Decoder_SignalDetected()
    End Sub

End Class
End Namespace
