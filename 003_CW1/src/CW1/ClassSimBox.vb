' A simulated keying box that reads newline-terminated ASCII command lines from Write and answers
' with CRLF-terminated lines raised through DataReceived. SEND text passes through a send buffer
' into the software keyer, whose segment callback stamps each edge onto a shared release list.
' Operator TX lines are scheduled onto the same list. The list is kept sorted by due time on one
' stopwatch, guarded by locking the list itself, and drained by ReleaseLoop, which wakes on
' _releaseSignal or after at most 200 ms. The constructor starts the keyer and both worker
' threads, and Dispose stops them.
Imports System.Collections.Concurrent

Namespace CW1
''' <summary>
''' Virtual Box: an in-process simulated remote-keying rig that speaks the same
''' line dialect as the physical Box through <see cref="IDl2ccLocalInterface"/>.
'''
''' <para>It writes no CW sidetone. Text from <c>SEND</c> commands is keyed by a
''' software keyer. Its KEY segments are <b>time-shifted</b> forward: real wall
''' time until a transmit run starts (preserving pause gaps), then a
''' <b>virtual clock relative to that first edge</b>. They are re-emitted as
''' <c>TX:&lt;n&gt; &lt;0|1&gt; &lt;µs&gt;</c> decoder lines, each at its own moment.</para>
'''
''' <para>Operator edges received as <c>TX:</c> lines are queued and released at
''' their wall-clock moment. The operator tail tracks the end of each newly queued
''' release interval, so queued marks do not overlap and operator gaps stack after
''' the queued sound.</para>
'''
''' <para>It is not a faithful rig simulator: no noise, RF or key-click.</para>
''' </summary>
Public NotInheritable Class ClassSimBox
    Implements IDl2ccLocalInterface, IDisposable

    Public Delegate Sub DecoderLineEventHandler(line As String)
    Public Delegate Sub ContestRequestedEventHandler(contestId As String)

    Public Event DataReceived(data As Byte()) Implements IDl2ccLocalInterface.DataReceived
    Public Event DecoderLine As DecoderLineEventHandler
    ''' <summary>
    ''' The simulated rig has been switched to the contest
    ''' <paramref name="contestId"/> (e.g. "pota"). There is no physical rig to
    ''' reprogram.
    ''' </summary>
    Public Event ContestRequested As ContestRequestedEventHandler

    ''' <summary>
    ''' Speed source used for the keyer's first speed and as the fallback when a SEND line has no
    ''' usable speed; a null argument becomes a constant 28.
    ''' </summary>
    Private ReadOnly _sessionWpm As Func(Of Integer)
    Private ReadOnly _log As Action(Of String)
    Private ReadOnly _buffer As New ClassWinkeySendBuffer()
    Private ReadOnly _keyer As ClassSoftwareCwKeyer
    Private ReadOnly _lineBuffer As New Text.StringBuilder()
    Private ReadOnly _lineSync As New Object()
    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()

    ''' <summary>
    ''' Entries are ordered by due time in _clock milliseconds. Locking this list also guards the
    ''' air-run and operator-tail fields below.
    ''' </summary>
    Private ReadOnly _release As New List(Of (DueMs As Double, Line As String))()
    Private ReadOnly _releaseSignal As New Threading.AutoResetEvent(False)
    Private _releaseThread As Threading.Thread
    Private ReadOnly _outbound As New BlockingCollection(Of Byte())()
    Private _outboundThread As Threading.Thread
    ''' <summary>
    ''' Start of the current keyed run on _clock; _airVirtualMs is the summed length of its
    ''' segments, so each keyed edge is due at _airBaseMs + _airVirtualMs.
    ''' </summary>
    Private _airBaseMs As Double
    Private _airVirtualMs As Double
    ''' <summary>
    ''' Due time of the last scheduled operator edge; the next operator edge is placed relative to
    ''' it.
    ''' </summary>
    Private _operatorTailMs As Double
    ''' <summary>
    ''' Sequence number in each keyed TX line; ResetForSession sets it to 0, so the next keyed edge
    ''' is numbered 1.
    ''' </summary>
    Private _txCounter As Long
    Private _cacheMs As Integer = 100
    ''' <summary>
    ''' Speed last announced by SeedSpeed; 0 forces the next call to announce.
    ''' </summary>
    Private _seededWpm As Integer
    Private _lastRttMs As Integer
    Private _edgesReceived As Long
    Private _edgesKeyed As Long
    Private _textsKeyed As Long
    Private _disposed As Boolean
    ''' <summary>
    ''' A key-down edge waits at most 750 ms past the tail, and any operator duration is cut to 5000
    ''' ms.
    ''' </summary>
    Private Const MaxOperatorMarkHoldMs As Double = 750.0
    Private Const MaxOperatorPeriodMs As Double = 5000.0
    ''' <summary>
    ''' Each prefix pairs with the entry at the same index in SendNumericFields, which gives how
    ''' many colon-terminated fields come before the text.
    ''' </summary>
    Private Shared ReadOnly SendPrefixes As String() = {
        "SENDNTWPMFREQFARNS:", "SENDWPMFREQFARNS:",
        "SENDNTWPMFREQ:", "SENDWPMFREQ:",
        "SENDNTWPM:", "SENDWPM:",
        "SENDNT:", "SEND:"}
    ''' <summary>
    ''' Only the first field is parsed, as the speed; FREQ and FARNS fields are skipped.
    ''' </summary>
    Private Shared ReadOnly SendNumericFields As Integer() = {3, 3, 2, 2, 1, 1, 0, 0}

    Public Sub New(sessionWpm As Func(Of Integer), log As Action(Of String))
        _sessionWpm = If(sessionWpm, Function() 28)
        _log = If(log, Sub(t As String)
                       End Sub)
        ' Every key-down or key-up segment produced by the keyer arrives in OnKeySegment.
        _keyer = New ClassSoftwareCwKeyer(_buffer) With {.OnSegment = AddressOf OnKeySegment, .StackedJoinUnits = 3.0}
        _keyer.HostWpm = _sessionWpm()
        _keyer.Start()
        _releaseThread = New Threading.Thread(AddressOf ReleaseLoop) With {
            .IsBackground = True,
            .Name = "SimBoxRelease"
        }
        _releaseThread.Start()
        _outboundThread = New Threading.Thread(AddressOf OutboundLoop) With {
            .IsBackground = True,
            .Name = "SimBoxOutbound"
        }
        _outboundThread.Start()
    End Sub

    Public ReadOnly Property EdgesReceived As Long
        Get
            Return Threading.Interlocked.Read(_edgesReceived)
        End Get
    End Property

    Public ReadOnly Property EdgesKeyed As Long
        Get
            Return Threading.Interlocked.Read(_edgesKeyed)
        End Get
    End Property

    Public ReadOnly Property TextsKeyed As Long
        Get
            Return Threading.Interlocked.Read(_textsKeyed)
        End Get
    End Property

    Public ReadOnly Property LastRttMs As Integer
        Get
            Return Threading.Volatile.Read(_lastRttMs)
        End Get
    End Property

    Public ReadOnly Property IsKeyingText As Boolean
        Get
            Return _buffer.HasPending OrElse _keyer.IsBusy
        End Get
    End Property

    ''' <summary>
    ''' Zeroing _seededWpm makes SeedSpeed announce even when wpm equals the previous session's
    ''' speed.
    ''' </summary>
    Public Sub ResetForSession(wpm As Integer)
        AbortText()
        Threading.Interlocked.Exchange(_txCounter, 0L)
        _seededWpm = 0
        SeedSpeed(wpm)
    End Sub

    Public Sub SeedSpeed(wpm As Integer)
        ' Clamped to 5..99, so 120 becomes 99 and 3 becomes 5; a repeated value returns without
        ' announcing.
        Dim clamped = Math.Max(5, Math.Min(99, wpm))

        If clamped = _seededWpm Then Return

        _seededWpm = clamped

        ' Changing the keyer's speed while text is queued would alter that text, so the speed is
        ' applied directly only when idle.
        If Not _keyer.IsBusy AndAlso Not _buffer.HasPending Then
            _keyer.HostWpm = clamped
        End If

        RaiseEvent DecoderLine($"<KEYER PADDLE=2 WPM={clamped}>")
    End Sub

    ''' <summary>
    ''' Emptying the release list means edges already scheduled are never raised; zeroing
    ''' _airVirtualMs makes the next keyed segment open a fresh run.
    ''' </summary>
    Public Sub AbortText()
        _buffer.Clear()
        _keyer.Abort()

        SyncLock _release
            _release.Clear()
            _airVirtualMs = 0
            _operatorTailMs = 0
        End SyncLock
    End Sub

    Public Sub Write(data As Byte()) Implements IDl2ccLocalInterface.Write
        If _disposed OrElse data Is Nothing OrElse data.Length = 0 Then Return

        Dim lines As New List(Of String)()

        ' Data may be split anywhere, so text after the last LF stays in _lineBuffer until a later
        ' Write completes it; "PI" then "NG:5\r\n" yields one line "PING:5".
        SyncLock _lineSync
            _lineBuffer.Append(Text.Encoding.ASCII.GetString(data))
            Dim pending = _lineBuffer.ToString()
            Dim index = pending.IndexOf(ControlChars.Lf)

            While index >= 0
                lines.Add(pending.Substring(0, index).TrimEnd(ControlChars.Cr).Trim())
                pending = pending.Substring(index + 1)
                index = pending.IndexOf(ControlChars.Lf)
            End While

            _lineBuffer.Clear()
            _lineBuffer.Append(pending)
        End SyncLock

        ' Lines are handled after the lock is released; an exception from one line is logged and
        ' the remaining lines still run.
        For Each line As String In lines
            If line.Length = 0 Then Continue For

            Try
                HandleLine(line)
            Catch ex As Exception
                _log($"Virtual Box: '{line}' failed: {ex.Message}")
            End Try
        Next
    End Sub

    Private Sub HandleLine(line As String)
        ' Commands match case-insensitively, but payloads are cut from the original line.
        Dim upper = line.ToUpperInvariant()

        ' TX:CACHE: and TX:CLEAR are tested before the general TX: branch, which would otherwise
        ' queue them as operator edges. A bad or out-of-range cache value keeps the old one, which
        ' is still echoed.
        If upper.StartsWith("TX:CACHE:", StringComparison.Ordinal) Then
            Dim cache As Integer

            If Integer.TryParse(line.Substring("TX:CACHE:".Length).Trim(), cache) _
               AndAlso cache >= 0 AndAlso cache <= 5000 Then _cacheMs = cache

            Emit($"<TX cache set to {_cacheMs}ms>")
        ElseIf upper = "TX:CLEAR" OrElse upper.StartsWith("STOP:", StringComparison.Ordinal) Then
            AbortText()
        ElseIf upper.StartsWith("TX:", StringComparison.Ordinal) Then
            Threading.Interlocked.Increment(_edgesReceived)
            QueueOperatorEdge(line)
        ElseIf upper.StartsWith("PING:", StringComparison.Ordinal) Then
            Emit("PONG:" & line.Substring("PING:".Length).Trim())
        ElseIf upper.StartsWith("PONG:", StringComparison.Ordinal) Then
            ' The payload is the _clock reading sent by STARTPING:NOW, so sent at 1000 and handled
            ' at 1042 gives 42 ms; results outside 0..59999 are dropped silently.
            Dim source As Long

            If Long.TryParse(line.Substring("PONG:".Length).Trim(), source) Then
                Dim rtt = _clock.ElapsedMilliseconds - source
                If rtt >= 0 AndAlso rtt < 60000 Then
                    Threading.Volatile.Write(_lastRttMs, CInt(rtt))
                    Emit($"<PING time={rtt}ms>")
                End If
            End If
        ElseIf upper = "STARTPING:NOW" Then
            Emit("PING:" & _clock.ElapsedMilliseconds.ToString(Globalization.CultureInfo.InvariantCulture))
        ElseIf upper.StartsWith("SIM:CONTEST:", StringComparison.Ordinal) Then
            Dim contestId = line.Substring("SIM:CONTEST:".Length).Trim()

            ' Switch the simulated rig to the contest and echo the answer a Box
            ' would give.
            If contestId.Length > 0 AndAlso contestId.Length <= 32 Then
                Emit($"<SIM contest={contestId.ToLowerInvariant()}>")
                RaiseEvent ContestRequested(contestId)
            End If
        ElseIf upper.StartsWith("SEND", StringComparison.Ordinal) Then
            HandleSend(line)
        ElseIf upper.StartsWith("TUNE:", StringComparison.Ordinal) Then
            _log($"Virtual Box: {line} ignored (no transmitter).")
        End If
    End Sub

    ''' <summary>
    ''' "SENDWPM:25:CQ:TEST" matches SENDWPM:, reads 25 as the speed and keys "CQ:TEST", because
    ''' only the expected field count is split off. A line with fewer colons than expected is
    ''' dropped; SEND: and SENDNT: leave the speed at 0.
    ''' </summary>
    Private Sub HandleSend(line As String)
        Dim upper = line.ToUpperInvariant()

        For index As Integer = 0 To SendPrefixes.Length - 1
            If upper.StartsWith(SendPrefixes(index), StringComparison.Ordinal) Then
                Dim payload = line.Substring(SendPrefixes(index).Length)
                Dim wpm = 0

                For field As Integer = 1 To SendNumericFields(index)
                    Dim separator = payload.IndexOf(":"c)
                    If separator < 0 Then Exit Sub

                    If field = 1 Then Integer.TryParse(payload.Substring(0, separator).Trim(), wpm)
                    payload = payload.Substring(separator + 1)
                Next

                KeyText(payload, wpm)
                Return
            End If
        Next
    End Sub

    Private Sub KeyText(text As String, wpm As Integer)
        Dim safe = (If(text, "")).Trim().ToUpperInvariant()

        If safe.Length = 0 Then Return

        ' Speeds outside 5..99, including 0 from a missing or unparsable field, fall back to the
        ' clamped session speed.
        If wpm < 5 OrElse wpm > 99 Then wpm = Math.Max(5, Math.Min(99, _sessionWpm()))
        SeedSpeed(wpm)

        ' While keying, the speed change is queued behind earlier text; when idle it is set
        ' directly.
        If _keyer.IsBusy OrElse _buffer.HasPending Then
            _buffer.AppendSpeedSet(wpm)
        Else
            _keyer.HostWpm = wpm
        End If

        ' Characters go in as-is, a prosign join as character code 1, and speed changes as
        ' buffered speed-sets.
        For Each token In ClassQsoOwnTxKeyer.TokenizeWinkeySymbols(safe, wpm)
            Select Case token.Kind
                Case ClassQsoOwnTxKeyer.WkTokenKind.Character
                    _buffer.AppendCharacter(token.Ch)
                Case ClassQsoOwnTxKeyer.WkTokenKind.ProsignJoin
                    _buffer.AppendCharacter(ChrW(1))
                Case ClassQsoOwnTxKeyer.WkTokenKind.BufferedSpeed
                    _buffer.AppendSpeedSet(token.WpmAbs)
            End Select
        Next

        Threading.Interlocked.Increment(_textsKeyed)
        ' Wakes the keyer to drain the buffer; its segments return through OnKeySegment.
        _keyer.SignalWork()
    End Sub

    ''' <summary>
    ''' Runs on the keyer's callback. Key-down is written as state 0 and key-up as 1, with the
    ''' duration in microseconds, so a 60 ms key-down becomes "TX:n 0 60000".
    ''' </summary>
    Private Sub OnKeySegment(keyDown As Boolean, durationMs As Double)
        Dim safe = Math.Max(0.0, durationMs)
        Dim micros = CLng(safe * 1000.0)
        Dim token = Threading.Interlocked.Increment(_txCounter)
        Threading.Interlocked.Increment(_edgesKeyed)
        Dim line = $"TX:{token} {(If(keyDown, 0, 1))} {micros}"

        SyncLock _release
            Dim now = _clock.Elapsed.TotalMilliseconds

            ' A new run starts if nothing has been keyed since the last abort or if wall time has
            ' passed the previous run's end. With a run starting at 10,000 ms, segments of 60, 60
            ' and 180 ms are due at 10,060, 10,120 and 10,300, whenever the keyer reported them.
            If _airVirtualMs <= 0 OrElse now > _airBaseMs + _airVirtualMs Then
                _airBaseMs = now
                _airVirtualMs = 0
            End If

            _airVirtualMs += safe
            InsertByDue(_airBaseMs + _airVirtualMs, line)
        End SyncLock

        _releaseSignal.Set()
    End Sub

    Private Sub QueueOperatorEdge(line As String)
        ' Accepts "TX:<n> <state> <µs>" or "TX:<state> <µs>"; with three or more parts the first
        ' is skipped. Lines that fail to parse, or have a state other than 0 or 1, go to
        ' DecoderLine at once instead of being queued.
        Dim parts = line.Substring(3).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim valueIndex = If(parts.Length >= 3, 1, 0)
        Dim state As Integer = -1
        Dim durationMs As Double

        If parts.Length < 2 OrElse Not Integer.TryParse(parts(valueIndex), state) OrElse
           Not Double.TryParse(parts(valueIndex + 1), Globalization.NumberStyles.Any,
                               Globalization.CultureInfo.InvariantCulture, durationMs) OrElse
           (state <> 0 AndAlso state <> 1) Then
            RaiseEvent DecoderLine(line)
            Return
        End If

        SyncLock _release
            ' The microsecond value is converted to milliseconds before scheduling.
            InsertByDue(ScheduleOperatorEdge(_clock.Elapsed.TotalMilliseconds, state = 0, durationMs / 1000.0), line)
        End SyncLock

        _releaseSignal.Set()
    End Sub

    ''' <summary>
    ''' Callers must hold the lock on _release, since the tail is read and updated here. A key-down
    ''' is due at the later of now and the tail, plus its hold capped at 750 ms. A key-up is due now
    ''' if the tail has passed, otherwise at the tail plus its gap. Tail 1000 and a 200 ms key-up at
    ''' 900 give 1200; a 60 ms key-down at 950 then gives 1260.
    ''' </summary>
    Friend Function ScheduleOperatorEdge(nowMs As Double, keyDown As Boolean, durationMs As Double) As Double
        Dim safeDurationMs = Math.Min(Math.Max(0.0, durationMs), MaxOperatorPeriodMs)
        Dim dueMs As Double

        If keyDown Then
            dueMs = Math.Max(nowMs, _operatorTailMs) + Math.Min(safeDurationMs, MaxOperatorMarkHoldMs)
        ElseIf nowMs >= _operatorTailMs Then
            dueMs = nowMs
        Else
            dueMs = _operatorTailMs + safeDurationMs
        End If

        _operatorTailMs = dueMs
        Return dueMs
    End Function

    ''' <summary>
    ''' Scanning back from the end places an entry after existing ones with an equal due time, so
    ''' they release in arrival order.
    ''' </summary>
    Private Sub InsertByDue(dueMs As Double, line As String)
        Dim index = _release.Count

        While index > 0 AndAlso _release(index - 1).DueMs > dueMs
            index -= 1
        End While

        _release.Insert(index, (dueMs, line))
    End Sub

    ''' <summary>
    ''' Releases at most one line per pass. When the head is not yet due, it sleeps until the head's
    ''' due time (at most 200 ms) or until an insert signals a possibly earlier entry.
    ''' </summary>
    Private Sub ReleaseLoop()
        While Not _disposed
            Dim line As String = Nothing
            Dim wait = 200

            SyncLock _release
                If _release.Count > 0 Then
                    Dim remaining = _release(0).DueMs - _clock.Elapsed.TotalMilliseconds

                    ' Entries within 0.5 ms of their due time count as due.
                    If remaining <= 0.5 Then
                        line = _release(0).Line
                        _release.RemoveAt(0)
                    Else
                        wait = Math.Max(1, CInt(Math.Min(200.0, Math.Ceiling(remaining))))
                    End If
                End If
            End SyncLock

            ' The event is raised outside the lock, so handlers do not block new inserts; their
            ' exceptions are swallowed to keep the loop alive.
            If line IsNot Nothing Then
                Try
                    RaiseEvent DecoderLine(line)
                Catch
                End Try
            Else
                _releaseSignal.WaitOne(wait)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Replies are queued so DataReceived fires on the outbound thread in Emit order. An Add after
    ''' Dispose has completed the queue throws, and that is ignored.
    ''' </summary>
    Private Sub Emit(line As String)
        If _disposed Then Return

        Try
            _outbound.Add(Text.Encoding.ASCII.GetBytes(line & ControlChars.CrLf))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The loop ends once Dispose completes the queue and the remaining chunks have been delivered.
    ''' </summary>
    Private Sub OutboundLoop()
        Try
            For Each chunk In _outbound.GetConsumingEnumerable()
                Try
                    RaiseEvent DataReceived(chunk)
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' _disposed is set first to stop Write and Emit and end ReleaseLoop, and the signal wakes that
    ''' loop. Each join waits at most 500 ms, and the release list is not cleared.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        Try
            _buffer.Clear()
            _keyer.Stop()
            _releaseSignal.Set()
            _releaseThread?.Join(500)
            _outbound.CompleteAdding()
            _outboundThread?.Join(500)
        Catch
        End Try
    End Sub
End Class
End Namespace
