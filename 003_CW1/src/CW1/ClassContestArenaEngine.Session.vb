Imports System.Threading

Namespace CW1
''' <summary>The engine's session: start, personas, the band's lives, and the smaller helpers the
''' own-TX pump, the caller pool and the band call.</summary>
Partial Public Class ClassContestArenaEngine

    ' The paddle's key trace for the TX meter (fed by the Box's key periods).
    Private _paddle As ClassOperatorKeyTrace
    ' When the logger last keyed through the Box (the paddle's echo is ignored then).
    Private _externalKeyingEndedUtc As DateTime = DateTime.MinValue
    Private _externalKeying As Boolean
    ' The auto-log call the paddle overs build up (call, last action).
    Private _autoCall As String = ""
    Private _autoCallAction As String = ""

    ''' <summary>An engine with its own audio router (PC sidetone, PC speaker).</summary>
    Public Sub New()
        Me.New(New ClassQsoAudioRouter())
    End Sub

    Public Event LogFilled As EventHandler

    ''' <summary>A QSO-style entry went into the log: it also reaches the window as the logged QSO.</summary>
    Private Sub OnLogFilled(e As EventArgs)
        RaiseEvent LogFilled(Me, e)
        Dim entry = LoggedQsos.LastOrDefault()
        If entry IsNot Nothing Then RaiseEvent QsoLogged(entry)
    End Sub

#Region "Session start"

    ''' <summary>Starts a session: the scorer, the band with its stations (or the plain pile-up),
    ''' the caller pool, the noise and the sun follow; the run's clock starts now.</summary>
    Public Sub StartSession(cfg As ContestArenaSessionConfig)
        If cfg Is Nothing Then Throw New ArgumentNullException(NameOf(cfg))
        If _IsRunning Then StopSession()
        If cfg.Style Is Nothing Then cfg.Style = QsoStyleDefinition.FromContest(If(cfg.Contest, ClassContestDefinition.Dxpedition()))
        _cfg = cfg
        _sessionCts?.Dispose()
        _sessionCts = New CancellationTokenSource()
        Dim ct = _sessionCts.Token
        SyncLock _sessionLog
            _sessionLog.Clear()
            _pendingNil.Clear()
            _loggedCallers.Clear() : _autoLoggedCaller = Nothing
        End SyncLock
        SyncLock _ownTxQueue
            _ownTxQueue.Clear()
        End SyncLock
        _serial = 1
        _sessionStartUtc = DateTime.UtcNow
        _sessionDeadlineUtc = If(cfg.DurationMinutes > 0, _sessionStartUtc.AddMinutes(cfg.DurationMinutes), DateTime.MinValue)
        _scorer = If(cfg.Contest IsNot Nothing, New ClassContestScorer(cfg.Contest, _sessionStartUtc) With {
            .MyCall = cfg.MyCall.ToUpperInvariant(), .ArrlDxUserIsWve = cfg.ArrlDxUserIsWve}, Nothing)
        _arrlUserIsWve = cfg.ArrlDxUserIsWve
        _rdxcUserIsRussian = cfg.RdxcUserIsRussian
        _dokUserIsGerman = cfg.DokUserIsGerman
        _ukUserIsUk = IsUkCdCall(cfg.MyCall)
        _myCallDelivered = False
        _tuDelivered = False
        _router.OwnWpm = cfg.Wpm
        _router.OwnToneHz = cfg.ToneHz
        _router.Sink = cfg.AudioSource
        _router.ReceiverModelEnabled = False
        ResetOwnTxState()
        ResetQsoSessionState()
        ApplyQsoSessionAudio(cfg)
        _paddle = New ClassOperatorKeyTrace()
        If Not cfg.HeadlessAudio Then _bandAudio.OpenDevice()
        _bandAudio.SetMasterVolume(cfg.Volume)

        ' The band: a VFO on the band plan, its stations and conditions.
        If cfg.BandEnabled Then
            Dim segment = If(cfg.BandPlanEntry, ClassArenaBandPlan.Band20)
            _vfo = New ClassArenaVfo(If(segment.Contains(cfg.VfoStartHz), cfg.VfoStartHz, segment.RunStartHz), segment)
            _vfo.StepHz = _vfoStepHz
            AddHandler _vfo.Changed, AddressOf Vfo_Changed
            _band = New ClassArenaBand(_rnd, segment)
            AddHandler _band.StationRemoved, AddressOf Band_StationLeft
            _bandAudio.VfoHz = _vfo.RxHz
            _rigDialBandMeters = segment.Meters
            ' With all bands on, the conditions follow the sun from the user's place.
            If cfg.BandsEnabled Then
                Dim home = ClassArenaBandConditions.UserPoint(cfg.MyCall, cfg.MyLocator, cfg.MyLocatorTyped)
                _conditions = New ClassArenaBandConditions(home.Lat, home.Lon,
                    New ClassArenaClock(cfg.TimeOverrideHour, cfg.TimeOverrideMonth),
                    ClassArenaSolarService.Current(cfg.SunSetting), cfg.Contest IsNot Nothing)
            Else
                _conditions = Nothing
            End If
            StartStationSet(cfg, _band)
        Else
            _conditions = Nothing
            _vfo = Nothing
            _band = Nothing
        End If

        _pool = CreateSessionPool(cfg)
        _pool.StartQrmRolls()
        _bandAudio.StartNoise(cfg.NoiseHeavy, cfg.Volume, cfg.QrmEnabled, cfg.NoiseEnabled,
                              cfg.QsbEnabled, cfg.FlutterEnabled, True)
        _IsRunning = True
        StartRunLog(cfg)
        LogLine("··", $"SESSION START — {If(cfg.Contest?.DisplayName, cfg.Style.Id)} AS {cfg.MyCall.ToUpperInvariant()} AT {cfg.Wpm} WPM")
        If _band IsNot Nothing Then
            _bandCts = CancellationTokenSource.CreateLinkedTokenSource(ct)
            SwapClusterFor(_band)
            _band.KeepClearHz = _vfo.TxHz
            PopulateBand(cfg)
            StartBandLives(cfg)
            ' The other bands come on the air in the background.
            Task.Run(Sub() PopulateOtherBands(cfg), ct)
            Task.Run(Function() FollowSunAsync(cfg, ct), ct)
        End If
        StartQsoPartners(cfg)
        StartRunWatch()
        Post(Sub() RaiseEvent SessionStateChanged())
    End Sub

    ''' <summary>The session's caller pool, on the session's band audio and token.</summary>
    Friend Function CreateSessionPool(cfg As ContestArenaSessionConfig) As ClassContestCallerPool
        Return New ClassContestCallerPool(BuildPoolConfig(cfg), _bandAudio, _sessionCts.Token, AddressOf CreateCallerPersona,
                                          AddressOf PostNote, AddressOf LogLine, AddressOf PostStationText,
                                          Sub() LogLine("··", "FILL ASKED"), Sub() LogLine("··", "CALLER GAVE UP"))
    End Function

    ''' <summary>The caller pool's rules for this session.</summary>
    Private Function BuildPoolConfig(cfg As ContestArenaSessionConfig) As ContestPoolConfig
        Return New ContestPoolConfig With {
            .StyleId = cfg.Style.Id, .Contest = cfg.Contest, .UserCall = cfg.MyCall.ToUpperInvariant(),
            .UserSendsNumber = cfg.UserSendsNumber, .SingleCalls = cfg.Mode = ContestArenaMode.SingleCalls,
            .Activity = cfg.Activity, .MaxVoices = cfg.MaxVoices,
            .LidsEnabled = cfg.LidsEnabled, .LidsHeavy = cfg.LidsHeavy, .QsbEnabled = cfg.QsbEnabled, .QsbHeavy = cfg.QsbHeavy,
            .FlutterEnabled = cfg.FlutterEnabled, .FlutterHeavy = cfg.FlutterHeavy, .QrmEnabled = cfg.QrmEnabled, .QrmHeavy = cfg.QrmHeavy,
            .WeakPile = cfg.NoiseEnabled AndAlso cfg.NoiseHeavy,
            .Band = _band, .Vfo = _vfo, .Policy = StationPolicy,
            .DxSideSplit = cfg.Contest IsNot Nothing AndAlso cfg.Contest.SplitDxSide,
            .SplitPileSize = SplitPileSizeFor(cfg.Activity, cfg.BandPlanEntry),
            .IsWorked = AddressOf IsDupe, .QsoNotConfirmed = AddressOf MarkNotInPartnerLog,
            .QsoCompleted = Sub(c) If AutoLogEnabled Then AutoLogCompletedQso(),
            .PartnerVoice = If(PartnerVoiceViaRouter OrElse (cfg.IsQsoStyle AndAlso _router.Sink = QsoAudioSink.Box),
                               Function(c As ClassContestCaller, text As String) _router.PlayPartnerAsync(text, c.Persona), Nothing),
            .CreateBystander = Function() CreateCallerPersona()}
    End Function

    ''' <summary>The next caller of the pile-up: a QSO-style persona, else a contest station.</summary>
    Private Function CreateCallerPersona() As QsoPersona
        Dim cfg = _cfg
        If cfg Is Nothing Then Return Nothing
        If cfg.IsQsoStyle Then Return CreateQsoPersona(False)
        Return CreateConcurrentMemberPersona(EntrantShareDecided(0.3), If(_band Is Nothing, 0, _band.Segment.Meters))
    End Function

    ''' <summary>A QSO partner's persona; a search-and-pounce station may be an activator.</summary>
    Friend Function CreateQsoPersona(searchPounce As Boolean) As QsoPersona
        Return CreateQsoPersonaRaw(searchPounce AndAlso _cfg IsNot Nothing AndAlso _cfg.Style IsNot Nothing AndAlso _cfg.Style.QthIsReference)
    End Function

    ''' <summary>A contest station on the band (meters; 0 for no band), at the session's speed with
    ''' the contest's exchange; isUk: from the UK (Commonwealth contests).</summary>
    Private Function CreateConcurrentMemberPersona(isUk As Boolean, meters As Integer) As QsoPersona
        Dim cfg = _cfg
        If cfg Is Nothing Then Return Nothing
        Dim mixed = ContestMixPersona(cfg)
        If mixed IsNot Nothing Then Return mixed
        Dim level = If(cfg.Level, QsoLevelPreset.BuiltInLevels()(0))
        ' A VHF locator contest draws its callers from the published pool, within 1000 km.
        Dim vhf As ClassVhfLocatorService.VhfStation = Nothing
        If cfg.Contest IsNot Nothing AndAlso cfg.Contest.Kind = ContestExchangeKind.VhfLocator Then
            Dim inRange = ClassVhfLocatorService.Stations().Where(
                Function(st) ClassMaidenhead.DistanceKm(cfg.MyLocator, st.Locator) >= 0 AndAlso
                             ClassMaidenhead.DistanceKm(cfg.MyLocator, st.Locator) <= 1000.0).ToList()
            ' A station already in the log calls again only as the rare dupe.
            Dim fresh = inRange.Where(Function(st) Not IsDupe(st.Callsign)).ToList()
            If fresh.Count > 0 AndAlso _rnd.NextDouble() >= DupeCallerShare Then inRange = fresh
            If inRange.Count > 0 Then vhf = inRange(_rnd.Next(inRange.Count))
        End If
        Dim persona = ClassQsoContentGenerator.Instance.CreatePersona(cfg.Wpm, cfg.ToneHz, level, 0.5,
            cfg.QsbEnabled, cfg.FlutterEnabled, _conditions IsNot Nothing, True, vhf?.Callsign, False,
            cfg.QsbEnabled AndAlso cfg.QsbHeavy, cfg.FlutterEnabled AndAlso cfg.FlutterHeavy, cfg.NoiseEnabled AndAlso cfg.NoiseHeavy)
        If vhf IsNot Nothing Then persona.Locator = vhf.Locator
        Return persona
    End Function

    ''' <summary>Decides once, at the given share, whether a factory's personas come from the UK.</summary>
    Private Function EntrantShareDecided(share As Double) As Boolean
        Return _rnd.NextDouble() < share
    End Function

    ''' <summary>Draws personas until one passes the acceptance weight (0..1) or the tries run out;
    ''' then the best one drawn.</summary>
    Private Shared Function DrawByPath(factory As Func(Of QsoPersona), accept As Func(Of QsoPersona, Double), tries As Integer) As QsoPersona
        Dim best As QsoPersona = Nothing
        Dim bestWeight = -1.0
        For i = 1 To Math.Max(1, tries)
            Dim p = factory()
            If p Is Nothing Then Continue For
            Dim w = accept(p)
            If _rnd.NextDouble() < w Then Return p
            If w > bestWeight Then best = p : bestWeight = w
        Next
        Return best
    End Function

    ''' <summary>A station's level in dB over the band's floor (an entrant's own, else rolled).</summary>
    Private Function StationDb(callsign As String, noisy As Boolean, entrant As Object, portable As Boolean) As Double
        Return ClassArenaBandConditions.RollStationDb(_rnd, noisy OrElse (_cfg IsNot Nothing AndAlso _cfg.Mode = ContestArenaMode.PileUp AndAlso entrant Is Nothing), portable)
    End Function

    ''' <summary>A station's keying amplitude without band conditions.</summary>
    Private Function BaseAmplitude(callsign As String, noisy As Boolean, entrant As Object) As Double
        Return ClassQsoContentGenerator.AmplitudeForSUnits(ClassQsoContentGenerator.RollSignalStrengthArena(If(noisy, 3.0, 1.0), noisy))
    End Function

    ''' <summary>The band context every station's life runs with.</summary>
    Private Function BuildBandContext(cfg As ContestArenaSessionConfig) As ArenaBandContext
        Return New ArenaBandContext With {
            .Band = _band, .Contest = cfg.Contest, .StyleId = cfg.Style.Id, .Rnd = _rnd,
            .Activity = Function() cfg.Activity,
            .Log = AddressOf LogLine,
            .PlayStation = Function(st, text) PlayBandStationAsync(st, text),
            .PlayGhost = Function(st, ghost, text) PlayBandGhostAsync(st, ghost, text),
            .LeavingFrequency = Function(st) StationLeavingFrequency(st),
            .OverTailMs = Function(st) _bandAudio.LastOverTailMs(st),
            .UserTransmitting = Function() OwnTransmitterHeld,
            .UserInEarshot = Function(st) _vfo Is Nothing OrElse Math.Abs(st.FrequencyHz - _vfo.TxHz) <= 3000,
            .UserListening = Function(st) _bandAudio.IsAudible(st.FrequencyHz),
            .CreatePersona = Function() CreateCallerPersona(),
            .CreateGhost = Function(st) CreateSetGhost(st),
            .StationLeft = AddressOf Band_StationLeft,
            .GhostQsoMade = Sub(st, ghost)
                                ' A ghost QSO counts on both sides, the runner's and the ghost's.
                                CountSetQso(st.Persona)
                                CountSetQso(ghost.Persona)
                            End Sub,
            .CqPauseMs = Function() 1500 + _rnd.Next(2500)}
    End Function

    ''' <summary>A caller in a band station's pile: a set member that knows the runner's call,
    ''' held as a ghost until the pile ends; without a set, a station outside it.</summary>
    Private Function CreateSetGhost(runner As ClassArenaBandStation) As ArenaBandGhost
        Dim lease = DrawGhostLease(runner, SetCallerFactory(), Nothing, 12)
        Dim ghost As New ArenaBandGhost With {
            .Persona = If(lease?.Member?.Persona, CreateCallerPersona()), .SetLease = lease,
            .Amplitude = ClassQsoContentGenerator.RollSignalStrengthArena(-26.0, False)}
        lease?.Claim(ghost)
        Return ghost
    End Function

    Private Async Function BandStationLifeAsync(station As ClassArenaBandStation, ctx As ArenaBandContext) As Task
        Try
            Await station.RunLifeAsync(ctx, _bandCts.Token)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            LogDiagnostic($"Band station {station.Persona?.Callsign} failed: {ex.Message}")
        End Try
    End Function

    ''' <summary>A set runner's station on the band, at its lease's frequency (or a free spot).</summary>
    Private Function CreateBandStationFor(cfg As ContestArenaSessionConfig, lease As ArenaSetLease) As ClassArenaBandStation
        Dim persona = If(lease?.Member?.Persona, CreateCallerPersona())
        Dim hz = If(lease IsNot Nothing AndAlso lease.Member IsNot Nothing AndAlso lease.Member.FrequencyHz > 0, lease.Member.FrequencyHz, FreeSpotOn(_band.Segment))
        Dim newOp As Func(Of ClassQsoSimOperator) =
            Function() New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, persona, cfg.Style.Id, cfg.MyCall,
                                               QsoOperatorState.Cqing, cfg.Contest, False)
        Dim st As New ClassArenaBandStation(persona, newOp(), hz) With {
            .OpFactory = newOp, .Amplitude = MemberBaseAmplitude(persona, cfg), .StationDb = MemberStationDb(persona, cfg),
            .LeaveAfterCqs = ClassArenaStationPolicy.Contest.LeaveAfterCqs, .SpotComment = BandSpotComment(persona, cfg)}
        ' ARRL DX: a runner works only the other side (W/VE the DX, the DX W/VE).
        If IsArrlDx Then st.WorksUser = ClassArrlDxService.IsWveCall(persona.Callsign) <> _arrlUserIsWve
        Dim fading = FadingRolls(persona)
        If cfg.QsbEnabled Then st.QsbPercent = 100 * fading.Item2 * If(cfg.QsbHeavy, 0.8, 0.4)
        If cfg.FlutterEnabled Then st.FlutterPercent = 100 * fading.Item1 * If(cfg.FlutterHeavy, 0.6, 0.25)
        Return st
    End Function

    ''' <summary>Whether a set member may be the user's caller: it knows the run's call, and in the
    ''' reference style only its side of the contest calls.</summary>
    Private Function CallerFits(m As ArenaStationMember, referenceOnly As Boolean, sideFits As Func(Of ArenaStationMember, Boolean)) As Boolean
        Return m IsNot Nothing AndAlso m.State <> ArenaMemberState.Qrt AndAlso (sideFits Is Nothing OrElse sideFits(m))
    End Function

#End Region

#Region "Band follow"

    ''' <summary>One step of the sun: the band's noise, QRM and stations follow the conditions.</summary>
    Friend Sub FollowSunOnce(cfg As ContestArenaSessionConfig)
        Dim c = _conditions
        Dim band = _band
        If c Is Nothing OrElse band Is Nothing Then Return
        Dim stats = c.BandStats(band.Segment)
        band.NoiseSUnits = stats.NoiseS
        _bandAudio.SetBandNoise(CSng(ClassArenaPropagation.BedGainFor(stats.NoiseS)),
                                CSng(ClassArenaPropagation.QrnScale(band.Segment, c.Clock.UtcNow, c.UserLat, c.UserLon)),
                                CSng(ClassArenaPropagation.QrmLevelFor(stats.Level)))
        FollowBandStations(cfg, c, band)
    End Sub

    ''' <summary>A station's signal follows its propagation path to the user.</summary>
    Private Sub FollowPath(st As ClassArenaBandStation)
        Dim c = _conditions
        Dim band = _band
        If c Is Nothing OrElse band Is Nothing OrElse st?.Persona Is Nothing Then Return
        Dim level = c.LevelAtUser(band.Segment, st.Persona.Callsign)
        If level.HasValue Then st.Amplitude = ClassArenaPropagation.AmplitudeFor(level.Value + MemberStationDb(st.Persona, _cfg))
    End Sub

    ''' <summary>The level and S-meter of a QSO partner on the band; Nothing without conditions.</summary>
    Friend Function CallerLevelOnBand(persona As QsoPersona, beginner As Boolean) As (Double, Double, String)?
        Dim c = _conditions
        Dim band = _band
        If c Is Nothing OrElse band Is Nothing OrElse persona Is Nothing Then Return Nothing
        Dim level = c.LevelAtUser(band.Segment, persona.Callsign)
        If Not level.HasValue Then Return Nothing
        Dim db = level.Value + MemberStationDb(persona, _cfg) + If(beginner, 10.0, 0.0)
        Dim amplitude = ClassArenaPropagation.AmplitudeFor(db)
        Return (amplitude, db, $"{band.Segment.Label} S{ClassArenaPropagation.SUnitsFor(db):0}")
    End Function

    ''' <summary>Band conditions apply to QSO partners when the band runs with conditions.</summary>
    Private ReadOnly Property QsoBandConditionsOn As Boolean
        Get
            Return _conditions IsNot Nothing
        End Get
    End Property

    ''' <summary>The SNR the cluster gives the user's own CQ spot.</summary>
    Private ReadOnly Property OwnSpotSnrDb As Integer
        Get
            Return 20 + _rnd.Next(10)
        End Get
    End Property

    Private Sub BandAudio_VoiceEnteredPassband(voice As Object)
        Dim st = TryCast(voice, ClassArenaBandStation)
        If st IsNot Nothing AndAlso st.Persona IsNot Nothing Then LogLine("RXb", $"{st.Persona.Callsign} IN THE PASSBAND")
    End Sub

    Private Sub UpdateBluetoothVolume()
        _bandAudio.SetMasterVolume(If(_cfg Is Nothing, 1.0F, If(_bluetoothTx, _cfg.Volume * 0.2F, _cfg.Volume)))
    End Sub

    ''' <summary>The own or the partner's transmission started or ended (for the TX lamp and the logger bridge).</summary>
    Public Event TransmissionStateChanged(isOwn As Boolean, active As Boolean)

    Private Sub OnRouterTransmissionStateChanged(isOwn As Boolean, active As Boolean)
        RaiseEvent TransmissionStateChanged(isOwn, active)
    End Sub

    ' 1 while the band sounds, as last shown.
    Private _bandSoundingShown As Integer

    ''' <summary>The band change reached silence: the receiver follows the VFO again, unless a newer
    ''' change holds it.</summary>
    Private Sub ReleaseReceiverHold(gen As Integer)
        If gen <> Volatile.Read(_receiverHoldGen) Then Return
        Volatile.Write(_receiverHeld, False)
        Dim vfo = _vfo
        If vfo IsNot Nothing Then _bandAudio.SetVfo(vfo.RxHz, False)
    End Sub

    ''' <summary>A setup line of the run log.</summary>
    Private Sub LogSetup(text As String)
        LogLine("SET", text)
    End Sub

#End Region

#Region "Own overs"

    ''' <summary>A keyboard macro in a paddle competition does not go out.</summary>
    Private Function RefuseKeyboardInPaddleCompetition(what As String) As Boolean
        If _cfg Is Nothing OrElse Not _cfg.CompetitionPaddle Then Return False
        PostNote($"{what} FROM THE KEYBOARD IS OFF IN A PADDLE COMPETITION — KEY IT")
        Return True
    End Function

    ''' <summary>Contest standards (parsing the over as a whole, the CQ rules) apply outside the QSO styles.</summary>
    Private ReadOnly Property AppliesContestStandards As Boolean
        Get
            Return _cfg IsNot Nothing AndAlso Not IsQsoStyleSession AndAlso _cfg.Contest IsNot Nothing
        End Get
    End Property

    ''' <summary>The contest's over rules: a CQ (or QRZ with a CQ word) without the full own call
    ''' goes unanswered (Item4) unless a TU closes a QSO before it; a TU ahead of a CQ or QRZ closes
    ''' the QSO (Item1) and invites a new caller (Item2) only where the CQ carries the own call or
    ''' the QRZ asks who calls; the exchange counts (Item3) on a number the contest sends or on the
    ''' user's exchange word.</summary>
    Friend Function ApplyCompetitionOverRules(action As QsoUserActionKind, tuBeforeCq As Boolean, overText As String,
                                               overSentNumeric As Boolean) As (QsoUserActionKind, Boolean, Boolean, Boolean)
        Dim words = OverWords(overText)
        Dim myCall = If(_cfg?.MyCall, "").Trim().ToUpperInvariant()
        Dim hasCall = myCall.Length > 0 AndAlso words.Any(Function(w) w = myCall OrElse w = "CQ" & myCall)
        Dim cqWord = words.Any(Function(w) w = "TEST" OrElse w.StartsWith("CQ"))
        Dim qrz = words.Any(Function(w) w.TrimEnd("?"c) = "QRZ")
        Dim tu = words.Any(Function(w) w = "TU" OrElse w = "TNX")
        Dim cqWithoutCall = cqWord AndAlso Not hasCall AndAlso Not tu AndAlso myCall.Length > 0
        If tu AndAlso (cqWord OrElse qrz) Then
            If action = QsoUserActionKind.Cq Then action = QsoUserActionKind.Tu
            tuBeforeCq = tuBeforeCq OrElse hasCall OrElse (qrz AndAlso Not cqWord)
        End If
        Dim exchange = action = QsoUserActionKind.HisCallAndExchange OrElse action = QsoUserActionKind.ExchangeOnly
        Dim numeric = (overSentNumeric AndAlso _cfg.Contest.UsesNumericExchange) OrElse
                      (exchange AndAlso _cfg.OverCarriesExchangeWord(overText))
        Return (action, tuBeforeCq, numeric, cqWithoutCall)
    End Function

    ''' <summary>The macro fields of the ESM keys.</summary>
    Private Function BuildMacroContext(fields As QsoEntryFieldsSnapshot, exchangeOverride As String) As QsoMacroContext
        Dim cfg = _cfg
        Return New QsoMacroContext With {
            .MyCall = cfg.MyCall.ToUpperInvariant(), .MyName = cfg.MyName, .MyQth = cfg.MyQth,
            .HisCall = If(fields?.Callsign, "").Trim().ToUpperInvariant(),
            .LastLoggedCall = _deliveredLoggedCall,
            .SentRst = If(String.IsNullOrWhiteSpace(fields?.RstSent), "599", fields.RstSent),
            .ExchangeTemplate = If(String.IsNullOrWhiteSpace(exchangeOverride), If(IsQsoStyleSession, EffectiveExchangeTemplate(), If(cfg.Contest?.SentExchangeTemplate, "")), exchangeOverride),
            .SerialNumber = SerialInPlay, .MyZone = cfg.MyZone, .MyItu = cfg.MyItu, .MyNumber = cfg.MyNumber,
            .MyLoc = cfg.MyLocator, .MyState = cfg.MyState, .MyPower = cfg.MyPower, .MyOblast = cfg.MyOblast, .MyDok = cfg.MyDok,
            .CutStyle = If(_cutStyle, New QsoCutNumberStyle())}
    End Function

    ''' <summary>A call corrected in the entry field after it went out is sent again with the TU.</summary>
    Private Function ApplyCorrectedCall(text As String, correctedCall As String) As String
        Dim c = If(correctedCall, "").Trim().ToUpperInvariant()
        Dim sent = If(_lastSentHisCall, "")
        If c.Length = 0 OrElse String.IsNullOrEmpty(text) OrElse text.Contains(c) OrElse
           sent.Length = 0 OrElse c = sent Then Return text
        Return c & " " & text
    End Function

    ''' <summary>What the intent parser knows of the session.</summary>
    Private Function BuildVocabularyContext() As CwVocabularyContext
        Dim cfg = _cfg
        Dim ctx As New CwVocabularyContext With {
            .UserCall = If(cfg?.MyCall, "").ToUpperInvariant(),
            .PartnerCall = If(_pool?.Current?.Persona?.Callsign, ""),
            .StyleId = If(cfg?.Style?.Id, "standard"),
            .UserName = If(cfg?.MyName, ""), .UserLocator = If(cfg?.MyLocator, ""), .UserNumber = If(cfg?.MyNumber, ""),
            .CandidateCalls = If(_pool?.CallsInPile(), New List(Of String)()),
            .ExchangeHasReport = cfg?.Contest Is Nothing OrElse cfg.Contest.UsesRst}
        Return ctx
    End Function

    ''' <summary>The action of a batch of own messages: the strongest of them, in the order an over
    ''' is built (his call and exchange over a single part).</summary>
    Private Shared Function CombineStackedActions(batch As List(Of PendingOwnTx)) As QsoUserActionKind
        If batch Is Nothing OrElse batch.Count = 0 Then Return QsoUserActionKind.Other
        Dim actions = batch.Select(Function(b) b.Action).ToList()
        Dim hasCall = actions.Contains(QsoUserActionKind.HisCallOnly) OrElse actions.Contains(QsoUserActionKind.HisCallAndExchange)
        Dim hasExch = actions.Contains(QsoUserActionKind.ExchangeOnly) OrElse actions.Contains(QsoUserActionKind.HisCallAndExchange)
        If hasCall AndAlso hasExch Then Return QsoUserActionKind.HisCallAndExchange
        Return actions(actions.Count - 1)
    End Function

    ''' <summary>A reaction runs on its own; a failure is logged.</summary>
    Private Sub FireReaction(reaction As Task)
        If reaction Is Nothing Then Return
        reaction.ContinueWith(Sub(t) LogDiagnostic("Reaction failed: " & t.Exception?.GetBaseException().Message),
                              TaskContinuationOptions.OnlyOnFaulted)
    End Sub

    ''' <summary>The words of an aborted message keyed in full, as a message of its own.</summary>
    Private Function KeyedPartOfCutMessage(cut As PendingOwnTx) As PendingOwnTx
        Dim keyed = If(_router.LastOwnAbortKeyedWords, "").Trim()
        If cut Is Nothing OrElse keyed.Length = 0 Then Return Nothing
        Dim action = If(keyed.Split(" "c).Any(Function(w) w = If(cut.Fields?.Callsign, "").Trim().ToUpperInvariant()), QsoUserActionKind.HisCallOnly, QsoUserActionKind.Other)
        Return New PendingOwnTx With {.Text = keyed, .Action = If(action = QsoUserActionKind.Other, cut.Action, action),
                                      .Fields = cut.Fields, .CallToken = cut.CallToken, .SentCall = If(cut.Fields?.Callsign, "")}
    End Function

    ''' <summary>Marks what the over delivered: the exchange (for the log's check) and the TU.</summary>
    Private Sub NoteDeliveredExchange(action As QsoUserActionKind, tuBeforeCq As Boolean, exchangeSent As Boolean, sentCall As String)
        ' After a log, a fill or TU sent before any new call still belongs to the logged QSO.
        Dim closesLogged = _deliveredLoggedCall.Length > 0 AndAlso _deliveredCall.Length = 0 AndAlso
                           _lastSentHisCall.Length = 0 AndAlso String.IsNullOrWhiteSpace(sentCall)
        If Not String.IsNullOrWhiteSpace(sentCall) OrElse action = QsoUserActionKind.Cq Then _deliveredLoggedCall = ""
        If closesLogged Then Return
        If exchangeSent Then _exchangeDelivered = True
        If tuBeforeCq OrElse action = QsoUserActionKind.Tu Then _tuDelivered = True
    End Sub

    ''' <summary>The call a paddle over carries, for the auto-log.</summary>
    Private Sub AutoLogCaptureCall(action As QsoUserActionKind, sentCall As String, signOffCall As String)
        Dim c = If(String.IsNullOrWhiteSpace(signOffCall), sentCall, signOffCall)
        ' A TU without a call closes the call keyed before it.
        If (action = QsoUserActionKind.HisCallOnly OrElse action = QsoUserActionKind.HisCallAndExchange OrElse
            action = QsoUserActionKind.Tu) AndAlso Not String.IsNullOrWhiteSpace(c) Then
            SetAutoCall(c.Trim().ToUpperInvariant(), action.ToString())
            ' A call keyed after the one in the CALL box replaces it.
            AutoLogEntryCall = ""
        End If
    End Sub

    ''' <summary>After a paddle over: a TU over logs the auto-call's QSO, as does a CQ whose TU closed
    ''' one; the CQ then starts a fresh auto-call.</summary>
    Private Sub AutoLogAfterDispatch(handled As Boolean, action As QsoUserActionKind)
        Dim cq = action = QsoUserActionKind.Cq
        If (action <> QsoUserActionKind.Tu AndAlso Not cq) OrElse _autoCall.Length = 0 Then Return
        Dim callsign = _autoCall
        If Not cq OrElse handled Then Post(Sub() RaiseEvent AutoLogFieldsSuggested(callsign, "", "", "", False, False))
        SetAutoCall("", action.ToString().ToUpperInvariant())
    End Sub

    Private Sub SetAutoCall(callsign As String, action As String)
        _autoCall = If(callsign, "")
        _autoCallAction = If(action, "")
    End Sub

    ''' <summary>While a logger keys through the Box, the Box's paddle echo of its text is not
    ''' taken as an own over.</summary>
    Public Property IgnorePaddleDuringExternalKeying As Boolean

    ''' <summary>A logger keys (or stops keying): the own transmitter is held as for a keyed over.</summary>
    Public Sub SetExternalKeying(active As Boolean)
        _externalKeying = active
        _externalKeyingEndedUtc = DateTime.UtcNow
        _userKeyingActive = active
        OwnTxSourceChanged()
    End Sub

    ''' <summary>A segment of the logger's keying, played as the own sidetone.</summary>
    Public Sub PlayExternalKeySegment(keyDown As Boolean, durationMs As Double)
        _router.PlayExternalOwnSegment(keyDown, durationMs)
    End Sub

    ''' <summary>The logger's keying ended: its sidetone stops.</summary>
    Public Sub FlushExternalKeySound()
        _router.FlushExternalOwnSound()
    End Sub

    ''' <summary>The logger keys now, or did so within the last second (its echo is ignored then).</summary>
    Private ReadOnly Property LoggerKeyedRecently As Boolean
        Get
            Return IgnorePaddleDuringExternalKeying AndAlso
                   (_externalKeying OrElse (DateTime.UtcNow - _externalKeyingEndedUtc).TotalMilliseconds < 1000)
        End Get
    End Property

    ''' <summary>A paddle speed the keyer reports becomes the session's speed.</summary>
    Private Sub AdoptLiveWpmIfChanged()
        Dim decoder = _cfg?.DecodingForm
        If decoder Is Nothing Then Return
    End Sub

    ''' <summary>A decoded or typed own over, as the operator keyed it (postRawText: a paddle over
    ''' shown again in the log); the reaction core reads and answers it.</summary>
    Private Function ProcessDecodedOverAsync(tokens As List(Of CwToken), rawText As String, hadErrorSign As Boolean,
                                             kind As QsoConversationKind, postRawText As Boolean) As Task
        Return ProcessDecodedOverCoreAsync(tokens, rawText, hadErrorSign, kind, postRawText, False)
    End Function

    ''' <summary>A search-and-pounce call opens an attempt at the station on the VFO.</summary>
    Private Sub OpenSearchPounceAttempt()
        _spUserMark = DateTime.UtcNow
        ' A new attempt: the exchange, TU and serial of the QSO before it no longer count.
        _ExchSent = False : _TuSent = False : _exchangeDelivered = False : _loggedQsoSerialOnAir = 0 : _deliveredLoggedCall = ""
    End Sub

    ''' <summary>The ESM meaning of F-key index; in S&amp;P, F1 is QRL?.</summary>
    Private Function SemanticForKey(index As Integer) As QsoUserActionKind
        Select Case index
            Case 0 : Return If(EffectiveRunMode, QsoUserActionKind.Cq, QsoUserActionKind.Qrl)
            Case 1 : Return QsoUserActionKind.ExchangeOnly
            Case 2 : Return QsoUserActionKind.Tu
            Case 3 : Return QsoUserActionKind.MyCall
            Case 4 : Return QsoUserActionKind.HisCallOnly
            Case 6 : Return QsoUserActionKind.Agn
            Case Else : Return QsoUserActionKind.Other
        End Select
    End Function

    ''' <summary>How far a candidate is from the expected call.</summary>
    Private Shared Function CallPenalty(expected As String, candidate As String) As Integer
        Return ClassQsoSimOperator.CallMatchPenalty(If(candidate, ""), If(expected, ""))
    End Function

#End Region

#Region "QSO style"

    ''' <summary>The partner of the QSO in progress went idle: its idle watch is due.</summary>
    Private Sub NotePartnerIdle()
        _autoIdle = DateTime.UtcNow
    End Sub

    ''' <summary>A new partner QSO starts: the timing and the cumulative marks reset.</summary>
    Private Sub BeginPartnerQso()
        _qsoStartUtc = DateTime.UtcNow
        _qsoTiming = True
        _userCumRst = False : _userCumName = False : _userCumQth = False : _userCumNr = False
    End Sub

    ''' <summary>The partner QSO in progress: the operators of the pile-up that wait.</summary>
    Private Function PartnerQsoImpl() As PartnerQsoState
        If _pool Is Nothing Then Return Nothing
        Dim waiting As New QsoOperatorPool(Me)
        SyncLock _qsoPileUp
            waiting.AddRange(_qsoPileUp.Where(Function(c) c.Op IsNot Nothing).Select(Function(c) c.Op))
        End SyncLock
        Return New PartnerQsoState With {.ActivePool = waiting}
    End Function

    Friend NotInheritable Class PartnerQsoState
        Public ActivePool As QsoOperatorPool
    End Class

    ''' <summary>The waiting operators of the pile-up; one that leaves goes off the pile-up too.</summary>
    Friend NotInheritable Class QsoOperatorPool
        Inherits List(Of ClassQsoSimOperator)
        Private ReadOnly _engine As ClassContestArenaEngine
        Public Sub New(engine As ClassContestArenaEngine)
            _engine = engine
        End Sub
        Public Sub Leave(op As ClassQsoSimOperator, reason As String)
            Remove(op)
            SyncLock _engine._qsoPileUp
                _engine._qsoPileUp.RemoveAll(Function(c) c.Op Is op)
            End SyncLock
            _engine.LogLine("··", $"{op.Persona?.Callsign} LEFT ({reason})")
        End Sub
    End Class

    ''' <summary>The idle watch's label is released; the note says why.</summary>
    Private Sub ReleaseAutoIdleWatchLabel(why As String)
        If _autoIdleWatch IsNot Nothing Then LogLine("··", $"{_autoIdleWatch.Persona?.Callsign} WAITS NO LONGER{why}")
        _autoIdleWatch = Nothing
    End Sub

    ''' <summary>A caller left over after the pick keeps calling at his pace until worked or gone.</summary>
    Private Async Function WalkerCallForConstantPressure(caller As ClassContestCaller, ct As CancellationToken) As Task(Of Boolean)
        Dim stamp = _lastOwnTxUtc
        For i = 1 To 3
            Await Task.Delay(1500 + _rnd.Next(2000), ct)
            If ct.IsCancellationRequested OrElse _lastOwnTxUtc <> stamp OrElse Not IsRunning Then Return False
            Dim pool = _pool
            If pool Is Nothing Then Return False
            Await pool.PlayPartnerAsync(caller, caller.Persona.Callsign)
        Next
        Return True
    End Function

    ''' <summary>One QSO with a CQing operator on the search-and-pounce side (no VFO).</summary>
    Private Function DriveQsoLoop(ct As CancellationToken) As Task
        If ct.IsCancellationRequested OrElse Not IsRunning OrElse _cfg Is Nothing Then Return Task.CompletedTask
        Return New CqingSpawnContext With {.SpDelayMs = 0, .SpCancelToken = ct, .SpEngine = Me}.RunSpCqAsync()
    End Function

#End Region

End Class
End Namespace
