Namespace CW1
''' <summary>
''' Each read rotates the I/Q pair from the two cascades by the LO, low-passes both to the listen
''' bandwidth, then rotates back up at the center pitch. Filter and phase state carry across reads,
''' so one instance serves one continuous stream.
''' </summary>
Friend NotInheritable Class ContestReceiverSampleProvider
    Implements NAudio.Wave.ISampleProvider

    Private ReadOnly _source As NAudio.Wave.ISampleProvider
    Private ReadOnly _rx As ClassContestReceiver
    Private ReadOnly _rate As Integer
    Private ReadOnly _vfoAtStartHz As Long
    Private ReadOnly _stationOffsetHz As Integer
    Private ReadOnly _renderPitchHz As Double

    ' the two 4-section allpass cascades (I and Q), held as state arrays
    Private ReadOnly _iX1(3), _iX2(3), _iY1(3), _iY2(3) As Double
    Private ReadOnly _qX1(3), _qX2(3), _qY1(3), _qY2(3) As Double
    ''' <summary>
    ''' Q leaves its cascade one sample late. The two coefficient sets are used with that delay, and
    ''' ClearFilterHistory zeroes it together with the cascades.
    ''' </summary>
    Private _qDelayed As Double

    Private _loPhase As Double
    Private _upPhase As Double
    Private _lpI As RxLowPass          ' receive filter: 8th order, and it tracks
    Private _lpQ As RxLowPass          ' the bandwidth control live

    ' --- tuning glide ---
    ' A change of the VFO is spread over an exponential glide instead of
    ' jumping in one sample; a counted VFO jump snaps. The glide is advanced
    ' once per step of GlideStep samples.
    Private Const GlideStep As Integer = 64
    Private _glideTarget As Long
    Private _glideFrom As Double
    Private _glideNow As Double
    Private _glideSamples As Long
    Private _glideSeeded As Boolean
    Private _glideJumps As Integer

    ' --- meter ---
    ' Smoothed |I + jQ|^2 envelope (~5 ms one-pole); the block peak is
    ' accumulated here and drained by the reader via TakeMeterPeak().
    Private ReadOnly _meterLock As New Object
    Private _meterPeakSq As Double        ' peak of the smoothed envelope since the last poll
    Private _meterEnvSq As Double         ' smoothed |I + jQ|^2
    Private ReadOnly _meterCoef As Double ' per-sample decay coefficient

    ' --- stopband blanking ---
    ' Content that lands beyond the listen filter's stopband edge (plus a
    ' guard) is gated down and the step is skipped entirely.
    Private _stopGain As Double            ' smoothed blanking gain (0..1)
    Private _stopStep As Double            ' per-sample step while easing
    Private _stopSeeded As Boolean
    Private Const IdleGuardHz As Double = 300.0
    Private _silentSamples As Integer
    Private _idle As Boolean   ' the step is fully blanked - skip the LO rotation

    ' allpass coefficients of the I and Q cascades
    Private Shared ReadOnly CoefI As Double() = {0.161758498367701, 0.73302893234148, 0.945349700329112, 0.990599156684627}
    Private Shared ReadOnly CoefQ As Double() = {0.47940086558884, 0.87621849353931, 0.976597589508199, 0.997499255935549}

    Public Sub New(source As NAudio.Wave.ISampleProvider, receiver As ClassContestReceiver,
                   Optional vfoAtStartHz As Long = 0, Optional stationOffsetHz As Integer = 0, Optional renderPitchHz As Double = 0)
        ' a non-zero vfoAtStartHz makes the render loop follow the VFO delta
        ' from that moment; renderPitchHz > 0 also enables stopband blanking
        _source = source
        _rx = receiver
        _rate = source.WaveFormat.SampleRate
        ' At 48000 Hz the time constant is 240 samples and the coefficient is about 0.99584.
        _meterCoef = Math.Exp(-1.0 / (0.005 * _rate))   ' ~5 ms one-pole time constant
        _vfoAtStartHz = vfoAtStartHz
        _stationOffsetHz = stationOffsetHz
        _renderPitchHz = renderPitchHz
    End Sub

    ' The VFO as this render loop follows it: counted jumps snap, other
    ' changes glide
    Private Function GlidedVfoHz() As Double
        Dim jumps = _rx.VfoJumps
        Dim target = _rx.VfoHz
        If Not _glideSeeded Then
            ' The first call adopts the current VFO with no glide, so startup never sweeps.
            _glideSeeded = True : _glideJumps = jumps : _glideTarget = target
            _glideFrom = target : _glideNow = target
        ElseIf jumps <> _glideJumps Then
            ' A changed jump count snaps to the new frequency and drops any glide in progress.
            _glideJumps = jumps : _glideTarget = target
            _glideFrom = target : _glideNow = target
            _glideSamples = 0
        ElseIf target <> _glideTarget Then
            ' A retune during a glide restarts the curve from the current position, so the pitch
            ' never steps.
            _glideFrom = _glideNow : _glideTarget = target : _glideSamples = 0
        End If
        Dim delta = _glideTarget - _glideFrom
        ' With less than half a hertz left, the glide finishes at once.
        If Math.Abs(delta) < 0.5 Then
            _glideNow = _glideTarget
        Else
            ' ~60 ms e-time constant
            Dim t = CDbl(_glideSamples) / CDbl(_rate)
            ' After 60 ms about 37% of the distance remains; at 48000 Hz that is 2880 samples, or
            ' 45 calls.
            _glideNow = _glideTarget - delta * Math.Exp(-t / 0.06)
            ' The clock advances a full GlideStep per call, so this must be called once per step
            ' of samples.
            _glideSamples += GlideStep
        End If
        Return _glideNow
    End Function

    ' Reader side of the meter: the peak level since the previous poll,
    ' reset to zero
    Friend Function TakeMeterPeak() As Double
        SyncLock _meterLock
            ' The peak is kept squared and the root gives the magnitude. A second poll before
            ' another block returns 0.
            Dim peak = Math.Sqrt(_meterPeakSq)
            _meterPeakSq = 0
            Return peak
        End SyncLock
    End Function

    Public ReadOnly Property WaveFormat As NAudio.Wave.WaveFormat Implements NAudio.Wave.ISampleProvider.WaveFormat
        Get
            Return _source.WaveFormat
        End Get
    End Property

    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer _
        Implements NAudio.Wave.ISampleProvider.Read
        Dim samplesRead = _source.Read(buffer, offset, count)
        ' An empty or negative read passes through with no state touched.
        If samplesRead <= 0 Then Return samplesRead

        ' the filters track the listen bandwidth live: a change means new
        ' coefficients between blocks
        Dim bwHz = _rx.BandwidthHz
        ' Filters are built on the first non-empty read, using the bandwidth current at that
        ' moment.
        If _lpI Is Nothing Then
            _lpI = New RxLowPass(bwHz, _rate) : _lpQ = New RxLowPass(bwHz, _rate)
        ElseIf _lpI.BandwidthHz <> bwHz Then
            _lpI.SetBandwidth(bwHz) : _lpQ.SetBandwidth(bwHz)
        End If

        Dim vfoBaseHz As Double = _rx.CenterHz
        Dim ritHz = _rx.RitHz
        ' With a render pitch of 600 Hz, an offset of 100 Hz and no RIT, the tone sits at 500 Hz
        ' before VFO tracking.
        Dim audioPitchHz = If(_renderPitchHz > 0, _renderPitchHz - _stationOffsetHz, vfoBaseHz) - ritHz
        Dim omega = 2.0 * Math.PI * audioPitchHz / _rate
        Dim loOmega = 2.0 * Math.PI * vfoBaseHz / _rate

        Dim peakSq As Double = 0                 ' block max of the smoothed envelope
        ' A zero start VFO disables both the glide and stopband blanking.
        Dim vfoLive = _vfoAtStartHz <> 0         ' having a capture start means live
        Dim rp = _renderPitchHz > 0
        Dim silent = True                        ' the whole block is exact zeros

        Dim i0 As Integer
        Dim ic = offset + samplesRead - 1
        i0 = offset
        Do While i0 <= ic
            If buffer(i0) <> 0.0F Then silent = False : Exit Do
            i0 += 1
        Loop

        ' after enough consecutive silence the block is muted outright
        Dim hardMute = False
        If silent Then
            ' The limit is max(0.25 s, 40 / bandwidth) with bandwidth floored at 50 Hz, so 0.25 to
            ' 0.8 s; 500 Hz at 48000 Hz gives 12000 samples. The count is compared before this
            ' block is added, so muting starts on the first silent block after the limit.
            hardMute = _silentSamples >= CInt(_rate * Math.Max(0.25, 40.0 / Math.Max(50, bwHz)))
            ' The cap keeps the counter from overflowing Integer during long silence.
            If _silentSamples < 1073741823 Then _silentSamples += samplesRead
        Else
            _silentSamples = 0
        End If

        ' Offsets beyond this distance are dropped outright rather than only attenuated.
        Dim blankHz = 1.2 * ClassContestReceiver.StopbandEdgeHz(bwHz) + IdleGuardHz

        ' loSet is false at the start of every read and after every dark step, so the LO recursion
        ' is reseeded from the exact phase, which bounds its drift.
        Dim loP = _loPhase, upP = _upPhase, loC = 1.0, loS = 0.0, upC = 1.0, upS = 0.0, loSet = False
        ' last omega used for the LO recursion and its cos/sin
        Dim dopplerLive = Double.NaN, dcm = 1.0, dsn = 0.0
        ' cos/sin of the up-conversion step
        Dim sW = Math.Cos(loOmega), sSi = Math.Sin(loOmega)
        Dim bpI = _lpI, bpQ = _lpQ
        Dim i = offset, e = offset + samplesRead

        ' The block is walked in steps of at most GlideStep samples while the
        ' VFO is followed; the blanking decision and the LO recursion base
        ' are computed once per step
        While i < e
            Dim stepLen = e - i
            Dim rendering = Not hardMute

            If vfoLive Then
                ' Capping the step keeps the glide clock in line with the samples.
                If stepLen > GlideStep Then stepLen = GlideStep
                ' VFO delta vs the moment the capture was rendered, smoothed
                ' through the glide
                Dim vfoHz = GlidedVfoHz() - _vfoAtStartHz
                omega = 2.0 * Math.PI * (audioPitchHz + vfoHz) / _rate
                If rp Then
                    Dim offsetHz = (_stationOffsetHz + ritHz) - vfoHz
                    Dim gNow = ClassContestReceiver.StopbandShare(offsetHz, bwHz, _rate)
                    If Not _stopSeeded Then
                        _stopSeeded = True : _stopGain = gNow
                    ElseIf Math.Abs(gNow - _stopGain) < 0.000000001 Then
                        ' settled: pin the gain
                        _stopGain = gNow
                    End If
                    ' The gain moves linearly to the new target over one GlideStep of samples.
                    _stopStep = (gNow - _stopGain) / GlideStep
                    ' Going dark needs both the target and the eased gain at zero and the offset
                    ' past blankHz, so a fade always completes before the step is skipped.
                    If gNow = 0 AndAlso _stopGain = 0 AndAlso System.Math.Abs(offsetHz) > blankHz Then rendering = False
                End If
            End If

            If Not rendering Then
                ' skip the rotation and the filters entirely
                If Not _idle Then
                    ' History is cleared once on entering idle, so the filters restart from rest
                    ' instead of replaying stale state when audio resumes.
                    _idle = True : ClearFilterHistory()
                End If
                If Not silent Then
                    ' A silent block already holds zeros.
                    Array.Clear(buffer, i, stepLen)
                End If
                If rp AndAlso _stopSeeded Then _stopGain += _stopStep * stepLen
                ' the meter envelope decays while dark
                _meterEnvSq = If(_meterEnvSq > 1e-30, _meterEnvSq * Math.Pow(_meterCoef, stepLen), 0)
                loSet = False
            Else
                _idle = False
                If Not loSet Then
                    loC = Math.Cos(loP) : loS = Math.Sin(loP)
                    upC = Math.Cos(upP) : upS = Math.Sin(upP)
                    loSet = True
                End If
                ' cos and sin are recomputed only when omega changes between steps.
                If omega <> dopplerLive Then dopplerLive = omega : dcm = Math.Cos(omega) : dsn = Math.Sin(omega)

                Dim gating As Boolean = rp AndAlso _stopSeeded
                For k = i To i + stepLen - 1
                    Dim v As Double = buffer(k)
                    ' I cascade
                    Dim yi = v
                    Dim w = 0
                    Dim yiZ As Double
                    Do
                        yiZ = CoefI(w) * (yi + Me._iY2(w)) - Me._iX2(w)
                        Me._iX2(w) = Me._iX1(w) : Me._iX1(w) = yi
                        Me._iY2(w) = Me._iY1(w) : Me._iY1(w) = yiZ
                        yi = yiZ
                        w += 1
                    Loop Until w > 3

                    ' Q cascade
                    Dim yq = v
                    Dim s = 0
                    Dim yqZ As Double
                    Do
                        yqZ = CoefQ(s) * (yq + Me._qY2(s)) - Me._qX2(s)
                        Me._qX2(s) = Me._qX1(s) : Me._qX1(s) = yq
                        Me._qY2(s) = Me._qY1(s) : Me._qY1(s) = yqZ
                        yq = yqZ
                        s += 1
                    Loop Until s > 3
                    ' one-sample delay on the Q path
                    Dim leaderQ = Me._qDelayed
                    Me._qDelayed = yq
                    yq = leaderQ

                    ' This multiplies yi + jyq by e^(-j·phase), moving the tuned tone toward zero
                    ' frequency where the low-pass selects it.
                    Dim ei = yi * loC + yq * loS          ' rotate to the LO
                    Dim eq = yq * loC - yi * loS
                    Dim loCs = loC * dcm - loS * dsn      ' LO recursion
                    loS = loS * dcm + loC * dsn : loC = loCs
                    ei = bpI.Process(ei) : eq = bpQ.Process(eq)   ' receive filter

                    ' ease the blanking gain one sample at a time
                    If gating Then _stopGain += _stopStep : ei *= _stopGain : eq *= _stopGain
                    ' the meter tracks one-pole-smoothed |I + jQ|^2
                    Dim env = ei * ei + eq * eq
                    _meterEnvSq = _meterCoef * _meterEnvSq + (1.0 - _meterCoef) * env
                    If _meterEnvSq > peakSq Then peakSq = _meterEnvSq
                    ' up-convert back to audio
                    buffer(k) = CSng(ei * upC - eq * upS)

                    ' Up-conversion advances at the center pitch, so the selected tone comes out
                    ' at vfoBaseHz.
                    Dim scNext = upC * sW - upS * sSi
                    upS = upS * sW + upC * sSi : upC = scNext
                Next
            End If
            ' Phases advance even over dark steps, so rendering resumes in phase.
            loP += omega * stepLen : upP += loOmega * stepLen : i += stepLen
        End While
        ' Wrapping to [0, 2π) keeps the accumulated phase from losing precision over long runs.
        _loPhase = loP - (2.0 * Math.PI) * Math.Floor(loP / (2.0 * Math.PI))
        _upPhase = upP - (2.0 * Math.PI) * Math.Floor(upP / (2.0 * Math.PI))
        ' publish this block's peak level to the meter reader
        SyncLock _meterLock
            ' Taking the max lets several blocks accumulate between polls.
            If peakSq > _meterPeakSq Then _meterPeakSq = peakSq
        End SyncLock
        Return samplesRead
    End Function

    ''' <summary>
    ''' Zeroes every filter state, including the Q delay, so the next rendered sample starts from
    ''' rest.
    ''' </summary>
    Private Sub ClearFilterHistory()
        Array.Clear(_iX1, 0, 4)
        Array.Clear(_iX2, 0, 4)
        Array.Clear(_iY1, 0, 4)
        Array.Clear(_iY2, 0, 4)
        Array.Clear(_qX1, 0, 4)
        Array.Clear(_qX2, 0, 4)
        Array.Clear(_qY1, 0, 4)
        Array.Clear(_qY2, 0, 4)
        _qDelayed = 0
        _lpI?.Reset() : _lpQ?.Reset()
    End Sub
End Class
End Namespace
