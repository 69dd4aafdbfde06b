Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Globalization

Namespace CW1
''' <summary>
''' Per-call audio packet loss bookkeeping.
'''
''' Received packets are counted through their RTP sequence number (lost = packets expected
''' but never received); the RTCP receiver reports of the other side give a second estimate.
''' Cumulative counters describe the whole call; a queue of recent samples yields the loss
''' over a rolling window and the highest and lowest loss seen over any one-minute window.
''' </summary>
Public NotInheritable Class ClassRemoteAudioLossStats

    ''' <summary>How a sample counts as "loss" in the interval line.</summary>
    Public Const IntervalReportThresholdPercent As Double = 1.0R

    ''' <summary>
    ''' A gap in the sequence numbers at least this big is not read as loss but as a stream
    ''' restart, so the base point is simply re-set.
    ''' </summary>
    Private Const RestartJump As Integer = 3000

    ' --- receiving (rx) ---------------------------------------------------------------
    Private _hasFirst As Boolean
    Private _expectedSeq As Integer
    Private _received As Long
    Private _sent As Long
    Private _lost As Long
    Private _late As Long
    Private _longestGap As Long

    ' --- the other side's reports (rr) ------------------------------------------------
    Private _hasFirstReport As Boolean
    ''' <summary>Highest sequence number the other side reported; compared modulo 65536.</summary>
    Private _lastReportedHighestSeq As Integer
    Private _reportedExpected As Long
    Private _reportedLost As Long
    Private _reports As Long

    ' --- the last interval (own counters) ---------------------------------------------
    Private _intervalReceived As Long
    Private _intervalLost As Long
    Private _intervalReportedExpected As Long
    Private _intervalReportedLost As Long
    Private ReadOnly _startedUtc As Date

    ''' <summary>Width (seconds) of the rolling loss window.</summary>
    Public Const RecentWindowSeconds As Integer = 180

    ''' <summary>The short loss window (one minute).</summary>
    Public Const ShortWindowSeconds As Integer = 60

    ''' <summary>Fewest packets a window must have before its loss percentage counts for the max/min figures.</summary>
    Private Const MinMaxMinimumPackets As Long = 100

    ' The highest / lowest loss seen over any short window (-1 = none yet). The "reported"
    ' pair follows what the other side reported in its RTCP receiver reports.
    Private _maxLostPercent As Double = -1
    Private _maxReportedLostPercent As Double = -1
    Private _minLostPercent As Double = -1
    Private _minReportedLostPercent As Double = -1

    ' Queue of samples for the rolling loss percentage: the front one is the base point of
    ' the recent window. Guarded by _recentLock.
    Private Structure RecentSample
        Public AtUtc As Date
        Public Received As Long
        Public Sent As Long
        Public Lost As Long
        Public ReportedExpected As Long
        Public ReportedLost As Long
    End Structure
    Private ReadOnly _recentSamples As New Queue(Of RecentSample)()
    Private ReadOnly _recentLock As New Object()

    ''' <summary>One-shot copy of the monitoring numbers.</summary>
    Public Structure Snapshot
        Public Received As Long
        Public Sent As Long, RecentSent As Long, ShortSent As Long
        Public Lost As Long
        Public Late As Long
        Public LongestGap As Long
        Public Reports As Long
        Public ReportedExpected As Long
        Public ReportedLost As Long
        Public ReadOnly Property LostPercent As Double
            Get
                ' Expected packets are taken as received plus lost. With nothing expected, the
                ' percentage is 0.
                Return Percent(Lost, Received + Lost)
            End Get
        End Property
        Public ReadOnly Property ReportedLostPercent As Double
            Get
                Return Percent(ReportedLost, ReportedExpected)
            End Get
        End Property
        ''' <summary>The recent window: data over up to RecentWindowSeconds, and how long it actually spans.</summary>
        Public RecentReceived As Long
        Public RecentLost As Long
        Public RecentReportedExpected As Long
        Public RecentReportedLost As Long
        Public RecentSeconds As Integer
        ''' <summary>The short window (ShortWindowSeconds) and how long it actually spans.</summary>
        Public ShortReceived As Long
        Public ShortLost As Long
        Public ShortReportedExpected As Long
        Public ShortReportedLost As Long
        Public ShortSeconds As Integer
        Public ReadOnly Property ShortLostPercent As Double
            Get
                Return Percent(ShortLost, ShortReceived + ShortLost)
            End Get
        End Property
        Public ReadOnly Property ShortReportedLostPercent As Double
            Get
                Return Percent(ShortReportedLost, ShortReportedExpected)
            End Get
        End Property
        Public ReadOnly Property RecentLostPercent As Double
            Get
                Return Percent(RecentLost, RecentReceived + RecentLost)
            End Get
        End Property
        Public ReadOnly Property RecentReportedLostPercent As Double
            Get
                Return Percent(RecentReportedLost, RecentReportedExpected)
            End Get
        End Property
        ''' <summary>The highest and lowest figures seen over any short window of MinMaxMinimumPackets or more (-1 = none yet).</summary>
        Public MaxLostPercent As Double
        Public MaxReportedLostPercent As Double
        Public MinLostPercent As Double
        Public MinReportedLostPercent As Double
    End Structure

    ''' <summary>Starts the call clock right away.</summary>
    Public Sub New()
        ' Only BuildSummaryLine reads this clock. Window times come from the nowUtc passed to the
        ' sampling methods.
        _startedUtc = Date.UtcNow
    End Sub

    ''' <summary>The seq number of an arriving media packet (the RTP header's seq; it follows +1 mod 65536).</summary>
    Public Sub OnPacketReceived(sequenceNumber As UShort)
        Dim seq As Integer = sequenceNumber
        If Not _hasFirst Then
            _hasFirst = True
            ' The first packet only sets the base; no loss can be judged before it.
            _expectedSeq = (seq + 1) And &HFFFF
            Threading.Interlocked.Increment(_received)
            Return
        End If

        ' The difference is taken modulo 65536 so a wrap still counts as forward progress.
        ' Expected 65535 and arriving 2 gives gap 3, meaning 65535, 0 and 1 were skipped. A gap of
        ' 0 is the in-order case.
        Dim gap As Integer = (seq - _expectedSeq + &H10000) And &HFFFF ' how much later the packet is than expected
        If gap = 0 Then
            _expectedSeq = (seq + 1) And &HFFFF
            Threading.Interlocked.Increment(_received)
        ElseIf gap < RestartJump Then
            ' Just a gap: these packets are counted as lost.
            Threading.Interlocked.Add(_lost, gap)
            ' The longest gap is measured in packets, not in time.
            If gap > Threading.Interlocked.Read(_longestGap) Then
                Threading.Interlocked.Exchange(_longestGap, gap)
            End If
            _expectedSeq = (seq + 1) And &HFFFF
            Threading.Interlocked.Increment(_received)
        ElseIf (&H10000 - gap) < RestartJump Then
            ' Arrived late — already counted as lost above — but it did arrive.
            Threading.Interlocked.Increment(_late)
            Threading.Interlocked.Increment(_received)
            ' Keeps the loss counter from going below zero. A late packet without a matching
            ' earlier gap leaves it at zero.
            If Threading.Interlocked.Read(_lost) > 0 Then
                Threading.Interlocked.Decrement(_lost)
            End If
        Else
            ' A large jump: the stream restarted, so re-base the sequence numbers (see RestartJump).
            _expectedSeq = (seq + 1) And &HFFFF
            Threading.Interlocked.Increment(_received)
        End If
    End Sub

    ''' <summary>Counts an outgoing media packet.</summary>
    Public Sub OnPacketSent()
        Threading.Interlocked.Increment(_sent)
    End Sub

    ''' <summary>An RTCP receiver report block from the other side.</summary>
    Public Sub OnRemoteReceptionReport(fractionLost As Byte, extendedHighestSequenceNumber As UInteger)
        ' Only the low 16 bits of the extended number are kept, so its upper 16 bits are dropped
        ' and the advance is computed modulo 65536.
        Dim seq As Integer = CInt(extendedHighestSequenceNumber And &HFFFFUI)
        Threading.Interlocked.Increment(_reports)
        If Not _hasFirstReport Then
            _hasFirstReport = True
            _lastReportedHighestSeq = seq
            Return
        End If
        Dim advance As Integer = (seq - _lastReportedHighestSeq + &H10000) And &HFFFF
        ' The stored value moves even when the advance is rejected below, so the next report is
        ' measured from this one.
        _lastReportedHighestSeq = seq
        ' Backwards jumps (>= 32768) are ignored — reports can arrive out of order (UDP).
        If advance = 0 OrElse advance >= 32768 Then Return
        ' fraction_lost is applied to the packets expected since the previous report. For example,
        ' fraction 64 (25 %) over an advance of 200 adds 50 to reported lost, rounded to whole
        ' packets by CLng.
        Threading.Interlocked.Add(_reportedExpected, advance)
        ' fraction_lost: 8 bits, value/256.
        Threading.Interlocked.Add(_reportedLost, CLng(advance * (CDbl(fractionLost) / 256.0R)))
    End Sub

    ''' <summary>Pushes the current counters onto the sample queue.</summary>
    Public Sub SampleRecent()
        SampleRecentAt(Date.UtcNow)
    End Sub

    Friend Sub SampleRecentAt(nowUtc As Date)
        Dim s As New RecentSample With {
            .AtUtc = nowUtc,
            .Received = Threading.Interlocked.Read(_received),
            .Sent = Threading.Interlocked.Read(_sent),
            .Lost = Threading.Interlocked.Read(_lost),
            .ReportedExpected = Threading.Interlocked.Read(_reportedExpected),
            .ReportedLost = Threading.Interlocked.Read(_reportedLost)
        }
        SyncLock _recentLock
            _recentSamples.Enqueue(s)
            ' Shorten the queue to what the recent window needs (only the window's lower bound has to stay).
            While _recentSamples.Count > 1 AndAlso (nowUtc - _recentSamples.ElementAt(1).AtUtc).TotalSeconds >= RecentWindowSeconds
                ' The front sample is dropped only while the one behind it is already
                ' RecentWindowSeconds old, so the front stays the youngest sample at least that
                ' old. Samples at 0, 60, 120, 180 and 240 s with now = 240 drop only the 0 s one,
                ' which leaves a 180 s window starting at 60.
                _recentSamples.Dequeue()
            End While

            ' Update the highest / lowest loss over a full short window; windows with too
            ' few packets are skipped so that sparse edges don't distort the figures.
            Dim shortBase As RecentSample
            ' TryGetShortBase falls back to the oldest sample when none is old enough. The age
            ' test here keeps that partial first minute out of the max/min figures.
            If TryGetShortBase(nowUtc, shortBase) AndAlso (nowUtc - shortBase.AtUtc).TotalSeconds >= ShortWindowSeconds Then
                Dim recentReceived As Long = s.Received - shortBase.Received
                ' Late packets decrement the lost counter, so this difference can go negative
                ' across a window. It is floored at zero.
                Dim recentLost As Long = Math.Max(0L, s.Lost - shortBase.Lost)
                If recentReceived + recentLost >= MinMaxMinimumPackets Then
                    Dim p As Double = Percent(recentLost, recentReceived + recentLost)
                    _maxLostPercent = Math.Max(_maxLostPercent, p)
                    ' -1 means not set, so the first qualifying window becomes the minimum instead
                    ' of being compared with -1. Max needs no such case because every percentage
                    ' is at least 0.
                    _minLostPercent = If(_minLostPercent < 0.0R, p, Math.Min(_minLostPercent, p))
                End If
                Dim recentExpected As Long = s.ReportedExpected - shortBase.ReportedExpected
                Dim recentReportedLost As Long = Math.Max(0L, s.ReportedLost - shortBase.ReportedLost)
                If recentExpected >= MinMaxMinimumPackets Then
                    Dim p As Double = Percent(recentReportedLost, recentExpected)
                    _maxReportedLostPercent = Math.Max(_maxReportedLostPercent, p)
                    _minReportedLostPercent = If(_minReportedLostPercent < 0.0R, p, Math.Min(_minReportedLostPercent, p))
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Must be called with _recentLock held, because it enumerates the queue.
    ''' </summary>
    Private Function TryGetShortBase(nowUtc As Date, ByRef shortBase As RecentSample) As Boolean
        ' The youngest sample that is at least ShortWindowSeconds old, else the oldest one.
        Dim hasBase As Boolean = False
        ' Relies on samples being enqueued with non-decreasing times, so the walk can stop at the
        ' first one younger than ShortWindowSeconds.
        For Each candidate In _recentSamples
            If Not hasBase Then
                shortBase = candidate
                hasBase = True
            ElseIf (nowUtc - candidate.AtUtc).TotalSeconds >= ShortWindowSeconds Then
                shortBase = candidate
            Else
                Exit For
            End If
        Next
        Return hasBase
    End Function

    Public Function GetSnapshot() As Snapshot
        Return GetSnapshotAt(Date.UtcNow)
    End Function

    Friend Function GetSnapshotAt(nowUtc As Date) As Snapshot
        Dim s As Snapshot
        s.Received = Threading.Interlocked.Read(_received)
        s.Sent = Threading.Interlocked.Read(_sent)
        s.Lost = Threading.Interlocked.Read(_lost)
        s.Late = Threading.Interlocked.Read(_late)
        s.LongestGap = Threading.Interlocked.Read(_longestGap)
        s.Reports = Threading.Interlocked.Read(_reports)
        s.ReportedExpected = Threading.Interlocked.Read(_reportedExpected)
        s.ReportedLost = Threading.Interlocked.Read(_reportedLost)
        SyncLock _recentLock
            ' With no sample yet, all Recent and Short fields stay 0, while the max/min fields
            ' still report -1.
            If _recentSamples.Count > 0 Then
                Dim recentBase = _recentSamples.Peek()
                s.RecentReceived = Math.Max(0L, s.Received - recentBase.Received)
                s.RecentSent = Math.Max(0L, s.Sent - recentBase.Sent)
                s.RecentLost = Math.Max(0L, s.Lost - recentBase.Lost)
                s.RecentReportedExpected = Math.Max(0L, s.ReportedExpected - recentBase.ReportedExpected)
                s.RecentReportedLost = Math.Max(0L, s.ReportedLost - recentBase.ReportedLost)
                ' The seconds are clamped to 0..Integer.MaxValue before CInt, so a nowUtc earlier
                ' than the sample, or a huge span, cannot overflow.
                s.RecentSeconds = CInt(Math.Max(0.0R, Math.Min(CDbl(Integer.MaxValue), (nowUtc - recentBase.AtUtc).TotalSeconds)))
                Dim shortBase As RecentSample
                If TryGetShortBase(nowUtc, shortBase) Then
                    s.ShortReceived = Math.Max(0L, s.Received - shortBase.Received)
                    s.ShortSent = Math.Max(0L, s.Sent - shortBase.Sent)
                    s.ShortLost = Math.Max(0L, s.Lost - shortBase.Lost)
                    s.ShortReportedExpected = Math.Max(0L, s.ReportedExpected - shortBase.ReportedExpected)
                    s.ShortReportedLost = Math.Max(0L, s.ReportedLost - shortBase.ReportedLost)
                    s.ShortSeconds = CInt(Math.Max(0.0R, Math.Min(CDbl(Integer.MaxValue), (nowUtc - shortBase.AtUtc).TotalSeconds)))
                End If
            End If
            s.MaxLostPercent = _maxLostPercent
            s.MaxReportedLostPercent = _maxReportedLostPercent
            s.MinLostPercent = _minLostPercent
            s.MinReportedLostPercent = _minReportedLostPercent
        End SyncLock
        Return s
    End Function

    ''' <summary>Whether any audio packets or reports have been recorded on this call.</summary>
    Public ReadOnly Property HasData As Boolean
        Get
            ' Lost and late are never checked here, because each of them changes only together
            ' with a received packet.
            Return Threading.Interlocked.Read(_received) > 0 OrElse
                   Threading.Interlocked.Read(_sent) > 0 OrElse
                   Threading.Interlocked.Read(_reports) > 0
        End Get
    End Property

    ''' <summary>Builds a line for the last interval if it lost enough packets; otherwise an empty string.</summary>
    Public Function TakeIntervalLine(intervalMinutes As Integer) As String
        Dim received As Long = Threading.Interlocked.Read(_received)
        Dim lost As Long = Threading.Interlocked.Read(_lost)
        Dim reportedExpected As Long = Threading.Interlocked.Read(_reportedExpected)
        Dim reportedLost As Long = Threading.Interlocked.Read(_reportedLost)
        ' Each call moves the interval baseline to the current counters, even when it returns an
        ' empty string. The next line therefore covers only the time since this call.
        Dim dRec As Long = received - _intervalReceived
        Dim dLost As Long = Math.Max(0L, lost - _intervalLost)
        Dim dExpected As Long = reportedExpected - _intervalReportedExpected
        Dim dReportedLost As Long = reportedLost - _intervalReportedLost
        _intervalReceived = received
        _intervalLost = lost
        _intervalReportedExpected = reportedExpected
        _intervalReportedLost = reportedLost

        Dim localLostPercent As Double = Percent(dLost, dRec + dLost)
        Dim reportedLostPercent As Double = Percent(dReportedLost, dExpected)
        ' Either estimate at or above the threshold produces a line; both must be below it for the
        ' result to be empty.
        If localLostPercent < IntervalReportThresholdPercent AndAlso reportedLostPercent < IntervalReportThresholdPercent Then
            Return ""
        End If
        Return String.Format(CultureInfo.InvariantCulture,
            "Audio packet loss, last {0} min: received {1:0.0} % lost ({2} of {3}); other side reports {4:0.0} % lost ({5} of {6}).",
            intervalMinutes, localLostPercent, dLost, dRec + dLost,
            reportedLostPercent, dReportedLost, dExpected)
    End Function

    ''' <summary>The final summary line, for the trace.</summary>
    Public Function BuildSummaryLine() As String
        Dim received As Long = Threading.Interlocked.Read(_received)
        Dim lost As Long = Threading.Interlocked.Read(_lost)
        Dim reports As Long = Threading.Interlocked.Read(_reports)
        Dim reportedExpected As Long = Threading.Interlocked.Read(_reportedExpected)
        Dim reportedLost As Long = Threading.Interlocked.Read(_reportedLost)
        ' Minutes since construction; the 0 format prints them rounded to whole minutes.
        Dim minutes As Double = (Date.UtcNow - _startedUtc).TotalMinutes

        Dim reportedPart As String
        ' With no reports and nothing sent, the other side had none of our audio to report on.
        If reports = 0 AndAlso Threading.Interlocked.Read(_sent) = 0 Then
            reportedPart = "no audio sent"
        ElseIf reports = 0 Then
            reportedPart = "no loss reports from the other side"
        Else
            reportedPart = String.Format(CultureInfo.InvariantCulture,
                "other side reports {0:0.00} % lost ({1} of {2}, {3} reports)",
                Percent(reportedLost, reportedExpected), reportedLost, reportedExpected, reports)
        End If
        Return String.Format(CultureInfo.InvariantCulture,
            "Audio packets on this connection ({0:0} min): received {1}, lost {2} ({3:0.00} %), late {4}, longest gap {5}; {6}.",
            minutes, received, lost, Percent(lost, received + lost),
            Threading.Interlocked.Read(_late), Threading.Interlocked.Read(_longestGap), reportedPart)
    End Function

    Private Shared Function Percent(part As Long, whole As Long) As Double
        ' A zero or negative whole gives 0 instead of dividing by zero.
        If whole <= 0 Then Return 0.0R
        Return 100.0R * part / whole
    End Function

End Class
End Namespace
