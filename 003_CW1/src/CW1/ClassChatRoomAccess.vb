' Sends chat-room requests to a remote service, keeping a per-callsign, per-room capability secret
' in memory and in a user-protected JSON file. RequestAsync is the entry point: Applies filters
' out rooms handled locally, Capability loads or creates the secret, Token obtains a bearer token,
' and any capability in the reply is stored again. Capability writes go through StoreLock, and
' Token calls are serialized by a semaphore so only one token fetch runs at a time.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' Client for chat-room-access. Room-ownership capabilities are remembered
''' per callsign in protected local storage.
''' </summary>
Public NotInheritable Class ClassChatRoomAccess

    ''' <summary>
    ''' One client is shared by all instances, so every request from this class has the same
    ''' 15-second limit.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(15)}
    ''' <summary>
    ''' Shared rather than per instance because every instance may use the same storage file.
    ''' </summary>
    Private Shared ReadOnly StoreLock As New Object

    Private ReadOnly _baseUrl As String
    Private ReadOnly _storageFile As String
    ''' <summary>
    ''' Allows one Token call at a time, so concurrent requests cannot fetch tokens in parallel or
    ''' overwrite the cached token fields mid-update.
    ''' </summary>
    Private ReadOnly _tokenGate As New SemaphoreSlim(1, 1)

    Private _token As String = ""
    Private _tokenUser As String = ""
    Private _tokenExpires As DateTimeOffset
    ''' <summary>
    ''' Keyed as upper-cased callsign, a colon, then the room's case key. Entries found here take
    ''' precedence over the file.
    ''' </summary>
    Private ReadOnly _memory As New Dictionary(Of String, String)(StringComparer.Ordinal)

    Public Sub New(baseUrl As String)
        _baseUrl = baseUrl.TrimEnd("/"c)
        _storageFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
          "BrateNia", "chat", "room-access.json")
    End Sub

    Friend Sub New(baseUrl As String, storageFile As String)
        ' The chained constructor computes the default path first, and the assignment below
        ' replaces it.
        Me.New(baseUrl)
        _storageFile = storageFile
    End Sub

    ''' <summary>Only named rooms are managed remotely; the shared presets
    ''' and PQ- rooms stay local.</summary>
    Public Shared Function Applies(room As String) As Boolean
        Dim canon = ClassChatRoomNames.Normalize(room)
        ' Blank names, names starting with PQ- in any letter case, and the five shared presets
        ' return False.
        Return canon.Length > 0 AndAlso Not canon.StartsWith("PQ-", StringComparison.OrdinalIgnoreCase) AndAlso
          Not {"Beginner", "Fast Channel (QRQ)", "Meeting Point", "Ragchew",
          "Slow Channel (QRS)"}.Any(Function(preset) ClassChatRoomNames.SameRoom(canon, preset))
    End Function

    Private Function StorePath() As String
        Return _storageFile
    End Function

    ''' <summary>
    ''' Reads the capability when value is omitted, and stores it when value is given. Either way it
    ''' returns the in-memory value, or "" if none is known.
    ''' </summary>
    Private Function Capability(room As String, callsign As String,
      Optional value As String = Nothing) As String
        Dim key = callsign.ToUpperInvariant() & ":" & ClassChatRoomCase.Key(room)
        SyncLock StoreLock
            ' Memory is updated before any file work, so a failed write still leaves the value
            ' usable for this instance.
            If value IsNot Nothing Then _memory(key) = value
            Dim obj As New JObject
            Try
                ' The file is re-read before a write so that entries for other keys are kept.
                If IO.File.Exists(StorePath()) Then obj = JObject.Parse(IO.File.ReadAllText(StorePath()))
                If value IsNot Nothing Then
                    ' Encrypted with the current Windows user scope, so only that user's account
                    ' can read it back.
                    Dim sealed = ProtectedData.Protect(Encoding.UTF8.GetBytes(value),
                      Nothing, DataProtectionScope.CurrentUser)
                    obj(key) = Convert.ToBase64String(sealed)
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(StorePath()))
                    Dim tmp = StorePath() & ".tmp"
                    IO.File.WriteAllText(tmp, obj.ToString(Newtonsoft.Json.Formatting.None), New UTF8Encoding(False))
                    MoveFile(tmp, StorePath(), True)
                ElseIf Not _memory.ContainsKey(key) AndAlso obj(key) IsNot Nothing Then
                    Dim clear = ProtectedData.Unprotect(Convert.FromBase64String(CStr(obj(key))), Nothing,
                      DataProtectionScope.CurrentUser)
                    _memory(key) = Encoding.UTF8.GetString(clear)
                End If
            Catch
            End Try
            Dim stored As String = Nothing
            Return If(_memory.TryGetValue(key, stored), stored, "")
        End SyncLock
    End Function

    Public Class AccessException
        Inherits Exception
        Public ReadOnly Code As String
        Public ReadOnly RetryAfter As Integer
        Public Sub New(data As JObject)
            ' Falls back to a generic message when the reply has no error text. RetryAfter is 0
            ' when retry_after is absent.
            MyBase.New(If(CStr(data("error")), "Room access failed."))
            Code = CStr(data("code"))
            RetryAfter = If(data("retry_after") Is Nothing, 0, CInt(data("retry_after")))
        End Sub
    End Class

    Private Async Function Token(callsign As String) As Task(Of String)
        Await _tokenGate.WaitAsync()
        Try
            ' Reuses the token only for the same callsign, compared case-sensitively, and only
            ' while more than a minute remains. For example, 90 seconds left reuses it, while 45
            ' seconds left fetches a new one.
            If _tokenUser = callsign AndAlso _tokenExpires > DateTimeOffset.UtcNow.AddMinutes(1) Then Return _token
            Using req As New HttpRequestMessage(HttpMethod.Post, _baseUrl & "/functions/v1/issue_chat_token")
                req.Headers.TryAddWithoutValidation("Origin", "https://cw.bratenia.com")
                req.Content = New StringContent(New JObject(New JProperty("callsign", callsign)).ToString(),
                  Encoding.UTF8, "application/json")
                Using resp = Await Http.SendAsync(req)
                    ' The body is parsed before the status check so that error replies supply the
                    ' exception's fields.
                    Dim data = JObject.Parse(Await resp.Content.ReadAsStringAsync())
                    If Not resp.IsSuccessStatusCode Then Throw New AccessException(data)
                    _token = CStr(data("token"))
                    _tokenUser = callsign
                    _tokenExpires = DateTimeOffset.Parse(CStr(data("expires_at")), CultureInfo.InvariantCulture)
                    Return _token
                End Using
            End Using
        Finally
            ' Released in Finally so that a failed fetch does not block later callers.
            _tokenGate.Release()
        End Try
    End Function

    ''' <summary>Calls chat-room-access. The returned object carries the
    ''' room's managed state.</summary>
    Public Async Function RequestAsync(room As String, callsign As String, action As String,
      Optional extra As JObject = Nothing) As Task(Of JObject)
        ' Unmanaged rooms return at once, without a token or network call.
        If Not Applies(room) Then Return New JObject(New JProperty("managed", False))

        ' Room-ownership capability: proves this device originally claimed the
        ' room. A create generates one; the stored copy is sent with later
        ' requests for the room.
        Dim cap = Capability(room, callsign)
        ' Only a create with no known capability makes a new one. It is stored before sending, so
        ' a repeated create reuses the same value.
        If action = "create" AndAlso cap.Length = 0 Then
            cap = ToHexString(RandomBytes(32)).ToLowerInvariant()
            Capability(room, callsign, cap)
        End If

        Dim body As New JObject(New JProperty("room", room), New JProperty("action", action),
          New JProperty("capability", cap))
        If extra IsNot Nothing Then
            For Each prop In extra.Properties()
                ' Only these four fields of extra are forwarded, and other properties are dropped.
                If {"key", "require_key", "settings", "which"}.Contains(prop.Name) Then
                    body(prop.Name) = prop.Value.DeepClone()
                End If
            Next
        End If

        Using req As New HttpRequestMessage(HttpMethod.Post, _baseUrl & "/functions/v1/chat-room-access")
            req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", Await Token(callsign))
            req.Headers.TryAddWithoutValidation("Origin", "https://cw.bratenia.com")
            req.Content = New StringContent(body.ToString(Newtonsoft.Json.Formatting.None), Encoding.UTF8, "application/json")
            Using resp = Await Http.SendAsync(req)
                Dim data = JObject.Parse(Await resp.Content.ReadAsStringAsync())
                If Not resp.IsSuccessStatusCode Then Throw New AccessException(data)
                ' Rejects a reply whose managed value is present but is not a boolean.
                If data("managed")?.Type <> JTokenType.Boolean Then _
                  Throw New Exception("Room access returned an invalid response.")
                If data("capability") IsNot Nothing Then Capability(room, callsign, CStr(data("capability")))
                ' The capability is removed so that callers never receive it.
                data.Remove("capability")
                Return data
            End Using
        End Using
    End Function

End Class
End Namespace
