Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Namespace CW1
''' <summary>
''' Stands in for WaveLogGate on the host, so Wavelog's radio page follows the station's rig:
''' a WebSocket port that greets each page, sends the rig state at once and every change after,
''' and an HTTP port where a click on a spot asks for a QSY (GET /{frequency Hz}/{mode}).
''' </summary>
Public Class ClassRemoteConnectWavelogGateway

    ''' <summary>A QSY asked for while no QSY handler is set.</summary>
    Public Event QsyRequested(frequencyHz As Long, mode As String)

    Private Shared ReadOnly KnownModes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "CW", "CWR", "USB", "LSB", "AM", "FM", "RTTY", "RTTYR", "PKTUSB", "PKTLSB", "PKTFM", "DATA", "SSB", "FT8", "FT4", "PSK", "JT65"}
    Private Const BroadcastIntervalMs As Integer = 1000
    Private Const WebSocketGuid As String = "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"

    Private ReadOnly _sync As New Object()
    Private ReadOnly _pages As New Dictionary(Of NetworkStream, String)()
    Private _httpListener As TcpListener
    Private _wsListener As TcpListener
    Private _timer As Timer
    Private _stateProvider As Func(Of Boolean, WavelogRigState)
    Private _qsyHandler As Func(Of Long, String, Task(Of String))

    Public ReadOnly Property LastStartError As String = ""

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _httpListener IsNot Nothing
        End Get
    End Property

    ''' <summary>Wavelog knows CWR as CW; every mode goes upper-case.</summary>
    Public Shared Function NormalizeModeForWavelog(mode As String) As String
        Dim m = If(mode, "").Trim().ToUpperInvariant()
        Return If(m = "CWR", "CW", m)
    End Function

    ''' <summary>The rig state: asked with False for a new page's snapshot, with True on the broadcast timer.</summary>
    Public Sub SetStateProvider(provider As Func(Of Boolean, WavelogRigState))
        _stateProvider = provider
    End Sub

    ''' <summary>Carries out a QSY: "" when done, else the reason it was refused.</summary>
    Public Sub SetQsyHandler(handler As Func(Of Long, String, Task(Of String)))
        _qsyHandler = handler
    End Sub

    Public Function Start(httpPort As Integer, webSocketPort As Integer) As Boolean
        [Stop]()
        Dim http As TcpListener = Nothing, ws As TcpListener = Nothing
        Dim port = httpPort
        Try
            http = New TcpListener(IPAddress.Loopback, httpPort)
            http.Start()
            port = webSocketPort
            ws = New TcpListener(IPAddress.Loopback, webSocketPort)
            ws.Start()
        Catch ex As SocketException
            http?.Stop()
            _LastStartError = If(ex.SocketErrorCode = SocketError.AddressAlreadyInUse,
                $"Port {port} is already in use — is WaveLogGate or another gateway running? Close it, or choose other ports.",
                $"Port {port} could not be opened: {ex.Message}")
            Return False
        End Try
        _LastStartError = ""
        _httpListener = http
        _wsListener = ws
        Task.Run(Function() AcceptAsync(http, AddressOf ServeHttpAsync))
        Task.Run(Function() AcceptAsync(ws, AddressOf ServePageAsync))
        _timer = New Timer(AddressOf BroadcastTick, Nothing, BroadcastIntervalMs, BroadcastIntervalMs)
        Return True
    End Function

    Public Sub [Stop]()
        _timer?.Dispose()
        _timer = Nothing
        _httpListener?.Stop()
        _httpListener = Nothing
        _wsListener?.Stop()
        _wsListener = Nothing
        SyncLock _sync
            For Each page In _pages.Keys
                page.Close()
            Next
            _pages.Clear()
        End SyncLock
    End Sub

#Region "QSY over HTTP"

    ''' <summary>Serves each client the listener accepts until the listener stops.</summary>
    Private Shared Async Function AcceptAsync(listener As TcpListener, serve As Func(Of TcpClient, Task)) As Task
        Try
            Do
                Dim client = Await listener.AcceptTcpClientAsync().ConfigureAwait(False)
                Dim served = Task.Run(Function() serve(client))
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Function

    Private Async Function ServeHttpAsync(client As TcpClient) As Task
        Using client
            Dim stream = client.GetStream()
            Dim request = Await ReadHeaderAsync(stream).ConfigureAwait(False)
            If request Is Nothing Then Return
            Dim parts = request.Split(ChrW(13))(0).Split(" "c)
            Dim status As Integer = 200, body = "OK"
            If parts.Length < 2 Then
                status = 400 : body = "bad request"
            ElseIf parts(0) = "OPTIONS" Then
                body = ""
            ElseIf parts(0) <> "GET" Then
                status = 405 : body = "only GET"
            Else
                Dim path = parts(1).Trim("/"c).Split("/"c)
                Dim frequencyHz As Long
                If path.Length <> 2 OrElse Not Long.TryParse(path(0), frequencyHz) OrElse frequencyHz <= 0 OrElse Not KnownModes.Contains(path(1)) Then
                    status = 400 : body = "expected /{frequency Hz}/{mode}"
                Else
                    Dim mode = path(1).ToUpperInvariant()
                    Dim handler = _qsyHandler
                    If handler Is Nothing Then
                        RaiseEvent QsyRequested(frequencyHz, mode)
                    Else
                        Dim reason As String
                        Try
                            reason = Await handler(frequencyHz, mode).ConfigureAwait(False)
                        Catch ex As Exception
                            reason = ex.Message
                        End Try
                        If Not String.IsNullOrEmpty(reason) Then status = 409 : body = reason
                    End If
                End If
            End If
            Dim reasonPhrase = If(status = 200, "OK", If(status = 400, "Bad Request", If(status = 405, "Method Not Allowed", "Conflict")))
            Dim bodyBytes = Encoding.UTF8.GetBytes(body)
            Dim head = $"HTTP/1.1 {status} {reasonPhrase}{vbCrLf}Content-Type: text/plain; charset=utf-8{vbCrLf}Content-Length: {bodyBytes.Length}{vbCrLf}" &
                       $"Access-Control-Allow-Origin: *{vbCrLf}Connection: close{vbCrLf}{vbCrLf}"
            Dim headBytes = Encoding.ASCII.GetBytes(head)
            Try
                Await stream.WriteAsync(headBytes, 0, headBytes.Length).ConfigureAwait(False)
                Await stream.WriteAsync(bodyBytes, 0, bodyBytes.Length).ConfigureAwait(False)
            Catch ex As IO.IOException
            End Try
        End Using
    End Function

    ''' <summary>The request line and headers, up to the blank line; Nothing when the peer closed first.</summary>
    Private Shared Async Function ReadHeaderAsync(stream As NetworkStream) As Task(Of String)
        Dim sb As New StringBuilder()
        Dim one(0) As Byte
        Try
            While Not sb.ToString().EndsWith(vbCrLf & vbCrLf)
                If Await stream.ReadAsync(one, 0, 1).ConfigureAwait(False) <= 0 OrElse sb.Length > 16384 Then Return Nothing
                sb.Append(ChrW(one(0)))
            End While
        Catch ex As IO.IOException
            Return Nothing
        End Try
        Return sb.ToString()
    End Function

#End Region

#Region "Radio page over WebSocket"

    Private Async Function ServePageAsync(client As TcpClient) As Task
        Using client
            Dim stream = client.GetStream()
            Dim request = Await ReadHeaderAsync(stream).ConfigureAwait(False)
            Dim keyLine = request?.Split({vbCrLf}, StringSplitOptions.None).FirstOrDefault(Function(l) l.StartsWith("Sec-WebSocket-Key:", StringComparison.OrdinalIgnoreCase))
            If keyLine Is Nothing Then Return
            Dim key = keyLine.Substring(keyLine.IndexOf(":"c) + 1).Trim()
            Dim accept As String
            Using sha = SHA1.Create()
                accept = Convert.ToBase64String(sha.ComputeHash(Encoding.ASCII.GetBytes(key & WebSocketGuid)))
            End Using
            Dim reply = Encoding.ASCII.GetBytes($"HTTP/1.1 101 Switching Protocols{vbCrLf}Upgrade: websocket{vbCrLf}Connection: Upgrade{vbCrLf}Sec-WebSocket-Accept: {accept}{vbCrLf}{vbCrLf}")
            Await stream.WriteAsync(reply, 0, reply.Length).ConfigureAwait(False)
            SendText(stream, New JObject From {{"type", "welcome"}, {"message", "OpenShack Remote Station"}}.ToString(Newtonsoft.Json.Formatting.None))
            Dim snapshot = BuildStatus(False)
            SyncLock _sync
                _pages(stream) = snapshot
            End SyncLock
            If snapshot IsNot Nothing Then SendText(stream, snapshot)
            ' Reads (and drops) what the page sends until it closes.
            Dim buffer(1023) As Byte
            Try
                While Await stream.ReadAsync(buffer, 0, buffer.Length).ConfigureAwait(False) > 0
                End While
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
            End Try
            SyncLock _sync
                _pages.Remove(stream)
            End SyncLock
        End Using
    End Function

    ''' <summary>The radio_status message of the provider's state; Nothing when the state is unusable or the provider fails.</summary>
    Private Function BuildStatus(forBroadcast As Boolean) As String
        Dim provider = _stateProvider
        If provider Is Nothing Then Return Nothing
        Dim state As WavelogRigState
        Try
            state = provider(forBroadcast)
        Catch
            Return Nothing
        End Try
        If state Is Nothing OrElse state.FreqHz <= 0 OrElse String.IsNullOrWhiteSpace(state.Mode) Then Return Nothing
        Dim o As New JObject From {{"type", "radio_status"}, {"frequency", state.FreqHz}, {"mode", state.Mode}}
        If state.RxFreqHz > 0 Then o("frequency_rx") = state.RxFreqHz
        Return o.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Sub BroadcastTick(stateObject As Object)
        Dim status = BuildStatus(True)
        If status Is Nothing Then Return
        SyncLock _sync
            For Each page In _pages.Keys.ToList()
                If _pages(page) = status Then Continue For
                _pages(page) = status
                SendText(page, status)
            Next
        End SyncLock
    End Sub

    ''' <summary>One unmasked text frame (server to page).</summary>
    Private Shared Sub SendText(stream As NetworkStream, text As String)
        Dim payload = Encoding.UTF8.GetBytes(text)
        Dim head As New List(Of Byte) From {&H81}
        If payload.Length < 126 Then
            head.Add(CByte(payload.Length))
        Else
            head.Add(126) : head.Add(CByte(payload.Length >> 8)) : head.Add(CByte(payload.Length And &HFF))
        End If
        Try
            SyncLock stream
                stream.Write(head.ToArray(), 0, head.Count)
                stream.Write(payload, 0, payload.Length)
            End SyncLock
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

#End Region

End Class
End Namespace
