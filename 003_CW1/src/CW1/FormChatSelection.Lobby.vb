Imports Newtonsoft.Json.Linq

Namespace CW1
Partial Public Class FormChatSelection
    Inherits ClassRemoteControlV2FormBase

    Private components As System.ComponentModel.IContainer
    Private _chromeBar As ClassRemoteControlV2ChromeBar
    Private _activeChat As FormChat
    Private _allowClose As Boolean
    Private _disconnectRequested As Boolean
    Private _disconnectTask As Task
    ' The running login, create, join or private-QSO step; Nothing when none runs.
    Private _sessionOperation As TaskCompletionSource(Of Boolean)
    Private _messageSendPending As Boolean

    Private Sub InitializeV2Shell()
        _chromeBar = New ClassRemoteControlV2ChromeBar With {
            .Location = New Point(0, 0),
            .Size = New Size(ClientSize.Width, 40),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .BrandText = "MORSE CHAT"
        }
        Controls.Add(_chromeBar)
        _chromeBar.BringToFront()
    End Sub

    Private Sub FormChatSelection_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ClassDesignerHelper.IsInDesignerHost() Then Return
        ClassWindowStateManager.RestoreWindowState(Me, Nothing, True)
        _suppressCallsignTextChange = True
        TextBoxCallsign.Text = ClassGeneralSettingsStore.ChatCallsign
        _suppressCallsignTextChange = False
        Dim lastRoom = LoadLastChannels()(0).Trim()
        If lastRoom.Length > 0 Then _dynamicChannels.Add(lastRoom)
        InitializeFrequencyItems()
        If lastRoom.Length > 0 Then ComboBoxFrequency.SelectedItem = ComboBoxFrequency.Items.OfType(Of ClassChatRoomNames.RoomOption)().First(Function(o) ClassChatRoomNames.SameRoom(o.Channel, lastRoom))
        _dynamicChannels.Clear()
        PnlPrivateQsoBanner.Visible = False
        SetChatSessionControlsEnabled()
    End Sub

    Private Sub FormChatSelection_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        components?.Dispose()
    End Sub

    '───────────────────────────── session ─────────────────────────────

    Private Sub CreateChatService()
        _chatService = New ChatService()
        AddHandler _chatService.OnLobbyPresenceChange, AddressOf Chat_OnLobbyPresenceChange
        AddHandler _chatService.OnLobbyMessageReceived, AddressOf Chat_OnLobbyMessageReceived
        AddHandler _chatService.OnLobbyPrivateQsoReceived, AddressOf Chat_OnLobbyPrivateQsoReceived
        AddHandler _chatService.OnLobbyStatusReceived, AddressOf Chat_OnLobbyStatusReceived
        _chatService.RoomKeyPrompt = Function(room As String, callsign As String) FormChatRoomAccess.PromptAsync(Me, _chatService, room, callsign)
    End Sub

    Private Function BeginSessionOperation() As Boolean
        If _sessionOperation IsNot Nothing OrElse _disconnectRequested Then Return False
        _sessionOperation = New TaskCompletionSource(Of Boolean)()
        SetChatSessionControlsEnabled()
        Return True
    End Function

    Private Sub EndSessionOperation()
        Dim operation = _sessionOperation
        _sessionOperation = Nothing
        operation?.TrySetResult(True)
        If Not IsDisposed Then SetChatSessionControlsEnabled()
    End Sub

    ''' <summary>Leaves the room and the lobby once; later calls share the same task.</summary>
    Private Function DisconnectSessionAsync() As Task
        If _disconnectTask Is Nothing Then
            _disconnectRequested = True
            SetChatSessionControlsEnabled()
            _disconnectTask = DisconnectSessionCoreAsync()
        End If
        Return _disconnectTask
    End Function

    Private Sub SetChatSessionControlsEnabled()
        Dim idle = _sessionOperation Is Nothing AndAlso Not _disconnectRequested
        BtnLogin.Enabled = Not _isLoggedIn AndAlso idle
        ButtonJoin.Enabled = _isLoggedIn AndAlso idle
        BtnCreateAndJoin.Enabled = _isLoggedIn AndAlso idle
        TBNewChannelName.Enabled = _isLoggedIn AndAlso idle
        BtnRequestPrivateQso.Enabled = _isLoggedIn AndAlso idle
        BtnSend.Enabled = _isLoggedIn AndAlso Not _messageSendPending AndAlso Not _disconnectRequested
        TBSend.Enabled = _isLoggedIn AndAlso Not _disconnectRequested
        BtnDisconnect.Enabled = _isLoggedIn AndAlso Not _disconnectRequested
        TextBoxCallsign.ReadOnly = _isLoggedIn
    End Sub

    ''' <summary>A callsign or name of 2 to 20 letters, digits, '/', '-' or '_'.</summary>
    Private Function ValidateCallsignInput(callsign As String) As Boolean
        Dim value = If(callsign, "").Trim()
        If value.Length >= 2 AndAlso value.Length <= 20 AndAlso value.All(Function(c) Char.IsLetterOrDigit(c) OrElse "/-_".Contains(c)) Then Return True
        MessageBox.Show("Enter a callsign or name of 2 to 20 letters, digits, '/', '-' or '_'.")
        Return False
    End Function

    ''' <summary>The operators in the lobby once its first presence snapshot has arrived.</summary>
    Private Async Function GetLobbyUsersAsync() As Task(Of List(Of String))
        Await Task.Delay(500)
        Return _chatService.GetLobbyLocationsSnapshot().Keys.ToList()
    End Function

    Private Function IsDecoderDependentFormOpen() As Boolean
        Return Application.OpenForms.Cast(Of Form)().Any(Function(f) f IsNot _activeChat AndAlso Not f.IsDisposed AndAlso
            (TypeOf f Is FormMorseChat OrElse TypeOf f Is FormChat OrElse TypeOf f Is FormDecoding))
    End Function

    Private Sub EnsureActiveChat(callsign As String, room As String)
        If _activeChat IsNot Nothing AndAlso Not _activeChat.IsDisposed Then Return
        _activeChat = New FormChat(callsign, room, _chatService) With {.DisconnectSession = AddressOf DisconnectSessionAsync}
        _activeChat.Show()
    End Sub

    ' The last joined and the last created room, one a line, restored as the lobby opens.
    Private Shared ReadOnly Property LastChannelsFile As String
        Get
            Return IO.Path.Combine(ClassAppDataPaths.GetRoot(), "chat-last-rooms.txt")
        End Get
    End Property

    Private Shared Function LoadLastChannels() As String()
        Try
            If IO.File.Exists(LastChannelsFile) Then Return (IO.File.ReadAllText(LastChannelsFile) & vbLf).Split(ChrW(10))
        Catch
        End Try
        Return {"", ""}
    End Function

    Private Shared Sub SaveLastChannels(lastRoom As String, lastCreated As String)
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(LastChannelsFile))
            IO.File.WriteAllText(LastChannelsFile, lastRoom & vbLf & lastCreated)
        Catch
        End Try
    End Sub

    Private Sub SaveLastChannel(room As String)
        SaveLastChannels(room, LoadLastChannels()(1))
    End Sub

    Private Sub SaveLastCreatedChannel(room As String)
        SaveLastChannels(LoadLastChannels()(0), room)
    End Sub

    '───────────────────────────── rooms ─────────────────────────────

    ''' <summary>The presets, then every occupied custom room; the selection stays where it can.</summary>
    Private Sub InitializeFrequencyItems()
        Dim selected = TryCast(ComboBoxFrequency.SelectedItem, ClassChatRoomNames.RoomOption)?.Channel
        Dim options As New List(Of ClassChatRoomNames.RoomOption)(_frequencyOptions)
        For Each room In _dynamicChannels
            If Not options.Any(Function(o) ClassChatRoomNames.SameRoom(o.Channel, room)) Then options.Add(New ClassChatRoomNames.RoomOption(room))
        Next
        ComboBoxFrequency.BeginUpdate()
        ComboBoxFrequency.Items.Clear()
        ComboBoxFrequency.Items.AddRange(options.ToArray())
        Dim keep = options.FirstOrDefault(Function(o) selected IsNot Nothing AndAlso ClassChatRoomNames.SameRoom(o.Channel, selected))
        ComboBoxFrequency.SelectedItem = If(keep, options.First(Function(o) o.Channel = ClassChatRoomNames.DefaultRoom))
        ComboBoxFrequency.EndUpdate()
    End Sub

    ''' <summary>The room the lobby's list selects, and whether it is a preset.</summary>
    Private Sub ParseFrequencySelection(text As String, ByRef frequency As String, ByRef description As String)
        Dim selected = TryCast(ComboBoxFrequency.SelectedItem, ClassChatRoomNames.RoomOption)
        frequency = If(selected?.Channel, ClassChatRoomNames.Normalize(text))
        Dim room = frequency
        description = If(_frequencyOptions.Any(Function(o) ClassChatRoomNames.SameRoom(o.Channel, room)), "Preset", "Custom")
    End Sub

    ''' <summary>The owner the occupants of the room name; "" when none does.</summary>
    Private Function RetainedRoomAdmin(room As String) As String
        Dim admin As String = Nothing
        Return If(_dynamicChannelAdmins.TryGetValue(If(room, ""), admin), admin, "")
    End Function

    ''' <summary>Lists a room this session created, with its creator as owner, and selects it.</summary>
    Private Sub UpdateChannelDisplay(room As String, admin As String)
        _dynamicChannels.Add(room)
        _dynamicChannelAdmins(room) = admin
        InitializeFrequencyItems()
        ComboBoxFrequency.SelectedItem = ComboBoxFrequency.Items.OfType(Of ClassChatRoomNames.RoomOption)().First(Function(o) ClassChatRoomNames.SameRoom(o.Channel, room))
    End Sub

    '───────────────────────────── lobby events ─────────────────────────────

    ''' <summary>Rebuilds the room list and its owners from the lobby's confirmed presence: a room
    ''' is listed while someone is in it, and keeps its owner until the last occupant leaves.</summary>
    Private Sub Chat_OnLobbyPresenceChange(users As List(Of String))
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Chat_OnLobbyPresenceChange(users)))
            Return
        End If
        If _chatService Is Nothing Then Return
        Dim occupied = _chatService.GetLobbyOccupiedRooms()
        _occupiedRooms.Clear()
        _occupiedRooms.UnionWith(occupied)
        _dynamicChannels.Clear()
        _dynamicChannels.UnionWith(occupied.Where(Function(room) Not _frequencyOptions.Any(Function(o) ClassChatRoomNames.SameRoom(o.Channel, room))))
        Dim named = _chatService.GetLobbyRoomAdmins()
        For Each room In _dynamicChannelAdmins.Keys.ToList()
            If Not _occupiedRooms.Contains(room) Then _dynamicChannelAdmins.Remove(room)
        Next
        For Each pair In named
            _dynamicChannelAdmins(pair.Key) = pair.Value
        Next
        InitializeFrequencyItems()
        RenderParticipantGrid()
    End Sub

    Private Sub Chat_OnLobbyMessageReceived(user As String, text As String, timestamp As DateTime)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Chat_OnLobbyMessageReceived(user, text, timestamp)))
            Return
        End If
        If ClassChatSafety.Current.IsBlocked(user) Then Return
        Dim shown = If(ClassChatSafety.HasBlockedText(text), ClassChatSafety.Current.FilteredMessage, text)
        DataGridViewLobbyChat.Rows.Add(timestamp.ToUniversalTime().ToString("HH:mm"), user, shown)
        DataGridViewLobbyChat.FirstDisplayedScrollingRowIndex = DataGridViewLobbyChat.Rows.Count - 1
    End Sub

    Private Sub Chat_OnLobbyStatusReceived(user As String, status As String, room As String, targetRoom As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Chat_OnLobbyStatusReceived(user, status, room, targetRoom)))
            Return
        End If
        If _chatService IsNot Nothing Then RenderParticipantGrid()
    End Sub

    ''' <summary>A private QSO request, acceptance or refusal addressed to this operator.</summary>
    Private Async Sub Chat_OnLobbyPrivateQsoReceived(fromUser As String, targetUser As String, room As String, action As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Chat_OnLobbyPrivateQsoReceived(fromUser, targetUser, room, action)))
            Return
        End If
        If ClassChatSafety.Current.IsBlocked(fromUser) Then Return
        Select Case action
            Case "request"
                _pendingPrivateQsoRequests(fromUser) = room
                _incomingPrivateQsoFrom = fromUser
                _incomingPrivateQsoRoom = room
                LblPrivateQsoBannerText.Text = $"{fromUser} asks for a private QSO"
                PnlPrivateQsoBanner.Visible = True
                RenderParticipantGrid()
            Case "accept"
                If fromUser <> _outgoingPrivateQsoTarget OrElse room <> _outgoingPrivateQsoRoom OrElse Not BeginSessionOperation() Then Return
                Try
                    ClearOutgoingPrivateQso()
                    Dim localCallsign = TextBoxCallsign.Text.Trim()
                    EnsureActiveChat(localCallsign, room)
                    Await _activeChat.JoinFromSelectionAsync(localCallsign, room, "", False, False)
                Catch ex As Exception
                    MessageBox.Show("Private QSO failed: " & ex.Message)
                Finally
                    EndSessionOperation()
                End Try
            Case "reject"
                If fromUser <> _outgoingPrivateQsoTarget Then Return
                ClearOutgoingPrivateQso()
                DataGridViewLobbyChat.Rows.Add(DateTime.UtcNow.ToString("HH:mm"), "System", $"{fromUser} declined the private QSO.")
        End Select
    End Sub

    '───────────────────────────── private QSO ─────────────────────────────

    Private Async Function RequestPrivateQsoAsync(targetCallsign As String) As Task
        If Not ClassChatSafetyUi.CanTarget(targetCallsign, TextBoxCallsign.Text) OrElse
           ClassChatSafety.Current.IsBlocked(targetCallsign) Then Return
        _outgoingPrivateQsoTarget = targetCallsign
        _outgoingPrivateQsoRoom = ClassPrivateRoomHelper.CreatePrivateRoomName()
        Await _chatService.SendLobbyPrivateQsoAsync(targetCallsign, _outgoingPrivateQsoRoom, "request")
        DataGridViewLobbyChat.Rows.Add(DateTime.UtcNow.ToString("HH:mm"), "System", $"Private QSO requested from {targetCallsign}.")
    End Function

    Private Sub ClearOutgoingPrivateQso()
        _outgoingPrivateQsoTarget = ""
        _outgoingPrivateQsoRoom = ""
    End Sub

    Private Sub HidePrivateQsoBanner()
        PnlPrivateQsoBanner.Visible = False
        _incomingPrivateQsoFrom = ""
        _incomingPrivateQsoRoom = ""
    End Sub

    Private Sub HidePrivateQsoBannerIfFor(callsign As String)
        If String.Equals(_incomingPrivateQsoFrom, callsign, StringComparison.Ordinal) Then HidePrivateQsoBanner()
    End Sub

    '───────────────────────────── participants ─────────────────────────────

    ''' <summary>One row an operator with where they are; blocked operators are left out.</summary>
    Private Sub RenderParticipantGrid()
        Dim locations = _chatService.GetLobbyLocationsSnapshot()
        DataGridViewParticipants.Rows.Clear()
        For Each pair In locations.OrderBy(Function(p) p.Key, StringComparer.OrdinalIgnoreCase)
            If ClassChatSafety.Current.IsBlocked(pair.Key) Then Continue For
            Dim status = If(_pendingPrivateQsoRequests.ContainsKey(pair.Key), pair.Value & " · QSO request", pair.Value)
            _participantStatuses(pair.Key) = status
            DataGridViewParticipants.Rows.Add(pair.Key, status)
        Next
    End Sub

    Private Function GetSelectedParticipantCallsign() As String
        Dim row = ClassChatSafetyUi.SelectedRow(DataGridViewParticipants)
        Return If(row Is Nothing, "", CStr(row.Cells(0).Value))
    End Function

    ''' <summary>A right click names the operator the menu acts on, until the next right click.</summary>
    Private Sub DataGridViewParticipants_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewParticipants.CellMouseDown
        If e.Button <> MouseButtons.Right Then Return
        If e.RowIndex < 0 OrElse e.RowIndex >= DataGridViewParticipants.Rows.Count Then
            _safetyMenuUser = ""
            _safetyMenuRow = Nothing
            Return
        End If
        _safetyMenuRow = DataGridViewParticipants.Rows(e.RowIndex)
        DataGridViewParticipants.ClearSelection()
        _safetyMenuRow.Selected = True
        _safetyMenuUser = CStr(_safetyMenuRow.Cells(0).Value)
    End Sub

    Private Sub DataGridViewLobbyChat_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewLobbyChat.CellMouseDown
        If e.Button <> MouseButtons.Right OrElse e.RowIndex < 0 Then Return
        DataGridViewLobbyChat.ClearSelection()
        DataGridViewLobbyChat.Rows(e.RowIndex).Selected = True
    End Sub

    Private Sub ParticipantContextMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ParticipantContextMenu.Opening
        Dim grid = TryCast(ParticipantContextMenu.SourceControl, DataGridView)
        ConfigureParticipantMenu(If(grid, DataGridViewParticipants))
    End Sub

    ''' <summary>Sets the menu for the operator it was opened on: report and block for anyone but
    ''' oneself; on the participant list also a private QSO (accepting a pending request) and
    ''' joining the public room the operator is confirmed in.</summary>
    Private Sub ConfigureParticipantMenu(grid As DataGridView)
        Dim isParticipants = grid Is DataGridViewParticipants
        If Not isParticipants Then
            _safetyMenuRow = ClassChatSafetyUi.SelectedRow(grid)
            _safetyMenuUser = If(_safetyMenuRow Is Nothing, "", CStr(_safetyMenuRow.Cells(1).Value))
        End If
        Dim user = If(_safetyMenuUser, "")
        Dim own = TextBoxCallsign.Text
        Dim canTarget = ClassChatSafetyUi.CanTarget(user, own)
        Dim canNavigate = _isLoggedIn AndAlso _sessionOperation Is Nothing AndAlso Not _disconnectRequested
        MenuItemReport.Available = canTarget
        MenuItemBlock.Available = canTarget
        MenuItemPrivateQso.Available = isParticipants AndAlso user.Length > 0
        MenuItemPrivateQso.Text = If(_pendingPrivateQsoRequests.ContainsKey(user), "Accept QSO", "Request private QSO")
        MenuItemPrivateQso.Enabled = canNavigate AndAlso canTarget AndAlso Not ClassChatSafety.Current.IsBlocked(user)
        _participantMenuRoom = If(isParticipants AndAlso canTarget AndAlso _chatService IsNot Nothing, _chatService.GetLobbyConfirmedRoom(user), "")
        MenuItemJoinChannel.Available = _participantMenuRoom.Length > 0
        MenuItemJoinChannel.Enabled = canNavigate
        MenuItemJoinChannel.Text = "Join channel " & _participantMenuRoom.Replace("&", "&&")
        MenuItemJoinChannel.ToolTipText = _participantMenuRoom
    End Sub

    ''' <summary>Selects the room the menu was opened for, adding it to the list when missing.</summary>
    Private Sub MenuItemJoinChannel_Click(sender As Object, e As EventArgs) Handles MenuItemJoinChannel.Click
        Dim room = _participantMenuRoom
        If String.IsNullOrEmpty(room) Then Return
        Dim item = ComboBoxFrequency.Items.OfType(Of ClassChatRoomNames.RoomOption)().FirstOrDefault(Function(o) o.Channel = room)
        If item Is Nothing Then
            item = New ClassChatRoomNames.RoomOption(room)
            ComboBoxFrequency.Items.Add(item)
        End If
        ComboBoxFrequency.SelectedItem = item
        ButtonJoin.Focus()
    End Sub

    '───────────────────────────── keys and sharing ─────────────────────────────

    Private Sub BtnShare_Click(sender As Object, e As EventArgs) Handles BtnShare.Click
        Using dialog As New FormShareUrl()
            dialog.SetRoom(If(TryCast(ComboBoxFrequency.SelectedItem, ClassChatRoomNames.RoomOption)?.Channel, ""))
            dialog.ShowDialog(Me)
        End Using
    End Sub

    Private Sub TextBoxCallsign_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBoxCallsign.KeyDown
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        If BtnLogin.Enabled Then BtnLogin.PerformClick()
    End Sub

    Private Sub TextBoxCallsign_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBoxCallsign.KeyPress
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsLetterOrDigit(e.KeyChar) AndAlso Not "/-_".Contains(e.KeyChar) Then e.Handled = True
    End Sub

    Private Sub TextBoxCallsign_TextChanged(sender As Object, e As EventArgs) Handles TextBoxCallsign.TextChanged
        If _suppressCallsignTextChange Then Return
        Dim upper = TextBoxCallsign.Text.ToUpperInvariant()
        If upper = TextBoxCallsign.Text Then Return
        Dim caret = TextBoxCallsign.SelectionStart
        _suppressCallsignTextChange = True
        TextBoxCallsign.Text = upper
        TextBoxCallsign.SelectionStart = caret
        _suppressCallsignTextChange = False
    End Sub

    Private Sub ComboBoxFrequency_KeyDown(sender As Object, e As KeyEventArgs) Handles ComboBoxFrequency.KeyDown
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        If ButtonJoin.Enabled Then ButtonJoin.PerformClick()
    End Sub

    Private Sub ComboBoxFrequency_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxFrequency.SelectedIndexChanged, ComboBoxFrequency.TextChanged
        Dim frequency As String = "", description As String = ""
        ParseFrequencySelection(ComboBoxFrequency.Text, frequency, description)
        SelectedFrequency = frequency
        SelectedDescription = description
    End Sub

    Private Sub TBNewChannelName_KeyDown(sender As Object, e As KeyEventArgs) Handles TBNewChannelName.KeyDown
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        If BtnCreateAndJoin.Enabled Then BtnCreateAndJoin.PerformClick()
    End Sub

    Private Sub TBSend_KeyDown(sender As Object, e As KeyEventArgs) Handles TBSend.KeyDown
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        If BtnSend.Enabled Then BtnSend.PerformClick()
    End Sub

End Class
End Namespace
