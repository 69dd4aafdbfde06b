Namespace CW1
    ''' <summary>The local operator's key timeline, kept in step with the playback lag.
    ''' Every keyed element (and every gap) is reported with its duration as it
    ''' enters playback (ReportPeriod). The timeline is read back DisplayLagMs
    ''' late (KeyDownForDisplay, TakeKeyedForDisplay), so an indicator follows
    ''' the audio being heard rather than the live key state, and keeps showing
    ''' the keying until the queued audio has played out.</summary>
    Public NotInheritable Class ClassOperatorKeyTrace
        ' The indicator shows NOW - DisplayLagMs, i.e. what is being heard.
        Public Const DisplayLagMs As Double = 200.0
        Public Const ChainSlackMs As Double = 250.0
        Public Const MaxPeriodMs As Double = 5000.0
        Private Const KeepMs As Double = 5000.0
        Public Const MaxTakeWindowMs As Double = 250.0

        Private ReadOnly _lock As New Object
        Private ReadOnly _nowMs As Func(Of Double)
        ' Keydown timeline: (from, to) ms intervals. Old ones get pruned.
        Private ReadOnly _marks As New List(Of (Double, Double))
        ' Chain cursor: the reported keying chain ends at _cursorMs.
        Private _cursorMs As Double = Double.NegativeInfinity
        Private _lastTakeMs As Double = Double.NaN

        Public Sub New()
            Dim sw = Stopwatch.StartNew()
            _nowMs = Function() sw.Elapsed.TotalMilliseconds
        End Sub

        ''' <summary>
        ''' Clock in milliseconds, injectable so timing can be driven directly.
        ''' </summary>
        Friend Sub New(nowMs As Func(Of Double))
            _nowMs = nowMs
        End Sub

        ''' <summary>Called for every keyed element (and every gap) at the moment
        ''' it enters playback. Periods are chained end to end on the timeline;
        ''' if the chain drifts more than ChainSlackMs from now, it restarts at
        ''' now. Keyed periods are recorded as marks, and marks older than
        ''' KeepMs are pruned.</summary>
        Public Sub ReportPeriod(keyDown As Boolean, durationMs As Double)
            ' Rejected durations leave the cursor and marks unchanged.
            If Double.IsNaN(durationMs) OrElse durationMs < 0 OrElse durationMs > MaxPeriodMs Then Return
            Dim now = _nowMs()
            SyncLock _lock
                Dim c = _cursorMs + durationMs
                ' The cursor starts at negative infinity, so the first period always restarts the
                ' chain at now. Example: cursor 1000, duration 60 gives 1060; if now is 1400 the
                ' gap of 340 exceeds ChainSlackMs and the period ends at 1400 instead.
                If Double.IsInfinity(c) OrElse Math.Abs(c - now) > ChainSlackMs Then c = now
                _cursorMs = c
                ' Gaps and zero-length periods only move the cursor and record no mark.
                If keyDown AndAlso durationMs > 0 Then _marks.Add((c - durationMs, c))
                Dim cutoff = now - KeepMs
                ' Pruning stops at the first mark whose end is within KeepMs.
                While _marks.Count > 0 AndAlso _marks(0).Item2 < cutoff : _marks.RemoveAt(0) : End While
            End SyncLock
        End Sub

        Public Function IsKeyedAt(lagMs As Double) As Boolean
            Dim t = _nowMs() - lagMs
            SyncLock _lock
                For i = _marks.Count - 1 To 0 Step -1
                    If _marks(i).Item1 <= t AndAlso t < _marks(i).Item2 Then Return True
                Next
            End SyncLock
            Return False
        End Function

        Public ReadOnly Property KeyDownForDisplay As Boolean
            Get
                Return IsKeyedAt(DisplayLagMs)
            End Get
        End Property

        ''' <summary>Like KeyDownForDisplay, but reports True if any keyed mark
        ''' overlaps the span since the previous call (at most ChainSlackMs back),
        ''' so short elements between two polls are not missed.</summary>
        Public Function TakeKeyedForDisplay() As Boolean
            Dim t = _nowMs() - DisplayLagMs
            SyncLock _lock
                ' NaN means no earlier call, so the first window is just t.
                Dim lo = If(Double.IsNaN(_lastTakeMs), t, Math.Max(_lastTakeMs, t - ChainSlackMs))
                ' If the clock reads earlier than at the previous call, the window would be empty;
                ' clamping keeps it at least the single instant t.
                If lo > t Then lo = t
                _lastTakeMs = t
                For i = _marks.Count - 1 To 0 Step -1
                    If _marks(i).Item1 <= t AndAlso _marks(i).Item2 > lo Then Return True
                Next
            End SyncLock
            Return False
        End Function

        Public Sub Reset()
            SyncLock _lock
                _marks.Clear()
                _cursorMs = Double.NegativeInfinity
                _lastTakeMs = Double.NaN
            End SyncLock
        End Sub
    End Class
End Namespace
