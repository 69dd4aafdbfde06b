Namespace CW1
''' <summary>
''' Pure level/clipping bookkeeping for one audio stream.
''' Holds no devices, codecs or threads - it only tracks what one audio stream looks like
''' as PCM frames arrive.
''' 
''' CLIPPING IS MEASURED, NOT INFERRED. Real full-scale samples (raw >= ClipLevel) are counted in
''' the frame that produced them; the clip shares are the exponentially-smoothed share of recent
''' audio that's clipping. The clip hint trips on a sustained share
''' (>= 0.5% of recent samples clipping); the quiet hint trips after >= 10 s with no frame above
''' -30 dBFS.
''' 
''' PEAK HOLD is computed on READ rather than by an external decay timer: the stored peak is
''' decayed with ITS OWN timestamp (not the reader's).
''' </summary>
Public Class ClassRemoteAudioLevelTracker
    ' 0.98 matches ClipLevelInt (32112 / 32768) so the float and 16-bit paths
    ' count clipping identically.
    Friend Const ClipLevel As Single = 0.98F
    Friend Const ClipShareThreshold As Double = 0.005   ' 0.5% of recent samples actually clipping
    Private Const ClipTauSec As Double = 1.0            ' clipping-share smoothing horizon in seconds
    Private Const PeakHoldTauSec As Double = 0.8        ' how fast a read-time peak hold decays after loud audio stops
    Friend Const QuietLevelDb As Double = -30.0
    Friend Const QuietAfterSec As Double = 10.0
    Friend Const FlowGapSec As Double = 2.0
    Private Const ClipLevelInt As Integer = 32112
    ' QuietLevelDb as a linear amplitude
    Private Shared ReadOnly QuietLevelLinear As Single = CSng(10 ^ (-1.5))

    Private _peakHold As Single
    Private _peakHoldUtc As Date = Date.MinValue
    Private _rawClipShare As Double
    Private _outClipShare As Double
    Private _lastFrameUtc As Date = Date.MinValue
    Private _lastLoudUtc As Date = Date.MinValue
    Private _lastRawLoudUtc As Date = Date.MinValue

    Public Sub Reset()
        _peakHold = 0
        _peakHoldUtc = Date.MinValue
        _rawClipShare = 0
        _outClipShare = 0
        _lastFrameUtc = Date.MinValue
        _lastLoudUtc = Date.MinValue
        _lastRawLoudUtc = Date.MinValue
    End Sub

    ' One 16-bit PCM chunk. `gain` is the linear gain applied AFTER
    ' measuring the raw peak, so both meters read consistently when the gain knob moves.
    Public Sub Measure(pcm16LittleEndian As Byte(), validByteCount As Integer, gain As Single,
                       sampleRate As Integer, channels As Integer, nowUtc As Date)
        ' Fewer than two bytes is not a whole sample. Math.Min below covers a count larger than
        ' the buffer, and \ 2 drops an odd trailing byte.
        If pcm16LittleEndian Is Nothing OrElse validByteCount < 2 Then Exit Sub
        Dim sampleCount As Integer = Math.Min(validByteCount, pcm16LittleEndian.Length) \ 2
        If sampleCount <= 0 Then Exit Sub

        ' First |raw| that clips AFTER the linear gain -- i.e. the gain knob pushing the raw
        ' signal over full scale.  Samples are before gain, so compare against that raw level.
        Dim outClipLevel As Integer = Integer.MaxValue
        ' Example: gain 2.0 gives ceil(32112 / 2) = 16056. A gain of zero or less leaves MaxValue,
        ' so no output clipping is counted. The Min keeps CInt from overflowing for tiny gains.
        If gain > 0.0F Then outClipLevel = CInt(Math.Min(2147483647.0, Math.Ceiling(CDbl(ClipLevelInt) / gain)))

        Dim peak As Integer = 0, rawClip As Integer = 0, outClip As Integer = 0
        For i = 0 To sampleCount * 2 - 1 Step 2
            ' Widening to Integer before Abs keeps -32768 from overflowing. It reads as 32768, a
            ' peak of exactly 1.0.
            Dim a As Integer = Math.Abs(CInt(BitConverter.ToInt16(pcm16LittleEndian, i)))
            If a > peak Then peak = a
            If a >= ClipLevelInt Then rawClip += 1
            If a >= outClipLevel Then outClip += 1
        Next
        Commit(peak / 32768.0F, rawClip, outClip, sampleCount, gain, sampleRate, channels, nowUtc)
    End Sub

    ' One frame of IEEE-float PCM. Raw clipping is counted before the gain, which is
    ' supplied separately.
    Public Sub MeasureFloat32(buffer As Byte(), validByteCount As Integer, gain As Single,
                              sampleRate As Integer, channels As Integer, nowUtc As Date)
        If buffer Is Nothing OrElse validByteCount < 4 Then Exit Sub
        Dim sampleCount As Integer = Math.Min(validByteCount, buffer.Length) \ 4
        If sampleCount <= 0 Then Exit Sub
        Dim outClipLevel As Single = Single.MaxValue
        If gain > 0.0F Then outClipLevel = ClipLevel / gain
        Dim peak As Single = 0, rawClip As Integer = 0, outClip As Integer = 0
        For i = 0 To sampleCount * 4 - 4 Step 4
            Dim a As Single = Math.Abs(BitConverter.ToSingle(buffer, i))
            If a > peak Then peak = a
            If a >= ClipLevel Then rawClip += 1
            If a >= outClipLevel Then outClip += 1
        Next
        ' Float samples can exceed 1.0, so only the peak is clamped to full scale. The clip counts
        ' use the unclamped values.
        Commit(Math.Min(1.0F, peak), rawClip, outClip, sampleCount, gain, sampleRate, channels, nowUtc)
    End Sub

    Private Sub Commit(rawPeak As Single, rawClipped As Integer, outClipped As Integer,
                       sampleCount As Integer, gain As Single, sampleRate As Integer,
                       channels As Integer, nowUtc As Date)
        Dim frames As Integer = sampleCount \ Math.Max(1, channels)
        Dim frameSec As Double = If(sampleRate > 0, frames / sampleRate, 0.02)
        ' The smoothing weight is frame length over the horizon. Example: 960 samples, 2 channels,
        ' 48 kHz gives 0.01 s, so a = 0.01. A frame of 1 s or longer replaces the share outright.
        ' An unknown rate is treated as 20 ms.
        Dim a As Double = Math.Min(1.0, frameSec / ClipTauSec)
        _rawClipShare += (rawClipped / sampleCount - _rawClipShare) * a
        _outClipShare += (outClipped / sampleCount - _outClipShare) * a
        ' A negative gain is treated as zero, so the output peak stays within 0..1.
        Dim outPeak As Single = Math.Min(1.0F, rawPeak * Math.Max(0.0F, gain))
        ' The old hold is decayed to now before the comparison and then restamped. It can only
        ' fall back to a fresh peak, never to an older, undecayed one.
        _peakHold = Math.Max(outPeak, DecayedPeak(nowUtc))
        _peakHoldUtc = nowUtc
        ' This must run before _lastFrameUtc is overwritten, because it reads the previous frame
        ' time. It uses the same 2 s gap that makes FramesFlowing false.
        If _lastFrameUtc = Date.MinValue OrElse (nowUtc - _lastFrameUtc).TotalSeconds >= FlowGapSec Then
            _lastLoudUtc = nowUtc     ' flow (re)started: don't trip the quiet timer on stale gap
            _lastRawLoudUtc = nowUtc  ' flow (re)started: don't trip the raw quiet timer on stale gap
        End If
        _lastFrameUtc = nowUtc
        If outPeak >= QuietLevelLinear Then _lastLoudUtc = nowUtc
        ' The raw timer ignores gain, so RxHint's quiet check reflects the feed itself. TxHint
        ' uses the post-gain timer.
        If rawPeak >= QuietLevelLinear Then _lastRawLoudUtc = nowUtc
    End Sub

    Private Function DecayedPeak(nowUtc As Date) As Single
        Dim stamp As Date = _peakHoldUtc, p As Single = _peakHold
        If stamp = Date.MinValue OrElse p <= 0.0F Then Return 0.0F
        Dim elapsed As Double = Math.Max(0.0, (nowUtc - stamp).TotalSeconds)
        ' Example: 0.8 s after a full-scale frame the hold is e^-1 ≈ 0.37, about -8.7 dB.
        Return CSng(p * Math.Exp(-elapsed / PeakHoldTauSec))
    End Function

    ' -inf dB (NaN) when nothing has flowed yet; *Since are seconds since last frame / last
    ' loud audio, or double.PositiveInfinity when neither has ever happened.
    Public Function Snapshot(nowUtc As Date) As LevelSnapshot
        Dim peakLinear As Single = DecayedPeak(nowUtc)
        ' Below 0.00001 (-100 dB) the value is also NaN, so a long-decayed hold reads "-inf" too.
        Dim peakDb As Double = If(peakLinear > 0.00001F, 20.0 * Math.Log10(peakLinear), Double.NaN)
        Return New LevelSnapshot(peakDb, _rawClipShare, _outClipShare,
                                 SecondsSince(_lastFrameUtc, nowUtc),
                                 SecondsSince(_lastLoudUtc, nowUtc),
                                 SecondsSince(_lastRawLoudUtc, nowUtc))
    End Function

    Private Shared Function SecondsSince(stamp As Date, nowUtc As Date) As Double
        If stamp = Date.MinValue Then Return Double.PositiveInfinity
        ' The result is clamped at zero, so a nowUtc earlier than the stamp never yields negative
        ' seconds.
        Return Math.Max(0.0, (nowUtc - stamp).TotalSeconds)
    End Function

    ' Hint texts for the readouts:
    '   TxHint - raw clipping before the gain, clipping after the gain, or a radio feed
    '            that has stayed quiet too long.
    '   RxHint - no audio, clipping of the raw feed, or a radio feed that has stayed quiet
    '            too long.
    Public Shared Function TxHint(s As LevelSnapshot, isRadioFeed As Boolean) As String
        ' Without flowing frames there is no TX hint. Raw clipping outranks post-gain clipping,
        ' and both outrank quiet.
        If Not s.FramesFlowing Then Return ""
        If s.RawClipShare >= ClipShareThreshold Then Return "DEVICE CLIPPING"
        If s.OutClipShare >= ClipShareThreshold Then Return "VOLUME CLIPPING"
        If isRadioFeed AndAlso s.SecondsSinceLoud >= QuietAfterSec Then Return "TOO QUIET"
        Return ""
    End Function

    Public Shared Function RxHint(s As LevelSnapshot, isRadioFeed As Boolean, establishedSec As Double) As String
        If Double.IsNaN(establishedSec) OrElse establishedSec < 0 Then Return "" ' pre-connect or unknown
        If Not s.FramesFlowing Then
            ' NO AUDIO waits until the connection has been up FlowGapSec, so a stream that is
            ' still starting is not flagged.
            Return If(isRadioFeed AndAlso establishedSec >= FlowGapSec, "NO AUDIO", "")
        End If
        ' RX looks only at the raw share. The post-gain share is not consulted here.
        If s.RawClipping Then Return "FEED CLIPPING"
        If isRadioFeed AndAlso s.SecondsSinceRawLoud >= QuietAfterSec Then Return "FEED TOO QUIET"
        Return ""
    End Function

    Public Structure LevelSnapshot
        ' NaN before anything flowed -> readouts show "-inf"
        Public ReadOnly PeakDb As Double
        Public ReadOnly RawClipShare As Double
        Public ReadOnly OutClipShare As Double
        Public ReadOnly SecondsSinceFrame As Double
        Public ReadOnly SecondsSinceLoud As Double
        Public ReadOnly SecondsSinceRawLoud As Double

        Friend Sub New(peakDb As Double, rawClipShare As Double, outClipShare As Double,
                       secondsSinceFrame As Double, secondsSinceLoud As Double,
                       secondsSinceRawLoud As Double)
            Me.PeakDb = peakDb
            Me.RawClipShare = rawClipShare
            Me.OutClipShare = outClipShare
            Me.SecondsSinceFrame = secondsSinceFrame
            Me.SecondsSinceLoud = secondsSinceLoud
            Me.SecondsSinceRawLoud = secondsSinceRawLoud
        End Sub

        Public ReadOnly Property FramesFlowing As Boolean
            Get
                ' A never-seen frame gives +infinity, which is not flowing. At exactly 2 s this is
                ' already false, matching the restart test in Commit.
                Return SecondsSinceFrame < FlowGapSec
            End Get
        End Property
        ' "Clipping" means the signal after the gain crosses clip level; the raw share is
        ' visible through .RawClipShare.
        Public ReadOnly Property Clipping As Boolean
            Get
                Return OutClipShare >= ClipShareThreshold
            End Get
        End Property
        ' Raw clipping: the signal already clips before the gain is applied.
        Public ReadOnly Property RawClipping As Boolean
            Get
                Return RawClipShare >= ClipShareThreshold
            End Get
        End Property
    End Structure
End Class
End Namespace
