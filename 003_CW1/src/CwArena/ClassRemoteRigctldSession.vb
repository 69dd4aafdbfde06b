Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading


Namespace CW1
Public NotInheritable Class ClassRemoteRigctldSession
    Private ReadOnly _host As String
    Private ReadOnly _port As Integer
    Private ReadOnly _powerOn As Boolean
    Private ReadOnly _powerOff As Boolean
    Private ReadOnly _startup As String
    Private ReadOnly _finish As String
    Private ReadOnly _log As Action(Of String)
    Private ReadOnly _cancel As New CancellationTokenSource()
    Private ReadOnly _gate As New SemaphoreSlim(1, 1)
    Private ReadOnly _readyTimeoutMs As Integer
    Private ReadOnly _commandTimeoutMs As Integer
    Private _started As Boolean
    Private _ready As Boolean
    Private _ended As Boolean
    ' Radio mode for the current listen: -1 means not asked yet; 1 means the
    ' radio needs the "currVFO" argument, 0 means it does not.
    Private _vfoModeState As Integer = -1
    Private Const ChkVfoTimeoutMs As Integer = 2000
    Private Const SilentRadioPowerOffTimeoutMs As Integer = 1500
    Public Sub New(
        host As String,
        port As Integer,
        powerOn As Boolean,
        powerOff As Boolean,
        startup As String,
        finish As String,
        log As Action(Of String),
        Optional readyTimeoutMs As Integer = 30000,
        Optional commandTimeoutMs As Integer = 9000)
        ' A blank host falls back to "localhost"; any other host has its surrounding spaces
        ' removed.
        _host = If(String.IsNullOrWhiteSpace(host), "localhost", host.Trim())
        _port = port
        _powerOn = powerOn
        _powerOff = powerOff
        Try
            ' The message is prefixed with the field name, so the caller can tell which of the two
            ' strings was refused.
            _startup = BuildCommand(startup)
        Catch ex As FormatException
            Throw New FormatException("Custom Startup CAT string: " & ex.Message)
        End Try
        Try
            _finish = BuildCommand(finish)
        Catch ex As FormatException
            Throw New FormatException("Custom End CAT string: " & ex.Message)
        End Try
        _log = log
        _readyTimeoutMs = readyTimeoutMs
        _commandTimeoutMs = commandTimeoutMs
    End Sub

    ' True: radios must be addressed with the "currVFO" argument (IC-7000,
    ' IC-7100, IC-7300). False: no argument.  Null: not asked since this
    ' listen started - every command falls back to the no-argument form.
    Public ReadOnly Property VfoMode As Boolean?
        Get
            Dim st As Integer = Volatile.Read(_vfoModeState)
            Return If(st < 0, CType(Nothing, Boolean?), st = 1)
        End Get
    End Property

    ' Clear the radio-mode answer when a listen ends, so the next listen
    ' asks the mode again.
    Friend Sub ForgetVfoMode()
        Volatile.Write(_vfoModeState, -1)
    End Sub
    Public Property LastError As String = ""
    Public ReadOnly Property IsEnded As Boolean
        Get
            ' This is true as soon as EndAsync begins, before its closing commands have run.
            Return _cancel.IsCancellationRequested
        End Get
    End Property

    Public Shared Function BuildCommand(value As String) As String
        ' An empty result means "no command"; StartAsync and EndAsync skip a command whose length
        ' is 0.
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If

        ' Control characters are checked before trimming, so a trailing line break is refused
        ' rather than silently trimmed away.
        If value.Any(Function(c As Char) Char.IsControl(c)) Then
            Throw New FormatException("Use one CAT string without line breaks or control characters; use HEX: for binary bytes.")
        End If

        Dim trimmed = value.Trim()
        If trimmed.StartsWith("HEX:", StringComparison.OrdinalIgnoreCase) Then
            Dim bytes = trimmed.Substring(4).Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If bytes.Length = 0 OrElse bytes.Length > 90 Then
                Throw New FormatException("HEX: requires 1 to 90 space-separated bytes (00 to FF).")
            End If
            Dim raw As New StringBuilder()
            For Each item In bytes
                If Not Regex.IsMatch(item, "\A[0-9A-Fa-f]{2}\z") Then
                    Throw New FormatException("Each HEX: byte must have two hexadecimal digits, separated by spaces.")
                End If
                ' Each byte becomes "\0x" plus two lowercase digits. Example: "HEX: FE 0A" gives
                ' "+w \0xfe\0x0a".
                raw.Append("\0x").Append(item.ToLowerInvariant())
            Next
            Return "+w " & raw.ToString()
        End If

        If trimmed.StartsWith("ASCII:", StringComparison.OrdinalIgnoreCase) Then
            trimmed = trimmed.Substring(6).Trim()
        End If
        ' A leading "w", "send_raw" or "send_cmd" word is refused because "+w " is added here.
        ' Backslash and double quote are refused too, so only printable ASCII from space to "~" is
        ' sent.
        If trimmed.Length = 0 OrElse trimmed.Length > 90 OrElse
           Regex.IsMatch(trimmed, "(?i)\A(?:w|send_raw|send_cmd)\s") OrElse
           trimmed.Any(Function(c As Char) c < " "c OrElse c > "~"c OrElse c = "\"c OrElse c = """"c) Then
            Throw New FormatException("Enter 1 to 90 ASCII characters, or HEX: followed by bytes. Do not include a rigctld command prefix.")
        End If

        Return "+w " & trimmed
    End Function

    ' Argument every command sends after the command letter: " currVFO" when
    ' the radios need it, "" when they do not.  The mode is asked once per
    ' listen ("chk_vfo") and then cached for every later command.
    Friend Async Function VfoArgumentAsync(token As CancellationToken) As Task(Of String)
        ' A failed question throws and leaves the state at -1, so the next call asks again.
        If Volatile.Read(_vfoModeState) < 0 Then
            Dim value As Boolean = Await AskVfoModeAsync(token).ConfigureAwait(False)
            Volatile.Write(_vfoModeState, If(value, 1, 0))
        End If
        Return If(Volatile.Read(_vfoModeState) = 1, " currVFO", "")
    End Function

    ' rigctld chk_vfo answers "CHKVFO 1" for the IC-7000, IC-7100, and IC-7300,
    ' which need the "currVFO" argument; plain radios answer 0.  The question
    ' opens its own short connection so it never meets an in flight command.
    Private Async Function AskVfoModeAsync(token As CancellationToken) As Task(Of Boolean)
        ' Cancellation of the caller's token surfaces as OperationCanceledException. Only this
        ' 2000 ms limit turns into a TimeoutException.
        Using linked = CancellationTokenSource.CreateLinkedTokenSource(token)
            Using client = New TcpClient()
                linked.CancelAfter(ChkVfoTimeoutMs)
                Dim answer As New StringBuilder()
                Dim vfo As Boolean = False
                Try
                    Await client.ConnectAsync(_host, _port, linked.Token).ConfigureAwait(False)
                    Dim stream = client.GetStream()
                    Dim bytes = Encoding.ASCII.GetBytes("\chk_vfo" & vbLf)
                    Await stream.WriteAsync(bytes, 0, bytes.Length, linked.Token).ConfigureAwait(False)
                    Dim buffer(255) As Byte
                    Do
                        Dim readCount = Await stream.ReadAsync(buffer, 0, buffer.Length, linked.Token).ConfigureAwait(False)
                        If readCount = 0 Then
                            Throw New IOException("rigctld closed before answering chk_vfo.")
                        End If
                        answer.Append(Encoding.ASCII.GetString(buffer, 0, readCount))
                        ' The answer is one line, so the first LF ends the read. Growth past 1 KiB
                        ' without an LF is an error.
                        If answer.ToString().Contains(vbLf) Then
                            Exit Do
                        End If
                        If answer.Length > 1024 Then
                            Throw New IOException("rigctld chk_vfo answer exceeded 1 KiB.")
                        End If
                    Loop
                Catch ex As OperationCanceledException When Not token.IsCancellationRequested
                    Throw New TimeoutException("rigctld did not answer chk_vfo within " & ChkVfoTimeoutMs & " ms.")
                End Try
                If Not ClassRigctldCommandHub.TryParseChkVfoResponse(answer.ToString(), vfo) Then
                    Throw New IOException("rigctld gave no chk_vfo answer: " & answer.ToString().Trim())
                End If
                _log($"rigctld {_host}:{_port} runs {If(vfo, "with", "without")} --vfo (chk_vfo).")
                Return vfo
            End Using
        End Using
    End Function

    Public Async Function StartAsync() As Task(Of Boolean)
        ' The gate serialises StartAsync and EndAsync. A repeated StartAsync returns the first
        ' result without polling again.
        Await _gate.WaitAsync().ConfigureAwait(False)
        Try
            If IsEnded Then Return False
            If _started Then Return _ready
            _started = True
            Dim token = _cancel.Token

            ' Read the radio mode ("--vfo" need) once per listen.  A failed
            ' question keeps the mode unknown, so commands fall back to the
            ' no-argument form instead of an unverified "currVFO".
            Try
                Await VfoArgumentAsync(token).ConfigureAwait(False)
            Catch ex As Exception When Not token.IsCancellationRequested
                _log("rigctld VFO mode: " & ex.Message)
            End Try

            ' Double poll: some radios discard the first rigctld command after
            ' the serial port opens; a frequency read is cheap, changes
            ' nothing, and also confirms the radio is fit for the binding.
            If _powerOn OrElse _startup.Length > 0 Then
                ' Polling happens only when power-on or a startup command is wanted. Otherwise
                ' StartAsync reports ready without asking the radio.
                Dim ready = Await ProbeAsync(token).ConfigureAwait(False)

                ' Asking "is it on" before powering on keeps a second power
                ' actuation from toggling a radio that is already on.  The
                ' power string is sent only when the first poll is unanswered;
                ' then two answered polls in a row are required within the
                ' ready timeout.
                If _powerOn AndAlso Not ready Then
                    Try
                        ' A failed power-on reply is only logged, because the polls below decide
                        ' readiness. Cancellation still propagates.
                        Await ExchangeAsync("+\set_powerstat 1", _commandTimeoutMs, token).ConfigureAwait(False)
                    Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                        _log("Power-on reply: " & ex.Message & "; waiting for radio readback.")
                    End Try
                End If

                Using timeout = CancellationTokenSource.CreateLinkedTokenSource(token)
                    ' When this timeout fires, the OperationCanceledException from Delay or the
                    ' probe reaches the handler below, and the startup command is never sent.
                    timeout.CancelAfter(_readyTimeoutMs)
                    ' The count starts at 1 when the first poll answered, and any unanswered poll
                    ' resets it to 0. Example: answered, then missed, answered, answered is ready
                    ' after three more polls, about 3 s plus reply time.
                    Dim readyCount As Integer = If(ready, 1, 0)
                    Do While readyCount < 2
                        Await Task.Delay(1000, timeout.Token).ConfigureAwait(False)
                        If Await ProbeAsync(timeout.Token).ConfigureAwait(False) Then
                            readyCount += 1
                        Else
                            readyCount = 0
                        End If
                    Loop
                End Using

            End If

            ' EndAsync may have cancelled during the wait, and then the startup command must not
            ' go out.
            token.ThrowIfCancellationRequested()

            If _startup.Length > 0 Then
                Await ExchangeAsync(_startup, _commandTimeoutMs, token).ConfigureAwait(False)
                _log("Custom Startup CAT string accepted by rigctld.")
            End If

            token.ThrowIfCancellationRequested()
            _ready = True
            Return True
        Catch ex As OperationCanceledException
            LastError = If(IsEnded,
                "Radio startup cancelled because the session ended.",
                "Radio did not answer CAT before the startup timeout; custom startup CAT was not sent.")
            _log(LastError)
            Return False
        Catch ex As Exception
            LastError = "Radio startup failed: " & ex.Message
            _log(LastError)
            Return False
        Finally
            _gate.Release()
        End Try
    End Function

    Public Async Function EndAsync(reason As String) As Task
        ' Cancel comes before the gate wait, so a StartAsync still polling unwinds and releases
        ' the gate instead of making EndAsync wait out the ready timeout.
        _cancel.Cancel()
        Await _gate.WaitAsync().ConfigureAwait(False)
        Try
            ' Later calls return at once, so closing commands run at most once.
            If _ended Then Return
            _ended = True
            ' A session that never started sends neither the closing command nor power-off.
            If Not _started Then Return

            _log("Ending host rigctld session: " & reason)
            Dim ready As Boolean? = Nothing
            If _finish.Length > 0 Then
                Try
                    ' The session token is already cancelled here, so closing commands use no
                    ' token and rely on their own timeouts.
                    ready = Await ProbeAsync(CancellationToken.None).ConfigureAwait(False)
                    If ready.Value Then
                        Await ExchangeAsync(_finish, _commandTimeoutMs,
                                            CancellationToken.None).ConfigureAwait(False)
                        _log("Custom End CAT string accepted by rigctld.")
                    Else
                        LastError = "Custom End CAT string skipped: radio is not responding."
                        _log(LastError)
                    End If
                Catch ex As Exception
                    LastError = "Custom End CAT string failed: " & ex.Message
                    _log(LastError)
                End Try
            End If
            If _powerOff Then
                Try
                    ' The power-off step reuses the poll made for the closing command, so the
                    ' radio is polled at most once here.
                    If Not ready.HasValue Then
                        ready = Await ProbeAsync(CancellationToken.None).ConfigureAwait(False)
                    End If
                    ' A silent radio gets at most 1500 ms for power-off. Example: with the default
                    ' 9000 ms it waits 1500 ms.
                    Dim offTimeout = If(ready.Value, _commandTimeoutMs, Math.Min(_commandTimeoutMs, SilentRadioPowerOffTimeoutMs))
                    Await ExchangeAsync("+\set_powerstat 0", offTimeout,
                                        CancellationToken.None).ConfigureAwait(False)
                Catch ex As Exception
                    _log("Power-off reply: " & ex.Message)
                End Try
            End If
        Finally
            _gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Any failure counts as "not answering", but cancellation of the given token still
    ''' propagates to the caller. A failed chk_vfo question falls back to the no-argument form.
    ''' </summary>
    Private Async Function ProbeAsync(token As CancellationToken) As Task(Of Boolean)
        Try
            ' The request always carries the radio's own "--vfo" argument.
            ' The reply must hold a positive "Frequency:" value, so the radio
            ' answer is checked, not only the final rigctld return code.
            Dim vfoArgument As String = ""
            Try
                vfoArgument = Await VfoArgumentAsync(token).ConfigureAwait(False)
            Catch ex As Exception When Not token.IsCancellationRequested
                _log("rigctld VFO mode: " & ex.Message)
            End Try
            Dim result = Await ExchangeAsync(
                "+\get_freq" & vfoArgument,
                ChkVfoTimeoutMs, token).ConfigureAwait(False)
            ' One line must read "Frequency:" and a number, optionally decimal, with an optional
            ' CR. A value of 0 counts as not ready.
            Dim match = Regex.Match(result, "(?m)^Frequency:\s*([0-9]+(?:\.[0-9]+)?)\r?$")
            Dim frequency As Double
            Return match.Success AndAlso
                   Double.TryParse(match.Groups(1).Value,
                       NumberStyles.Float, CultureInfo.InvariantCulture,
                       frequency) AndAlso frequency > 0
        Catch ex As Exception When Not token.IsCancellationRequested
            _log("Radio readiness probe: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every exchange opens its own TCP connection. The timeout covers connect, write and all reads
    ''' together.
    ''' </summary>
    Friend Async Function ExchangeAsync(command As String, timeoutMs As Integer, token As CancellationToken) As Task(Of String)
        Using linked = CancellationTokenSource.CreateLinkedTokenSource(token)
            Using client = New TcpClient()
                linked.CancelAfter(timeoutMs)
                Dim answer As New StringBuilder()
                Try
                    Await client.ConnectAsync(_host, _port, linked.Token).ConfigureAwait(False)
                    Dim stream = client.GetStream()
                    Dim bytes = Encoding.ASCII.GetBytes(command & vbLf)
                    Await stream.WriteAsync(bytes, 0, bytes.Length, linked.Token).ConfigureAwait(False)
                    _log($"rigctld {_host}:{_port} TX {command}")
                    Dim buffer(1023) As Byte
                    Do
                        Dim readCount = Await stream.ReadAsync(buffer, 0, buffer.Length, linked.Token).ConfigureAwait(False)
                        If readCount = 0 Then
                            Throw New IOException("rigctld closed before the complete reply.")
                        End If
                        answer.Append(Encoding.ASCII.GetString(buffer, 0, readCount))
                        If answer.Length > 16384 Then
                            Throw New IOException("rigctld reply exceeded 16 KiB.")
                        End If
                        ' A reply is complete only when the buffer ends with "RPRT n" and a
                        ' newline, after the start, a CR, LF or NUL, with an optional "Reply: "
                        ' prefix. Anything shorter keeps reading, so a reply split over several
                        ' reads is joined first.
                        Dim complete = Regex.Match(answer.ToString(), "(?:\A|[\r\n\x00])(?:Reply: )?RPRT (-?[0-9]+)\r?\n\z")
                        If Not complete.Success Then
                            Continue Do
                        End If
                        Dim result = answer.ToString()
                        ' For the log, NUL shows as "\0", CRs are dropped, and LFs become " | ",
                        ' so the reply fits on one line.
                        _log("rigctld RX " & result.Replace(ChrW(0), "\0").Replace(vbCr, "").Replace(vbLf, " | "))
                        ' A nonzero RPRT code is an error, even when data came before it.
                        If complete.Groups(1).Value <> "0" Then
                            Throw New IOException("rigctld returned " & complete.Value.Trim())
                        End If
                        ' rigctld answers 0 as soon as a raw command is written to the
                        ' serial port, even when the radio rejects it afterwards with
                        ' (FA), which the CI-V protocol uses for a rejected message;
                        ' only the echo of the command remains in the answer.  Those
                        ' replies count as errors here.
                        If command.StartsWith("+w ", StringComparison.OrdinalIgnoreCase) AndAlso
                           Regex.IsMatch(result, "(?i)\\0xFE\\0xFE\\0x[0-9A-F]{2}\\0x[0-9A-F]{2}\\0xFA\\0xFD") Then
                            Throw New IOException("The radio rejected the CI-V command (FA).")
                        End If
                        Return result
                    Loop
                Catch ex As OperationCanceledException When Not token.IsCancellationRequested
                    ' Only this call's own timeout reaches here. The partial reply is logged
                    ' before it turns into a TimeoutException.
                    If answer.Length > 0 Then
                        _log("rigctld incomplete RX " & answer.ToString().Replace(ChrW(0), "\0").Replace(vbCr, "").Replace(vbLf, " | "))
                    End If
                    Throw New TimeoutException("rigctld did not complete its reply within " & timeoutMs & " ms.")
                End Try
            End Using
        End Using
    End Function
End Class
End Namespace
