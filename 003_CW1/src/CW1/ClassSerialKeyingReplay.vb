Imports System.Threading

Namespace CW1
''' <summary>
''' The replay engine of the serial keying box: key periods (TX: edges from the network, or text
''' from the software keyer) are played on the CW and PTT lines. Network edges wait one buffer
''' (CacheMs) so jitter does not reach the keying; after that every period plays at its exact
''' length. A late edge is waited for with the key up (a slip), and when the buffer runs low the
''' gaps between characters are stretched by up to three dots (dilution) so that no mark and no
''' gap inside a character changes. PTT comes up PttLeadMs before a mark and drops PttTailMs after
''' the last one; a key held down for 3 s is released with PTT.
''' All times are microseconds on <see cref="NowUs"/>; the *Locked members take the time given,
''' so the timeline can also be stepped offline.
''' </summary>
Public NotInheritable Class ClassSerialKeyingReplay
    Implements IDisposable

    Private Const MaxQueuedPeriods As Integer = 255
    Private Const StuckKeyUs As Long = 3000000
    Private Const NewOverSilenceUs As Long = 2000000
    Private Const MaxDilutionDots As Integer = 3

    Private Structure Period
        Public Mark As Boolean
        Public DurationUs As Long
        Public ArrivedUs As Long
        Public IsText As Boolean
    End Structure

    Private Shared ReadOnly Clock As Stopwatch = Stopwatch.StartNew()

    Private ReadOnly _keyHook As Action(Of Boolean)
    Private ReadOnly _pttHook As Action(Of Boolean)
    Private ReadOnly _log As Action(Of String)
    Private ReadOnly _sync As New Object()
    Private ReadOnly _wake As New AutoResetEvent(False)
    Private _thread As Thread
    Private _running As Boolean

    ' The timeline.
    Private ReadOnly _queue As New List(Of Period)()
    Private _playing As Boolean
    Private _current As Period
    Private _curEndUs As Long
    Private _stuck As Boolean
    ''' <summary>Where the next period starts; MinValue when no over is running.</summary>
    Private _nextStartUs As Long = Long.MinValue
    Private _shortestMarkUs As Long = Long.MaxValue

    ' Outputs.
    Private _timelinePtt As Boolean
    Private _lastMarkEndUs As Long
    Private _manualPtt As Boolean
    Private _tuneUntilUs As Long = Long.MinValue
    Private _pttEnabled As Boolean = True
    Private _keyOutEnabled As Boolean = True
    Private _drivenKey As Boolean
    Private _drivenPtt As Boolean

    ' Settings.
    Private _cacheMs As Integer = 300
    Public Property PttLeadMs As Integer = 0
    Public Property PttTailMs As Integer = 240

    ' Statistics.
    Private _slipCount As Integer
    Private _slipUs As Long
    Private _slipMaxUs As Long
    Private _dilutionCount As Integer
    Private _dilutionUs As Long
    Private _thinned As Integer
    Private _depthUs As Long = -1
    Private _depthMaxUs As Long = -1
    Private _depthSumUs As Long
    Private _depthSamples As Long
    Private _periodsPlayed As Long
    Private _rttMs As Long

    Public Sub New(keyHook As Action(Of Boolean), pttHook As Action(Of Boolean), log As Action(Of String))
        _keyHook = keyHook
        _pttHook = pttHook
        _log = If(log, Sub(text As String)
                       End Sub)
    End Sub

    Public Shared Function NowUs() As Long
        Return Clock.ElapsedTicks * 1000000L \ Stopwatch.Frequency
    End Function

    ''' <summary>The jitter buffer in ms (0 to 5000).</summary>
    Public Property CacheMs As Integer
        Get
            Return _cacheMs
        End Get
        Set(value As Integer)
            _cacheMs = Math.Max(0, Math.Min(5000, value))
        End Set
    End Property

    Public ReadOnly Property SlipCount As Integer
        Get
            Return _slipCount
        End Get
    End Property

    Public ReadOnly Property SlipUs As Long
        Get
            Return _slipUs
        End Get
    End Property

    ''' <summary>Gaps skipped to catch up; this replay never skips, the buffer only stretches.</summary>
    Public ReadOnly Property FastForwardCount As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>How many gaps were stretched, and by how much in total (us).</summary>
    Public Function Dilution() As (Integer, Long)
        Return (_dilutionCount, _dilutionUs)
    End Function

#Region "Input"

    Public Function EnqueueEdge(state As Integer, durationUs As Long) As Boolean
        Dim ok As Boolean
        SyncLock _sync
            ok = EnqueueLocked(NowUs(), state, durationUs)
        End SyncLock
        _wake.Set()
        Return ok
    End Function

    ''' <summary>One network edge: state 0 is a mark, 1 a gap, of the given length.</summary>
    Public Function EnqueueLocked(nowUs As Long, state As Integer, durationUs As Long) As Boolean
        If _queue.Count >= MaxQueuedPeriods Then
            _thinned += 1
            Return False
        End If
        _queue.Add(New Period With {.Mark = (state = 0), .DurationUs = Math.Max(0L, durationUs), .ArrivedUs = nowUs})
        Return True
    End Function

    Public Sub AddTextPeriod(keyDown As Boolean, durationUs As Long)
        SyncLock _sync
            AddTextPeriodLocked(NowUs(), keyDown, durationUs)
        End SyncLock
        _wake.Set()
    End Sub

    ''' <summary>A period of keyed text: it plays at once, without the buffer.</summary>
    Public Sub AddTextPeriodLocked(nowUs As Long, keyDown As Boolean, durationUs As Long)
        _queue.Add(New Period With {.Mark = keyDown, .DurationUs = Math.Max(0L, durationUs), .ArrivedUs = nowUs, .IsText = True})
    End Sub

#End Region

#Region "Timeline"

    ''' <summary>When the head of the queue starts, from the state at <paramref name="nowUs"/>.</summary>
    Private Function HeadStartUs() As Long
        Dim head As Period = _queue(0)
        If _nextStartUs = Long.MinValue OrElse head.ArrivedUs - _nextStartUs >= NewOverSilenceUs Then
            ' A new over: text at once, network edges one buffer later.
            Return If(head.IsText, head.ArrivedUs, head.ArrivedUs + CLng(_cacheMs) * 1000)
        End If
        Return Math.Max(_nextStartUs, head.ArrivedUs)
    End Function

    ''' <summary>The start of the next mark, as far as the queue tells it; MaxValue for none.</summary>
    Private Function NextMarkStartUs() As Long
        If _playing AndAlso _current.Mark Then Return Long.MinValue
        If _queue.Count = 0 Then Return Long.MaxValue
        Dim at As Long = If(_playing, _curEndUs, HeadStartUs())
        For Each item As Period In _queue
            If item.Mark Then Return at
            at += item.DurationUs
        Next
        Return Long.MaxValue
    End Function

    ''' <summary>Plays every change due by <paramref name="nowUs"/> and gives the line states.</summary>
    Public Sub EvaluateLocked(nowUs As Long, ByRef key As Boolean, ByRef ptt As Boolean, ByRef led As Long)
        Do
            If _playing AndAlso nowUs >= _curEndUs Then
                _playing = False
                _nextStartUs = _curEndUs
                If _current.Mark Then _lastMarkEndUs = _curEndUs
                If _stuck Then
                    _stuck = False
                    _log("Serial keying: key held for 3 s, released")
                    DropTimeline()
                End If
                Continue Do
            End If
            If Not _playing AndAlso _queue.Count > 0 Then
                Dim startUs As Long = HeadStartUs()
                If startUs > nowUs Then Exit Do
                StartHead(startUs, nowUs)
                Continue Do
            End If
            Exit Do
        Loop

        ' PTT: up the lead before a mark, down the tail after the last one.
        Dim markAt As Long = NextMarkStartUs()
        Dim leadUs As Long = CLng(PttLeadMs) * 1000
        If markAt = Long.MinValue Then
            _timelinePtt = True
        ElseIf Not _timelinePtt Then
            If markAt <> Long.MaxValue AndAlso nowUs >= markAt - leadUs Then _timelinePtt = True
        ElseIf nowUs >= _lastMarkEndUs + CLng(PttTailMs) * 1000 AndAlso (markAt = Long.MaxValue OrElse nowUs < markAt - leadUs) Then
            _timelinePtt = False
        End If

        Dim tune As Boolean = nowUs < _tuneUntilUs
        key = _keyOutEnabled AndAlso ((_playing AndAlso _current.Mark) OrElse tune)
        ptt = _pttEnabled AndAlso (_timelinePtt OrElse _manualPtt OrElse tune)
        led = Math.Max(0L, _depthUs)
    End Sub

    Private Sub StartHead(startUs As Long, nowUs As Long)
        Dim item As Period = _queue(0)
        _queue.RemoveAt(0)
        Dim continuing As Boolean = _nextStartUs <> Long.MinValue AndAlso item.ArrivedUs - _nextStartUs < NewOverSilenceUs
        ' A late edge: the timeline waited for it with the key up.
        If continuing AndAlso Not item.IsText AndAlso startUs > _nextStartUs Then
            Dim slip As Long = startUs - _nextStartUs
            _slipCount += 1
            _slipUs += slip
            _slipMaxUs = Math.Max(_slipMaxUs, slip)
        End If
        Dim durationUs As Long = item.DurationUs
        If item.Mark Then
            _shortestMarkUs = Math.Min(_shortestMarkUs, durationUs)
            If durationUs > StuckKeyUs Then
                durationUs = StuckKeyUs
                _stuck = True
            End If
        ElseIf continuing AndAlso Not item.IsText Then
            ' What is received beyond this gap, the buffer's depth at this moment.
            Dim depth As Long = durationUs
            For Each waiting As Period In _queue
                depth += waiting.DurationUs
            Next
            NoteDepth(depth)
            Dim bufferUs As Long = CLng(_cacheMs) * 1000
            If durationUs >= 2 * _shortestMarkUs AndAlso depth < bufferUs \ 2 Then
                Dim stretch As Long = Math.Min(MaxDilutionDots * _shortestMarkUs, bufferUs - depth)
                durationUs += stretch
                _dilutionCount += 1
                _dilutionUs += stretch
            End If
        End If
        _current = item
        _playing = True
        ' Started late (the real-time thread woke after its time): the period keeps its length.
        _curEndUs = Math.Max(startUs, nowUs) + durationUs
        _periodsPlayed += 1
    End Sub

    Private Sub NoteDepth(depthUs As Long)
        _depthUs = depthUs
        _depthMaxUs = Math.Max(_depthMaxUs, depthUs)
        _depthSumUs += depthUs
        _depthSamples += 1
    End Sub

    ''' <summary>The next time the lines can change; MaxValue when nothing is pending.</summary>
    Public Function ComputeNextDueLocked(nowUs As Long) As Long
        Dim due As Long = Long.MaxValue
        If _playing Then
            due = _curEndUs
        ElseIf _queue.Count > 0 Then
            due = HeadStartUs()
        End If
        Dim markAt As Long = NextMarkStartUs()
        Dim leadUs As Long = CLng(PttLeadMs) * 1000
        If markAt <> Long.MinValue Then
            If Not _timelinePtt AndAlso markAt <> Long.MaxValue Then
                due = Math.Min(due, markAt - leadUs)
            ElseIf _timelinePtt Then
                Dim tail As Long = _lastMarkEndUs + CLng(PttTailMs) * 1000
                If tail > nowUs AndAlso (markAt = Long.MaxValue OrElse tail < markAt - leadUs) Then due = Math.Min(due, tail)
            End If
        End If
        If _tuneUntilUs > nowUs Then due = Math.Min(due, _tuneUntilUs)
        Return due
    End Function

    ''' <summary>Drops every waiting and playing period; key up and PTT down at once.</summary>
    Private Sub DropTimeline()
        _queue.Clear()
        _playing = False
        _stuck = False
        _timelinePtt = False
        _nextStartUs = Long.MinValue
        _shortestMarkUs = Long.MaxValue
    End Sub

#End Region

#Region "Commands"

    ''' <summary>TX:CLEAR: the playback stops now.</summary>
    Public Sub ClearPlayback()
        SyncLock _sync
            DropTimeline()
        End SyncLock
        _wake.Set()
    End Sub

    ''' <summary>STOP:ALL: the text and the edges still waiting are dropped.</summary>
    Public Function StopText() As String
        Dim dropped As Integer
        SyncLock _sync
            dropped = _queue.Count + If(_playing, 1, 0)
            DropTimeline()
        End SyncLock
        _wake.Set()
        Return $"{dropped} periods dropped"
    End Function

    ''' <summary>TX:FLUSH: what waits in the buffer plays now.</summary>
    Public Sub Flush()
        SyncLock _sync
            If Not _playing AndAlso _queue.Count > 0 AndAlso _nextStartUs = Long.MinValue Then _nextStartUs = NowUs()
        End SyncLock
        _wake.Set()
    End Sub

    ''' <summary>Releases key and PTT at once: timeline, TUNE and PTT:SET.</summary>
    Public Sub ReleaseAll()
        SyncLock _sync
            DropTimeline()
            _manualPtt = False
            _tuneUntilUs = Long.MinValue
        End SyncLock
        _wake.Set()
    End Sub

    ''' <summary>TX:MAXON:RESET: the stuck-key watchdog starts over.</summary>
    Public Sub ResetMaxOn()
        SyncLock _sync
            _stuck = False
        End SyncLock
    End Sub

    Public Sub PttSetOn()
        SetManualPtt(True)
    End Sub

    Public Sub PttSetOff()
        SetManualPtt(False)
    End Sub

    Private Sub SetManualPtt(isOn As Boolean)
        SyncLock _sync
            _manualPtt = isOn
        End SyncLock
        _wake.Set()
    End Sub

    Public Sub SetPttEnabled(enabled As Boolean)
        SyncLock _sync
            _pttEnabled = enabled
        End SyncLock
        _wake.Set()
    End Sub

    Public Sub SetKeyOutEnabled(enabled As Boolean)
        SyncLock _sync
            _keyOutEnabled = enabled
        End SyncLock
        _wake.Set()
    End Sub

    ''' <summary>TUNE: key and PTT down for the given seconds; 0 ends it.</summary>
    Public Sub SetTune(seconds As Integer)
        SyncLock _sync
            _tuneUntilUs = If(seconds > 0, NowUs() + seconds * 1000000L, Long.MinValue)
        End SyncLock
        _wake.Set()
    End Sub

    Public Sub NoteRoundTrip(roundTripMs As Long)
        SyncLock _sync
            _rttMs = roundTripMs
        End SyncLock
    End Sub

    Public Sub ResetStatistics()
        SyncLock _sync
            _slipCount = 0 : _slipUs = 0 : _slipMaxUs = 0
            _dilutionCount = 0 : _dilutionUs = 0
            _thinned = 0
            _depthUs = -1 : _depthMaxUs = -1 : _depthSumUs = 0 : _depthSamples = 0
            _periodsPlayed = 0
        End SyncLock
    End Sub

#End Region

#Region "Reports"

    Public Function DescribeShow() As String
        SyncLock _sync
            Return DescribeShowLocked(NowUs())
        End SyncLock
    End Function

    ''' <summary>The TX:SHOW answer.</summary>
    Public Function DescribeShowLocked(nowUs As Long) As String
        Dim state As String = If(nowUs < _tuneUntilUs, "tune", If(_playing OrElse _queue.Count > 0, "play", "idle"))
        Dim ms = Function(us As Long) If(us < 0, "-", (us \ 1000).ToString() & "ms")
        Dim average As Long = If(_depthSamples = 0, -1, _depthSumUs \ _depthSamples)
        Return $"<TX state={state} JB={_cacheMs}ms dep={ms(_depthUs)} dep_max={ms(_depthMaxUs)} dep_avg={ms(average)} " &
               $"thin={_thinned} drift=- diluted={_dilutionUs \ 1000}ms dilN={_dilutionCount} ff=0 ff_max=0ms " &
               $"slip={_slipUs \ 1000}ms slip_max={_slipMaxUs \ 1000}ms slipN={_slipCount} rtt={_rttMs}ms>"
    End Function

    ''' <summary>One line of timing figures for the log.</summary>
    Public Function DescribeTiming() As String
        SyncLock _sync
            Return $"periods={_periodsPlayed} slips={_slipCount} ({_slipUs \ 1000} ms) stretched={_dilutionCount} ({_dilutionUs \ 1000} ms) refused={_thinned}"
        End SyncLock
    End Function

#End Region

#Region "Real time"

    Public Sub Start()
        If _running Then Return
        _running = True
        _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "SerialKeyingReplay", .Priority = ThreadPriority.Highest}
        _thread.Start()
    End Sub

    Public Sub [Stop]()
        If Not _running Then Return
        _running = False
        _wake.Set()
        _thread?.Join(1000)
        _thread = Nothing
        ReleaseAll()
        Drive(False, False)
    End Sub

    Private Sub Run()
        While _running
            Dim key, ptt As Boolean
            Dim led, due, nowAt As Long
            SyncLock _sync
                nowAt = NowUs()
                EvaluateLocked(nowAt, key, ptt, led)
                due = ComputeNextDueLocked(nowAt)
            End SyncLock
            Drive(key, ptt)
            Dim waitUs As Long = If(due = Long.MaxValue, 200000, due - NowUs())
            ' A timed wait can oversleep by tens of ms, so it stops well short of the edge; short
            ' sleeps and a final spin take the rest.
            If waitUs > 50000 Then
                _wake.WaitOne(CInt(Math.Min(200000, waitUs - 40000) \ 1000))
            ElseIf waitUs > 10000 Then
                Thread.Sleep(1)
            ElseIf waitUs > 0 Then
                While NowUs() < due AndAlso _running
                    Thread.SpinWait(50)
                End While
            End If
        End While
    End Sub

    ''' <summary>PTT goes up before the key, the key up before PTT drops.</summary>
    Private Sub Drive(key As Boolean, ptt As Boolean)
        If ptt AndAlso Not _drivenPtt Then
            _drivenPtt = True
            _pttHook?.Invoke(True)
        End If
        If key <> _drivenKey Then
            _drivenKey = key
            _keyHook?.Invoke(key)
        End If
        If Not ptt AndAlso _drivenPtt Then
            _drivenPtt = False
            _pttHook?.Invoke(False)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        _wake.Dispose()
    End Sub

#End Region

End Class
End Namespace
