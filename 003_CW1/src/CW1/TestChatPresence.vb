' Feeds hand-built presence payloads (entries keyed by id, each with a metas list) to
' ChatService's non-public handlers through reflection, then checks the roster and the arrival and
' departure messages that its events report. Each passing check adds a PASS line to a shared
' report. The first failing check throws, so the summary is returned only when every check passed.
' All checks share one ChatService and run in order, so later expectations depend on the state
' earlier ones leave behind.
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' Lightweight executable tests for chat presence state handling.
''' </summary>
Module TestChatPresence
    Public Function RunTests() As String
        Dim sb As New StringBuilder()
        Dim passed As Integer = 0
        ' A failed check throws with its name instead of being counted, so passed counts only the
        ' checks that succeeded before that point.
        Dim assert As Action(Of Boolean, String) = Sub(ok As Boolean, name As String)
                                                       If Not ok Then Throw New InvalidOperationException(name)
                                                       passed += 1
                                                       sb.AppendLine("PASS " & name)
                                                   End Sub

        ' Nothing is passed for the first two arguments because only the handler methods and the
        ' lobby snapshot are exercised here.
        Dim chat As New ChatService(Nothing, Nothing, "room:test-lobby")
        Dim fired As New List(Of String)
        Dim roster As List(Of String) = New List(Of String)()
        AddHandler chat.OnMessageReceived, Sub(u, m, t) fired.Add(u & " " & m)
        ' Each presence event replaces roster with the list it delivers rather than adding to it.
        AddHandler chat.OnPresenceChange, Sub(users) roster = users

        Dim handle = Sub(method As String, json As String)
                         ' The method name must match a non-public instance method that takes one
                         ' JObject, and Invoke wraps any exception from the handler in
                         ' TargetInvocationException.
                         Dim m = GetType(ChatService).GetMethod(method, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
                         m.Invoke(chat, New Object() {JObject.Parse(json)})
                     End Sub

        handle("HandlePresenceState", "{'a':{'metas':[{'user':'PEER','phx_ref':'1'}]}}")
        assert(roster.SequenceEqual({"PEER"}) AndAlso fired.Count = 0, "Initial room snapshot is silent")

        handle("HandlePresenceDiff", "{'joins':{'a':{'metas':[{'user':'PEER','phx_ref':'2','phx_ref_prev':'1'}]}},'leaves':{'a':{'metas':[{'user':'PEER','phx_ref':'1'}]}}}")
        assert(roster.SequenceEqual({"PEER"}) AndAlso fired.Count = 0, "Metadata replacement preserves user without QRV/QSY")

        handle("HandlePresenceDiff", "{'joins':{'b':{'metas':[{'user':'NEW','phx_ref':'3'},{'user':'NEW','phx_ref':'4'}]}}}")
        ' Two metas for the same user (refs 3 and 4) must produce a single "NEW QRV" message.
        assert(fired.SequenceEqual({"NEW QRV"}), "Multiple sessions produce one arrival")

        handle("HandlePresenceDiff", "{'leaves':{'b':{'metas':[{'user':'NEW','phx_ref':'3'}]}}}")
        assert(roster.Contains("NEW") AndAlso fired.Count = 1, "One session leaving does not remove user")

        handle("HandlePresenceDiff", "{'leaves':{'b':{'metas':[{'user':'NEW','phx_ref':'4'}]}}}")
        ' Once refs 3 and 4 have both left, fired holds "NEW QRV" then "NEW QSY", a count of 2.
        assert(Not roster.Contains("NEW") AndAlso fired.Last() = "NEW QSY", "Last session emits one departure")

        handle("HandlePresenceState", "{'a':{'metas':[{'user':'PEER','phx_ref':'5'}]},'c':{'metas':[{'user':'RETURN','phx_ref':'6'}]}}")
        ' The count must stay at 2 even though RETURN is new in this snapshot.
        assert(fired.Count = 2, "Reconnect snapshot is silent")

        ' Lobby handlers keep a separate location map, read through GetLobbyLocationsSnapshot, and
        ' OLD's meta has no room fields.
        handle("HandleLobbyPresenceState", "{'a':{'metas':[{'user':'PEER','phx_ref':'1','room':'Meeting Point','room_state':'room'}]},'b':{'metas':[{'user':'OLD','phx_ref':'2'}]}}")
        assert(chat.GetLobbyLocationsSnapshot()("PEER") = "Meeting Point", "Late lobby subscriber sees current channel")
        assert(chat.GetLobbyLocationsSnapshot()("OLD") = "Unknown", "Old clients do not falsely appear in Lobby")
        handle("HandleLobbyPresenceDiff", "{'joins':{'a':{'metas':[{'user':'PEER','phx_ref':'3','room':'Fast Channel (QRQ)','room_state':'room'}]}},'leaves':{'a':{'metas':[{'user':'PEER','phx_ref':'1'}]}}}")
        assert(chat.GetLobbyLocationsSnapshot()("PEER") = "Fast Channel (QRQ)", "Room switch preserves lobby participant and changes location")
        assert(ChatPresenceRoster.Location(JObject.Parse("{'room':'','room_state':'lobby'}")) = "Lobby", "Explicit lobby location")
        assert(ChatPresenceRoster.Location(JObject.Parse("{'room':'','room_state':'connecting'}")) = "Connecting…", "Unconfirmed room is not advertised as joined")
        assert(ChatPresenceRoster.Location(JObject.Parse("{'room':'PQ-secret','room_state':'room'}")) = "Private QSO", "Private room name is hidden")

        ' Failed is written as 0 because any failure would already have thrown.
        sb.AppendLine($"{passed} passed, 0 failed.")
        Return sb.ToString()
    End Function
End Module
End Namespace
