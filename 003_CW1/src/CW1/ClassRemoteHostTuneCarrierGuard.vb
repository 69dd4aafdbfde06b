' Tracks whether a remote client has keyed a radio TUNE by parsing the client's rigctld text
' stream line by line, and forces the transmitter off if the client holds it past a limit.
' ObserveClientRigctld splits incoming bytes into lines, ClassifyLine maps each to Start, Stop or
' None, and MarkStarted or MarkStopped then arms or disarms a one-shot timer. When the timer
' fires, ReleaseIfActive sends the stop command through the supplied delegate. All mutable state
' is guarded by _sync. Sending and logging happen after the lock is released.
Imports System.Text.RegularExpressions

Namespace CW1
    ''' <summary>
    ''' HOST-side watchdog for a remote client's radio TUNE (carrier).
    '''
    ''' The guard watches the client's rigctld stream for TUNE start ("w SWH16;" or "\send_cmd_rx SWH16;")
    ''' and stop ("w RX;", "w SWT16;", "T 0" or "\set_ptt ... 0") commands. When the client keys a TUNE,
    ''' the guard arms a server-side timer, and a client stop disarms it. If the client does not release
    ''' by itself, the timer force-sends the stop command to the radio and logs the intervention.
    ''' </summary>
    Public Class ClassRemoteHostTuneCarrierGuard

        ''' <summary>
        ''' Result of ClassifyLine. None covers both unrelated commands and empty lines.
        ''' </summary>
        Public Enum TuneLineKind
            None
            Start
            [Stop]
        End Enum

        ''' <summary>Longest the client may hold the host transmitter keyed before the host's timer forces it off.</summary>
        Public Const MaxTuneSeconds As Integer = 35

        ''' <summary>
        ''' Only ReleaseIfActive sends this, through the sendStop delegate. Client stop lines merely
        ''' disarm the timer.
        ''' </summary>
        Public Const StopCommand As String = "W RX; 0"

        ''' <summary>
        ''' Cap on an unterminated partial line. A longer remainder is discarded rather than kept
        ''' growing.
        ''' </summary>
        Const MaxLineBuffer As Integer = 4096

        Private ReadOnly _sync As New Object
        Private ReadOnly _lineBuffer As New Text.StringBuilder
        Private ReadOnly _sendStop As Func(Of String, Boolean)
        Private ReadOnly _log As Action(Of String)
        Private ReadOnly _limitMs As Integer

        Private _timer As Threading.Timer
        ''' <summary>
        ''' Null means idle. Otherwise it holds the UTC time of the most recent Start, which is used
        ''' for the elapsed seconds in the force-stop log.
        ''' </summary>
        Private _activeSinceUtc As Date? = Nothing

        Public Sub New(ByVal sendStop As Func(Of String, Boolean), ByVal log As Action(Of String), Optional ByVal limitMs As Integer = 35000)
            _sendStop = sendStop
            _log = log
            ' Clamped to at least 1 ms so the timer gets a positive due time. Log messages show
            ' whole seconds, so 35000 appears as 35 s and 500 appears as 0 s.
            _limitMs = Math.Max(1, limitMs)
        End Sub

        ReadOnly Property IsActive As Boolean
            Get
                SyncLock _sync
                    Return _activeSinceUtc.HasValue
                End SyncLock
            End Get
        End Property

        ''' <summary>Feed client-to-PC rigctld bytes so keyed TUNE start/stop and host force-stop are tracked.</summary>
        Public Sub ObserveClientRigctld(ByVal data As Byte())
            If data Is Nothing OrElse data.Length = 0 Then Exit Sub
            ' Events are collected under the lock and dispatched afterwards, because MarkStarted
            ' and MarkStopped take _sync themselves and also log.
            Dim events As New List(Of TuneLineKind)
            SyncLock _sync
                _lineBuffer.Append(Text.Encoding.ASCII.GetString(data))
                Dim whole = _lineBuffer.ToString()
                ' A line split across reads completes later: "w SWH" followed by "16;\n" yields
                ' one Start on the second call. A trailing CR is removed by the Trim in
                ' ClassifyLine.
                Dim newlineIndex = whole.IndexOf(ControlChars.Lf)
                While newlineIndex >= 0
                    Dim kind = ClassifyLine(whole.Substring(0, newlineIndex))
                    If kind <> TuneLineKind.None Then events.Add(kind)
                    whole = whole.Substring(newlineIndex + 1)
                    newlineIndex = whole.IndexOf(ControlChars.Lf)
                End While
                _lineBuffer.Clear()
                _lineBuffer.Append(whole)
                If _lineBuffer.Length > MaxLineBuffer Then _lineBuffer.Clear()
            End SyncLock
            For Each kind In events
                If kind = TuneLineKind.Start Then
                    MarkStarted()
                Else
                    MarkStopped("client stop")
                End If
            Next
        End Sub

        Public Sub ReleaseIfActive(ByVal reason As String)
            Dim wasActiveSinceUtc As Date?
            SyncLock _sync
                ' State is swapped under the lock, so only one concurrent caller sees the active
                ' value and sends the stop.
                wasActiveSinceUtc = _activeSinceUtc
                _activeSinceUtc = Nothing
                DisposeTimerLocked()
                _lineBuffer.Clear()
            End SyncLock
            If wasActiveSinceUtc.HasValue Then
                Dim sent As Boolean = False
                Try
                    sent = _sendStop IsNot Nothing AndAlso _sendStop(StopCommand)
                Catch
                    sent = False
                End Try
                ' CInt rounds the elapsed seconds to the nearest integer.
                Dim seconds As Integer = CInt((DateTime.UtcNow - wasActiveSinceUtc.Value).TotalSeconds)
                SafeLog($"Host ended the client's radio TUNE after {seconds} s ({reason}): {StopCommand}" & If(sent, " sent.", " NOT sent - no rigctld connection."))
            End If
        End Sub

        ''' <summary>
        ''' Clears state without sending the stop command or logging anything.
        ''' </summary>
        Public Sub Reset()
            SyncLock _sync
                _activeSinceUtc = Nothing
                DisposeTimerLocked()
                _lineBuffer.Clear()
            End SyncLock
        End Sub

        Public Shared Function ClassifyLine(ByVal line As String) As TuneLineKind
            ' Surrounding whitespace and leading '+', ';', '|' or ',' characters are removed
            ' before matching, so "+w RX;" still classifies.
            Dim normalized = (If(line, String.Empty)).Trim().TrimStart("+"c, ";"c, "|"c, ","c).Trim()
            If normalized.Length = 0 Then Return TuneLineKind.None
            Dim match = Regex.Match(normalized, "\A(?:w|W|\\send_cmd_rx|\\send_cmd)\s+(?<cat>\S.*)\z")
            If match.Success Then
                ' The payload is uppercased, so "w swh16;" counts as Start.
                Dim cat = match.Groups("cat").Value.Trim().ToUpperInvariant()
                If cat.StartsWith("SWH16;", StringComparison.Ordinal) Then Return TuneLineKind.Start
                If cat.StartsWith("RX;", StringComparison.Ordinal) OrElse cat.StartsWith("SWT16;", StringComparison.Ordinal) Then Return TuneLineKind.Stop
                ' A matched write command with any other payload is None, and it is not tested
                ' against the PTT pattern.
                Return TuneLineKind.None
            End If
            ' Accepts an optional single token before the 0, e.g. "\set_ptt VFOA 0" or "T 0". "T
            ' 1" gives None, because only SWH16; starts tracking.
            If Regex.IsMatch(normalized, "\A(?:T|\\set_ptt)\s+(?:\S+\s+)?0\s*\z") Then Return TuneLineKind.Stop
            Return TuneLineKind.None
        End Function

        Private Sub MarkStarted()
            Dim alreadyActive As Boolean
            SyncLock _sync
                alreadyActive = _activeSinceUtc.HasValue
                _activeSinceUtc = DateTime.UtcNow
                ' A repeated Start replaces the timer, so the full limit restarts from the latest
                ' Start.
                DisposeTimerLocked()
                ' One-shot: the period is Infinite, so the callback is scheduled once per arming.
                _timer = New Threading.Timer(Sub(state) ReleaseIfActive($"host TUNE limit {_limitMs \ 1000} s"), Nothing, _limitMs, Threading.Timeout.Infinite)
            End SyncLock
            SafeLog($"Client started the radio TUNE (SWH16;){If(alreadyActive, " again", "")}; host limit {_limitMs \ 1000} s armed.")
        End Sub

        Private Sub MarkStopped(ByVal reason As String)
            Dim wasActive As Boolean
            SyncLock _sync
                wasActive = _activeSinceUtc.HasValue
                _activeSinceUtc = Nothing
                DisposeTimerLocked()
            End SyncLock
            ' Stop lines that arrive while idle are silently ignored.
            If wasActive Then SafeLog($"Client ended the radio TUNE ({reason}).")
        End Sub

        ''' <summary>
        ''' The caller must hold _sync. Exceptions from Dispose are swallowed so state cleanup
        ''' always completes.
        ''' </summary>
        Private Sub DisposeTimerLocked()
            Try
                _timer?.Dispose()
            Catch
            End Try
            _timer = Nothing
        End Sub

        Private Sub SafeLog(ByVal message As String)
            Try
                ' Logger exceptions are swallowed so a failing log sink cannot interrupt tracking
                ' or the force-stop path.
                If _log IsNot Nothing Then _log(message)
            Catch
            End Try
        End Sub

    End Class
End Namespace
