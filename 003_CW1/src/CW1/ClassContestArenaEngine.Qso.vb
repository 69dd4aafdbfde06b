Imports System.Threading

Namespace CW1
Partial Public Class ClassContestArenaEngine

    Private ReadOnly _router As ClassQsoAudioRouter
    Private ReadOnly _sessionLog As New List(Of QsoLogEntry)
    Private ReadOnly _debrief As New ClassArenaDebrief()
    Private _pool As ClassContestCallerPool
    Private _lastSentHisCall As String = ""
    Private _deliveredCall As String = ""
    Private _exchangeDelivered As Boolean
    Private _cleanQsos As Integer
    Private _fillsRequested As Integer
    Private _abandonedQsos As Integer
    Private _vfo As ClassArenaVfo

    Private _userBrevityEma As Double
    Private _userStyleSamples As Integer

    Private _currentQsoIsSp As Boolean
    Private _completedOp As ClassQsoSimOperator
    Private _completedEntryCall As String
    Private _completedQsoSeconds As Double
    Private _loggedOp As ClassQsoSimOperator
    Private _courtesyCaller As ClassContestCaller
    Private _courtesyReplies As Integer
    Private _handOverNoteShown As Boolean
    Private _userDoubledDuringPartnerTx As Boolean
    Private _userKeyingActive As Boolean
    Private _userCumRst As Boolean
    Private _userCumName As Boolean
    Private _userCumQth As Boolean
    Private _userCumNr As Boolean
    Private _qsoTiming As Boolean
    Private _totalQsoSeconds As Double
    Private _lastPartnerTxUtc As DateTime
    Private _loggedPersonaFor As ClassQsoSimOperator
    Private _qsoBand As ClassArenaBand
    Private _spStation As ClassArenaBandStation
    Private _activatorRefHintShown As Boolean
    Private ReadOnly _qsoPileUp As New List(Of ClassContestCaller)

    ''' <summary>Creates a QSO persona from the session settings; an activator
    ''' station takes its identity from a live SOTA spot when one is available.</summary>
    Private Function CreateQsoPersonaRaw(Optional stationIsActivator As Boolean = False) As QsoPersona
        Dim cfg = _cfg
        Dim styleId As String = cfg.Style?.Id
        ' Only the STANDARD and RAGCHEW styles are conversational.
        Dim conversational As Boolean = styleId = "standard" OrElse styleId = "ragchew"
        ' With no level set, the first built-in level is used, as in QsoLevel.
        Dim level As QsoLevelPreset = If(cfg.Level, QsoLevelPreset.BuiltInLevels()(0))
        Dim persona As QsoPersona = ClassQsoContentGenerator.Instance.CreatePersona(cfg.Wpm, cfg.ToneHz, level, _userBrevityEma,
            cfg.QsbEnabled, cfg.FlutterEnabled, QsoBandConditionsOn, False, Nothing, conversational,
            cfg.QsbEnabled AndAlso cfg.QsbHeavy, cfg.FlutterEnabled AndAlso cfg.FlutterHeavy, cfg.NoiseEnabled AndAlso cfg.NoiseHeavy)
        If stationIsActivator Then
            ApplySotaSpotIdentity(persona)
        End If
        Return persona
    End Function

    ''' <summary>Creates a plain bystander persona with no fading, flutter or
    ''' band conditions.</summary>
    Private Function CreateQsoBystanderPersona() As QsoPersona
        Dim cfg = _cfg
        ' 0.5 is the same neutral brevity the session reset uses.
        Return ClassQsoContentGenerator.Instance.CreatePersona(cfg.Wpm, cfg.ToneHz, If(cfg.Level, QsoLevelPreset.BuiltInLevels()(0)), 0.5,
            False, False, False, False, Nothing, False, False, False, False)
    End Function

    ''' <summary>In the SOTA style, gives the persona the call, reference,
    ''' frequency, name and site of the next live activation spot.</summary>
    Private Sub ApplySotaSpotIdentity(persona As QsoPersona)
        ' Any exception ends the update silently. The persona keeps whatever fields were already
        ' set and its generated identity for the rest.
        Try
            Dim cfg = _cfg
            ' Only the SOTA style takes spot identities, so activators in other styles keep
            ' generated ones.
            If cfg Is Nothing OrElse cfg.Style Is Nothing OrElse cfg.Style.Id <> "sota" Then
                Return
            End If
            Dim spot As ClassActivationSpotService.ActivationSpot = ClassActivationSpotService.NextSpot()
            If spot Is Nothing Then
                Return
            End If
            persona.Callsign = spot.Callsign
            persona.Reference = spot.Reference
            persona.SpotFrequencyHz = spot.FrequencyHz
            If spot.OpName.Length > 0 Then
                persona.OpName = spot.OpName
            Else
                ' If the lookup fails, the generated name stays.
                Dim lookedUpName As String = ""
                Dim lookedUpExtra As String = ""
                If ClassCallsignNameService.TryGet(spot.Callsign, lookedUpName, lookedUpExtra) Then
                    persona.OpName = lookedUpName
                End If
            End If
            If spot.SiteName.Length > 0 Then
                persona.Qth = spot.SiteName.ToUpperInvariant()
            End If
            LogLine("··", $"LIVE {If(spot.IsSota, "SOTA", "POTA")} SPOT — {spot.Callsign} @ {spot.Reference}")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>True when the call is empty or, in a QSO-style session, is the
    ''' active caller's own call.</summary>
    Friend Function StationTextIsBare(callsign As String) As Boolean
        If String.IsNullOrEmpty(callsign) Then Return True
        ' Outside QSO-style sessions any non-empty call counts as real station text.
        If Not IsQsoStyleSession Then Return False
        Dim active As ClassContestCaller = _pool?.ActiveCaller
        ' Compared case-insensitively against the active caller's call.
        Return active IsNot Nothing AndAlso String.Equals(active.Persona.Callsign, callsign, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Event KeyedCallSuggested As KeyedCallSuggestedEventHandler

    Friend Property PartnerVoiceViaRouter As Boolean

    Private ReadOnly Property QsoLevel As QsoLevelPreset
        Get
            Return If(_cfg?.Level, QsoLevelPreset.BuiltInLevels()(0))
        End Get
    End Property

    Private Function PartnerCaller() As ClassContestCaller
        Return _pool?.ActiveCaller
    End Function

    Private Function PartnerOp() As ClassQsoSimOperator
        Return PartnerCaller()?.Op
    End Function

    Private Function ActiveOp() As ClassQsoSimOperator
        Dim o = PartnerOp()
        ' A partner that is Gone or Done counts as no partner.
        If o Is Nothing OrElse o.State = QsoOperatorState.Gone OrElse o.State = QsoOperatorState.Done Then Return Nothing
        Return o
    End Function

    Private ReadOnly Property QsoHasActivePartner As Boolean
        Get
            Return ActiveOp() IsNot Nothing
        End Get
    End Property

    Private Function IsCurrentPartner(op As ClassQsoSimOperator) As Boolean
        Return op IsNot Nothing AndAlso ReferenceEquals(PartnerOp(), op)
    End Function

    Private ReadOnly Property QsoPartnerSounding As Boolean
        Get
            Dim pool = _pool
            Return pool IsNot Nothing AndAlso pool.PartnerSounding
        End Get
    End Property

    Private ReadOnly Property QsoUserBusy As Boolean
        Get
            Return _userKeyingActive OrElse _router.IsOwnTransmitting
        End Get
    End Property

    Private ReadOnly Property QsoEffectiveRunMode As Boolean
        Get
            Select Case _cfg.QsoMode
                Case QsoTrainerMode.RunMode : Return True
                Case QsoTrainerMode.SearchPounce : Return False
                Case Else
                    ' In AUTO mode the session is in run mode unless the current QSO is S&P with a
                    ' live partner. When that partner finishes, it falls back to run mode.
                    Return Not _currentQsoIsSp OrElse Not QsoHasActivePartner
            End Select
        End Get
    End Property

    ''' <summary>Wraps the op in a new caller and adds it to the pool as a
    ''' partner.</summary>
    ''' <param name="op">The partner to sign on.</param>
    ''' <returns>The caller the partner was placed in.</returns>
    Private Function PutPartner(op As ClassQsoSimOperator) As ClassContestCaller
        Dim caller = NewQsoCaller(op)
        _pool?.AddPartner(caller)
        Return caller
    End Function

    ''' <summary>Dresses a new QSO partner at its persona's settings, at the
    ''' signal level of its distance on this band.</summary>
    ''' <param name="op">The partner op.</param>
    ''' <returns>The new caller.</returns>
    Private Function NewQsoCaller(op As ClassQsoSimOperator) As ClassContestCaller
        Dim persona = op.Persona
        ' The pitch is relative to the session tone: a 650 Hz persona in a 600 Hz session gets
        ' +50.
        Dim c As New ClassContestCaller(persona, op) With {
            .PitchOffsetHz = CInt(persona.ToneHz - _cfg.ToneHz),
            .Amplitude = persona.AmplitudeFactor,
            .QsbPercent = persona.QsbPercent,
            .FlutterPercent = persona.FlutterPercent,
            .Patience = 10,
            .Skill = 2
        }
        ' A null result leaves the persona's own amplitude and logs no PARTNER line.
        Dim band = CallerLevelOnBand(persona,
                                     QsoLevel.Id = "beginner")
        If band IsNot Nothing Then
            c.Amplitude = band.Value.Item1
            If QsoLevel.Id = "beginner" Then
                ' Beginner partners fade less: a partner that faded for the
                ' whole listen window reads as dead air.
                c.QsbPercent = Math.Min(c.QsbPercent, KeptClearReleaseSeconds)
            End If
            LogLine("OP", $"PARTNER {persona.Callsign}  {band.Value.Item3}  {ClassQsoContentGenerator.SMeter(c.Amplitude)}")
        End If
        Dim vfo = _vfo
        If vfo IsNot Nothing Then
            ' Three uniform draws summed to [0, 3), scaled to [-1, 1) and centred on 0, so small
            ' offsets are likelier than large ones. Draws 0.9, 0.8 and 0.7 give 2.4 / 1.5 - 1 =
            ' 0.6, which is +180 Hz.
            Dim t As Double = (_rnd.NextDouble() + _rnd.NextDouble() + _rnd.NextDouble()) / 1.5 - 1.0
            ' The clamp keeps the factor within ±1, so a partner sits at most 300 Hz from the
            ' transmit frequency.
            Dim offset = CLng(Math.Max(-1.0, Math.Min(1.0, t)) * 300)
            c.FrequencyHz = vfo.TxHz + offset
        End If
        If _cfg.LidsEnabled Then
            Dim stamp = persona.SetMember
            ' A set member's stored lid traits are reused, so the same station stays impatient or
            ' patient across QSOs.
            Dim lids As (String, Boolean, Boolean)? = stamp?.Lids
            If lids IsNot Nothing Then
                c.LidImpatient = lids.Value.Item3
            Else
                Dim heavy As Boolean = _cfg.LidsHeavy
                ' Odds are 15% impatient and a 10% chance of 6 to 14 extra points of fist
                ' variation. With heavy lids they rise to 40% and 30%.
                c.LidImpatient = _rnd.NextDouble() < If(heavy, 0.4, 0.15)
                If _rnd.NextDouble() < If(heavy, 0.3, 0.1) Then
                    persona.FistVariationPercent += 6.0 + _rnd.NextDouble() * 8.0
                End If
                ' Only the impatience is written back. The fist change stays on this persona.
                If stamp IsNot Nothing Then stamp.Lids = ("", False, c.LidImpatient)
            End If
        End If
        Return c
    End Function

    ''' <summary>Pulls a caller off its station and off the pool.</summary>
    ''' <param name="caller">The caller to drop.</param>
    Private Sub DropPartner(caller As ClassContestCaller)
        If caller Is Nothing Then Return
        Dim sp = _spStation
        ' The S&P station is stopped first when it carries this caller's op, before the caller
        ' leaves the pool.
        If sp IsNot Nothing AndAlso ReferenceEquals(sp.Op, caller.Op) Then StopSpStation()
        _pool?.RemovePartner(caller)
        caller.BandStation?.EndUserQso()
    End Sub

    ''' <summary>Whether the just-finished QSO was on the user's S&amp;P side:
    ''' on a band the VFO decides through <see cref="_currentQsoIsSp"/>;
    ''' otherwise the trainer mode, with AUTO mode keeping the QSO's own flag.</summary>
    Private ReadOnly Property QsoEndedOnSpSide As Boolean
        Get
            ' On a VFO band, only the QSO's own flag decides the side.
            If _vfo IsNot Nothing Then Return _currentQsoIsSp
            Return _cfg.QsoMode = QsoTrainerMode.SearchPounce OrElse
                   (_cfg.QsoMode = QsoTrainerMode.AutoMode AndAlso _currentQsoIsSp)
        End Get
    End Property

    ''' <summary>Clears the QSO session's live state — the SP station, the
    ''' pile-up and the per-QSO flags.</summary>
    Private Sub ResetQsoSessionState()
        StopSpStation()
        SyncLock _qsoPileUp
            _qsoPileUp.Clear()
        End SyncLock
        _activatorRefHintShown = False
        _qsoBand = Nothing
        _currentQsoIsSp = False
        _completedOp = Nothing
        _completedEntryCall = ""
        _completedQsoSeconds = 0.0
        _loggedOp = Nothing
        _courtesyCaller = Nothing
        _courtesyReplies = 0
        _handOverNoteShown = False
        _userDoubledDuringPartnerTx = False
        _userKeyingActive = False
        _userCumRst = False
        _userCumName = False
        _userCumQth = False
        _userCumNr = False
        _qsoTiming = False
        _totalQsoSeconds = 0.0
        _userBrevityEma = 0.5   ' middle of the road, until the user's own sends prove otherwise
        _userStyleSamples = 0
        _loggedPersonaFor = Nothing
        ' Partner idle timing starts counting from the reset.
        _lastPartnerTxUtc = DateTime.UtcNow
    End Sub

    Private Sub ApplyQsoSessionAudio(cfg As ContestArenaSessionConfig)
        ' Non-QSO styles always run polite half-duplex. QSO styles take it from the level.
        _router.PoliteHalfDuplex = If(cfg.IsQsoStyle, QsoLevel.PoliteHalfDuplex, True)
        _router.ReceiverModelEnabled = False ' the arena models its own band
        If cfg.IsQsoStyle Then
            ' The Box sidetone is zeroed here. On the Box sink it is then queried from the
            ' decoding form.
            _router.BoxSidetoneHz = 0
            ' On the Box sink the band effects are switched off.
            If _router.Sink = QsoAudioSink.Box Then
                ' The config object itself is changed, so every later reader sees these effects
                ' off.
                cfg.NoiseEnabled = False : cfg.QrnEnabled = False : cfg.QrmEnabled = False
                cfg.QsbEnabled = False : cfg.FlutterEnabled = False : cfg.LidsEnabled = False
                If cfg.DecodingForm IsNot Nothing Then
                    QueryBoxSidetoneAsync(cfg.DecodingForm)
                End If
            End If
            ' The background refresh keeps spots available for ApplySotaSpotIdentity.
            If cfg.Style.Id = "sota" Then ClassActivationSpotService.StartBackgroundRefresh()
        End If
    End Sub

    Private Sub StartQsoPartners(cfg As ContestArenaSessionConfig)
        ' With a VFO band nothing is started here.
        If Not cfg.IsQsoStyle OrElse _vfo IsNot Nothing Then Return
        Select Case cfg.QsoMode
            Case QsoTrainerMode.SearchPounce
                SpawnCqingOperator(1200)
            Case QsoTrainerMode.AutoMode
                StartAutoIdleWatch()
        End Select
    End Sub

    Private Shared Function QsoRunLogHeader(cfg As ContestArenaSessionConfig) As List(Of String)
        Dim lines As New List(Of String) From {
            "=== OpenShack DX Arena QSO Run Log ===",
            $"Program : {ClassAppVersion.GetDiagnosticsDescription()}",
            $"Started : {DateTime.Now:yyyy-MM-dd HH:mm:ss}",
            $"Station : {cfg.MyCall}  NAME {cfg.MyName}  QTH {cfg.MyQth}  {cfg.Wpm} WPM  {cfg.ToneHz:0} HZ",
            $"Style   : {cfg.Style?.DisplayName}   Level: {cfg.Level?.DisplayName}   Mode: {cfg.QsoMode}",
            $"Audio   : {cfg.AudioSource}"}
        ' Null settings add no lines.
        lines.AddRange(If(cfg.RunLogSettings, Array.Empty(Of String)()))
        lines.Add(New String("="c, 72))
        Return lines
    End Function

    Private Function BuildQsoSummaryLines() As List(Of String)
        Dim lines As New List(Of String)
        Dim n As Integer = _sessionLog.Count
        ' The "S" is dropped only for exactly one QSO, so zero reads "0 QSOS".
        lines.Add($"SESSION COMPLETE — {n} QSO{If(n = 1, "", "S")} IN {FormatMinSec(SessionElapsed)}")
        If n > 0 Then
            ' Entries without truth are left out of both error counts.
            Dim badCalls = _sessionLog.Where(Function(e) e.HasTruth AndAlso Not e.CallOk).Count()
            ' An entry with several wrong fields counts as one exchange error.
            Dim badExch = _sessionLog.Where(Function(e) e.HasTruth AndAlso (Not e.RstOk OrElse Not e.NameOk OrElse Not e.QthOk)).Count()
            Dim avgQso = If(n > 0, _totalQsoSeconds / n, 0.0)
            lines.Add($"CLEAN {_cleanQsos}/{n}   ·   CALL ERRORS {badCalls}   ·   EXCHANGE ERRORS {badExch}")
            lines.Add($"FILLS REQUESTED BY PARTNER {_fillsRequested}   ·   STATIONS THAT GAVE UP {_abandonedQsos}")
            lines.Add($"AVERAGE QSO TIME {avgQso:0}S")
        Else
            lines.Add("NO QSOS LOGGED THIS SESSION")
        End If

        lines.AddRange(_debrief.BuildLines(_sessionLog))

        If _cfg IsNot Nothing Then
            Dim nextStep = ClassArenaDebrief.NextStepForQso(_cfg.Style?.Id, _cfg.Level?.Id, _cfg.Wpm, _sessionLog)
            ' An empty next step adds no line.
            If nextStep.Length > 0 Then lines.Add(nextStep)
        End If

        Return lines
    End Function

    ''' <summary>What the key in the <paramref name="index"/> slot means —
    ''' except in STANDARD style, where slot 5 or 6 holding the user's own NAME
    ''' or QTH is an exchange-only turn and any other text there is parsed.</summary>
    Private Function SemanticForQsoKey(index As Integer, text As String) As QsoUserActionKind
        ' Slots 5 and 6 carry the user's NAME and QTH in STANDARD style. An exact match after
        ' markup is stripped counts as exchange-only. A blank own value never matches.
        If _cfg.Style.Id = "standard" Then
            If index = 5 OrElse index = 6 Then
                Dim clean = StripKeyingMarkup(text).Trim()
                Dim mine = If(index = 5, _cfg.MyName, _cfg.MyQth)
                If Not String.IsNullOrWhiteSpace(mine) AndAlso
                   String.Equals(clean, mine.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Return QsoUserActionKind.ExchangeOnly
                End If
                ' Otherwise the slot text is upper-cased, split on spaces and parsed like keyed
                ' text.
                Dim screenTokens As List(Of CwToken) = clean _
                    .ToUpperInvariant().Split(" "c, StringSplitOptions.RemoveEmptyEntries) _
                    .Select(Function(word) New CwToken(word, "")).ToList()
                Dim standardCtx As New CwVocabularyContext()
                standardCtx.UserCall = _cfg.MyCall
                standardCtx.UserName = _cfg.MyName
                standardCtx.PartnerCall = If(ActiveOp()?.Persona.Callsign, "")
                standardCtx.StyleId = _cfg.Style.Id
                standardCtx.Leniency = QsoLevel.FuzzyLeniency
                Return ClassCwIntentParser.Parse(screenTokens, standardCtx).Action
            End If
        End If
        Return SemanticForKey(index)
    End Function

    ''' <summary>The style's exchange template; in SOTA run mode the user's own
    ''' QTH is appended when one is set.</summary>
    Private Function EffectiveExchangeTemplate() As String
        Dim tpl = _cfg.Style.ExchangeTemplate
        ' Only in SOTA run mode. Trim keeps an empty template from leaving a leading space: "RST
        ' {RST}" becomes "RST {RST} {MYQTH}".
        If _cfg.Style.Id = "sota" AndAlso EffectiveRunMode AndAlso
           Not String.IsNullOrWhiteSpace(_cfg.MyQth) Then
            Return (tpl & " {MYQTH}").Trim()
        End If
        Return tpl
    End Function

    Private Function BuildQsoEsmState(fields As QsoEntryFieldsSnapshot) As EsmState
        Dim entryCall As String = fields.Callsign.Trim().ToUpperInvariant()
        Dim callSentTill As Boolean = _lastSentHisCall.Length > 0 AndAlso
                                      entryCall = _lastSentHisCall
        ' True when the entry now holds a different call from the one the exchange was delivered
        ' to.
        Dim exchangeSentTill As Boolean = entryCall.Length > 0 AndAlso
                                          _deliveredCall.Length > 0 AndAlso
                                          entryCall <> _deliveredCall
        ' STANDARD style only. A delivered exchange still counts for the same call, or for a new
        ' call once any part of a report has been typed.
        Dim esmExchSent As Boolean = _cfg.Style.Id = "standard" AndAlso _exchangeDelivered AndAlso entryCall.Length > 0 AndAlso
            (Not exchangeSentTill OrElse Not ReceivedReportEmpty(fields))
        ' In run mode the sent-flags below count only while this is true. Editing the entry call
        ' away from the call last sent closes them and the ESM sequence starts over. S&P never
        ' closes them.
        Dim callsOpen As Boolean = Not EffectiveRunMode OrElse callSentTill OrElse
            esmExchSent OrElse (QsoHasActivePartner AndAlso _lastSentHisCall.Length = 0)
        Dim partner = PartnerOp()
        Dim fillAsk As Boolean = partner IsNot Nothing AndAlso partner.State = QsoOperatorState.WaitingFillResend
        ' The partner has sent its info and is the op already logged, so it is waiting for the
        ' final.
        Dim finalAsk As Boolean = partner IsNot Nothing AndAlso partner.State = QsoOperatorState.SentInfo AndAlso
                                  ReferenceEquals(partner, _loggedOp)
        Return New EsmState() With {
            .IsRunMode = EffectiveRunMode,
            .CallsignEmpty = String.IsNullOrWhiteSpace(fields.Callsign),
            .ExchangeValid = IsExchangeValid(fields),
            .HisCallSent = HisCallSent AndAlso callsOpen,
            .ExchSent = (ExchSent AndAlso callsOpen) OrElse esmExchSent,
            .TuSent = TuSent AndAlso callsOpen,
            .IsDupe = IsDupe(fields.Callsign),
            .PartnerAwaitsFill = fillAsk,
            .PartnerAwaitsFinal = finalAsk
        }
    End Function

    Private Shared Function ReceivedReportEmpty(fields As QsoEntryFieldsSnapshot) As Boolean
        Return String.IsNullOrWhiteSpace(fields.RstRcvd) AndAlso
               String.IsNullOrWhiteSpace(fields.OpName) AndAlso
               String.IsNullOrWhiteSpace(fields.Qth)
    End Function

    Private Function IsQsoExchangeValid(fields As QsoEntryFieldsSnapshot) As Boolean
        Dim rst As String = NormalizeRst(fields.RstRcvd)
        ' Accepted only if 2 or 3 digits remain after normalising: "59" and "599" pass, "5" fails.
        Dim rstValid As Boolean = rst.Length >= 2 AndAlso rst.Length <= 3 AndAlso rst.All(AddressOf Char.IsDigit)
        ' These styles need only the RST.
        If _cfg.Style.Id = "rst" OrElse _cfg.Style.Id = "standard" Then Return rstValid
        Dim partner = OperatorForLog(fields)

        If _cfg.Style.QthIsReference Then
            ' The reference is needed when the partner requires one, or, with
            ' no partner, when the user is the chaser.
            Dim chaser As Boolean = If(_vfo IsNot Nothing, Not EffectiveRunMode,
                                  _cfg.QsoMode = QsoTrainerMode.SearchPounce)
            Dim needsRef = If(partner IsNot Nothing, partner.RequiresReference, chaser)
            Return rstValid AndAlso (Not needsRef OrElse Not String.IsNullOrWhiteSpace(fields.Qth))
        Else
            ' Name and QTH are needed unless the partner sent its exchange
            ' without revealing them.
            Dim needsName As Boolean = True, needsQth As Boolean = True
            If partner IsNot Nothing AndAlso partner.HasSentExchange Then
                needsName = partner.RevealedName
                needsQth = partner.RevealedQth
            End If
            Dim nameField As Boolean = Not needsName OrElse Not String.IsNullOrWhiteSpace(fields.OpName)
            Dim qthField As Boolean = Not needsQth OrElse Not String.IsNullOrWhiteSpace(fields.Qth)
            Return rstValid AndAlso nameField AndAlso qthField
        End If
    End Function

    Private Function QsoNoteDoubleAtKeyUp() As Boolean
        ' Only under full duplex does sounding over the partner mark a double. A flag set earlier
        ' at key-down is also returned.
        If QsoPartnerSounding AndAlso Not QsoLevel.PoliteHalfDuplex Then _userDoubledDuringPartnerTx = True
        Return _userDoubledDuringPartnerTx
    End Function

    ''' <summary>The user's own transmission has started: under polite
    ''' half-duplex a still-sounding partner is cut off.</summary>
    Private Sub QsoOwnTxStarted()
        If QsoLevel.PoliteHalfDuplex AndAlso QsoPartnerSounding Then
            ' Cutting is done through the router's partner abort.
            _pool?.CutPartnerVoice(AddressOf _router.AbortPartner)
        End If
    End Sub

    Private Sub QsoPaddleKeyingChanged(active As Boolean)
        ' under full duplex a key-down while the partner sounds means a doubled turn

        If active AndAlso QsoPartnerSounding AndAlso Not QsoLevel.PoliteHalfDuplex Then
            _userDoubledDuringPartnerTx = True
        End If
    End Sub

    ''' <summary>A paddle over keyed while the partner was sending is not
    ''' copied: logs it, tells the user and arms the recovery nudge.</summary>
    Private Function QsoPaddleOverDoubled(rawText As String) As Boolean
        If Not _userDoubledDuringPartnerTx Then Return False
        ' The flag is cleared so one doubled over is reported only once.
        _userDoubledDuringPartnerTx = False
        Dim who = If(PartnerOp()?.Persona.Callsign, "THE STATION")
        LogLine("TX", $"(PADDLE) {rawText}  (DOUBLED — NOT HEARD)")
        PostNote($"DOUBLED — {who} DID NOT COPY")
        ' The doubled text is discarded rather than kept in the input.
        Post(Sub() _userInput = "")
        ArmDoubleRecoveryNudge(PartnerOp())
        Return True
    End Function

    Private Function QsoFreeTextDoubled() As Boolean
        If Not _userDoubledDuringPartnerTx Then Return False
        _userDoubledDuringPartnerTx = False
        Dim who = If(PartnerOp()?.Persona.Callsign, "THE STATION")
        PostNote($"DOUBLED — {who} DID NOT COPY")
        ArmDoubleRecoveryNudge(PartnerOp())
        Return True
    End Function

    Private Sub DispatchQsoBatch(batch As List(Of PendingOwnTx), ct As CancellationToken)
        Dim anyDoubled = batch.Any(Function(b) b.Doubled)
        ' The flag is cleared before the check, so the whole batch is reported once. If any item
        ' in it doubled, the batch gets no reaction at all.
        _userDoubledDuringPartnerTx = False
        If anyDoubled Then
            Dim who = If(PartnerOp()?.Persona.Callsign, "THE STATION")
            PostNote($"DOUBLED — {who} DID NOT COPY")
            ArmDoubleRecoveryNudge(PartnerOp())
            Return
        End If
        ' The user's real responses — what they actually keyed, so an over
        ' wins over the screen semantics of the key they pressed.
        Dim action = CombineStackedActions(batch)
        Dim raw As String = StripKeyingMarkup(String.Join(" ", batch.Select(Function(b) b.Text)))
        ' The last item's call is the one the over was aimed at.
        Dim partnerCall As String = batch(batch.Count - 1).SentCall

        Dim parsed = ClassCwIntentParser.Parse(TokensFromText(raw), BuildQsoVocabularyContext())
        Dim paramQuery As String = Nothing
        Dim paramSpeed As String = Nothing
        ' A recognised parse overrides the key's screen meaning. Its partner call is used only
        ' when the batch carried none.
        If parsed.Action <> QsoUserActionKind.Other Then
            If action <> parsed.Action Then LogLine("··", $"KEYBOARD OVER READ AS {parsed.Action} (KEY MEANT {action})")
            action = parsed.Action
            paramQuery = If(parsed.QueryElement.Length > 0, parsed.QueryElement, Nothing)
            paramSpeed = If(parsed.SpeedRequest.Length > 0, parsed.SpeedRequest, Nothing)
            If String.IsNullOrWhiteSpace(partnerCall) AndAlso parsed.PartnerCallText.Length > 0 Then partnerCall = parsed.PartnerCallText
        End If

        Dim name As String = If(parsed.NameValue.Length > 0, parsed.NameValue, NameHeardIn(raw))
        ' The parsed QTH is used first. If the raw text merely mentions a QTH, the user's own QTH
        ' is taken, upper-cased. Otherwise the QTH is empty.
        Dim qth As String = If(parsed.QthValue.Length > 0, parsed.QthValue,
                               If(QthHeardIn(raw), If(_cfg.MyQth, "").Trim().ToUpperInvariant(), ""))
        Dim hasQth As Boolean = qth.Length > 0
        Dim rst As String = If(parsed.Rst.Length > 0, parsed.Rst, RstHeardIn(raw))
        ' Update the brevity estimate and note which exchange fields the user
        ' has sent so far in this QSO.
        ObserveUserStyle(raw, action, name IsNot Nothing, hasQth)
        ' These cumulative flags are only ever set here. ResetQsoSessionState clears them.
        If Not String.IsNullOrEmpty(rst) Then _userCumRst = True
        If Not String.IsNullOrEmpty(name) Then _userCumName = True
        If hasQth Then _userCumQth = True
        If ClassCwIntentParser.CarriesNumericExchange(raw) Then _userCumNr = True
        ' A CQ that follows a TU in the same over is a courtesy close.
        Dim courtesy As Boolean = action = QsoUserActionKind.Cq AndAlso
                                  ((Not parsed.TuBeforeCq AndAlso batch.Any(Function(b) b.Action = QsoUserActionKind.Tu)) OrElse parsed.TuBeforeCq)
        FireReaction(ReactQsoAsync(action, partnerCall, Nothing, OwnCallHeardIn(raw), name, hasQth, ct, paramQuery, courtesy, paramSpeed, rst, qth, raw, OverHandsOver(raw)))
    End Sub

    ''' <summary>Builds the parser's vocabulary for this QSO: the partner's call,
    ''' the pile-up's calls and — with no partner — the calls of the stations
    ''' near the VFO; the style and level set how forgiving matching is.</summary>
    Private Function BuildQsoVocabularyContext() As CwVocabularyContext
        Dim op = ActiveOp()
        ' The partner comes first. Then the pile-up calls, deduplicated by exact, case-sensitive
        ' match.
        Dim mine As New List(Of String)
        If op IsNot Nothing Then mine.Add(op.Persona.Callsign)
        For Each c In QsoPileUpSnapshot()
            If Not mine.Contains(c.Persona.Callsign) Then mine.Add(c.Persona.Callsign)
        Next
        Dim band = _band
        Dim vfo = _vfo
        ' Band stations around the transmit frequency, within a span of 400, are added only when
        ' there is no partner to match against.
        If op Is Nothing AndAlso band IsNot Nothing AndAlso vfo IsNot Nothing Then
            For Each onAir In band.StationsWithin(vfo.TxHz, 400)
                If Not mine.Contains(onAir.Persona.Callsign) Then mine.Add(onAir.Persona.Callsign)
            Next
        End If
        Return New CwVocabularyContext() With {
            .UserCall = _cfg.MyCall,
            .PartnerCall = If(op?.Persona.Callsign, ""),
            .CandidateCalls = mine,
            .StyleId = _cfg.Style.Id,
            .Leniency = QsoLevel.FuzzyLeniency,
            .UserName = _cfg.MyName
        }
    End Function

End Class
End Namespace
