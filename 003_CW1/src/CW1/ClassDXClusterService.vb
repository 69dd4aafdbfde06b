Imports System.Globalization
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace CW1

''' <summary>
''' A telnet DX cluster client: connects to a node, logs in with the operator's callsign when the
''' node asks for it, turns "DX de" lines into spots and passes every line on as raw text.
''' Events are raised on the reader's thread.
''' </summary>
Public Class ClassDXClusterService
    Implements IDisposable

    Public Event LinkStateChanged(source As Object, state As DXClusterLinkState, detail As String)
    Public Event ErrorOccurred(source As Object, message As String)
    Public Event RawLineReceived(source As Object, line As String)
    Public Event SpotReceived(source As Object, spot As DXSpot)

    ''' <summary>How long a node may stay silent before the login is sent unasked.</summary>
    Private Shared ReadOnly LoginWait As TimeSpan = TimeSpan.FromSeconds(3)

    Private Shared ReadOnly SpotLine As New Regex(
        "^DX de\s+([A-Z0-9/#\-]+):?\s+(\d+(?:\.\d+)?)\s+(\S+)\s+(.*?)\s*(\d{4})Z(?:\s+\S+)?\s*$",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private Shared ReadOnly LoginPrompt As New Regex("login|call\s*:|callsign|enter your call", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private ReadOnly _lock As New Object()
    Private _client As TcpClient
    Private _stream As NetworkStream
    Private _cts As CancellationTokenSource
    Private _callsign As String = ""
    Private _loginSent As Boolean
    Private _ready As Boolean

    Public ReadOnly Property IsConnected As Boolean
        Get
            Dim c = _client
            Return c IsNot Nothing AndAlso c.Connected
        End Get
    End Property

    ''' <summary>Connected and logged in: commands reach the node.</summary>
    Public ReadOnly Property IsSessionReady As Boolean
        Get
            Return IsConnected AndAlso _ready
        End Get
    End Property

    Public Async Function ConnectAsync(host As String, port As Integer, callsign As String) As Task
        Await DisconnectCoreAsync(raise:=False).ConfigureAwait(False)
        _callsign = If(callsign, "").Trim().ToUpperInvariant()
        _loginSent = False
        _ready = False
        Dim cts As New CancellationTokenSource()
        Dim client As New TcpClient() With {.NoDelay = True}
        SyncLock _lock
            _cts = cts
            _client = client
        End SyncLock
        RaiseEvent LinkStateChanged(Me, DXClusterLinkState.Connecting, $"Connecting to {host}:{port}...")
        Try
            Await client.ConnectAsync(host, port).ConfigureAwait(False)
        Catch ex As Exception
            SyncLock _lock
                If _client Is client Then _client = Nothing
            End SyncLock
            client.Close()
            RaiseEvent ErrorOccurred(Me, $"Connection to {host}:{port} failed: {ex.Message}")
            RaiseEvent LinkStateChanged(Me, DXClusterLinkState.Disconnected, $"Connection to {host}:{port} failed.")
            Return
        End Try
        If cts.IsCancellationRequested Then Return
        _stream = client.GetStream()
        RaiseEvent LinkStateChanged(Me, DXClusterLinkState.Authenticating, $"Logging in to {host} as {_callsign}...")
        Task.Run(Function() ReadLoopAsync(client, cts.Token))
        Task.Run(Async Function()
                     Await Task.Delay(LoginWait, cts.Token).ConfigureAwait(False)
                     If Not _loginSent Then Await SendLoginAsync().ConfigureAwait(False)
                 End Function)
    End Function

    Private Async Function SendLoginAsync() As Task
        _loginSent = True
        If _callsign.Length > 0 Then Await WriteLineAsync(_callsign).ConfigureAwait(False)
    End Function

    Private Sub MarkReady()
        If _ready Then Return
        _ready = True
        RaiseEvent LinkStateChanged(Me, DXClusterLinkState.Ready, _callsign)
    End Sub

    Private Async Function ReadLoopAsync(client As TcpClient, ct As CancellationToken) As Task
        Dim stream = client.GetStream()
        Dim buffer(4095) As Byte
        Dim pending As New StringBuilder()
        Dim reason As String = "Disconnected by the node."
        Try
            Do While Not ct.IsCancellationRequested
                Dim n = Await stream.ReadAsync(buffer, 0, buffer.Length, ct).ConfigureAwait(False)
                If n <= 0 Then Exit Do
                pending.Append(Encoding.UTF8.GetString(buffer, 0, n))
                Dim text = pending.ToString()
                Dim lines = text.Split(ChrW(10))
                pending.Clear().Append(lines(lines.Length - 1))
                For i = 0 To lines.Length - 2
                    Await HandleLineAsync(lines(i).TrimEnd(ChrW(13)).Replace(ChrW(7), "")).ConfigureAwait(False)
                Next
                ' A prompt has no line end: "login: " waits for the answer.
                Dim rest = pending.ToString()
                If Not _loginSent AndAlso LoginPrompt.IsMatch(rest) Then
                    RaiseEvent RawLineReceived(Me, rest.Trim())
                    pending.Clear()
                    Await SendLoginAsync().ConfigureAwait(False)
                End If
            Loop
        Catch ex As Exception When Not ct.IsCancellationRequested
            reason = $"Connection lost: {ex.Message}"
        Catch
            Return
        End Try
        If ct.IsCancellationRequested Then Return
        SyncLock _lock
            If _client IsNot client Then Return
            _client = Nothing
        End SyncLock
        client.Close()
        _ready = False
        RaiseEvent LinkStateChanged(Me, DXClusterLinkState.Disconnected, reason)
    End Function

    Private Async Function HandleLineAsync(line As String) As Task
        RaiseEvent RawLineReceived(Me, line)
        Dim spot = ParseSpotLine(line)
        If spot IsNot Nothing Then
            MarkReady()
            RaiseEvent SpotReceived(Me, spot)
        ElseIf Not _loginSent AndAlso LoginPrompt.IsMatch(line) Then
            Await SendLoginAsync().ConfigureAwait(False)
        ElseIf _loginSent AndAlso line.Trim().Length > 0 Then
            ' The node's first answer after the login opens the session.
            MarkReady()
        End If
    End Function

    ''' <summary>A "DX de SPOTTER: 14025.0 CALL comment 1234Z" line as a spot; Nothing for any other line.</summary>
    Public Shared Function ParseSpotLine(line As String) As DXSpot
        Dim m = SpotLine.Match(If(line, ""))
        If Not m.Success Then Return Nothing
        Dim khz As Double
        If Not Double.TryParse(m.Groups(2).Value, NumberStyles.Float, CultureInfo.InvariantCulture, khz) Then Return Nothing
        Return New DXSpot With {
            .Spotter = m.Groups(1).Value.ToUpperInvariant(),
            .FrequencyKHz = khz,
            .DXCall = m.Groups(3).Value.ToUpperInvariant(),
            .Comment = m.Groups(4).Value.Trim(),
            .TimeUtc = m.Groups(5).Value,
            .ReceivedAt = Date.UtcNow,
            .Source = "CLUSTER"}
    End Function

    Public Async Function SendCommandAsync(command As String) As Task
        If Not IsConnected Then Return
        Try
            Await WriteLineAsync(command).ConfigureAwait(False)
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, $"Send failed: {ex.Message}")
        End Try
    End Function

    Private Async Function WriteLineAsync(text As String) As Task
        Dim s = _stream
        If s Is Nothing Then Return
        Dim bytes = Encoding.UTF8.GetBytes(text & vbCrLf)
        Await s.WriteAsync(bytes, 0, bytes.Length).ConfigureAwait(False)
    End Function

    Public Function DisconnectAsync() As Task
        Return DisconnectCoreAsync(raise:=True)
    End Function

    Private Async Function DisconnectCoreAsync(raise As Boolean) As Task
        Dim client As TcpClient
        Dim cts As CancellationTokenSource
        SyncLock _lock
            client = _client
            cts = _cts
            _client = Nothing
            _cts = Nothing
        End SyncLock
        _ready = False
        If cts IsNot Nothing Then cts.Cancel()
        If client Is Nothing Then Return
        Try
            If client.Connected Then Await WriteLineAsync("bye").ConfigureAwait(False)
        Catch
        End Try
        client.Close()
        _stream = Nothing
        If raise Then RaiseEvent LinkStateChanged(Me, DXClusterLinkState.Disconnected, "Disconnected")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        DisconnectCoreAsync(raise:=False).Wait(1000)
    End Sub

End Class

End Namespace
