Imports System.Globalization
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace CW1
''' <summary>
''' The host's own view of the rig's frequency and mode: it polls the host's rigctld while no
''' client is connected, reads the client's rigctld replies while one is, and tunes the rig for a
''' QSY request, writing only what differs.
''' </summary>
Public Class ClassHostRigFrequencyTap
    Implements IRigFrequencySource

    Public Event FrequencyChanged() Implements IRigFrequencySource.FrequencyChanged
    ''' <summary>The frequency seen in the client's replies changed.</summary>
    Public Event ObservedFrequencyChanged()
    ''' <summary>The rig started or stopped answering, or its mode changed.</summary>
    Public Event RigStateChanged()

    ''' <summary>Poll the mode too, not only the frequency.</summary>
    Public Property TrackMode As Boolean

    Private Const PollIntervalMs As Integer = 500
    ''' <summary>With TrackMode, the mode is asked every this many frequency polls.</summary>
    Private Const ModePollRounds As Integer = 3
    Private Const ReplyTimeoutMs As Integer = 2000
    Private Const MinQsyHz As Long = 10000
    Private Const MaxQsyHz As Long = 10000000000L
    Private Shared ReadOnly ModePattern As New Regex("^[A-Za-z]{1,10}$")

    Private ReadOnly _sync As New Object()
    Private ReadOnly _gate As New SemaphoreSlim(1, 1)
    Private _host As String
    Private _port As Integer
    Private _endpointVersion As Integer
    Private _connectedVersion As Integer = -1
    Private _client As TcpClient
    Private _vfoArg As String
    Private _frequencyHz As Long
    Private _mode As String = ""
    Private _answering As Boolean
    Private _peerConnected As Boolean
    Private _cancel As CancellationTokenSource
    Private ReadOnly _observed As New StringBuilder()

    ''' <summary>Sets the rigctld endpoint; True when it differs from the one before.</summary>
    Public Function Configure(host As String, port As Integer) As Boolean
        SyncLock _sync
            If host = _host AndAlso port = _port Then Return False
            _host = host
            _port = port
            _endpointVersion += 1
            Return True
        End SyncLock
    End Function

    Public Sub Start()
        [Stop]()
        Dim cancel As New CancellationTokenSource()
        _cancel = cancel
        Task.Run(Function() PollLoopAsync(cancel.Token))
    End Sub

    Public Sub [Stop]()
        _cancel?.Cancel()
        _cancel = Nothing
        SyncLock _sync
            _client?.Close()
            _client = Nothing
            _connectedVersion = -1
        End SyncLock
        SetAnswering(False)
    End Sub

    Public Function IsRigAnswering() As Boolean
        Return _answering
    End Function

    Public Function GetCurrentFrequencyHz() As Long
        Return _frequencyHz
    End Function

    Public Function GetCurrentMode() As String
        Return _mode
    End Function

    ''' <summary>
    ''' While a client is connected the host does not poll: its rigctld is the client's. The rig
    ''' counts as answering again once the client's replies show its frequency.
    ''' </summary>
    Public Sub SetPeerConnected(connected As Boolean)
        _peerConnected = connected
        SetAnswering(False)
        SyncLock _observed
            _observed.Clear()
        End SyncLock
    End Sub

    ''' <summary>The bytes that go to the client: its rigctld replies for the main VFO are read.</summary>
    Public Sub ObserveOutboundBytes(data As Byte())
        Dim replies As New List(Of String)
        SyncLock _observed
            _observed.Append(Encoding.ASCII.GetString(data))
            Do
                Dim name As String = ""
                Dim text = _observed.ToString()
                Dim length = ClassRigctldCommandHub.LeadingReplyLength(text, name)
                If length = 0 Then Exit Do
                replies.Add(text.Substring(0, length))
                _observed.Remove(0, length)
            Loop
            If _observed.Length > 4096 Then _observed.Clear()
        End SyncLock
        For Each reply In replies
            Dim vfo = ClassRigctldCommandHub.WireVfoIndexForProtocol(Encoding.ASCII.GetBytes(reply), "Main", "Sub")
            If vfo = "1" Then Continue For
            Dim before = _frequencyHz
            If TakeReply(reply) AndAlso reply.StartsWith("get_freq:") Then SetAnswering(True)
            If _frequencyHz <> before Then RaiseEvent ObservedFrequencyChanged()
        Next
    End Sub

    ''' <summary>CW and CWR are the same mode on the rig; an unknown rig mode matches nothing.</summary>
    Public Shared Function ModesMatch(rigMode As String, requestedMode As String) As Boolean
        Dim rig = If(rigMode, "").Trim().ToUpperInvariant()
        Dim wanted = If(requestedMode, "").Trim().ToUpperInvariant()
        If rig.Length = 0 Then Return False
        If rig = "CWR" Then rig = "CW"
        If wanted = "CWR" Then wanted = "CW"
        Return rig = wanted
    End Function

    ''' <summary>
    ''' Tunes the rig to the frequency and mode, writing only what differs. "" when done, else the
    ''' reason it was refused.
    ''' </summary>
    Public Async Function RequestQsyAsync(frequencyHz As Long, mode As String, ct As CancellationToken) As Task(Of String)
        If mode Is Nothing OrElse Not ModePattern.IsMatch(mode) Then Return $"mode '{mode}' not accepted"
        If frequencyHz < MinQsyHz OrElse frequencyHz > MaxQsyHz Then Return $"frequency {frequencyHz} Hz out of range"
        If Not _answering Then Return "rig not answering"
        Dim commands As New List(Of String)
        If frequencyHz <> _frequencyHz Then commands.Add("+F" & _vfoArg & " " & frequencyHz.ToString(CultureInfo.InvariantCulture))
        If Not ModesMatch(_mode, mode) Then commands.Add("+M" & _vfoArg & " " & mode.ToUpperInvariant() & " 0")
        For Each setCommand In commands
            Dim reply As String
            Try
                reply = Await ExchangeAsync(setCommand, ct).ConfigureAwait(False)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is TimeoutException
                Return "rig not answering: " & ex.Message
            End Try
            Dim report = reply.Split(ChrW(10)).FirstOrDefault(Function(l) l.StartsWith("RPRT"))
            If report <> "RPRT 0" Then Return $"rig refused {setCommand}: {report}"
        Next
        Return ""
    End Function

    Private Async Function PollLoopAsync(ct As CancellationToken) As Task
        Dim round = 0
        Do While Not ct.IsCancellationRequested
            If Not _peerConnected Then
                Try
                    If _vfoArg Is Nothing OrElse _connectedVersion <> _endpointVersion Then
                        _vfoArg = Nothing
                        Dim vfoMode As Boolean
                        Dim answer = Await ExchangeAsync("\chk_vfo", ct).ConfigureAwait(False)
                        If ClassRigctldCommandHub.TryParseChkVfoResponse(answer, vfoMode) Then _vfoArg = If(vfoMode, " Main", "")
                    End If
                    If _vfoArg IsNot Nothing Then
                        Dim answering = TakeReply(Await ExchangeAsync("+f" & _vfoArg, ct).ConfigureAwait(False))
                        If answering AndAlso TrackMode AndAlso round Mod ModePollRounds = 0 Then answering = TakeReply(Await ExchangeAsync("+m" & _vfoArg, ct).ConfigureAwait(False))
                        If Not _peerConnected AndAlso Not ct.IsCancellationRequested Then SetAnswering(answering)
                        round += 1
                    End If
                Catch ex As Exception When Not ct.IsCancellationRequested
                    SetAnswering(False)
                    SyncLock _sync
                        _client?.Close()
                        _client = Nothing
                    End SyncLock
                Catch ex As Exception
                    Exit Do
                End Try
            End If
            Try
                Await Task.Delay(PollIntervalMs, ct).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                Exit Do
            End Try
        Loop
    End Function

    ''' <summary>Reads a frequency or mode reply into the state; False when the rig answered with an error.</summary>
    Private Function TakeReply(reply As String) As Boolean
        If reply.Contains("RPRT -") Then Return False
        Dim changedFrequency = False, changedMode = False
        For Each line In reply.Split(ChrW(10))
            If line.StartsWith("Frequency: ") Then
                Dim hz As Double
                If Double.TryParse(line.Substring(11), NumberStyles.Float, CultureInfo.InvariantCulture, hz) AndAlso CLng(hz) <> _frequencyHz Then
                    _frequencyHz = CLng(hz)
                    changedFrequency = True
                End If
            ElseIf line.StartsWith("Mode: ") AndAlso line.Substring(6).Trim() <> _mode Then
                _mode = line.Substring(6).Trim()
                changedMode = True
            End If
        Next
        If changedFrequency Then RaiseEvent FrequencyChanged()
        If changedMode Then RaiseEvent RigStateChanged()
        Return True
    End Function

    Private Sub SetAnswering(answering As Boolean)
        If _answering = answering Then Return
        _answering = answering
        RaiseEvent RigStateChanged()
    End Sub

    ''' <summary>One command and its reply over the tap's own rigctld connection.</summary>
    Private Async Function ExchangeAsync(command As String, ct As CancellationToken) As Task(Of String)
        Await _gate.WaitAsync(ct).ConfigureAwait(False)
        Try
            Dim client As TcpClient
            Dim host As String, port As Integer, version As Integer
            SyncLock _sync
                host = _host : port = _port : version = _endpointVersion
                If _connectedVersion <> version Then
                    _client?.Close()
                    _client = Nothing
                End If
                client = _client
            End SyncLock
            If client Is Nothing Then
                client = New TcpClient() With {.NoDelay = True}
                Await client.ConnectAsync(host, port).WaitAsync(TimeSpan.FromMilliseconds(ReplyTimeoutMs)).ConfigureAwait(False)
                SyncLock _sync
                    _client = client
                    _connectedVersion = version
                End SyncLock
            End If
            Dim stream = client.GetStream()
            Dim request = Encoding.ASCII.GetBytes(command & ChrW(10))
            Await stream.WriteAsync(request, 0, request.Length, ct).ConfigureAwait(False)
            Dim reply As New StringBuilder()
            Dim buffer(1023) As Byte
            Do
                Dim count = Await stream.ReadAsync(buffer, 0, buffer.Length, ct).WaitAsync(TimeSpan.FromMilliseconds(ReplyTimeoutMs)).ConfigureAwait(False)
                If count <= 0 Then Throw New IO.IOException("rigctld closed the connection")
                reply.Append(Encoding.ASCII.GetString(buffer, 0, count))
                Dim text = reply.ToString()
                If command = "\chk_vfo" AndAlso text.Contains(ChrW(10)) Then Return text
                If text.StartsWith("RPRT") OrElse text.Contains(ChrW(10) & "RPRT") Then
                    If text.EndsWith(ChrW(10)) Then Return text
                End If
            Loop
        Finally
            _gate.Release()
        End Try
    End Function
End Class
End Namespace
