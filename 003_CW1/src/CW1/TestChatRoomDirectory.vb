' Runs an in-process regression script over the chat room directory and returns a PASS/FAIL report
' as text instead of throwing. It builds a real FormChatSelection and ChatService and wires them
' together through reflection on private members. It then feeds Phoenix-style presence JSON into
' the service's private state and diff handlers. Each check asserts on the resulting combo box
' entries, the form's admin and creation caches, and the service's published metadata. The steps
' share one service and one form, so each check depends on the state left by the earlier ones and
' the order cannot be changed.
Imports System.ComponentModel.Design
Imports System.Text
Imports System.Reflection
Imports Newtonsoft.Json.Linq

Namespace CW1

Public Module TestChatRoomDirectory
    Public Function RunTests() As String
        Dim result As New StringBuilder()
        Dim passed As Integer
        ' Every private member below is reached with these flags; a renamed member makes
        ' GetField/GetMethod return Nothing, and the resulting NullReferenceException is reported
        ' as a FAIL.
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        ' The license context is swapped only while the forms are built and tested; the Finally
        ' block restores it even when a check fails.
        Dim previousLicenseContext = System.ComponentModel.LicenseManager.CurrentContext
        System.ComponentModel.LicenseManager.CurrentContext = New DesigntimeLicenseContext()
        ' A failed check throws, so the run stops at the first failure; this is why the Catch
        ' block can always report exactly one failure.
        Dim check As Action(Of Boolean, String) = Sub(ok, name)
                                                      If Not ok Then
                                                          Throw New InvalidOperationException(name)
                                                      End If

                                                      passed += 1
                                                      result.AppendLine("PASS " & name)
                                                  End Sub

        Try
            Using form As New FormChatSelection()
                ' The null constructor arguments mean this service never connects anywhere, and
                ' every presence event below is injected directly.
                Dim service As New ChatService(Nothing, Nothing, "room:test-lobby")

                GetType(FormChatSelection).GetField("_chatService", flags).SetValue(form, service)
                GetType(FormChatSelection).GetMethod("InitializeFrequencyItems", flags).Invoke(form, Nothing)

                ' Forwards the service's presence event to the form's private handler so that
                ' injected JSON reaches the room directory.
                AddHandler service.OnLobbyPresenceChange, Sub(users)
                                                               GetType(FormChatSelection).GetMethod(
                                                                   "Chat_OnLobbyPresenceChange", flags).Invoke(form, New Object() {users})
                                                           End Sub

                ' The JSON literals use single quotes, which JObject.Parse accepts.
                Dim handleLobbyPresence As Action(Of String, String) =
                    Sub(methodName, json)
                        GetType(ChatService).GetMethod(methodName, flags).Invoke(
                            service, New Object() {JObject.Parse(json)})
                    End Sub
                ' Projects the combo box items to channel names; with no custom room listed, the
                ' tests expect five entries.
                Dim comboRooms As Func(Of String()) =
                    Function() CType(form.ComboBoxFrequency.Items, IEnumerable).OfType(Of ClassChatRoomNames.RoomOption)().[Select](Function(item) item.Channel).ToArray()
                Dim sendLobbyStatus As Action =
                    Sub()
                        GetType(FormChatSelection).GetMethod("Chat_OnLobbyStatusReceived", flags).Invoke(
                            form, New Object() {"TEACHER", "channel", "CW Class", ""})
                    End Sub

                ' These are the form's live collections rather than copies, so later checks see
                ' every change, and admins.Clear below resets the form itself.
                Dim admins = CType(GetType(FormChatSelection).GetField("_dynamicChannelAdmins", flags).GetValue(form), Dictionary(Of String, String))
                Dim createdChannels = CType(GetType(FormChatSelection).GetField("_createdChannels", flags).GetValue(form), HashSet(Of String))
                ' A status announcement arrives before any presence confirms an occupant, so the
                ' room must not be listed yet.
                sendLobbyStatus()
                check(comboRooms().Length = 5, "Creator announcement alone cannot list an empty room")

                handleLobbyPresence("HandleLobbyPresenceState",
                    "{'owner':{'metas':[{'user':'TEACHER','phx_ref':'1','room':'CW Class','room_state':'room','room_admin':'TEACHER'}]}," &
                    "'learner':{'metas':[{'user':'LEARNER','phx_ref':'2','room':'CW Class','room_state':'room','room_admin':'TEACHER'}]}}")
                check(comboRooms().Contains("CW Class"), "Confirmed custom room appears")

                ' Index 5 is the first entry after the five baseline rooms, here "CW Class".
                form.ComboBoxFrequency.SelectedIndex = 5
                ' The diff removes the teacher by phx_ref 1, which leaves the learner with ref 2
                ' in the room.
                handleLobbyPresence("HandleLobbyPresenceDiff", "{'leaves':{'owner':{'metas':[{'user':'TEACHER','phx_ref':'1'}]}}}")
                check(comboRooms().Contains("CW Class"), "Room survives creator departure")
                check(CType(form.ComboBoxFrequency.SelectedItem, ClassChatRoomNames.RoomOption).Channel = "CW Class", "Occupied selection stays selected")
                check(admins("CW Class") = "TEACHER" AndAlso createdChannels.Count = 0,
                      "Remaining learner does not inherit admin ownership")
                ' With ref 2 gone the room is empty, so it is dropped and the selection moves to
                ' "Meeting Point".
                handleLobbyPresence("HandleLobbyPresenceDiff", "{'leaves':{'learner':{'metas':[{'user':'LEARNER','phx_ref':'2'}]}}}")
                check(comboRooms().Length = 5, "Last occupant departure removes only the custom room")
                check(CType(form.ComboBoxFrequency.SelectedItem, ClassChatRoomNames.RoomOption).Channel = "Meeting Point", "Removed selection falls back without joining")

                sendLobbyStatus()
                check(comboRooms().Length = 5, "Late creator announcement cannot resurrect an empty room")
                check(Not admins.ContainsKey("CW Class"), "Empty room cannot cache a delayed creator claim")

                ' Emptying the admin cache simulates a client that never saw the room's original
                ' admin.
                admins.Clear()
                handleLobbyPresence("HandleLobbyPresenceState",
                    "{'learner':{'metas':[{'user':'LEARNER','phx_ref':'3','room':'CW Class','room_state':'room'}]}}")
                check(comboRooms().Contains("CW Class"), "Fresh snapshot discovers room without its creator")
                check(Not admins.ContainsKey("CW Class") AndAlso createdChannels.Count = 0,
                      "Discovery alone never grants ownership")
                sendLobbyStatus()
                check(CStr(GetType(FormChatSelection).GetMethod("RetainedRoomAdmin", flags).Invoke(
                      form, New Object() {"CW Class"})) = "",
                      "Delayed legacy label cannot restore old ownership in a new room lifetime")

                ' The snapshot replaces all earlier presence, so "CW Class" disappears. "Club" and
                ' "club" collapse into one room, and the PQ- room, the private room, the
                ' connecting room and the meta with no room are not listed, which gives 5 + 1 = 6
                ' entries.
                handleLobbyPresence("HandleLobbyPresenceState",
                    "{'same':{'metas':[{'user':'SAME','phx_ref':'4','room':'Club','room_state':'room'}," &
                                      "{'user':'SAME','phx_ref':'5','room':'club','room_state':'room'}]}," &
                      "'hidden':{'metas':[{'user':'PRIVATE','phx_ref':'6','room':'PQ-secret','room_state':'room'}," &
                                        "{'user':'HIDDEN','phx_ref':'7','room':'Hidden','room_state':'private'}," &
                                        "{'user':'WAITING','phx_ref':'8','room':'Waiting','room_state':'connecting'}," &
                                        "{'user':'OLD','phx_ref':'9'}]}}")
                check(comboRooms().Length = 6 AndAlso comboRooms().Contains("Club"),
                      "Every session counts, case variants share one room, private/unconfirmed rooms stay hidden")
                ' Ref 4 leaves, but ref 5 still holds the room under its own lower-case spelling.
                handleLobbyPresence("HandleLobbyPresenceDiff", "{'leaves':{'same':{'metas':[{'user':'SAME','phx_ref':'4'}]}}}")
                check(comboRooms().Length = 6 AndAlso comboRooms().Any(
                      Function(name) ClassChatRoomNames.SameRoom(name, "club")),
                      "One session leaving preserves the other session's room and spelling")
                ' The join names ref 5 as phx_ref_prev, so the leave of ref 5 in the same diff
                ' belongs to the replaced session and must not remove the new room; the "room:"
                ' prefix is stripped to "Next room".
                handleLobbyPresence("HandleLobbyPresenceDiff",
                        "{'joins':{'same':{'metas':[{'user':'SAME','phx_ref':'10','phx_ref_prev':'5'," &
                                                  "'room':'room:Next room','room_state':'room'}]}}," &
                          "'leaves':{'same':{'metas':[{'user':'SAME','phx_ref':'5'}]}}}")
                check(comboRooms().Contains("Next room") AndAlso Not comboRooms().Contains("club"),
                      "Atomic switch replaces room and ignores obsolete reference departure")
                ' An empty state snapshot must reduce the list to exactly
                ' ClassChatRoomNames.Samples, in order.
                handleLobbyPresence("HandleLobbyPresenceState", "{}")
                check(comboRooms().SequenceEqual(ClassChatRoomNames.Samples.Select(Function(item) item.Channel)),
                      "Empty reconnect snapshot removes all stale custom rooms and retains presets")
                check(createdChannels.Count = 0, "Directory updates never change creator ownership")

                ' Only the student is present, yet that student's room_admin field carries the
                ' owner, so the owner can be recovered without local creation history.
                handleLobbyPresence("HandleLobbyPresenceState",
                    "{'student':{'metas':[{'user':'STUDENT','phx_ref':'11','room':'CW Class','room_state':'room','room_admin':'TEACHER'}]}}")
                Dim retainedTeacher = CStr(GetType(FormChatSelection).GetMethod("RetainedRoomAdmin", flags).Invoke(
                    form, New Object() {"CW Class"}))
                check(retainedTeacher = "TEACHER" AndAlso createdChannels.Count = 0,
                      "Fresh application recovers original owner without local creation history")

                ' These fields put the service inside "CW Class" as a published room, using a
                ' lower-case callsign to exercise case-insensitive matching.
                GetType(ChatService).GetField("_currentUser", flags).SetValue(service, "teacher")
                GetType(ChatService).GetField("_currentRoom", flags).SetValue(service, "room:CW Class")
                GetType(ChatService).GetField("_roomPublished", flags).SetValue(service, True)
                Using chatForm As New FormChat()
                    GetType(FormChat).GetField("_chatService", flags).SetValue(chatForm, service)
                    GetType(FormChat).GetField("_currentCallsign", flags).SetValue(chatForm, "teacher")
                    GetType(FormChat).GetField("_currentFrequency", flags).SetValue(chatForm, "CW Class")
                    ' The admin info is the upper-case "TEACHER", so _isAdmin becoming True shows
                    ' that the comparison ignores case.
                    GetType(FormChat).GetMethod("Chat_OnAdminInfoReceived", flags).Invoke(chatForm, New Object() {retainedTeacher})
                    check(CBool(GetType(FormChat).GetField("_isAdmin", flags).GetValue(chatForm)),
                          "Returning callsign regains admin rights case-insensitively")
                    ' The published owner keeps the retained spelling "TEACHER", not the local
                    ' callsign "teacher".
                    check(service.LobbyPresenceMetadata().RoomAdmin = "TEACHER",
                          "Returned teacher publishes retained identity")
                    ' The same admin info is replayed for a different callsign, which must not
                    ' grant admin rights.
                    GetType(FormChat).GetField("_currentCallsign", flags).SetValue(chatForm, "STUDENT")
                    GetType(FormChat).GetMethod("Chat_OnAdminInfoReceived", flags).Invoke(chatForm, New Object() {retainedTeacher})
                    check(Not CBool(GetType(FormChat).GetField("_isAdmin", flags).GetValue(chatForm)),
                          "Student relays identity without becoming admin")
                    ' chatForm gives up its reference to the service before it is disposed; the
                    ' same service is still used below.
                    GetType(FormChat).GetField("_chatService", flags).SetValue(chatForm, Nothing)
                End Using

                ' Moving to another room must drop the owner metadata that belonged to "CW Class".
                GetType(ChatService).GetField("_currentRoom", flags).SetValue(service, "room:Other")
                check(service.LobbyPresenceMetadata().RoomAdmin Is Nothing,
                      "Old owner metadata cannot leak into another room")
                ' An admin is remembered for a PQ- room, yet the metadata must still omit both the
                ' owner and the room name.
                service.RememberRoomAdmin("PQ-private", "TEACHER")
                GetType(ChatService).GetField("_currentRoom", flags).SetValue(service, "room:PQ-private")
                check(service.LobbyPresenceMetadata().RoomAdmin Is Nothing AndAlso
                      service.LobbyPresenceMetadata().Room = "",
                      "Private room hides identity and name")
                ' Leaving every room and then receiving an empty snapshot must clear both the
                ' form's cache and the service's admin map.
                GetType(ChatService).GetField("_currentRoom", flags).SetValue(service, Nothing)
                handleLobbyPresence("HandleLobbyPresenceState", "{}")
                check(Not admins.ContainsKey("CW Class") AndAlso
                      service.GetLobbyRoomAdmins().Count = 0,
                      "Last departure clears retained owner for future clients")
                ' The form gives up its service reference before the Using block disposes it.
                GetType(FormChatSelection).GetField("_chatService", flags).SetValue(form, Nothing)
            End Using

            ' This line is reached only when every check passed.
            result.AppendLine($"{passed} passed, 0 failed.")
        Catch ex As Exception
            result.AppendLine("FAIL " & ex.ToString())
            result.AppendLine($"{passed} passed, 1 failed.")
        Finally
            System.ComponentModel.LicenseManager.CurrentContext = previousLicenseContext
        End Try

        ' The caller always receives the report text; check failures end up in the report rather
        ' than in an exception.
        Return result.ToString()
    End Function

End Module

End Namespace
