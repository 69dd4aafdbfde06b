' Runs the contest arena's band and transmitter plumbing: the constructor hooks router and
' band-audio events, and the operator's own transmit state is merged from two sources and applied
' only when it changes. Score, rate and serial readouts fall back to zero or empty values until a
' scorer exists. ChangeBand, TuneFromRig and the VFO setters move the receiver between band
' segments, while a receiver-hold flag keeps audio updates off during a band change.
' WatchKeptClearFrequency and ClaimRunFrequency decide which frequency the simulated band keeps
' clear for the operator's CQ.
Imports System.Threading

Namespace CW1
Partial Public Class ClassContestArenaEngine
    Implements IQsoTrainingEngine

    ''' <summary>
    ''' Router and band-audio events can arrive on other threads, so handlers that raise UI-facing
    ''' events go through Post. The own-transmit change is applied directly on the raising thread,
    ''' before the router state is posted.
    ''' </summary>
    Friend Sub New(router As ClassQsoAudioRouter)
        _router = router
        AddHandler _router.DiagnosticMessage, Sub(message) PostNote(message)
        AddHandler _router.TransmissionStateChanged,
            Sub(isOwn, active)
                If isOwn Then OwnTxSourceChanged()
                Post(Sub() OnRouterTransmissionStateChanged(isOwn, active))
            End Sub
        AddHandler _bandAudio.VoiceEnteredPassband, AddressOf BandAudio_VoiceEnteredPassband
        AddHandler _bandAudio.Diagnostic, AddressOf LogDiagnostic
        AddHandler _bandAudio.SoundingCountChanged,
            Sub(count)
                ' The sounding count is reduced to 0 or 1, and Interlocked.Exchange returns the
                ' previous value, so BandSoundingChanged fires only when the band goes from silent
                ' to sounding or back; counts of 3 and then 5 both map to 1 and raise nothing the
                ' second time.
                Dim shown = If(count > 0, 1, 0)
                If Interlocked.Exchange(_bandSoundingShown, shown) <> shown _
                   Then Post(Sub() RaiseEvent BandSoundingChanged())
            End Sub
    End Sub

    Private ReadOnly Property OwnTransmitterHeld As Boolean
        Get
            ' The transmitter counts as held while either the router's own transmission or the
            ' user's keying is active.
            Return _router.IsOwnTransmitting OrElse _userKeyingActive
        End Get
    End Property

    ''' <summary>
    ''' The combined state is read outside the lock and compared with the last applied state inside
    ''' it, so repeated notifications with the same value do nothing. OnOwnTxStateChanged runs after
    ''' the lock is released.
    ''' </summary>
    Private Sub OwnTxSourceChanged()
        Dim nowTransmitting = OwnTransmitterHeld
        SyncLock _ownTxStateLock
            If nowTransmitting = _ownTxApplied Then Return
            _ownTxApplied = nowTransmitting
        End SyncLock
        OnOwnTxStateChanged(nowTransmitting)
    End Sub

    ''' <summary>
    ''' With the applied flag cleared, the next notification that reports transmitting goes through
    ''' again.
    ''' </summary>
    Private Sub ResetOwnTxState()
        SyncLock _ownTxStateLock
            _ownTxApplied = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each side effect has its own Try, so a failed receiver mute still lets the caller pool hear
    ''' about the change; failures are only logged.
    ''' </summary>
    Private Sub OnOwnTxStateChanged(transmitting As Boolean)
        _bluetoothTx = transmitting
        UpdateBluetoothVolume()
        Try
            _bandAudio.SetReceiverMuted(transmitting)
        Catch ex As Exception
            LogDiagnostic("Receiver mute failed: " & ex.Message)
        End Try
        Try
            _pool?.OnUserTxStateChanged(transmitting)
            ' QSO-style sessions also get QsoOwnTxStarted, but only when transmitting starts, not
            ' when it stops.
            If transmitting AndAlso IsQsoStyleSession Then QsoOwnTxStarted()
        Catch ex As Exception
            LogDiagnostic("TX state propagation failed: " & ex.Message)
        End Try
    End Sub

    Public ReadOnly Property QsoCount As Integer Implements IQsoTrainingEngine.QsoCount
        Get
            Return _sessionLog.Count
        End Get
    End Property

    Public ReadOnly Property CleanQsoCount As Integer
        Get
            Return _cleanQsos
        End Get
    End Property

    Public ReadOnly Property CorrectQsoCount As Integer
        Get
            Return If(_scorer Is Nothing, 0, _scorer.VerifiedQsoCount)
        End Get
    End Property

    Public ReadOnly Property NextSerial As Integer
        Get
            Return _serial
        End Get
    End Property

    Public ReadOnly Property SendsSerial As Boolean
        Get
            Dim contest = _cfg?.Contest
            ' The RDXC and DOK flags are passed as true only when that contest is active, so the
            ' user's nationality matters only there.
            Return contest IsNot Nothing AndAlso contest.SentExchangeHasSerial(IsRdxc AndAlso _rdxcUserIsRussian, IsDokContest AndAlso _dokUserIsGerman)
        End Get
    End Property

    Private ReadOnly Property SerialInPlay As Integer
        Get
            ' While a logged QSO's serial is still being sent, that serial is the one in play
            ' rather than the next one.
            Return If(_loggedQsoSerialOnAir > 0, _loggedQsoSerialOnAir, _serial)
        End Get
    End Property

    Public ReadOnly Property Score As Integer
        Get
            Return If(_scorer Is Nothing, 0, _scorer.Score)
        End Get
    End Property

    Public ReadOnly Property VerifiedScore As Integer
        Get
            Return If(_scorer Is Nothing, 0, _scorer.VerifiedScore)
        End Get
    End Property

    Public ReadOnly Property Multipliers As Integer
        Get
            Return If(_scorer Is Nothing, 0, _scorer.Multipliers)
        End Get
    End Property

    Public ReadOnly Property RatePerHour As Integer Implements IQsoTrainingEngine.RatePerHour
        Get
            Return RateStatistics.FiveMinuteRate
        End Get
    End Property

    Public ReadOnly Property RateStatistics As ClassContestRateStatistics
        Get
            ' While running, rates are computed as of now; after a session they are frozen at its
            ' end time, so the readout stops decaying.
            Dim asOfUtc As DateTime = If(IsRunning, DateTime.UtcNow, _lastSessionEndUtc)
            ' Without a scorer, empty statistics are returned whose start and end are the same
            ' instant.
            Return If(_scorer Is Nothing, New ClassContestRateStatistics(asOfUtc, asOfUtc, New DateTime() {}, New DateTime() {}), _scorer.GetRateStatistics(asOfUtc))
        End Get
    End Property

    Public Property RitHz As Integer
        Get
            Return _bandAudio.RitHz
        End Get
        Set(value As Integer)
            ' RIT is clamped to -500 Hz below and RigTuningMaxHz above.
            _bandAudio.RitHz = Math.Max(-500, Math.Min(RigTuningMaxHz, value))
        End Set
    End Property

    Public Property RxBandwidthHz As Integer
        Get
            Return _bandAudio.RxBandwidthHz
        End Get
        Set(value As Integer)
            ' Bandwidth is clamped to 100..1000 Hz, so a request of 1500 becomes 1000.
            _bandAudio.RxBandwidthHz = Math.Max(100, Math.Min(1000, value))
        End Set
    End Property

    Public Property NextBand As ClassArenaBandPlan.BandEntry
        Get
            Return _nextBand
        End Get
        Set(value As ClassArenaBandPlan.BandEntry)
            ' Nothing means the 20 m entry. Setting the same entry is ignored, and a pending VFO
            ' frequency outside the new band moves to its run start.
            Dim entry = If(value, ClassArenaBandPlan.Band20)
            If ReferenceEquals(entry, _nextBand) Then Return
            _nextBand = entry
            If Not entry.Contains(_nextVfoHz) Then _nextVfoHz = entry.RunStartHz
        End Set
    End Property

    Public Event BandChanged()

    ''' <summary>
    ''' QSO-style sessions may use every band, contests only their own bands, and a missing config
    ''' allows none.
    ''' </summary>
    Friend Shared Function AllowedBands(cfg As ContestArenaSessionConfig) As Integer()
        If cfg Is Nothing Then Return Array.Empty(Of Integer)()
        If cfg.IsQsoStyle Then Return ClassArenaBandPlan.AllMeters
        Return If(cfg.Contest?.Bands, Array.Empty(Of Integer)())
    End Function

    ''' <summary>
    ''' Returns False without side effects when not running, when bands are disabled, or when the
    ''' band is unknown, already current or not allowed. Otherwise it saves the old frequency, tears
    ''' down the old band, then builds and starts the new one.
    ''' </summary>
    Public Function ChangeBand(meters As Integer, Optional hz As Long = 0) As Boolean Implements IQsoTrainingEngine.ChangeBand
        Dim cfg = _cfg
        Dim band = _band
        Dim vfo = _vfo
        If Not _IsRunning OrElse cfg Is Nothing OrElse band Is Nothing OrElse vfo Is Nothing OrElse Not cfg.BandsEnabled Then Return False
        Dim newBand = ClassArenaBandPlan.ByMeters(meters)
        If newBand Is Nothing OrElse ReferenceEquals(newBand, band.Segment) OrElse Not AllowedBands(cfg).Contains(meters) Then Return False
        Dim splitDxSide = cfg.Contest IsNot Nothing AndAlso cfg.Contest.SplitDxSide
        Dim previousBand = band.Segment
        SyncLock _bandStack
            ' Split DX-side contests save the TX frequency, others the RX frequency, keyed by
            ' meters so a later return to this band resumes there.
            _bandStack(previousBand.Meters) = If(splitDxSide, vfo.TxHz, vfo.RxHz)
        End SyncLock
        ' Cancelling first stops the old band's station tasks before their stations are cleared
        ' and reassigned.
        _bandCts?.Cancel()
        Dim active = _pool?.ActiveCaller
        If active IsNot Nothing AndAlso active.BandStation IsNot Nothing Then
            ' An active caller that came from a band station is left on the old band, through the
            ' QSO partner path or the pool.
            If IsQsoStyleSession Then LeavePartnerBehind(active) Else _pool.LeaveBandCallerBehind(active)
        End If
        Dim bedGainDb As Single? = Nothing
        Dim qrnScale As Single? = Nothing
        Dim qrmLevel As Single? = Nothing
        Dim conditions = _conditions
        ' Band conditions supply the new band's bed gain, QRM level, noise and QRN scale. Without
        ' conditions, all three stay Nothing and are passed on that way.
        If conditions IsNot Nothing Then
            Dim bandStats = conditions.BandStats(newBand)
            bedGainDb = ClassArenaPropagation.BedGainFor(bandStats.Item4)
            qrmLevel = ClassArenaPropagation.QrmLevelFor(bandStats.Item1)
            If _band IsNot Nothing Then _band.NoiseSUnits = bandStats.Item4
            qrnScale = CSng(ClassArenaPropagation.QrnScale(newBand, conditions.Clock.UtcNow, conditions.UserLat, conditions.UserLon))
        End If
        ' Each band change gets a new generation number, which is handed to the release callback.
        ' While _receiverHeld is set, Vfo_Changed and Band_StationLeft skip their audio updates.
        Dim gen = Interlocked.Increment(_receiverHoldGen)
        Volatile.Write(_receiverHeld, True)
        _bandAudio.BeginBandChange(bedGainDb, qrnScale, Sub() ReleaseReceiverHold(gen), qrmLevel)
        _pool?.ClearForBandChange()
        _set?.ReleaseRoles(previousBand.Meters, {ArenaSetRole.Caller, ArenaSetRole.Ghost, ArenaSetRole.Bystander})
        _pool?.ResetForBandChange(SplitPileSizeFor(cfg.Activity, newBand))
        band.ChangeSegment(newBand)
        Dim carried As Long = 0
        SyncLock _bandStack
            If _bandStack.ContainsKey(meters) Then carried = _bandStack(meters)
        End SyncLock
        ' Start frequency priority is an explicit hz inside the new band, then the band-stack
        ' memory, then the split TX or run start. A 20 m hz requested for 40 m is not contained,
        ' so it falls through.
        Dim startHz As Long = If(hz > 0 AndAlso newBand.Contains(hz), hz, If(carried > 0, carried, If(splitDxSide, newBand.SplitTxHz, newBand.RunStartHz)))
        vfo.ChangeBand(newBand, startHz)
        vfo.MarkCq()
        ' NextBand is kept in step so the next run starts on this band too.
        NextBand = newBand
        cfg.BandMeters = meters
        _rigDialBandMeters = meters
        SwapClusterFor(band)
        LogLine("··", $"SET BAND {newBand.Label} {ClassArenaVfo.Format(vfo.RxHz)}")
        ' Split DX-side contests skip keep-clear and repopulation, but StartBandLives still
        ' restarts tasks for the stations the band already holds.
        If Not splitDxSide Then
            band.KeepClearHz = vfo.TxHz
            Volatile.Write(_keptClearReleasedHz, 0L)
            _awayFromKeptClearSinceUtc = Date.MinValue
            PopulateBand(cfg)
        End If
        StartBandLives(cfg)
        Post(Sub() RaiseEvent BandChanged())
        Return True
    End Function

    Private Sub Band_StationLeft(station As ClassArenaBandStation)
        ' While the receiver is held for a band change, voices are not released one by one.
        If station Is Nothing OrElse Volatile.Read(_receiverHeld) Then Return
        _bandAudio.ReleaseVoice(station)
    End Sub

    ''' <summary>
    ''' Each band gets its own token source linked to the session, so a band change cancels only
    ''' station tasks, while ending the session cancels them all.
    ''' </summary>
    Private Sub StartBandLives(cfg As ContestArenaSessionConfig)
        Dim band = _band
        If band Is Nothing Then Return
        _bandCts?.Dispose()
        _bandCts = CancellationTokenSource.CreateLinkedTokenSource(_sessionCts.Token)
        Dim ctx = BuildBandContext(cfg)
        Dim token = _bandCts.Token
        For Each station In band.Stations
            Task.Run(Function() BandStationLifeAsync(station, ctx), token)
        Next
    End Sub

    Private Sub SwapClusterFor(band As ClassArenaBand)
        ' The handler is detached before a new spot list is made, and the new handler captures
        ' that list, so the old list stops receiving reports.
        If _spotsHandler IsNot Nothing Then RemoveHandler band.StationTransmitting, _spotsHandler
        Dim spots As New ClassArenaDxSpots()
        _spots = spots
        _spotsHandler = Sub(station, callSign, keyed) spots.NoteHeard(callSign, band.RxHzOf(station), keyed)
        AddHandler band.StationTransmitting, _spotsHandler
        RefreshOtherBandSpots()
    End Sub

    Public ReadOnly Property BandsActive As Boolean
        Get
            Dim cfg = _cfg
            Return _IsRunning AndAlso cfg IsNot Nothing AndAlso cfg.BandsEnabled AndAlso _band IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property Conditions As ClassArenaBandConditions
        Get
            Return If(_IsRunning, _conditions, Nothing)
        End Get
    End Property

    Public ReadOnly Property CurrentBandPlan As ClassArenaBandPlan.BandEntry
        Get
            ' Between runs the readout is on the next run's band.
            Dim vfo = _vfo
            Return If(vfo IsNot Nothing AndAlso _IsRunning, vfo.Segment, _nextBand)
        End Get
    End Property

    Public ReadOnly Property Band As ClassArenaBand
        Get
            Return _band
        End Get
    End Property

    Public ReadOnly Property Vfo As ClassArenaVfo
        Get
            Return _vfo
        End Get
    End Property

    Public ReadOnly Property BandActive As Boolean Implements IQsoTrainingEngine.BandActive
        Get
            Return _IsRunning AndAlso _band IsNot Nothing AndAlso _vfo IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property OperatorKeyDown As Boolean Implements IQsoTrainingEngine.OperatorKeyDown
        Get
            If Not _IsRunning Then Return False
            ' The router's own sidetone key is checked before the paddle's display state.
            If _router IsNot Nothing AndAlso _router.OwnSidetoneKeyDown Then Return True
            Dim paddle = _paddle
            Return paddle IsNot Nothing AndAlso paddle.KeyDownForDisplay
        End Get
    End Property

    Public Function TakeOperatorKeyedForMeter() As Boolean Implements IQsoTrainingEngine.TakeOperatorKeyedForMeter
        ' Both Take calls run before the running check, so each source's flag is consumed on every
        ' poll even when the result is False.
        Dim ownKeyed = _router IsNot Nothing AndAlso _router.TakeOwnSidetoneKeyed()
        Dim paddle = _paddle
        Dim sourceKeyed = paddle IsNot Nothing AndAlso paddle.TakeKeyedForDisplay()
        Return _IsRunning AndAlso (ownKeyed OrElse sourceKeyed)
    End Function

    Public Property VfoHz As Long Implements IQsoTrainingEngine.VfoHz
        Get
            ' Between runs, or with no VFO, the pending frequency is reported instead of the live
            ' one.
            Return If(_vfo Is Nothing OrElse Not _IsRunning, _nextVfoHz, _vfo.RxHz)
        End Get
        Set(value As Long)
            Dim segment = CurrentBandPlan
            ' The frequency is clamped into the current segment. Between runs it is
            ' stored as the pending frequency.
            Dim clampedHz As Long = Math.Max(segment.StartHz, Math.Min(segment.EndHz, value))
            If _vfo IsNot Nothing AndAlso _IsRunning Then _vfo.SetRx(clampedHz) Else _nextVfoHz = clampedHz
        End Set
    End Property

    Public Property VfoStepHz As Integer
        Get
            Return If(_vfo Is Nothing, _vfoStepHz, _vfo.StepHz)
        End Get
        Set(value As Integer)
            ' Only values listed in StepsHz are accepted; any other value becomes 50 Hz.
            _vfoStepHz = If(Array.IndexOf(ClassArenaVfo.StepsHz, value) >= 0, value, 50)
            If _vfo IsNot Nothing Then _vfo.StepHz = _vfoStepHz
        End Set
    End Property

    Friend ReadOnly Property Pool As ClassContestCallerPool
        Get
            Return If(_IsRunning, _pool, Nothing)
        End Get
    End Property

    Friend ReadOnly Property HeadlessBandOutput As NAudio.Wave.ISampleProvider
        Get
            Return _bandAudio.HeadlessOutput
        End Get
    End Property

    Friend Function MixLevelDiagnostics() As String
        Return _bandAudio.MixLevelDiagnostics()
    End Function

    Friend Sub SetBandVoicesMuted(muted As Boolean)
        _bandAudio.SetVoicesMuted(muted)
    End Sub

    Public ReadOnly Property ApplyingRigTune As Boolean
        Get
            Return _applyingRigTune
        End Get
    End Property

    Friend ReadOnly Property ActiveContestDefinition As ClassContestDefinition
        Get
            Dim cfg = _cfg
            Return If(_IsRunning AndAlso cfg IsNot Nothing, cfg.Contest, Nothing)
        End Get
    End Property

    Public ReadOnly Property RigOutsideSegment As Boolean
        Get
            Return _rigOutsideSegment
        End Get
    End Property

    ''' <summary>
    ''' Follows the rig dial. A band change is tried only when the dial's band differs from the last
    ''' dial band seen, so a refused band is not retried on every tune within it. _applyingRigTune
    ''' stays set for the whole call.
    ''' </summary>
    Public Function TuneFromRig(rxHz As Long, Optional txHz As Long = 0) As RigTuneResult
        Dim result As New RigTuneResult()
        If Not _IsRunning Then Return result
        result.Running = True
        _applyingRigTune = True
        Try
            Dim dialBand = ClassArenaBandPlan.DialBand(rxHz)
            If dialBand IsNot Nothing AndAlso dialBand.Meters <> _rigDialBandMeters Then
                _rigDialBandMeters = dialBand.Meters
                If Not ReferenceEquals(dialBand, CurrentBandPlan) Then
                    If ChangeBand(dialBand.Meters, rxHz) Then
                        result.BandChangedTo = dialBand
                    Else
                        result.RefusedBand = dialBand
                    End If
                End If
            End If
            Dim vfo = _vfo
            Dim cfg = _cfg
            ' A TX frequency that differs from RX turns on split only in split DX-side contests.
            If txHz > 0 AndAlso txHz <> rxHz AndAlso vfo IsNot Nothing Then
                If cfg?.Contest IsNot Nothing AndAlso cfg.Contest.SplitDxSide Then
                    vfo.Split = True
                    vfo.SetTx(txHz)
                End If
            End If
            Dim outside = Not CurrentBandPlan.Contains(rxHz)
            ' A move of 500 Hz or less counts as tuning, and Vfo_Changed passes that to the band
            ' audio. The flag is reset in Finally even if the setter throws.
            _vfoChangeIsTuning = Math.Abs(rxHz - VfoHz) <= 500
            Try
                VfoHz = rxHz
            Finally
                _vfoChangeIsTuning = False
            End Try
            ' Band voices are muted or unmuted only on the transition across the segment edge.
            If outside <> _rigOutsideSegment Then
                _rigOutsideSegment = outside
                SetBandVoicesMuted(outside)
            End If
            result.OutsideSegment = outside
        Finally
            _applyingRigTune = False
        End Try
        Return result
    End Function

    Friend ReadOnly Property Spots As ClassArenaDxSpots
        Get
            Return If(_IsRunning, _spots, Nothing)
        End Get
    End Property

    Friend ReadOnly Property NoiseFloorOn As Boolean Implements IQsoTrainingEngine.NoiseFloorOn
        Get
            Return _IsRunning AndAlso _cfg IsNot Nothing AndAlso _cfg.NoiseEnabled
        End Get
    End Property

    Public Function TakeSignalMeterAmplitude() As Single Implements IQsoTrainingEngine.TakeSignalMeterAmplitude
        Return If(_IsRunning, _bandAudio.TakeMeterAmplitude(), 0.0F)
    End Function

    Public Sub TuneVfo(clicks As Integer)
        If clicks = 0 Then Return
        ' Three clicks at a 50 Hz step move by 150 Hz before the setter clamps into the segment.
        _vfoChangeIsTuning = True
        Try
            VfoHz = VfoHz + CLng(clicks) * VfoStepHz
        Finally
            _vfoChangeIsTuning = False
        End Try
    End Sub

    Public Sub CycleVfoStep()
        Dim idx = Array.IndexOf(ClassArenaVfo.StepsHz, VfoStepHz)
        ' Wraps to the first step after the last; an unlisted step gives index -1, which also
        ' lands on the first.
        VfoStepHz = ClassArenaVfo.StepsHz((idx + 1) Mod ClassArenaVfo.StepsHz.Length)
    End Sub

    Public Function LoggedFrequencyHz(entry As QsoLogEntry) As Long
        ' Returns 0 for a null entry or one with no recorded frequency.
        SyncLock _logFrequencies
            Dim hz As Long
            If entry IsNot Nothing AndAlso _logFrequencies.TryGetValue(entry, hz) Then Return hz
        End SyncLock
        Return 0
    End Function

    Private Sub Vfo_Changed()
        Dim vfo = _vfo
        If vfo Is Nothing Then Return
        ' Band audio follows the VFO only when the receiver is not held for a band change.
        If Not Volatile.Read(_receiverHeld) Then _bandAudio.SetVfo(vfo.RxHz, _vfoChangeIsTuning)
        ' The CQ marker becomes the kept-clear frequency unless it is the one the watch released,
        ' so a released marker is not reinstated.
        If _band IsNot Nothing AndAlso vfo.CqMarkerHz > 0 AndAlso vfo.CqMarkerHz <> Volatile.Read(_keptClearReleasedHz) Then _band.KeepClearHz = vfo.CqMarkerHz
        Dim runMode = (vfo.Mode = ArenaOperatingMode.Run)
        ' The mode line and the event are raised only on an actual change between Run and S&P.
        If runMode <> _lastRunModeSeen Then
            _lastRunModeSeen = runMode
            LogLine("··", $"MODE {If(runMode, "RUN", "S&P")} AT {ClassArenaVfo.Format(vfo.TxHz)}")
            Post(Sub() RaiseEvent OperatingModeChanged())
        End If
    End Sub

    ''' <summary>
    ''' Once the TX moves more than 2 kHz from the marker, the first call only starts the timer.
    ''' After KeptClearReleaseSeconds away, the marker is dropped; with a marker of 7025000 and TX
    ''' at 7028000, the 3000 Hz gap counts as away.
    ''' </summary>
    Friend Sub WatchKeptClearFrequency(nowUtc As Date)
        Dim band = _band
        Dim vfo = _vfo
        If band Is Nothing OrElse vfo Is Nothing Then Return
        Dim marker = band.KeepClearHz
        If marker <= 0 OrElse Math.Abs(vfo.TxHz - marker) <= 2000 Then
            _awayFromKeptClearSinceUtc = Date.MinValue
            Return
        End If
        If _awayFromKeptClearSinceUtc = Date.MinValue Then
            _awayFromKeptClearSinceUtc = nowUtc
            Return
        End If
        If (nowUtc - _awayFromKeptClearSinceUtc).TotalSeconds < KeptClearReleaseSeconds Then Return
        band.KeepClearHz = 0L
        ' Remembering the released marker keeps Vfo_Changed from restoring it.
        Volatile.Write(_keptClearReleasedHz, marker)
        _awayFromKeptClearSinceUtc = Date.MinValue
        _spots?.ClearOwn()
        LogLine("··", $"{ClassArenaVfo.Format(marker)} NO LONGER KEPT CLEAR — YOU WERE MORE THAN 2 KHZ AWAY FOR {KeptClearReleaseSeconds:0} S")
    End Sub

    ''' <summary>
    ''' While the rig is outside the segment, this logs that the CQ or over goes unheard and returns
    ''' True.
    ''' </summary>
    Private Function OverOutsideTheBand(action As QsoUserActionKind) As Boolean
        If Not _rigOutsideSegment Then Return False
        LogLine("··", $"{If(action = QsoUserActionKind.Cq, "CQ", "OVER")} OUTSIDE THE BAND'S CW SEGMENT — NOBODY HEARS IT, NO SPOT")
        Return True
    End Function

    ''' <summary>
    ''' Clearing the released-marker memory lets the current CQ marker be kept clear again, and the
    ''' CQ is then spotted.
    ''' </summary>
    Private Sub ClaimRunFrequency()
        Dim vfo = _vfo
        Dim band = _band
        Volatile.Write(_keptClearReleasedHz, 0L)
        _awayFromKeptClearSinceUtc = Date.MinValue
        If vfo IsNot Nothing AndAlso band IsNot Nothing AndAlso vfo.CqMarkerHz > 0 Then band.KeepClearHz = vfo.CqMarkerHz
        SpotOwnCq()
    End Sub

    Private Sub SpotOwnCq()
        Dim vfo = _vfo
        Dim spots = _spots
        Dim cfg = _cfg
        If vfo Is Nothing OrElse spots Is Nothing OrElse cfg Is Nothing OrElse vfo.CqMarkerHz <= 0 Then Return
        ' The spot line is logged only when SetOwn reports True.
        If spots.SetOwn(cfg.MyCall, vfo.CqMarkerHz, Date.UtcNow, cfg.Wpm, OwnSpotSnrDb) _
           Then LogLine("··", $"SPOT {cfg.MyCall.ToUpperInvariant()} {ClassArenaVfo.Format(vfo.CqMarkerHz)} — YOUR CQ IS ON THE CLUSTER")
    End Sub

    Public Event OperatingModeChanged()

    ''' <summary>
    ''' The VFO's mode wins. Without a VFO, QSO-style sessions use their own mode, and anything else
    ''' counts as Run.
    ''' </summary>
    Public ReadOnly Property EffectiveRunMode As Boolean Implements IQsoTrainingEngine.EffectiveRunMode
        Get
            Dim vfo = _vfo
            If vfo IsNot Nothing Then Return vfo.Mode = ArenaOperatingMode.Run
            If IsQsoStyleSession Then Return QsoEffectiveRunMode
            Return True
        End Get
    End Property

    Public Sub ToggleOperatingMode() Implements IQsoTrainingEngine.ToggleOperatingMode
        _vfo?.ToggleMode()
    End Sub

    Public ReadOnly Property SecondF1SwitchesToRun As Boolean Implements IQsoTrainingEngine.SecondF1SwitchesToRun
        Get
            ' True only in S&P with a VFO and when the last own action was QRL.
            Return _vfo IsNot Nothing AndAlso Not EffectiveRunMode AndAlso _lastOwnAction = QsoUserActionKind.Qrl
        End Get
    End Property

    Public Sub SwitchToRunForCq() Implements IQsoTrainingEngine.SwitchToRunForCq
        _vfo?.SetMode(ArenaOperatingMode.Run)
    End Sub

    ''' <summary>
    ''' The offset span in whole kHz, rounded down, times activity clamped to 1..9. For example, a
    ''' 3500 Hz span with activity 12 gives 3 × 9 = 27.
    ''' </summary>
    Friend Shared Function SplitPileSizeFor(activity As Integer, Optional segment As ClassArenaBandPlan.BandEntry = Nothing) As Integer
        Dim entry = If(segment, ClassArenaBandPlan.Band20)
        Return ((entry.SplitMaxOffsetHz - entry.SplitMinOffsetHz) \ 1000) * Math.Max(1, Math.Min(9, activity))
    End Function

    Friend Shared Function BandStationCount(cfg As ContestArenaSessionConfig, segment As ClassArenaBandPlan.BandEntry) As Integer
        ' With bands disabled, the count comes from the table level instead of the segment and
        ' crowd.
        If Not cfg.BandsEnabled Then Return ClassArenaBand.StationCountFor(BandTableLevel(cfg))
        Dim contestStyle = cfg.Contest IsNot Nothing AndAlso Not cfg.Contest.IsPileUp
        Return segment.StationCountFor(cfg.Crowd, contestStyle)
    End Function

    Private Sub PopulateBand(cfg As ContestArenaSessionConfig)
        Dim sw = Stopwatch.StartNew()
        Dim segment = _band.Segment
        Dim count = BandStationCount(cfg, segment)
        ' Band conditions scale the count by a fill factor, and CInt rounds the result.
        If _conditions IsNot Nothing Then count = CInt(count * ClassArenaBandConditions.FillFor(_conditions.BandStats(segment).Item2))
        ' Runners from the station set are counted first, and the loop adds only the remainder.
        ' When the set supplies more than the count, nothing is added and the total reports the
        ' set's number.
        Dim fromSet = MaterializeSetRunners(cfg).Count
        For i = fromSet + 1 To count
            _band.Add(CreateBandStation(cfg))
        Next
        Dim total = Math.Max(count, fromSet)
        Dim setNote = If(_set IsNot Nothing, $", {fromSet} BACK FROM THE STATION SET", "")
        LogSetup($"BAND {segment.Label} {ClassArenaVfo.Format(segment.StartHz)}-{ClassArenaVfo.Format(segment.EndHz)} — {total} STATIONS (CROWD {cfg.Crowd})" &
                 $"{setNote}, VFO {ClassArenaVfo.Format(_vfo.RxHz)}, STEP {_vfo.StepHz} HZ, CLEAR ±700 HZ AROUND THE VFO — BUILT IN {sw.ElapsedMilliseconds} MS")
    End Sub

    Private Function CreateBandStation(cfg As ContestArenaSessionConfig) As ClassArenaBandStation
        ' Each new station is leased for the current segment with the set's caller factory.
        Return CreateBandStationFor(cfg, DrawRunnerLease(cfg, _band.Segment, SetCallerFactory(), Nothing, 12))
    End Function

End Class

End Namespace
