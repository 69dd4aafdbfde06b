Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' The sessions present on one channel, from the server's presence_state snapshots and
''' presence_diff changes. An operator counts as present while any of their sessions is; a
''' session that replaces its metadata (a join and a leave in one diff) never looks like a
''' departure and a return.
''' </summary>
Public NotInheritable Class ChatPresenceRoster
    Private ReadOnly _sessions As New List(Of JObject)
    Private ReadOnly _sync As New Object

    Public Sub Reset()
        SyncLock _sync
            _sessions.Clear()
        End SyncLock
    End Sub

    ''' <summary>Replaces every session with those of the snapshot.</summary>
    Public Sub ApplyState(state As JObject)
        SyncLock _sync
            _sessions.Clear()
            _sessions.AddRange(Metas(state))
        End SyncLock
    End Sub

    ''' <summary>Applies a diff; returns the operators who arrived and those who left with it.</summary>
    Public Function ApplyDiff(diff As JObject) As (Arrived As List(Of String), Departed As List(Of String))
        SyncLock _sync
            Dim before = Users()
            _sessions.AddRange(Metas(TryCast(diff("joins"), JObject)))
            For Each gone In Metas(TryCast(diff("leaves"), JObject))
                Dim reference = CStr(gone("phx_ref"))
                _sessions.RemoveAll(Function(meta) CStr(meta("phx_ref")) = reference)
            Next
            Dim after = Users()
            Return (after.Except(before).ToList(), before.Except(after).ToList())
        End SyncLock
    End Function

    Private Shared Iterator Function Metas(entries As JObject) As IEnumerable(Of JObject)
        If entries Is Nothing Then Return
        For Each entry In entries.Properties()
            Dim list = TryCast(entry.Value("metas"), JArray)
            If list Is Nothing Then Continue For
            For Each meta In list.OfType(Of JObject)()
                If Not String.IsNullOrWhiteSpace(CStr(meta("user"))) Then Yield meta
            Next
        Next
    End Function

    ''' <summary>The operators present, each once, in the order they came.</summary>
    Public Function Users() As List(Of String)
        SyncLock _sync
            Return _sessions.Select(Function(meta) CStr(meta("user"))).Distinct().ToList()
        End SyncLock
    End Function

    ''' <summary>Where each operator is, from their latest session.</summary>
    Public Function Locations() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        SyncLock _sync
            For Each meta In _sessions
                result(CStr(meta("user"))) = Location(meta)
            Next
        End SyncLock
        Return result
    End Function

    ''' <summary>The named rooms that sessions have confirmed, one spelling each; private rooms stay hidden.</summary>
    Public Function OccupiedRooms() As List(Of String)
        SyncLock _sync
            Return _sessions.Where(Function(meta) CStr(meta("room_state")) = "room").
                Select(Function(meta) ClassChatRoomNames.Normalize(CStr(meta("room")))).
                Where(Function(room) room.Length > 0 AndAlso Not room.StartsWith("PQ-", StringComparison.OrdinalIgnoreCase)).
                Distinct(ClassChatRoomNames.Comparer).ToList()
        End SyncLock
    End Function

    ''' <summary>The named public room the operator's latest session has confirmed; "" for none.</summary>
    Public Function ConfirmedRoom(user As String) As String
        SyncLock _sync
            Dim meta = _sessions.LastOrDefault(Function(m) CStr(m("user")) = user)
            If meta Is Nothing OrElse CStr(meta("room_state")) <> "room" Then Return ""
            Dim room = ClassChatRoomNames.Normalize(CStr(meta("room")))
            Return If(room.StartsWith("PQ-", StringComparison.OrdinalIgnoreCase), "", room)
        End SyncLock
    End Function

    ''' <summary>The owner each occupied room's sessions name, by room.</summary>
    Public Function RoomAdmins() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(ClassChatRoomNames.Comparer)
        Dim occupied = OccupiedRooms()
        SyncLock _sync
            For Each meta In _sessions
                Dim room = ClassChatRoomNames.Normalize(CStr(meta("room")))
                Dim admin = CStr(meta("room_admin"))
                If Not String.IsNullOrWhiteSpace(admin) AndAlso occupied.Contains(room, ClassChatRoomNames.Comparer) Then result(room) = admin
            Next
        End SyncLock
        Return result
    End Function

    ''' <summary>The location a presence entry advertises, as the lobby shows it.</summary>
    Public Shared Function Location(meta As JObject) As String
        Dim room = ClassChatRoomNames.Normalize(CStr(meta("room")))
        Select Case CStr(meta("room_state"))
            Case "lobby"
                Return "Lobby"
            Case "connecting"
                Return "Connecting…"
            Case "private"
                Return "Private QSO"
            Case "room"
                If room.StartsWith("PQ-", StringComparison.OrdinalIgnoreCase) Then Return "Private QSO"
                If room.Length > 0 Then Return room
        End Select
        Return "Unknown"
    End Function
End Class
End Namespace
