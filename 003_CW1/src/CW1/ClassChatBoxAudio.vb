' Plays a list of on/off timings on the Box as sidetone audio by sending numbered TX lines and
' tracking, on a local millisecond clock, when each sent edge should finish playing. PlayAsync
' first runs StartAsync, which saves the Box's sidetone and cache settings and switches them, and
' then streams timings, throttled by RefillAsync. FinishAsync waits for the tracked end, and
' StopAsync cancels. Both then call RestoreAsync to put the saved settings back. A one-slot
' semaphore serializes the three public calls, because they all share the timeline fields and the
' _changed/_written/_flushed flags.
Imports System.Text.RegularExpressions
Imports System.Threading
Namespace CW1
Public Class ClassChatBoxAudio
    Private ReadOnly _send As Func(Of String, Task)
    Private ReadOnly _request As Func(Of String, String, Task(Of String))
    Private ReadOnly _connected As Func(Of Boolean)
    Private ReadOnly _gate As New SemaphoreSlim(1, 1)
    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly _now As Func(Of Double)
    Private ReadOnly _delay As Func(Of Double, CancellationToken, Task)
    Private _cancel As New CancellationTokenSource()
    ''' <summary>
    ''' _changed is true from StartAsync until RestoreAsync. _written is set once an edge has been
    ''' sent in that session, and _flushed once TX:FLUSH has been sent.
    ''' </summary>
    Private _changed As Boolean, _written As Boolean, _flushed As Boolean
    Private _originalFrequency As Integer, _frequency As Integer, _cache As Integer, _enabled As Boolean
    ''' <summary>
    ''' _endMs and _epoch are times on the _now clock. _stretch is the last diluted+slip total read
    ''' from the Box.
    ''' </summary>
    Private _endMs As Double, _epoch As Double, _stretch As Double
    Private _sequence As Long
    ''' <summary>
    ''' Holds the expected end time of each sent edge that has not yet been dropped, oldest first.
    ''' </summary>
    Private _ends As New Queue(Of Double)
    Private Const MaximumOutstandingEdges As Integer = 128
    Private Const RefillLowWaterEdges As Integer = 64

    Public ReadOnly Property Active As Boolean
        Get
            Return _changed
        End Get
    End Property

    Public Sub New(ByVal send As Func(Of String, Task), ByVal request As Func(Of String, String, Task(Of String)),
                   ByVal connected As Func(Of Boolean))
        _send = send : _request = request : _connected = connected
        _now = Function() _clock.Elapsed.TotalMilliseconds
        _delay = Function(ms, token) Task.Delay(TimeSpan.FromMilliseconds(ms), token)
    End Sub
    ''' <summary>
    ''' Replaces the stopwatch clock and Task.Delay with the given functions.
    ''' </summary>
    Friend Sub New(ByVal send As Func(Of String, Task), ByVal request As Func(Of String, String, Task(Of String)),
                   ByVal connected As Func(Of Boolean), ByVal now As Func(Of Double),
                   ByVal delay As Func(Of Double, CancellationToken, Task))
        Me.New(send, request, connected)
        _now = now : _delay = delay
    End Sub

    ''' <summary>
    ''' For example, 500 gives 550, 800 gives 750 and 600 stays 600.
    ''' </summary>
    Public Shared Function ClampFrequency(ByVal hz As Integer) As Integer
        Return Clamp(hz, 550, 750)
    End Function

    Private Shared Function ReadNumber(ByVal line As String, ByVal field As String) As Double
        ' Only digits are captured, so "freq=700Hz" reads as 700. A missing field throws instead
        ' of returning zero.
        Dim match = Regex.Match(line, "\b" & field & "=(\d+)")
        If Not match.Success Then Throw New InvalidOperationException("Incomplete Box audio status: " & line)
        Return Double.Parse(match.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub ApplyStatus(ByVal line As String)
        Dim slip = ReadNumber(line, "diluted") + ReadNumber(line, "slip")
        ' If the total grows from 30 to 35, every pending end moves 5 ms later. If the total
        ' drops, added is 0, so ends never move earlier, although _stretch still takes the lower
        ' value.
        Dim added = Math.Max(0.0, slip - _stretch)
        _stretch = slip : _endMs += added
        _ends = New Queue(Of Double)(_ends.Select(Function(x) x + added))
    End Sub

    ''' <summary>
    ''' The token is checked before and after the request but is not passed to _request. A reply
    ''' that arrives after cancellation is therefore discarded with an exception.
    ''' </summary>
    Private Async Function RequestAsync(ByVal command As String, ByVal pattern As String,
                                        ByVal token As CancellationToken) As Task(Of String)
        token.ThrowIfCancellationRequested()
        If Not _connected() Then Throw New InvalidOperationException("Box audio connection ended.")
        Dim response = Await _request(command, pattern).ConfigureAwait(False)
        token.ThrowIfCancellationRequested()
        Return response
    End Function

    Private Async Function WaitUntilAsync(ByVal deadline As Double, ByVal token As CancellationToken) As Task
        ' A deadline already passed skips the delay but still checks for cancellation.
        Dim remaining = deadline - _now()
        If remaining > 0.0 Then Await _delay(remaining, token).ConfigureAwait(False)
        token.ThrowIfCancellationRequested()
    End Function

    Private Async Function RefillAsync(ByVal token As CancellationToken) As Task
        ' Throttling only starts once 128 edges are outstanding. It then drains the queue down to
        ' 64 before more edges are sent.
        If _ends.Count < MaximumOutstandingEdges Then Exit Function
        Debug.WriteLine($"[BoxAudio] extending Box timeline; outstanding={_ends.Count}")
        Do While _ends.Count > RefillLowWaterEdges
            ApplyStatus(Await RequestAsync("TX:SHOW", "^<TX state=", token).ConfigureAwait(False))
            Dim now = _now()
            ' Edges whose end time has passed are assumed played and are dropped.
            While _ends.Count > 0 AndAlso _ends.Peek() <= now
                _ends.Dequeue()
            End While
            If _ends.Count <= RefillLowWaterEdges Then Exit Do
            ' With 128 ends queued, this waits for element 63. Once it has finished, 64 remain,
            ' and the loop re-reads status in case slip has moved the ends.
            Await WaitUntilAsync(_ends.ElementAt(_ends.Count - RefillLowWaterEdges - 1),
                                 token).ConfigureAwait(False)
        Loop
    End Function

    Private Async Function StartAsync(ByVal frequency As Integer, ByVal token As CancellationToken) As Task
        Await RequestAsync("KEYOUT:OFF", "^<KEYOUT disabled\s*>$", token).ConfigureAwait(False)
        Await RequestAsync("PTT:OFF", "^<PTT enabled=OFF\s*>$", token).ConfigureAwait(False)
        Await RequestAsync("AUTOSAVE:OFF", "^<AUTOSAVE OFF\s*>$", token).ConfigureAwait(False)
        Dim sidetone = Await RequestAsync("SIDETONE:SHOW", "^<SIDETONE enabled=(ON|OFF) freq=\d+Hz",
                                          token).ConfigureAwait(False)
        Dim status = Await RequestAsync("TX:SHOW", "^<TX state=", token).ConfigureAwait(False)
        ' The trailing space makes sure "state=idle" is a whole value.
        If Not status.Contains("state=idle ") Then Throw New InvalidOperationException("Box audio is busy.")
        _originalFrequency = CInt(ReadNumber(sidetone, "freq"))
        _enabled = sidetone.Contains("enabled=ON")
        ' The JB, freq and enabled values are saved so RestoreAsync can put them back.
        _cache = CInt(ReadNumber(status, "JB"))
        _stretch = ReadNumber(status, "diluted") + ReadNumber(status, "slip")
        ' _changed is set before any setting is changed, so a failure after this point still leads
        ' RestoreAsync to restore.
        _frequency = frequency : _changed = True
        If frequency <> _originalFrequency Then
            Await RequestAsync("SIDETONE:OFF", "^<SIDETONE enabled=OFF>", token).ConfigureAwait(False)
            Await RequestAsync($"SIDETONE:FREQ:{frequency}", $"^<SIDETONE freq={frequency}Hz>",
                               token).ConfigureAwait(False)
            ' The 120 ms pause follows each frequency change before the sidetone is turned on
            ' again.
            Await _delay(120, token).ConfigureAwait(False)
        End If
        Await RequestAsync("SIDETONE:ON", "^<SIDETONE enabled=ON>", token).ConfigureAwait(False)
        ' This 1000 ms cache matches the 1000 ms offset used for _epoch when the first edge is
        ' written.
        Await RequestAsync("TX:CACHE:1000", "^<TX cache set to 1000ms>", token).ConfigureAwait(False)
    End Function

    Public Async Function PlayAsync(ByVal timings As IList(Of ClassTiming), ByVal hz As Integer,
                                    ByVal token As CancellationToken) As Task
        Await _gate.WaitAsync(token).ConfigureAwait(False)
        Try
            Using link = CancellationTokenSource.CreateLinkedTokenSource(token, _cancel.Token)
                Dim cancellation = link.Token
                Dim requested = ClampFrequency(hz)
                ' A different frequency ends and restores the current session, then starts a new
                ' one with the new tone.
                If _changed AndAlso requested <> _frequency Then Await FinishOwnedAsync(cancellation).ConfigureAwait(False)
                If Not _changed Then Await StartAsync(requested, cancellation).ConfigureAwait(False)
                For Each timing In timings
                    cancellation.ThrowIfCancellationRequested()
                    ' Invalid timings are silently skipped: a null entry, a type other than 0 or
                    ' 1, or a length not in 1 to 30,000,000 µs.
                    If timing Is Nothing OrElse timing.TimingType < 0 OrElse timing.TimingType > 1 OrElse
                       timing.TimingMicroSeconds <= 0 OrElse timing.TimingMicroSeconds > 30000000 Then Continue For
                    ' Gaps of type 1 that come before the session's first sent edge are waited out
                    ' locally instead of being sent. This applies only until RestoreAsync clears
                    ' _written.
                    If Not _written AndAlso timing.TimingType = 1 Then
                        Await _delay(timing.TimingMicroSeconds / 1000.0, cancellation).ConfigureAwait(False) : Continue For
                    End If
                    Await RefillAsync(cancellation).ConfigureAwait(False)
                    Dim firstWrite = Not _written
                    If Not _connected() Then Throw New InvalidOperationException("Box audio connection ended.")
                    ' _written is set before sending, so RestoreAsync issues TX:CLEAR even if the
                    ' send fails.
                    _written = True
                    Await _send($"TX:{_sequence} {timing.TimingType} {timing.TimingMicroSeconds}").ConfigureAwait(False)
                    ' Playback is expected to start one cache length (1000 ms) after the first
                    ' send, and the timeline grows from there.
                    If firstWrite Then _epoch = _now() + 1000.0 : _endMs = _epoch
                    cancellation.ThrowIfCancellationRequested()
                    _sequence += 1
                    _endMs += timing.TimingMicroSeconds / 1000.0
                    _ends.Enqueue(_endMs)
                Next
                If _written AndAlso Not _flushed Then
                    Await RequestAsync("TX:FLUSH", "^<TX flush>", cancellation).ConfigureAwait(False)
                    Dim queued = Math.Max(0.0, _epoch - _now())
                    ' Flushing starts playback without waiting for the cache. If 400 ms were still
                    ' left before _epoch, every end moves 400 ms earlier. This happens only once
                    ' per session.
                    _endMs -= queued : _ends = New Queue(Of Double)(_ends.Select(Function(x) x - queued)) : _flushed = True
                End If
                If _written Then
                    ApplyStatus(Await RequestAsync("TX:SHOW", "^<TX state=", cancellation).ConfigureAwait(False))
                    ' The call returns 100 ms before the computed end, while the Box is still
                    ' playing.
                    Await WaitUntilAsync(_endMs - 100.0, cancellation).ConfigureAwait(False)
                End If
            End Using
        Finally
            _gate.Release()
        End Try
    End Function

    Private Async Function FinishOwnedAsync(ByVal token As CancellationToken) As Task
        If _written Then
            ' The end is waited for twice, because the status read between the two waits can push
            ' _endMs later.
            Await WaitUntilAsync(_endMs, token).ConfigureAwait(False)
            ApplyStatus(Await RequestAsync("TX:SHOW", "^<TX state=", token).ConfigureAwait(False))
            Await WaitUntilAsync(_endMs, token).ConfigureAwait(False)
        End If
        Await RestoreAsync().ConfigureAwait(False)
    End Function

    Public Async Function FinishAsync(ByVal token As CancellationToken) As Task
        Await _gate.WaitAsync(token).ConfigureAwait(False)
        Try
            Using link = CancellationTokenSource.CreateLinkedTokenSource(token, _cancel.Token)
                If _changed Then Await FinishOwnedAsync(link.Token).ConfigureAwait(False)
            End Using
        Finally
            _gate.Release()
        End Try
    End Function

    Public Async Function StopAsync() As Task
        ' Cancelling _cancel aborts any PlayAsync or FinishAsync holding the gate through its
        ' linked token. The gate is then awaited without a token.
        _cancel.Cancel()
        Await _gate.WaitAsync().ConfigureAwait(False)
        Try
            Await RestoreAsync().ConfigureAwait(False)
        Finally
            ' A fresh source is created so later calls do not start out already cancelled.
            _cancel = New CancellationTokenSource() : _gate.Release()
        End Try
    End Function

    Private Async Function RestoreAsync() As Task
        If Not _changed Then Exit Function
        If Not _connected() Then Throw New InvalidOperationException("Box disconnected before audio settings could be restored.")
        ' These calls use _request directly and take no token, so restoring still runs after
        ' cancellation. If a call fails, the flags stay set.
        If _written Then Await _request("TX:CLEAR", "^<TX cleared>").ConfigureAwait(False)
        If _frequency <> _originalFrequency Then
            Await _request("SIDETONE:OFF", "^<SIDETONE enabled=OFF>").ConfigureAwait(False)
            Await _request($"SIDETONE:FREQ:{_originalFrequency}", "^<SIDETONE freq=\d+Hz>").ConfigureAwait(False)
            Await _delay(120, CancellationToken.None).ConfigureAwait(False)
        End If
        Await _request("SIDETONE:" & If(_enabled, "ON", "OFF"),
                       "^<SIDETONE enabled=(ON|OFF)>").ConfigureAwait(False)
        Await _request($"TX:CACHE:{_cache}", "^<TX cache set to \d+ms>").ConfigureAwait(False)
        ' The session state is reset only after every setting has been sent back.
        _changed = False : _written = False : _flushed = False : _ends.Clear()
    End Function
End Class
End Namespace
