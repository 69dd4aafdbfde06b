' Stand-in for the chat backend on loopback. One port serves both sides:
' - HTTP/1.1 (one request a connection): the edge functions issue_chat_token and
'   chat-room-access (RoomDirectory), the AI chat-completions call (AiPartner), the Admin
'   window's REST tables (AdminTables) and its request for licence codes, which it refuses, and
'   the online scores' submit-score and leaderboard (ScoreBoard);
' - the realtime socket of the Supabase stand-in (stubs/supabase): a connection that opens with
'   the line "REALTIME <key>", then one JSON message {topic, event, payload, ref} a line. Joined
'   clients get each other's broadcasts and one presence list a topic (presence_state on join,
'   presence_diff on every track, untrack, leave and disconnect).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class BackendServer
    Private ReadOnly _listener As TcpListener
    Private ReadOnly _rooms As New RoomDirectory()
    Private ReadOnly _tables As New AdminTables()
    Private ReadOnly _scores As New ScoreBoard()
    Private ReadOnly _hub As New Object
    ' topic -> the sessions joined to it
    Private ReadOnly _topics As New Dictionary(Of String, List(Of RealtimeSession))
    Private _presenceRef As Long
    Private _running As Boolean

    Public Sub New(port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        _listener.Start()
        _running = True
        Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Public Sub [Stop]()
        _running = False
        _listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        While _running
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        End While
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim stream = client.GetStream()
                Dim first = ReadLine(stream)
                If first Is Nothing Then Return
                If first.StartsWith("REALTIME ", StringComparison.Ordinal) Then
                    RunRealtime(New RealtimeSession(stream), stream)
                Else
                    ServeHttp(first, stream)
                End If
            Catch ex As Exception
                Console.WriteLine("Connection error: " & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>Reads one line of bytes up to LF, as UTF-8, without reading past it.</summary>
    Private Shared Function ReadLine(stream As Stream) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return If(bytes.Count = 0, Nothing, Encoding.UTF8.GetString(bytes.ToArray()))
            If b = 10 Then Exit Do
            bytes.Add(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(bytes.ToArray()).TrimEnd(ChrW(13))
    End Function

    '───────────────────────────── HTTP ─────────────────────────────

    Private Sub ServeHttp(requestLine As String, stream As Stream)
        Dim parts = requestLine.Split(" "c)
        Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Do
            Dim line = ReadLine(stream)
            If String.IsNullOrEmpty(line) Then Exit Do
            Dim colon = line.IndexOf(":"c)
            If colon > 0 Then headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
        Loop
        Dim length = If(headers.ContainsKey("Content-Length"), Integer.Parse(headers("Content-Length")), 0)
        Dim body(length - 1) As Byte
        Dim read = 0
        While read < length
            Dim n = stream.Read(body, read, length - read)
            If n <= 0 Then Exit While
            read += n
        End While
        Dim status = 200
        Dim reply As JToken
        Try
            Dim json = If(length > 0, JToken.Parse(Encoding.UTF8.GetString(body, 0, read)), New JObject())
            Dim request = TryCast(json, JObject)
            Dim bearer = If(headers.ContainsKey("Authorization"), headers("Authorization").Replace("Bearer ", ""), "")
            Dim target = If(parts.Length > 1, parts(1), "/").Split({"?"c}, 2)
            Dim path = target(0)
            If path.StartsWith("/rest/v1/", StringComparison.Ordinal) Then
                reply = _tables.Handle(parts(0), path.Substring(9), If(target.Length > 1, target(1), ""), json)
            Else
                Select Case path
                    Case "/functions/v1/issue_chat_token"
                        reply = _rooms.IssueToken(CStr(request("callsign")))
                    Case "/functions/v1/chat-room-access"
                        reply = _rooms.Access(bearer, request)
                    Case "/functions/v1/submit-score"
                        reply = _scores.Submit(request)
                    Case "/functions/v1/leaderboard"
                        reply = _scores.Snapshot()
                    Case "/v1/chat/completions"
                        reply = AiPartner.Complete(request)
                    Case "/functions/v1/admin-generate-codes"
                        ' Licence codes come from the licence server alone; this stand-in issues none.
                        Throw New RoomDirectory.FunctionError(403, "forbidden", "This server does not issue licence codes.")
                    Case Else
                        Throw New RoomDirectory.FunctionError(404, "not_found", "No such function: " & path)
                End Select
            End If
        Catch ex As RoomDirectory.FunctionError
            status = ex.Status
            reply = New JObject(New JProperty("error", ex.Message), New JProperty("code", ex.Code))
        Catch ex As Exception
            status = 400
            reply = New JObject(New JProperty("error", ex.Message), New JProperty("code", "bad_request"))
        End Try
        Dim payload = Encoding.UTF8.GetBytes(reply.ToString(Formatting.None))
        Dim head = $"HTTP/1.1 {status} {If(status = 200, "OK", "Error")}" & vbCrLf &
                   "Content-Type: application/json; charset=utf-8" & vbCrLf &
                   $"Content-Length: {payload.Length}" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
        Dim headBytes = Encoding.ASCII.GetBytes(head)
        stream.Write(headBytes, 0, headBytes.Length)
        stream.Write(payload, 0, payload.Length)
        stream.Flush()
    End Sub

    '─────────────────────────── REALTIME ───────────────────────────

    ''' <summary>One realtime connection: its writer, and its presence key and state a topic.</summary>
    Private Class RealtimeSession
        Private ReadOnly _stream As Stream
        Public ReadOnly Keys As New Dictionary(Of String, String)
        Public ReadOnly Metas As New Dictionary(Of String, JObject)

        Public Sub New(stream As Stream)
            _stream = stream
        End Sub

        Public Sub Send(topic As String, eventName As String, payload As JToken, Optional reference As String = Nothing)
            Dim line = New JObject(New JProperty("topic", topic), New JProperty("event", eventName),
                                   New JProperty("payload", payload), New JProperty("ref", reference)).ToString(Formatting.None) & vbLf
            Dim bytes = Encoding.UTF8.GetBytes(line)
            Try
                SyncLock _stream
                    _stream.Write(bytes, 0, bytes.Length)
                End SyncLock
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Private Sub RunRealtime(session As RealtimeSession, stream As Stream)
        Try
            Do
                Dim line = ReadLine(stream)
                If line Is Nothing Then Exit Do
                If line.Length = 0 Then Continue Do
                Dim message = JObject.Parse(line)
                Dim topic = CStr(message("topic"))
                Dim reference = CStr(message("ref"))
                Dim payload = TryCast(message("payload"), JObject)
                Select Case CStr(message("event"))
                    Case "phx_join"
                        Join(session, topic, CStr(payload?("config")?("presence")?("key")))
                        Reply(session, topic, reference)
                        session.Send(topic, "presence_state", PresenceState(topic))
                    Case "phx_leave"
                        Leave(session, topic)
                        Reply(session, topic, reference)
                    Case "broadcast"
                        Relay(session, topic, payload)
                        Reply(session, topic, reference)
                    Case "presence"
                        If CStr(payload?("event")) = "track" Then
                            Track(session, topic, TryCast(payload("payload"), JObject))
                        Else
                            Untrack(session, topic)
                        End If
                        Reply(session, topic, reference)
                    Case Else
                        Reply(session, topic, reference)
                End Select
            Loop
        Finally
            For Each topic In session.Keys.Keys.ToList()
                Leave(session, topic)
            Next
        End Try
    End Sub

    Private Shared Sub Reply(session As RealtimeSession, topic As String, reference As String)
        session.Send(topic, "phx_reply", New JObject(New JProperty("status", "ok"), New JProperty("response", New JObject())), reference)
    End Sub

    Private Function Members(topic As String) As List(Of RealtimeSession)
        SyncLock _hub
            Dim list As List(Of RealtimeSession) = Nothing
            Return If(_topics.TryGetValue(topic, list), list.ToList(), New List(Of RealtimeSession))
        End SyncLock
    End Function

    Private Sub Join(session As RealtimeSession, topic As String, key As String)
        SyncLock _hub
            If Not _topics.ContainsKey(topic) Then _topics(topic) = New List(Of RealtimeSession)
            If Not _topics(topic).Contains(session) Then _topics(topic).Add(session)
            session.Keys(topic) = If(String.IsNullOrEmpty(key), Guid.NewGuid().ToString("N"), key)
        End SyncLock
    End Sub

    Private Sub Leave(session As RealtimeSession, topic As String)
        Untrack(session, topic)
        SyncLock _hub
            If _topics.ContainsKey(topic) Then
                _topics(topic).Remove(session)
                If _topics(topic).Count = 0 Then _topics.Remove(topic)
            End If
            session.Keys.Remove(topic)
        End SyncLock
    End Sub

    Private Sub Relay(sender As RealtimeSession, topic As String, payload As JObject)
        For Each member In Members(topic)
            If member IsNot sender Then member.Send(topic, "broadcast", payload)
        Next
    End Sub

    Private Function PresenceState(topic As String) As JObject
        Dim state As New JObject
        SyncLock _hub
            For Each member In Members(topic)
                Dim meta As JObject = Nothing
                If Not member.Metas.TryGetValue(topic, meta) Then Continue For
                Dim key = member.Keys(topic)
                If state(key) Is Nothing Then state(key) = New JObject(New JProperty("metas", New JArray()))
                CType(state(key)("metas"), JArray).Add(meta.DeepClone())
            Next
        End SyncLock
        Return state
    End Function

    Private Sub Track(session As RealtimeSession, topic As String, state As JObject)
        Dim meta = If(state?.DeepClone(), New JObject())
        Dim previous As JObject = Nothing
        Dim key As String
        SyncLock _hub
            If Not session.Keys.ContainsKey(topic) Then Return
            key = session.Keys(topic)
            meta("phx_ref") = Interlocked.Increment(_presenceRef).ToString()
            If session.Metas.TryGetValue(topic, previous) Then meta("phx_ref_prev") = previous("phx_ref")
            session.Metas(topic) = CType(meta, JObject)
        End SyncLock
        Dim diff As New JObject(New JProperty("joins", Entry(key, CType(meta, JObject))),
                                New JProperty("leaves", If(previous Is Nothing, New JObject(), Entry(key, previous))))
        For Each member In Members(topic)
            member.Send(topic, "presence_diff", diff)
        Next
    End Sub

    Private Sub Untrack(session As RealtimeSession, topic As String)
        Dim previous As JObject = Nothing
        Dim key As String
        SyncLock _hub
            If Not session.Metas.TryGetValue(topic, previous) Then Return
            session.Metas.Remove(topic)
            key = session.Keys(topic)
        End SyncLock
        Dim diff As New JObject(New JProperty("joins", New JObject()), New JProperty("leaves", Entry(key, previous)))
        For Each member In Members(topic)
            member.Send(topic, "presence_diff", diff)
        Next
    End Sub

    Private Shared Function Entry(key As String, meta As JObject) As JObject
        Return New JObject(New JProperty(key, New JObject(New JProperty("metas", New JArray(meta.DeepClone())))))
    End Function

End Class
