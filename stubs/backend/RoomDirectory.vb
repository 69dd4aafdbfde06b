' Stand-in for the chat backend's edge functions issue_chat_token and chat-room-access: chat
' tokens a callsign, and the managed rooms with their owners, keys, settings and room tokens,
' kept in memory while the stand-in runs.
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq

Public Class RoomDirectory

    Public Class FunctionError
        Inherits Exception
        Public ReadOnly Status As Integer
        Public ReadOnly Code As String
        Public Sub New(status As Integer, code As String, message As String)
            MyBase.New(message)
            Me.Status = status
            Me.Code = code
        End Sub
    End Class

    Private Class Room
        Public Id As Integer
        Public Name As String
        ' capability -> role ("admin" or "student") and the callsign it was issued to
        Public ReadOnly Members As New Dictionary(Of String, (Role As String, Callsign As String))
        Public AdminKey As String = NewKey()
        Public StudentKey As String = NewKey()
        Public RequireKey As Boolean
        Public Settings As New JObject(New JProperty("listen_only", False), New JProperty("play_cw", False), New JProperty("hide_text", False))
        Public Revision As Integer = 1
        Public TransportEpoch As Integer = 1
    End Class

    Private ReadOnly _sync As New Object
    Private ReadOnly _tokens As New Dictionary(Of String, String)
    Private ReadOnly _rooms As New Dictionary(Of String, Room)(StringComparer.OrdinalIgnoreCase)
    Private _nextId As Integer

    Private Shared Function NewSecret(bytes As Integer) As String
        Dim data(bytes - 1) As Byte
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(data)
        End Using
        Return BitConverter.ToString(data).Replace("-", "").ToLowerInvariant()
    End Function

    ''' <summary>A five-character room key, as the key entry takes it.</summary>
    Private Shared Function NewKey() As String
        Const Alphabet = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        Dim data(4) As Byte
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(data)
        End Using
        Return New String(data.Select(Function(b) Alphabet(b Mod Alphabet.Length)).ToArray())
    End Function

    ''' <summary>issue_chat_token: a bearer token for the callsign, valid one hour.</summary>
    Public Function IssueToken(callsign As String) As JObject
        If String.IsNullOrWhiteSpace(callsign) Then Throw New FunctionError(400, "callsign_required", "A callsign is required.")
        Dim token = NewSecret(16)
        SyncLock _sync
            _tokens(token) = callsign.Trim().ToUpperInvariant()
        End SyncLock
        Return New JObject(New JProperty("token", token),
                           New JProperty("expires_at", DateTimeOffset.UtcNow.AddHours(1).ToString("o")))
    End Function

    ''' <summary>chat-room-access: create, join, claim, settings, rotate and delete a named room.</summary>
    Public Function Access(bearer As String, request As JObject) As JObject
        SyncLock _sync
            Dim callsign As String = Nothing
            If Not _tokens.TryGetValue(If(bearer, ""), callsign) Then Throw New FunctionError(401, "unauthorized", "Chat token missing or expired.")
            Dim name = CStr(request("room"))?.Trim()
            If String.IsNullOrEmpty(name) Then Throw New FunctionError(400, "room_required", "A room is required.")
            Dim capability = CStr(request("capability"))
            Dim key = CStr(request("key"))
            Dim room As Room = Nothing
            _rooms.TryGetValue(name, room)
            Dim action = CStr(request("action"))
            If action = "create" Then
                If room IsNot Nothing Then Throw New FunctionError(409, "room_exists", "The room already exists.")
                _nextId += 1
                room = New Room With {.Id = _nextId, .Name = name}
                If String.IsNullOrEmpty(capability) Then capability = NewSecret(32)
                room.Members(capability) = ("admin", callsign)
                _rooms(name) = room
                Return State(room, callsign, capability, "admin")
            End If
            If room Is Nothing Then Return New JObject(New JProperty("managed", False))
            Dim member As (Role As String, Callsign As String) = Nothing
            Dim isMember = Not String.IsNullOrEmpty(capability) AndAlso room.Members.TryGetValue(capability, member)
            Dim isAdmin = isMember AndAlso member.Role = "admin"
            Select Case action
                Case "join"
                    If isAdmin Then Return State(room, callsign, capability, "admin")
                    If key IsNot Nothing AndAlso key = room.AdminKey Then Return Claim(room, callsign, capability)
                    If key IsNot Nothing AndAlso key = room.StudentKey Then
                        If String.IsNullOrEmpty(capability) OrElse isMember Then capability = If(isMember, capability, NewSecret(32))
                        room.Members(capability) = ("student", callsign)
                        Return State(room, callsign, capability, "student")
                    End If
                    If isMember Then Return State(room, callsign, capability, member.Role)
                    If room.RequireKey Then Throw New FunctionError(403, "key_required", "This room needs a key.")
                    Return State(room, callsign, Nothing, "member")
                Case "claim"
                    If key Is Nothing OrElse key <> room.AdminKey Then Throw New FunctionError(403, "invalid_key", "The admin key does not fit.")
                    Return Claim(room, callsign, capability)
            End Select
            If Not isAdmin Then Throw New FunctionError(403, "not_admin", "Only the room's admin may do this.")
            Select Case action
                Case "settings"
                    If request("require_key") IsNot Nothing AndAlso CBool(request("require_key")) <> room.RequireKey Then
                        room.RequireKey = CBool(request("require_key"))
                        room.TransportEpoch += 1
                    End If
                    Dim changes = TryCast(request("settings"), JObject)
                    If changes IsNot Nothing Then room.Settings.Merge(changes)
                    room.Revision += 1
                Case "rotate"
                    If CStr(request("which")) = "admin" Then room.AdminKey = NewKey() Else room.StudentKey = NewKey()
                    room.Revision += 1
                Case "delete"
                    _rooms.Remove(name)
                    Return New JObject(New JProperty("managed", False), New JProperty("deleted", True))
                Case Else
                    Throw New FunctionError(400, "bad_action", "Unknown action: " & action)
            End Select
            Return State(room, callsign, capability, "admin")
        End SyncLock
    End Function

    Private Function Claim(room As Room, callsign As String, capability As String) As JObject
        If String.IsNullOrEmpty(capability) Then capability = NewSecret(32)
        room.Members(capability) = ("admin", callsign)
        room.Revision += 1
        Return State(room, callsign, capability, "admin")
    End Function

    ''' <summary>The room's managed state as one caller sees it; keys and capability for admins only.</summary>
    Private Shared Function State(room As Room, callsign As String, capability As String, role As String) As JObject
        Dim result As New JObject(
            New JProperty("managed", True), New JProperty("room_id", room.Id), New JProperty("room", room.Name),
            New JProperty("role", role), New JProperty("revision", room.Revision),
            New JProperty("transport_epoch", room.TransportEpoch), New JProperty("require_key", room.RequireKey),
            New JProperty("topic", $"room:private-{room.Id}-{room.TransportEpoch}"),
            New JProperty("token", NewSecret(16)),
            New JProperty("expires_at", DateTimeOffset.UtcNow.AddMinutes(15).ToUnixTimeMilliseconds()),
            New JProperty("settings", room.Settings.DeepClone()),
            New JProperty("admins", New JArray(room.Members.Values.Where(Function(m) m.Role = "admin").Select(Function(m) m.Callsign).Distinct().ToArray())))
        If role = "admin" Then
            result("admin_key") = room.AdminKey
            result("student_key") = room.StudentKey
        End If
        If capability IsNot Nothing Then result("capability") = capability
        Return result
    End Function

End Class
