Imports System.Threading

Namespace CW1

    Partial Friend Class ClassContestCallerPool

        Private ReadOnly _stationText As Action(Of String, String)
        Private ReadOnly _fillRequested As Action
        Private ReadOnly _abandoned As Action
        ' The caller whose QSO completed last (for a repeat of its final or a late question).
        Private _lastCompleted As ClassContestCaller

        ''' <summary>How long after its over a caller confirms the QSO at the earliest, in ms.</summary>
        Private Const ConfirmLeadMs As Integer = 300
        ''' <summary>The share of non-members an FOC member refuses.</summary>
        Friend Const MembersOnlyRefusalShare As Double = 0.5

        ''' <param name="cfg">the pool's session settings</param>
        ''' <param name="audio">the band audio the callers are heard through (Nothing: no sound)</param>
        ''' <param name="ct">ends the pool's waits</param>
        ''' <param name="createPersona">makes the next caller</param>
        ''' <param name="note">a note for the conversation</param>
        ''' <param name="logLine">a line of the run log (tag, text)</param>
        ''' <param name="stationText">a station's over for the conversation (call, text)</param>
        ''' <param name="fillRequested">a caller asked for a fill</param>
        ''' <param name="abandoned">a caller gave up on the QSO</param>
        Friend Sub New(cfg As ContestPoolConfig, audio As ClassContestBandAudio, ct As CancellationToken,
                       createPersona As Func(Of QsoPersona), note As Action(Of String), logLine As Action(Of String, String),
                       stationText As Action(Of String, String), fillRequested As Action, abandoned As Action)
            _cfg = If(cfg, New ContestPoolConfig())
            _audio = audio
            _ct = ct
            _createPersona = createPersona
            _note = If(note, Sub(t) Return)
            _logLine = If(logLine, Sub(a, b) Return)
            _stationText = If(stationText, Sub(a, b) Return)
            _fillRequested = If(fillRequested, Sub() Return)
            _abandoned = If(abandoned, Sub() Return)
            ' In an FOC contest the user who sends a number is a member: the callers' words follow.
            ClassQsoContentGenerator.Instance.UserClubMember = _cfg.Contest IsNot Nothing AndAlso _cfg.Contest.IsFocContest AndAlso _cfg.UserSendsNumber
        End Sub

        ''' <summary>The caller the user is working, or Nothing.</summary>
        Friend ReadOnly Property ActiveCaller As ClassContestCaller
            Get
                SyncLock _lock
                    Return _callers.FirstOrDefault(Function(c) c.State = ContestCallerState.Active)
                End SyncLock
            End Get
        End Property

        ''' <summary>The caller in the QSO now, else the one completed last.</summary>
        Friend ReadOnly Property Current As ClassContestCaller
            Get
                Return If(ActiveCaller, _lastCompleted)
            End Get
        End Property

        Friend ReadOnly Property HasActive As Boolean
            Get
                Return ActiveCaller IsNot Nothing
            End Get
        End Property

        Friend ReadOnly Property LastCompletedCaller As ClassContestCaller
            Get
                Return _lastCompleted
            End Get
        End Property

        ''' <summary>QSOs in a row closed without the user's own call: from the third the pile thins,
        ''' from the eighth nobody calls.</summary>
        Friend Property OwnCallGapQsos As Integer

        Private _callersSilenced As Boolean

        ''' <summary>Nobody calls: set so, or from the eighth QSO without the own call.</summary>
        Friend Property CallersSilenced As Boolean
            Get
                Return _callersSilenced OrElse OwnCallGapQsos >= 8
            End Get
            Set(value As Boolean)
                _callersSilenced = value
            End Set
        End Property

        ''' <summary>A delay scaled by the session's pace.</summary>
        Private Function Pace(ms As Integer) As Integer
            Return CInt(Math.Max(0, ms * If(_cfg.PaceScale > 0, _cfg.PaceScale, 1.0)))
        End Function

        ''' <summary>A normal draw around mean, cut at two deviations.</summary>
        Private Shared Function RndGaussLim(mean As Double, deviation As Double) As Double
            Dim u1 = 1.0 - _rnd.NextDouble()
            Dim u2 = _rnd.NextDouble()
            Dim z = Math.Sqrt(-2.0 * Math.Log(u1)) * Math.Cos(2.0 * Math.PI * u2)
            Return mean + deviation * Math.Max(-2.0, Math.Min(2.0, z))
        End Function

        ''' <summary>The call with one character miscopied (a letter for a letter, a digit for a digit).</summary>
        Private Shared Function MangleOneChar(callsign As String, Optional rnd As Random = Nothing) As String
            Dim c = If(callsign, "").ToUpperInvariant().ToCharArray()
            If c.Length = 0 Then Return ""
            rnd = If(rnd, _rnd)
            Dim i = rnd.Next(c.Length)
            Dim pool = If(Char.IsDigit(c(i)), "0123456789", "ABCDEFGHIJKLMNOPQRSTUVWXYZ")
            Dim replacement As Char
            Do
                replacement = pool(rnd.Next(pool.Length))
            Loop While replacement = c(i)
            c(i) = replacement
            Return New String(c)
        End Function

        ''' <summary>When the station's over confirms the QSO: the ms into it at which its TU ends,
        ''' or -1 for an over without a TU.</summary>
        Friend Shared Function ConfirmationMs(text As String, wpm As Integer) As Integer
            Dim words = ClassContestArenaEngine.StripKeyingMarkup(If(text, "")).ToUpperInvariant().Split(" "c)
            Dim tuAt = Array.IndexOf(words, "TU")
            If tuAt < 0 Then Return -1
            Return ClassArenaBand.MorseDurationMs(String.Join(" ", words.Take(tuAt + 1)), wpm)
        End Function

        ''' <summary>The length of the user's last over, in ms (0 before the first).</summary>
        Private Function UserOverMs() As Double
            If Not _userHasTransmitted OrElse _userTxEndUtc < _userTxStartUtc Then Return 0
            Return (_userTxEndUtc - _userTxStartUtc).TotalMilliseconds
        End Function

        ''' <summary>Whether a station that stopped sending this long into the user's over heard most
        ''' of it: at most a third of the over, and no more than 600 ms, went under its own sending.</summary>
        Friend Shared Function HeardMostOfOver(clipMs As Double, overMs As Double) As Boolean
            If overMs <= 0 OrElse clipMs <= 0 Then Return True
            Return clipMs <= Math.Min(overMs / 3.0, 600.0)
        End Function

        ''' <summary>The user's TX frequency (the VFO's, else the band's run frequency).</summary>
        Private Function UserTxHz() As Long
            Dim vfo = _cfg.Vfo
            If vfo IsNot Nothing Then Return vfo.TxHz
            Return If(_cfg.Band?.Segment, ClassArenaBandPlan.Band20).RunStartHz
        End Function

        ''' <summary>The band frequency of a voice at this pitch offset from the user's.</summary>
        Private Function BandHzFor(pitchOffsetHz As Integer) As Long
            Dim vfo = _cfg.Vfo
            Return If(vfo IsNot Nothing, vfo.RxHz, UserTxHz()) + pitchOffsetHz
        End Function

        ''' <summary>Whether a one-shot voice at this frequency is in the user's passband.</summary>
        Private Function OneShotAudible(hz As Long) As Boolean
            Return _audio Is Nothing OrElse _audio.IsAudible(hz)
        End Function

        ''' <summary>Whether the QRM stranger hears a signal on this frequency (within its filter); one
        ''' with no carrier frequency of its own sits on the user's.</summary>
        Private Shared Function StrangerHears(ep As QrmEpisodeState, hz As Long) As Boolean
            Return ep IsNot Nothing AndAlso (ep.StationHz = 0 OrElse Math.Abs(hz - ep.StationHz) <= 500)
        End Function

        ''' <summary>A caller standing by who takes the user's TU (or exchange) as his: it comes back
        ''' into the QSO when it heard the over, for a TU only once it sent its exchange.</summary>
        Private Function TakeStandingBy(heardCallers As IEnumerable(Of ClassContestCaller), onTu As Boolean) As ClassContestCaller
            SyncLock _lock
                Dim st = _standingBy
                If st Is Nothing OrElse st.State = ContestCallerState.Gone Then Return Nothing
                If heardCallers IsNot Nothing AndAlso heardCallers.Contains(st) Then Return Nothing
                If onTu AndAlso Not st.Op.HasSentExchange Then
                    ' A TU closes no QSO that never got his exchange: he calls again with the pile.
                    _standingBy = Nothing
                    st.Op.State = QsoOperatorState.Idle
                    Return Nothing
                End If
                If _callers.Any(Function(c) c.State = ContestCallerState.Active AndAlso c IsNot st) Then Return Nothing
                _standingBy = Nothing
                st.State = ContestCallerState.Active
                st.Parked = False
                Return st
            End SyncLock
        End Function

        ''' <summary>Whether a call query is taken as a check of the station being worked: it misses his
        ''' call by at most half its characters, and no waiting caller fits it better.</summary>
        Private Function IsActiveCallConfirm(checkCall As String, checker As ClassContestCaller,
                                             heardCallers As IEnumerable(Of ClassContestCaller)) As Boolean
            If checker Is Nothing Then Return False
            Dim query = If(checkCall, "").Trim().TrimEnd("?"c).ToUpperInvariant()
            If query.Length < 3 Then Return False
            Dim distance = ClassContestArenaEngine.CallMatcher.Levenshtein(query, checker.Persona.Callsign)
            If distance > checker.Persona.Callsign.Length \ 2 Then Return False
            SyncLock _lock
                Return Not _callers.Any(Function(c) c IsNot checker AndAlso c.State = ContestCallerState.Waiting AndAlso
                                            ClassContestArenaEngine.CallMatcher.Levenshtein(query, c.Persona.Callsign) < distance)
            End SyncLock
        End Function

        ''' <summary>A non-member the user called (a prefix of his call is in the over) and who heard it.</summary>
        Private Function MatchesUnclubbedPrefix(c As ClassContestCaller, missed As HashSet(Of ClassContestCaller), words As String()) As Boolean
            If c Is Nothing OrElse c.Persona.ClubMember OrElse (c.Op IsNot Nothing AndAlso c.Op.ToldContest) Then Return False
            If missed IsNot Nothing AndAlso missed.Contains(c) Then Return False
            Return words.Any(Function(w) w.Length >= 2 AndAlso c.Persona.Callsign.StartsWith(w.TrimEnd("?"c), StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>How strongly callers come in: a weak pile brings fewer.</summary>
        Private Function BandArrivalScale() As Double
            Return If(_cfg.WeakPile, 0.5, 1.0) * Math.Max(1, _cfg.Activity) / 3.0
        End Function

        ''' <summary>How likely a caller copies the user, by the user's strength at his end: S9 gives the
        ''' base, each S-unit less 3 % less, each dB over S9 0.2 % more; deep QSB up to 5 % less; never
        ''' under 80 % of the base.</summary>
        Friend Shared Function CopyProbabilityFor(baseProbability As Double, amplitude As Double, qsbPercent As Double) As Double
            Dim s = ClassQsoContentGenerator.MeterSUnits(amplitude)
            Dim p = baseProbability + If(s < 9, -0.03 * (9 - s), 0.002 * (s - 9)) - 0.05 * Math.Max(0, Math.Min(100, qsbPercent)) / 100.0
            Return Math.Max(0.8 * baseProbability, Math.Min(0.99, p))
        End Function

        ''' <summary>The first re-call window: the operator's reaction time, 2.8 to 4.2 s at 25 WPM (a
        ''' skilled operator at the short end), scaled with the speed, never under 2.4 s.</summary>
        Friend Shared Function FirstReplyWindowMsFor(skill As Integer, speedScale As Double) As Integer
            Dim center = 3400 + (2 - Math.Max(1, Math.Min(3, skill))) * 300
            Dim ms = (center + (_rnd.NextDouble() * 2.0 - 1.0) * 300) * speedScale
            Return CInt(Math.Max(2400, ms))
        End Function

        ''' <summary>A caller's pitch: spread around the user's, at most 150 Hz off.</summary>
        Friend Shared Function RandomCallerPitchHz(centerHz As Double, level As QsoLevelPreset, rnd As Random) As Double
            Dim spread = If(level IsNot Nothing AndAlso level.Id = QsoLevelPreset.BeginnerId, 60.0, 150.0)
            Return centerHz + (rnd.NextDouble() * 2.0 - 1.0) * spread
        End Function

        ''' <summary>When a silent user gets the next nudge from this caller, by the policy.</summary>
        Friend Function NextNudgeDelayMs(caller As ClassContestCaller) As Integer
            Return _cfg.Policy.SilenceNudgeDelayMs(caller.QuietNudges, Not caller.Op.HasSentExchange, _rnd)
        End Function

        ''' <summary>What a caller repeats to a silent user: its whole last over, with the user's call
        ''' (as it copied it) in front.</summary>
        Friend Function SilenceNudgeText(caller As ClassContestCaller) As String
            If caller Is Nothing OrElse String.IsNullOrWhiteSpace(caller.OverText) Then Return Nothing
            Dim heardCall = If(caller.BustedMyCall, If(caller.PartialMyCall, _cfg.UserCall))
            Dim over = caller.OverText.Trim()
            Return If(over.StartsWith(heardCall & " ", StringComparison.OrdinalIgnoreCase), over, heardCall & " " & over)
        End Function

        ''' <summary>A question for the part of the user's call a runner caught: a piece of it (at least
        ''' two characters, never the whole call) and "?".</summary>
        Friend Function MyCallQueryText() As String
            Dim myCall = If(_cfg.UserCall, "").Trim().ToUpperInvariant()
            If myCall.Length < 3 Then Return "?"
            Dim length = 2 + _rnd.Next(myCall.Length - 2)
            Dim start = _rnd.Next(myCall.Length - length + 1)
            Return myCall.Substring(start, length) & "?"
        End Function

    End Class

End Namespace
