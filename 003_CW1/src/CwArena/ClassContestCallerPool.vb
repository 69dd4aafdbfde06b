' Keeps the pile of contest callers answering the user, plus the stray stations and QRM strangers
' sharing the user's transmit frequency. Callers live in one list guarded by `_lock` and move
' between Waiting, Active and Gone; each method takes a snapshot or makes its change under the
' lock, then does audio and logging outside it. A caller left behind by a VFO move leaves the
' list, keeps running on its own cancellable background task, and can be reclaimed once the VFO
' returns within 400 Hz. Audio queries combine list callers, the left-behind caller and one-shot
' voices into what is keyed right now. Band changes and stops retire every caller at once.
Imports System.Threading

Namespace CW1

    Partial Friend Class ClassContestCallerPool

        Private ReadOnly _cfg As ContestPoolConfig
        Private ReadOnly _audio As ClassContestBandAudio
        Private ReadOnly _createPersona As Func(Of QsoPersona)
        Private ReadOnly _note As Action(Of String)
        Private ReadOnly _logLine As Action(Of String, String)
        ''' <summary>
        ''' Guards `_callers`, `_standingBy`, `_missedUserOver`, `_oneShotVoices`, the user-transmit
        ''' timing fields and the split fields; the callers' State is also changed under it.
        ''' </summary>
        Private ReadOnly _lock As New Object()
        Private ReadOnly _callers As New List(Of ClassContestCaller)()

        Private _ct As CancellationToken

        Private _userTransmitting As Boolean

        ''' <summary>
        ''' Emptied whenever all callers are retired, so no stale entries survive a band change or
        ''' stop.
        ''' </summary>
        Private ReadOnly _missedUserOver As New HashSet(Of ClassContestCaller)()

        ''' <summary>
        ''' A stranger waiting between sends blocks on Wake; it is released when the user protests
        ''' during its gap, when the user sends traffic while it asks "QRL?", or when the band is
        ''' cleared.
        ''' </summary>
        Private Class QrmEpisodeState
            Public Persona As QsoPersona
            Public Transmitting As Boolean      ' its sending is on the air now
            Public AskingQrl As Boolean         ' it is waiting for YOUR "QRL?"
            Public Protested As Boolean
            Public HeardTraffic As Boolean      ' the user worked other stations while it waited
            Public Deaf As Boolean              ' the user's CQ covered it
            Public StationHz As Long            ' where its carrier sits
            Public LeftBehind As Boolean        ' the user moved away from it
            Public ReadOnly Wake As New SemaphoreSlim(0)
        End Class
        ''' <summary>
        ''' Read without the lock into a local copy before use, so a concurrent replacement does not
        ''' change the episode mid-method.
        ''' </summary>
        Private _qrmEpisode As QrmEpisodeState

        ''' <summary>
        ''' Expires lazily: `ActiveOccupant` drops it on the first read after ExpiresUtc.
        ''' </summary>
        Private _occupant As FrequencyOccupant
        Private Class FrequencyOccupant
            Public Persona As QsoPersona
            Public ExpiresUtc As DateTime     ' decays if you don't work him
            Public Protests As Integer
            Public Wpm As Integer
            Public PitchHz As Integer
            Public Amp As Double
        End Class

        ''' <summary>
        ''' Also passed as the span argument to the band's station lookups around the TX frequency.
        ''' </summary>
        Private Const HeldReplyGraceMs As Integer = 400

        ''' <summary>
        ''' The three user-transmit fields are read together under `_lock` in `UserOverNow` so
        ''' start, end and the keyed flag form one consistent snapshot.
        ''' </summary>
        Private _userTxStartUtc As DateTime
        Private _userHasTransmitted As Boolean
        Private _userTxEndUtc As DateTime

        Private _splitClustersHz As List(Of Double)
        Private _splitHotSpotHz As Double

        ''' <summary>
        ''' In `PickMyCallQuery`, a roll below this share yields a partial call query when the user
        ''' call has at least four characters.
        ''' </summary>
        Friend Const ListeningAnnouncementFollowShare As Double = 0.6
        Private _standingBy As ClassContestCaller
        Private _leftBehind As ClassContestCaller
        Private _leftBehindCts As CancellationTokenSource
        Private ReadOnly _oneShotVoices As New HashSet(Of Object)()
        Private Shared ReadOnly _rnd As New Random()

        ''' <summary>
        ''' If an Active partner exists, only it slows down; otherwise every Waiting caller does.
        ''' Callers in missed are skipped, and a caller whose `QrsWpm` result is not lower keeps its
        ''' speed with no log line.
        ''' </summary>
        Private Sub SlowDownForQrs(missed As HashSet(Of ClassContestCaller))
            Dim targets As List(Of ClassContestCaller)
            SyncLock _lock
                ' The targets are chosen under the lock but slowed outside it, so `QrsWpm` and
                ' logging never run while the lock is held.
                Dim partner = _callers.FirstOrDefault(Function(c) c.State = ContestCallerState.Active)
                If partner Is Nothing Then
                    targets = _callers.Where(Function(c) c.State = ContestCallerState.Waiting).ToList()
                Else
                    targets = New List(Of ClassContestCaller)
                    targets.Add(partner)
                End If
            End SyncLock
            For Each caller In targets
                If missed Is Nothing OrElse Not missed.Contains(caller) Then
                    Dim oldWpm = caller.Persona.Wpm
                    Dim newWpm = ClassQsoSimOperator.QrsWpm(oldWpm)
                    If newWpm < oldWpm Then
                        caller.Persona.Wpm = newWpm
                        _logLine("··", String.Format("{0} QRS {1} → {2} WPM", caller.Persona.Callsign, oldWpm, newWpm))
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Applies only in an FOC contest. At most one caller is refused per call: the first in
        ''' list order that `MatchesUnclubbedPrefix` accepts for the sent words. The refused caller
        ''' is removed, and the next opening is scheduled 500 ms later. True means someone left.
        ''' </summary>
        Private Function RefuseNonMember(sent As String, missed As HashSet(Of ClassContestCaller)) As Boolean
            If _cfg.Contest Is Nothing OrElse Not _cfg.Contest.IsFocContest Then Return False
            ' Empty entries are dropped so repeated spaces never produce blank words for the
            ' prefix match.
            Dim words = sent.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim refused As ClassContestCaller
            SyncLock _lock
                refused = _callers.Where(Function(c) MatchesUnclubbedPrefix(c, missed, words)).FirstOrDefault()
            End SyncLock
            If refused Is Nothing Then Return False
            _logLine("··", String.Format("{0} LEAVES — MEMBERS ONLY", refused.Persona.Callsign))
            RemoveCaller(refused)
            OnQsoOpeningAfter(500, False)
            Return True
        End Function

        ''' <summary>
        ''' A caller still waiting for the user's TU is reported as unconfirmed before it
        ''' disappears. State, list and standby are changed under the lock; the voice and
        ''' band-station QSO are ended outside it.
        ''' </summary>
        Private Sub RemoveCaller(caller As ClassContestCaller)
            If caller.AwaitingTuConfirm Then
                caller.AwaitingTuConfirm = False
                _logLine("··", String.Format("{0} NEVER GOT YOUR TU — THE QSO IS NOT IN ITS LOG", caller.Persona.Callsign))
                _cfg.QsoNotConfirmed?.Invoke(caller.Persona.Callsign)
            End If
            SyncLock _lock
                caller.State = ContestCallerState.Gone
                _callers.Remove(caller)
                If _standingBy Is caller Then _standingBy = Nothing
            End SyncLock
            _audio.ReleaseVoice(caller)
            caller.BandStation?.EndUserQso()
        End Sub

        Friend ReadOnly Property LeftBehind As ClassContestCaller
            Get
                Return _leftBehind
            End Get
        End Property

        ''' <summary>
        ''' Does nothing unless the caller, its band station and the VFO all exist. The caller
        ''' leaves `_callers` but is set to Waiting, not Gone, so `TryResumeLeftBehind` can bring it
        ''' back.
        ''' </summary>
        Friend Sub LeaveBandCallerBehind(caller As ClassContestCaller)
            If caller IsNot Nothing AndAlso caller.BandStation IsNot Nothing AndAlso _cfg.Vfo IsNot Nothing Then
                Dim callsign = caller.Persona.Callsign
                _note(String.Format("{0} CANNOT HEAR YOU — YOU TUNED AWAY FROM ITS FREQUENCY", callsign))
                _logLine("··", String.Format("{0} LEFT BEHIND (TX {1})", callsign, ClassArenaVfo.Format(_cfg.Vfo.TxHz)))
                SyncLock _lock
                    _callers.Remove(caller)
                    caller.State = ContestCallerState.Waiting
                    If _standingBy Is caller Then _standingBy = Nothing
                End SyncLock
                ' Cancels any earlier left-behind task first, so this method never leaves two of
                ' these tasks running.
                StopLeftBehind()
                _leftBehind = caller
                ' Linking to `_ct` means cancelling the pool's token also stops the left-behind
                ' task.
                Dim cts = CancellationTokenSource.CreateLinkedTokenSource(_ct)
                _leftBehindCts = cts
                Dim token = cts.Token
                ' Policy and user call are copied into locals so the task keeps the values current
                ' at hand-off.
                Dim policy = _cfg.Policy
                Dim userCall = _cfg.UserCall
                Task.Run(Function() RunLeftBehindAsync(policy, token, caller, userCall, callsign), token)
            End If
        End Sub

        ''' <summary>
        ''' Resumes only when the VFO is within 400 Hz of the station: station 7,025,000 with TX
        ''' 7,025,350 gives 350, so it resumes; TX 7,025,450 gives 450, so it does not.
        ''' </summary>
        Friend Function TryResumeLeftBehind() As ClassContestCaller
            Dim caller = _leftBehind
            If caller Is Nothing OrElse caller.BandStation Is Nothing OrElse _cfg.Vfo Is Nothing Then Return Nothing
            If Math.Abs(caller.BandStation.FrequencyHz - _cfg.Vfo.TxHz) > 400L Then Return Nothing
            ' The compare-exchange lets only one concurrent claimer take the caller; a racing call
            ' finds `_leftBehind` already changed and gets Nothing.
            If Interlocked.CompareExchange(Of ClassContestCaller)(_leftBehind, Nothing, caller) IsNot caller Then Return Nothing
            StopLeftBehind()
            _logLine("··", String.Format("{0} HEARS YOU AGAIN — THE QSO GOES ON", caller.Persona.Callsign))
            Return caller
        End Function

        Private Sub StopLeftBehind()
            ' Exchanging to Nothing first means only one caller ever cancels and disposes a given
            ' source.
            Dim cts = Interlocked.Exchange(Of CancellationTokenSource)(_leftBehindCts, Nothing)
            If cts IsNot Nothing Then
                Try
                    cts.Cancel()
                Catch ex As ObjectDisposedException
                End Try
                cts.Dispose()
            End If
        End Sub

        ''' <summary>
        ''' Offset is TX minus station frequency, e.g. TX 7,025,300 against a station at 7,025,000
        ''' gives +300. A NaN configured amplitude falls back to the station's own. If the recorded
        ''' start lies in the future, the offer is dated one second back from now.
        ''' </summary>
        Friend Function CreateUserCallOffer(st As ClassArenaBandStation) As ArenaBandUserCall
            Dim nowUtc = DateTime.UtcNow
            Return New ArenaBandUserCall With {
                .Callsign = _cfg.UserCall,
                .Amplitude = If(Double.IsNaN(_cfg.UserSignalAmplitude), st.Amplitude, _cfg.UserSignalAmplitude),
                .OffsetHz = CInt(_cfg.Vfo.TxHz - st.FrequencyHz),
                .StartedUtc = If(_userTxStartUtc <= nowUtc, _userTxStartUtc, nowUtc.AddMilliseconds(-1000)),
                .EndedUtc = nowUtc}
        End Function

        ''' <summary>
        ''' Returns Nothing when there is no VFO or the recorded start is in the future. An unkeyed
        ''' user counts only if an over ended after its start and within the last 1000 ms: ended 800
        ''' ms ago returns that over; 1200 ms ago returns Nothing. While keyed, EndedUtc is now.
        ''' </summary>
        Friend Function UserOverNow(st As ClassArenaBandStation) As ArenaBandUserCall
            Dim vfo = _cfg.Vfo
            If vfo Is Nothing Then Return Nothing
            Dim nowUtc = DateTime.UtcNow
            Dim transmitting As Boolean
            Dim startUtc, endUtc As DateTime
            SyncLock _lock
                transmitting = _userTransmitting
                startUtc = _userTxStartUtc
                endUtc = _userTxEndUtc
            End SyncLock
            If startUtc > nowUtc Then Return Nothing
            If Not transmitting AndAlso (endUtc < startUtc OrElse (nowUtc - endUtc).TotalMilliseconds > 1000) Then Return Nothing
            Return New ArenaBandUserCall With {
                .Callsign = _cfg.UserCall,
                .Amplitude = If(Double.IsNaN(_cfg.UserSignalAmplitude), st.Amplitude, _cfg.UserSignalAmplitude),
                .OffsetHz = CInt(vfo.TxHz - st.FrequencyHz),
                .StartedUtc = startUtc,
                .EndedUtc = If(transmitting, nowUtc, endUtc)}
        End Function

        ''' <summary>
        ''' A caught fragment is echoed, doubled 30% of the time. Otherwise, for "W1ABC" with roll
        ''' 0.2, n is 2 or 3 and the prefix ("W1" or "W1A") is asked; with roll 0.5, the suffix
        ''' ("BC" or "ABC"). Rolls from 0.6 give "?", "QRZ?", "CL?" or "AGN?" at 0.75/0.85/0.95 cut
        ''' points. Calls under four characters fall straight to "?" for any roll below 0.75.
        ''' </summary>
        Private Function PickMyCallQuery(Optional caught As String = Nothing) As String
            If Not String.IsNullOrEmpty(caught) Then
                Return If(_rnd.NextDouble() < 0.3, String.Format("{0}? {1}?", caught, caught), String.Format("{0}?", caught))
            End If
            ' A Nothing user call is treated as empty, which always skips the partial-call branch.
            Dim myCall = If(_cfg.UserCall, "").Trim().ToUpperInvariant()
            Dim roll = _rnd.NextDouble()
            If myCall.Length >= 4 AndAlso roll < ListeningAnnouncementFollowShare Then
                Dim n = Math.Min(myCall.Length - 1, 2 + _rnd.Next(2))
                Dim part = If(roll < 0.35, myCall.Substring(0, n), myCall.Substring(myCall.Length - n))
                Return If(_rnd.NextDouble() < 0.3, String.Format("{0}? {1}?", part, part), String.Format("{0}?", part))
            ElseIf roll < 0.75 Then
                Return "?"
            ElseIf roll < 0.85 Then
                Return "QRZ?"
            ElseIf roll < 0.95 Then
                Return "CL?"
            Else
                Return "AGN?"
            End If
        End Function

        ''' <summary>
        ''' Returns the last completed caller's band station only if it is within 400 Hz of TX and
        ''' Idle.
        ''' </summary>
        Private Function LastWorkedBandStationInRange() As ClassArenaBandStation
            Dim vfo = _cfg.Vfo
            Dim st = LastCompletedCaller?.BandStation
            If st Is Nothing OrElse vfo Is Nothing Then Return Nothing
            If Math.Abs(st.FrequencyHz - vfo.TxHz) > 400L Then Return Nothing
            If st.State <> ArenaBandStationState.Idle Then Return Nothing
            Return st
        End Function

        ''' <summary>
        ''' Returns (frequency, amplitude) for everything audibly keyed now. Candidates are list
        ''' callers that are sounding, not Gone and on a positive frequency, plus the left-behind
        ''' caller (not in `_callers`) and registered one-shot voices. The audio engine's keyed
        ''' state wins. Otherwise a caller's own `IsKeyingAt` decides, and a voice with no caller
        ''' counts as keyed.
        ''' </summary>
        Friend Function SoundingCallers() As List(Of (Long, Double))
            Dim keyed As Boolean
            Dim result As New List(Of (Long, Double))
            Dim voices = _audio.SoundingVoices()
            Dim candidates As New List(Of (Object, Long, Double, ClassContestCaller))
            SyncLock _lock
                For Each caller In _callers
                    If caller.Sounding AndAlso caller.State <> ContestCallerState.Gone AndAlso caller.FrequencyHz > 0L Then
                        candidates.Add((CObj(caller), caller.FrequencyHz, caller.Amplitude, caller))
                    End If
                Next
                Dim behind = _leftBehind
                If behind IsNot Nothing AndAlso behind.Sounding AndAlso behind.FrequencyHz > 0L Then
                    candidates.Add((CObj(behind), behind.FrequencyHz, behind.Amplitude, behind))
                End If
                For Each voice In voices
                    If voice.Item2 > 0L AndAlso _oneShotVoices.Contains(voice.Item1) Then
                        candidates.Add((voice.Item1, voice.Item2, CDbl(voice.Item3), CType(Nothing, ClassContestCaller)))
                    End If
                Next
            End SyncLock
            ' One timestamp is used for every candidate so all keying checks refer to the same
            ' instant.
            Dim nowUtc = DateTime.UtcNow
            For Each candidate In candidates
                If Not _audio.TryVoiceKeyed(candidate.Item1, keyed) Then
                    keyed = If(candidate.Item4 IsNot Nothing, candidate.Item4.IsKeyingAt(nowUtc), True)
                End If
                If keyed Then
                    result.Add((candidate.Item2, candidate.Item3))
                End If
            Next
            ' The QRM carrier is included only when it has a positive frequency and an amplitude
            ' above 0.005.
            Dim qrm = _audio.QrmCarrier()
            If qrm.Item1 > 0L AndAlso qrm.Item2 > 0.005 Then
                result.Add((qrm.Item1, qrm.Item2))
            End If
            Return result
        End Function

        ' Per-band reset for a split-pile-size change.
        Friend Sub ResetForBandChange(splitPileSize As Integer)
            SyncLock _lock
                _cfg.SplitPileSize = splitPileSize
                ' Clusters and hot spot are reset together under the lock, so no reader pairs the
                ' new pile size with old split data.
                _splitClustersHz = Nothing
                _splitHotSpotHz = Double.NaN
            End SyncLock
        End Sub

        ''' <summary>
        ''' Unlike `StopAll`, leaves audio stations running but ends any QRM episode: marking it
        ''' LeftBehind and releasing Wake lets the waiting stranger observe the move.
        ''' </summary>
        Friend Sub ClearForBandChange()
            SyncLock _lock
                RetireAllCallersLocked()
            End SyncLock
            _occupant = Nothing
            Dim ep = _qrmEpisode
            If ep IsNot Nothing Then ep.LeftBehind = True : ep.Wake.Release()
        End Sub

        Public Sub StopAll()
            SyncLock _lock
                RetireAllCallersLocked()
            End SyncLock
            _occupant = Nothing
            _audio.StopAllStations()
        End Sub

        ' Must run under _lock.
        Private Sub RetireAllCallersLocked()
            For Each c In _callers
                c.State = ContestCallerState.Gone
                c.Parked = False
                c.InteractionSeq += 1
                c.ReplyTimerSeq += 1
            Next
            _callers.Clear()
            _missedUserOver.Clear()
            _standingBy = Nothing
        End Sub

        ''' <summary>
        ''' Nearest station around the TX frequency, excluding one already in a user QSO or moving
        ''' away.
        ''' </summary>
        Private Function BandOccupant() As ClassArenaBandStation
            If _cfg.Band Is Nothing OrElse _cfg.Vfo Is Nothing Then Return Nothing
            Dim st = _cfg.Band.NearestStation(_cfg.Vfo.TxHz, HeldReplyGraceMs)
            If st Is Nothing OrElse st.State = ArenaBandStationState.UserQso Then Return Nothing
            If st.State = ArenaBandStationState.Moving Then Return Nothing
            Return st
        End Function

        ''' <summary>
        ''' Every station within the span that is checking the frequency is asked to move, and the
        ''' move is both logged and shown to the user.
        ''' </summary>
        Friend Sub AnswerStationsCheckingFrequency()
            Dim band = _cfg.Band
            Dim vfo = _cfg.Vfo
            If band IsNot Nothing AndAlso vfo IsNot Nothing Then
                For Each st In band.StationsWithin(vfo.TxHz, HeldReplyGraceMs)
                    If st.IsCheckingFrequency Then
                        st.RequestMove()
                        _logLine("··", String.Format("{0} ASKED QRL? HERE AND HEARD YOU — IT MOVES ON", st.Persona.Callsign))
                        _note(String.Format("{0} HEARD YOU — IT LOOKS FOR ANOTHER SPOT", st.Persona.Callsign))
                    End If
                Next
            End If
        End Sub

        Private Function ActiveOccupant() As FrequencyOccupant
            Dim occ = _occupant
            If occ Is Nothing Then Return Nothing
            If DateTime.UtcNow > occ.ExpiresUtc Then
                _occupant = Nothing
                Return Nothing
            End If
            Return occ
        End Function

        ''' <summary>
        ''' Both base chances are scaled together, e.g. heavy QRM with a band scale of 1 gives
        ''' (0.0129, 0.0066).
        ''' </summary>
        Friend Function QrmChancesPerSecond() As (Double, Double)
            Dim scale = If(_cfg.QrmHeavy, 3.0, 1.0) * BandArrivalScale()
            Return (0.0043 * scale, 0.0022 * scale)
        End Function

        ''' <summary>
        ''' Becomes False permanently once the user has transmitted at all, even if the band still
        ''' keeps the spot clear.
        ''' </summary>
        Friend Function StartFrequencyStillFree() As Boolean
            Dim band = _cfg.Band
            Dim vfo = _cfg.Vfo
            If band Is Nothing OrElse vfo Is Nothing Then Return False
            SyncLock _lock
                If _userHasTransmitted Then Return False
            End SyncLock
            Return band.IsKeptClear(vfo.TxHz)
        End Function

        ''' <summary>
        ''' Roll 0–2 asks "QRL?" (doubled when pair is set) and is the only case returning True; 3–5
        ''' sends longCq; anything else claims the frequency, chosen by claimRoll 0–4, 5–7 or
        ''' higher.
        ''' </summary>
        Friend Shared Function QrmStrangerOpening(roll As Integer, pair As Boolean, claimRoll As Integer, longCq As String) As (String, Boolean)
            Select Case roll
                Case 0 To 2
                    Return (If(pair, "QRL? QRL?", "QRL?"), True)
                Case 3 To 5
                    Return (longCq, False)
                Case Else
                    Select Case claimRoll
                        Case 0 To 4
                            Return ("QRL QSY", False)
                        Case 5 To 7
                            Return ("QRL PSE QSY", False)
                        Case Else
                            Return ("QRL QRL", False)
                    End Select
            End Select
        End Function

        Private Function CreateBystanderPersona() As QsoPersona
            ' Without a bystander factory, the general persona factory is used.
            Dim create = _cfg.CreateBystander
            If create Is Nothing Then
                Return _createPersona.Invoke()
            End If
            Return create.Invoke()
        End Function

        Public ReadOnly Property Conversational As Boolean
            Get
                Return _cfg.Policy.Conversational
            End Get
        End Property

        ''' <summary>
        ''' Keeps at most one Active caller: any current partner is marked Gone, removed, and has
        ''' its voice released after the lock. If the caller is already Active, it is itself
        ''' displaced, re-added as Active, and its voice is released below.
        ''' </summary>
        Friend Sub AddPartner(caller As ClassContestCaller)
            Dim displaced As List(Of ClassContestCaller)
            SyncLock _lock
                displaced = _callers.Where(Function(c) c.State = ContestCallerState.Active).ToList()
                For Each old In displaced
                    old.State = ContestCallerState.Gone
                    _callers.Remove(old)
                Next
                caller.State = ContestCallerState.Active
                caller.Parked = False
                caller.QuietNudges = 0
                If Not _callers.Contains(caller) Then
                    _callers.Add(caller)
                End If
            End SyncLock
            For Each old In displaced
                If _audio IsNot Nothing Then
                    _audio.ReleaseVoice(old)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Nothing is ignored, and a caller already in the list is not added twice.
        ''' </summary>
        Friend Sub AddWaitingCaller(caller As ClassContestCaller)
            If caller IsNot Nothing Then
                SyncLock _lock
                    caller.State = ContestCallerState.Waiting
                    If Not _callers.Contains(caller) Then
                        _callers.Add(caller)
                    End If
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Unlike `RemoveCaller`, neither reports an unconfirmed TU nor ends the band station's
        ''' user QSO.
        ''' </summary>
        Friend Sub RemovePartner(caller As ClassContestCaller)
            If caller IsNot Nothing Then
                SyncLock _lock
                    caller.State = ContestCallerState.Gone
                    _callers.Remove(caller)
                    If _standingBy Is caller Then _standingBy = Nothing
                End SyncLock
                If _audio IsNot Nothing Then
                    _audio.ReleaseVoice(caller)
                End If
            End If
        End Sub

        Friend ReadOnly Property PartnerSounding As Boolean
            Get
                SyncLock _lock
                    Return _callers.Any(Function(c) c.State = ContestCallerState.Active AndAlso c.Sounding)
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Each sounding partner is flagged VoiceCut. With a partner voice configured, abortSeam
        ''' runs once per such partner; otherwise the partner's audio voice is released.
        ''' </summary>
        Friend Sub CutPartnerVoice(abortSeam As Action)
            Dim partners As List(Of ClassContestCaller)
            SyncLock _lock
                partners = _callers.Where(Function(c) c.State = ContestCallerState.Active AndAlso c.Sounding).ToList()
            End SyncLock
            For Each partner In partners
                partner.VoiceCut = True
                If _cfg.PartnerVoice IsNot Nothing Then
                    If abortSeam IsNot Nothing Then
                        abortSeam.Invoke()
                    End If
                ElseIf _audio IsNot Nothing Then
                    _audio.ReleaseVoice(partner)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns True when the user's action is taken by the QRM stranger rather than passed on.
        ''' A stranger that cannot hear the user's TX frequency is ignored. QSY/QRL sent while it is
        ''' still keyed and not deaf only earns a hint. Sent while it is deaf, the protest is
        ''' recorded without waking it; sent in its gap, the protest is recorded and wakes it.
        ''' </summary>
        Friend Function OfferToQrmStranger(action As QsoUserActionKind, partnerActive As Boolean) As Boolean
            Dim ep = _qrmEpisode
            If ep IsNot Nothing AndAlso Not StrangerHears(ep, UserTxHz()) Then
                ep = Nothing
            End If
            If ep IsNot Nothing AndAlso (action = QsoUserActionKind.Qsy OrElse action = QsoUserActionKind.Qrl) Then
                If ep.Transmitting AndAlso Not ep.Deaf Then
                    _note("THE STRANGER IS STILL TRANSMITTING — TIME YOUR PROTEST INTO ITS GAP")
                ElseIf ep.Transmitting Then
                    ep.Protested = True
                Else
                    ep.Protested = True
                    ep.Wake.Release()
                End If
                Return True
            End If
            ' A silent stranger notes that traffic was heard. If it was asking "QRL?", it is
            ' woken, and with no active partner, a TU, other, question or (in conversational mode)
            ' how-copy action is treated as the reply to it.
            If ep IsNot Nothing AndAlso Not ep.Transmitting Then
                ep.HeardTraffic = True
                If ep.AskingQrl Then
                    ep.Wake.Release()
                    If Not partnerActive Then
                        If action = QsoUserActionKind.Tu OrElse action = QsoUserActionKind.Other OrElse
                           action = QsoUserActionKind.QuestionMark OrElse
                           (Conversational AndAlso action = QsoUserActionKind.HowCopy) Then
                            Return True
                        End If
                    End If
                End If
            End If
            Return False
        End Function

    End Class

End Namespace
