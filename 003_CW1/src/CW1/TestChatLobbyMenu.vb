' Tests the chat selection form's participant context menu offline, using reflection to reach its
' private fields and handlers. RunTests swaps in a design-time license context and a safety store
' inside a fresh temporary folder. It then wires an offline ChatService into the lobby, feeds
' fabricated presence through Presence and simulates right-clicks through RightClick before each
' check. Each check throws on its first failure, so a returned log always reports zero failures.
' The Finally block restores both global settings and deletes the folder even when a check throws.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace CW1
Module TestChatLobbyMenu
    ''' <summary>
    ''' SetField, GetField and Invoke only find private instance members; a public, shared or
    ''' misspelled name yields Nothing and the call fails with a NullReferenceException.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Public Function RunTests() As String
        Dim previousContext As LicenseContext = LicenseManager.CurrentContext
        Dim previousSafety = ClassChatSafety.Current
        ' The "N" GUID format gives 32 hex digits with no hyphens, so each run gets its own folder
        ' and safety file.
        Dim root = Path.Combine(Directory.GetCurrentDirectory(), ".cache", "chat-menu-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        ' Set before the form is built so components created in its constructor see this context;
        ' the previous context is put back in Finally.
        LicenseManager.CurrentContext = New Design.DesigntimeLicenseContext()
        ' Block lists written during the tests go to a file inside the temporary folder instead of
        ' the shared store.
        ClassChatSafety.Current = New ClassChatSafety(Path.Combine(root, "MorseChatSafety.json"))
        Dim log As New StringBuilder()
        Dim passed = 0
        ' A failed condition throws with the label as its message, ending the run; passed counts
        ' only checks that were reached.
        Dim ok = Sub(condition As Boolean, label As String)
                     If Not condition Then Throw New InvalidOperationException(label)
                     passed += 1
                     log.AppendLine("PASS " & label)
                 End Sub

        Try
            Using lobby As New FormChatSelection()
                ' The room name mixes a non-ASCII letter, an ampersand and punctuation, so caption
                ' escaping and exact-match joining can both be checked.
                Dim roomAddress = "Ö3 & friends - QRQ, A|B"
                ' The service is built with Nothing for its first two arguments and injected, so
                ' presence comes only from the fixture calls below.
                Dim service As New ChatService(Nothing, Nothing, "room:OFFLINE-MENU")
                SetField(lobby, "_chatService", service)
                SetField(lobby, "_isLoggedIn", True)
                lobby.TextBoxCallsign.Text = "SELF"
                Invoke(lobby, "SetChatSessionControlsEnabled")
                ' Presence is registered before the grid rows, and the grid text later goes stale,
                ' which shows the menu reads confirmed presence and not cell text.
                Presence(service, "OTHER", roomAddress, "room")

                With lobby.DataGridViewParticipants
                    .Rows.Add("OTHER", roomAddress)
                    .Rows.Add("SELF", "Meeting Point")
                End With

                RightClick(lobby, 0)
                ' RightClick configures the menu without ever showing it, so Visible stays False
                ' while Available reports whether an item would appear.
                ok(Not lobby.ParticipantContextMenu.Visible AndAlso Not lobby.MenuItemReport.Visible AndAlso lobby.MenuItemReport.Available,
                   "Opening fixture reproduces a hidden menu with an available Report item")
                ok(lobby.MenuItemPrivateQso.Enabled AndAlso lobby.MenuItemPrivateQso.Available,
                   "Private QSO stays enabled before the parent menu becomes visible")
                ok(lobby.MenuItemBlock.Available, "Block availability does not depend on Report.Visible")
                ok(lobby.MenuItemJoinChannel.Available AndAlso lobby.MenuItemJoinChannel.Enabled,
                   "Confirmed public participant exposes Join channel")
                ' The ampersand is doubled so WinForms does not treat it as a mnemonic prefix,
                ' while the tooltip keeps the raw room identity.
                ok(lobby.MenuItemJoinChannel.Text = "Join channel Ö3 && friends - QRQ, A|B" AndAlso
                    lobby.MenuItemJoinChannel.ToolTipText = roomAddress,
                   "Menu escapes accelerators while retaining the exact room identity")
                lobby.ParticipantContextMenu.PerformLayout()
                ok(lobby.ParticipantContextMenu.AutoSize AndAlso
                    lobby.ParticipantContextMenu.GetPreferredSize(Size.Empty).Width >= lobby.MenuItemJoinChannel.GetPreferredSize(Size.Empty).Width,
                   "Dynamic join caption fits the automatically sized menu")

                ' Moving the grid selection to SELF after opening must not change which operator
                ' the menu acts on.
                lobby.DataGridViewParticipants.ClearSelection()
                lobby.DataGridViewParticipants.Rows(1).Selected = True
                ok(CStr(GetField(lobby, "_safetyMenuUser")) = "OTHER",
                   "Open menu retains the clicked operator across selection changes")
                ' The handler is called with a Nothing sender, so it must rely on the state
                ' captured when the menu was configured.
                Invoke(lobby, "MenuItemJoinChannel_Click", Nothing, EventArgs.Empty)
                Dim selected = CType(lobby.ComboBoxFrequency.SelectedItem, ClassChatRoomNames.RoomOption)
                ok(selected.Channel = roomAddress, "Join selects the exact advertised room, without parsing its display label")
                Dim optionCount = lobby.ComboBoxFrequency.Items.Count
                Invoke(lobby, "MenuItemJoinChannel_Click", Nothing, EventArgs.Empty)
                ok(lobby.ComboBoxFrequency.Items.Count = optionCount, "Existing room option is reused")
                ' Presence moves OTHER elsewhere without reopening the menu; joining must still
                ' target the room captured at open time.
                Presence(service, "OTHER", "Another room", "room")
                Invoke(lobby, "MenuItemJoinChannel_Click", Nothing, EventArgs.Empty)
                ok(CType(lobby.ComboBoxFrequency.SelectedItem, ClassChatRoomNames.RoomOption).Channel = roomAddress,
                   "A changed location cannot silently redirect an already-open menu")

                RightClick(lobby, 0)
                ok(lobby.MenuItemJoinChannel.Text = "Join channel Another room",
                   "Reopening reads fresh confirmed presence rather than stale grid text")

                ' A pending request keyed by user name turns the Private QSO item into an accept
                ' action.
                CType(GetField(lobby, "_pendingPrivateQsoRequests"), Dictionary(Of String, String))("OTHER") = "PQ-fixture"
                RightClick(lobby, 0)
                ok(lobby.MenuItemPrivateQso.Text = "Accept QSO" AndAlso lobby.MenuItemPrivateQso.Enabled,
                   "Pending invitations remain acceptable from the menu")

                ClassChatSafety.Current.SetBlocked("OTHER", True, "SELF")
                RightClick(lobby, 0)
                ok(Not lobby.MenuItemPrivateQso.Enabled AndAlso lobby.MenuItemBlock.Available,
                   "Blocked operator cannot receive an invitation and can still be unblocked")
                ClassChatSafety.Current.SetBlocked("OTHER", False, "SELF")

                ' Row 1 holds SELF, the same callsign as the text box, so the self-targeting rules
                ' apply.
                RightClick(lobby, 1)
                ok(Not lobby.MenuItemPrivateQso.Enabled AndAlso Not lobby.MenuItemBlock.Available,
                   "Self cannot be invited or blocked")

                ' The empty string is included so a missing location is also refused as a join
                ' target.
                For Each location In {"lobby", "connecting", "private", ""}
                    Presence(service, "OTHER", "not-confirmed", location)
                    RightClick(lobby, 0)
                    ok(Not lobby.MenuItemJoinChannel.Available, location & ": no join action for a non-public/unconfirmed location")
                Next

                Presence(service, "OTHER", "PQ-hidden", "room")
                RightClick(lobby, 0)
                ok(Not lobby.MenuItemJoinChannel.Available AndAlso Not lobby.MenuItemJoinChannel.Text.Contains("PQ-hidden"),
                   "Legacy private room names never appear as join targets")

                ' These names look like status labels, plus one of 128 characters. The label is
                ' cut to at most 20 characters, so "Unknown" (7) stays whole and the long name
                ' shows 20 W's.
                For Each roomName In {"Unknown", "Connecting…", "Private QSO", New String("W"c, 128)}
                    Presence(service, "OTHER", roomName, "room")
                    RightClick(lobby, 0)
                    ok(lobby.MenuItemJoinChannel.Available AndAlso CStr(GetField(lobby, "_participantMenuRoom")) = roomName,
                       "Real room names are distinguished from status labels: " & roomName.Substring(0, Math.Min(20, roomName.Length)))
                Next

                Presence(service, "OTHER", "Meeting Point", "room")
                ' An uncompleted TaskCompletionSource in _sessionOperation puts the form
                ' mid-transition before control states are recomputed.
                SetField(lobby, "_sessionOperation", New TaskCompletionSource(Of Boolean)())
                Invoke(lobby, "SetChatSessionControlsEnabled")
                RightClick(lobby, 0)
                ok(Not lobby.MenuItemPrivateQso.Enabled AndAlso Not lobby.MenuItemJoinChannel.Enabled,
                   "Session transitions disable both navigation actions")

                ' The operation is cleared first so the logged-out check is not masked by the
                ' transition state.
                SetField(lobby, "_sessionOperation", Nothing)
                SetField(lobby, "_isLoggedIn", False)
                Invoke(lobby, "SetChatSessionControlsEnabled")
                RightClick(lobby, 0)
                ok(Not lobby.MenuItemPrivateQso.Enabled AndAlso Not lobby.MenuItemJoinChannel.Enabled,
                   "Logged-out menus cannot navigate")
                ' Row index -1 is a click outside any participant row; every participant action
                ' must disappear instead of reusing OTHER.
                RightClick(lobby, -1)
                ok(Not lobby.MenuItemPrivateQso.Available AndAlso Not lobby.MenuItemJoinChannel.Available AndAlso Not lobby.MenuItemBlock.Available,
                   "Right-clicking empty space cannot reuse a stale operator")
                ' The lobby chat grid is passed as the menu's source to check that
                ' participant-only items stay hidden for messages.
                lobby.DataGridViewLobbyChat.Rows.Add("12:00", "OTHER", "CQ")
                lobby.DataGridViewLobbyChat.Rows(0).Selected = True
                Invoke(lobby, "ConfigureParticipantMenu", lobby.DataGridViewLobbyChat)
                ok(Not lobby.MenuItemPrivateQso.Available AndAlso Not lobby.MenuItemJoinChannel.Available,
                   "Message menu keeps participant-only actions hidden")
            End Using
        Finally
            ' Restored before deleting the folder, so the global instance no longer points at the
            ' removed safety file.
            ClassChatSafety.Current = previousSafety
            LicenseManager.CurrentContext = previousContext
            Directory.Delete(root, True)
        End Try

        ' The failure count is fixed at zero because any failed check throws before this line.
        log.AppendLine($"{passed} passed, 0 failed.")
        Return log.ToString()
    End Function

    ''' <summary>
    ''' Builds one presence-state payload, keyed "fixture" and holding a single meta in its "metas"
    ''' array, which replaces OTHER's user, room and room state.
    ''' </summary>
    Private Sub Presence(service As ChatService, user As String, room As String, state As String)
        Dim meta As New JObject From {
            {"user", user},
            {"room", room},
            {"room_state", state},
            {"phx_ref", "fixture"}
        }
        Invoke(service, "HandleLobbyPresenceState", New JObject From {
            {"fixture", New JObject From {{"metas", New JArray(meta)}}}
        })
    End Sub

    ''' <summary>
    ''' Simulates a right-button mouse-down on column 0 of the given row, then configures the menu
    ''' as opening it would, without displaying it.
    ''' </summary>
    Private Sub RightClick(lobby As FormChatSelection, row As Integer)
        Invoke(lobby, "DataGridViewParticipants_CellMouseDown", lobby.DataGridViewParticipants,
               New DataGridViewCellMouseEventArgs(0, row, 0, 0, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0)))
        Invoke(lobby, "ConfigureParticipantMenu", lobby.DataGridViewParticipants)
    End Sub

    Private Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Flags).SetValue(target, value)
    End Sub

    Private Function GetField(target As Object, name As String) As Object
        Return target.GetType().GetField(name, Flags).GetValue(target)
    End Function

    Private Sub Invoke(target As Object, name As String, ParamArray args As Object())
        ' GetMethod looks up by name only, so an overloaded private method would raise
        ' AmbiguousMatchException, and ParamArray arguments are passed unchanged as the handler's
        ' parameters.
        target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Sub
End Module
End Namespace
