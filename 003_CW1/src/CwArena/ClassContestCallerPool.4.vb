' Decides whether a simulated band station answers the user's search-and-pounce call and, if it
' does, turns it into an active caller that ReactActiveAsync then drives.
' TryEngageBandStationAsync runs a chain of refusals: no station, wrong call, wrong contest side,
' busy, doubled, worked before, unheard and members-only. Only then does it park the pool's other
' callers under _lock and start the user QSO. The helpers play single lines for an active caller
' or a one-shot voice, and one-shot keys sit in _oneShotVoices under the same lock. A QRL defense
' makes whoever holds the frequency object to the user.
Namespace CW1
Partial Friend Class ClassContestCallerPool

    ''' <summary>
    ''' Returns Nothing when no band station applies to this action, False when a station was
    ''' addressed but did not take the QSO, and otherwise the result of ReactActiveAsync.
    ''' </summary>
    Private Async Function TryEngageBandStationAsync(action As QsoUserActionKind, sent As String, overSentNumeric As Boolean, overSentReport As Boolean, Optional overSentMyCall As Boolean = False) As Task(Of Boolean?)
        Dim band = _cfg.Band
        Dim vfo = _cfg.Vfo
        If band Is Nothing OrElse vfo Is Nothing Then Return Nothing

        Dim station = band.NearestStation(vfo.TxHz, HeldReplyGraceMs)
        Dim notMyCall = action <> QsoUserActionKind.MyCall
        If station Is Nothing Then
            ' Only a MyCall action reports that nobody answers; other actions fall through as
            ' Nothing.
            If notMyCall Then Return Nothing
            ' A second lookup with 2000 separates a station that is close but not tuned in from an
            ' empty frequency, and picks the matching hint.
            If band.NearestStation(vfo.TxHz, 2000) IsNot Nothing Then
                _note("NOBODY ANSWERS — TUNE THE VFO ONTO THE STATION (RIT DOES NOT MOVE YOUR TX)")
            Else
                _note("NOBODY ANSWERS — NO STATION ON THIS FREQUENCY")
            End If
            Return False
        End If

        ' A non-MyCall send whose callsign match penalty against this station is above 2 (for
        ' example 3) is treated as not meant for it.
        If notMyCall AndAlso ClassQsoSimOperator.CallMatchPenaltyWithFragments(sent, station.Persona.Callsign) > 2 Then Return Nothing

        Dim partnerCall = station.Persona.Callsign
        If Not station.WorksUser Then
            _logLine("··", String.Format("S&P: {0} IS ON YOUR SIDE OF THE CONTEST — NO ANSWER", partnerCall))
            _note(String.Format("NO ANSWER — {0} WORKS ONLY THE OTHER SIDE", partnerCall))
            Return False
        End If

        Dim pileWon = False
        Dim caughtPart As String = Nothing
        ' A station in a ghost QSO accepts only a MyCall while its pile is open. The awaited
        ' decision is Nothing when the user was never picked, False when another caller won, and
        ' True when the user won. On a win, any partial call heard is kept in caughtPart.
        If station.State = ArenaBandStationState.GhostQso Then
            If notMyCall OrElse Not station.PileOpen Then
                _note(String.Format("{0} IS WORKING SOMEBODY ELSE — WAIT FOR HIS TU", partnerCall))
                Return False
            End If
            Dim offer = CreateUserCallOffer(station)
            If Not station.OfferUserCall(offer) Then
                _note(String.Format("{0} IS WORKING SOMEBODY ELSE — WAIT FOR HIS TU", partnerCall))
                Return False
            End If
            _logLine("··", String.Format("S&P: CALLING {0} ON TOP OF HIS PILE-UP — {1} {2:+#;-#;0} HZ",
                                         partnerCall, ClassQsoContentGenerator.SMeter(offer.Amplitude), offer.OffsetHz))
            Dim decision = Await station.AwaitUserCallDecisionAsync(offer, _ct)
            If _ct.IsCancellationRequested Then Return False
            If Not decision.HasValue Then
                _logLine("··", String.Format("S&P: {0} NEVER PICKED FROM HIS PILE-UP — CALL WITHDRAWN", partnerCall))
                _note(String.Format("{0} DID NOT COME BACK TO YOU — CALL AGAIN", partnerCall))
                Return False
            End If
            If Not decision.Value Then
                _logLine("··", String.Format("S&P: {0} TOOK {1} OUT OF THE PILE-UP", partnerCall, station.LastPileWinner))
                _note(String.Format("{0} GOT IN — LOUDER OR IN THE CLEAR; CALL AGAIN AFTER HIS TU", station.LastPileWinner))
                Return False
            End If
            _logLine("··", String.Format("S&P: {0} TOOK ME OUT OF THE PILE-UP{1}", partnerCall,
                                         If(offer.PartialCall IsNot Nothing, String.Format(" — CAUGHT {0}", offer.PartialCall), "")))
            pileWon = True
            caughtPart = offer.PartialCall
        ElseIf station.State <> ArenaBandStationState.Cq Then
            Return False
        End If

        ' A pile winner skips the doubling check because the station just chose the user.
        ' Otherwise, calling while it transmits, or without hearing most of its last over, counts
        ' as doubled.
        If Not pileWon Then
            If station.IsTransmitting OrElse
               Not HeardMostOfOver((station.LastOverEndedUtc - _userTxStartUtc).TotalMilliseconds, UserOverMs()) Then
                _note(String.Format("DOUBLED — {0} WAS STILL SENDING; CALL WHEN HE LISTENS", partnerCall))
                Return False
            End If
        End If

        ' The caller copies the station's frequency, amplitude and fading so that playback matches
        ' the band signal. Patience and Skill are fixed.
        Dim caller As New ClassContestCaller(station.Persona, station.Op) With {
            .State = ContestCallerState.Active,
            .FrequencyHz = station.FrequencyHz,
            .Amplitude = station.Amplitude,
            .QsbPercent = station.QsbPercent,
            .FlutterPercent = station.FlutterPercent,
            .BandStation = station,
            .Patience = 10,
            .Skill = 2
        }

        ' Needs the IsWorked callback to report the call as logged and a roll under QsoB4Share.
        ' About 80% of replies are the plain form and 20% add TU.
        If _cfg.IsWorked IsNot Nothing AndAlso _cfg.IsWorked.Invoke(partnerCall) AndAlso
           _rnd.NextDouble() < _cfg.QsoB4Share Then
            Dim qsob4 = If(_rnd.NextDouble() < 0.8,
                           String.Format("{0} QSOB4", _cfg.UserCall),
                           String.Format("{0} QSOB4 TU", _cfg.UserCall))
            ' A pile winner answers through the new caller, which is then removed. Otherwise the
            ' station interjects.
            If pileWon Then
                Await PlayActiveLineAsync(caller, qsob4)
                RemoveCaller(caller)
            Else
                station.Interject(qsob4)
            End If
            _logLine("··", String.Format("S&P: {0} ANSWERS QSOB4 (WORKED BEFORE)", partnerCall))
            _note(String.Format("{0} SAYS QSOB4 — ALREADY IN YOUR LOG", partnerCall))
            Return False
        End If

        ' Applies only when the pile was not won. Half the time the station starts a ghost QSO,
        ' and otherwise it calls CQ again.
        If Not pileWon AndAlso _rnd.NextDouble() < _cfg.UnheardCallShare Then
            If _rnd.NextDouble() < 0.5 Then
                station.RequestGhostQso()
                _logLine("··", String.Format("S&P: {0} DID NOT HEAR THE CALL — SOMEBODY LOUDER", partnerCall))
                _note(String.Format("SOMEBODY LOUDER GOT IN FIRST — CALL AGAIN WHEN {0} IS FREE", partnerCall))
            Else
                station.Interject(station.Op.CqText())
                _logLine("··", String.Format("S&P: {0} DID NOT HEAR THE CALL — CQ AGAIN", partnerCall))
                _note(String.Format("{0} DID NOT HEAR YOU — HE CALLS CQ AGAIN; CALL AGAIN", partnerCall))
            End If
            Return False
        End If

        ' Only in the contest with Id "focm", when the user sends no number and the persona is a
        ' club member, rolled against MembersOnlyRefusalShare.
        If _cfg.Contest IsNot Nothing AndAlso _cfg.Contest.Id = "focm" AndAlso
           Not _cfg.UserSendsNumber AndAlso station.Persona.ClubMember AndAlso
           _rnd.NextDouble() < MembersOnlyRefusalShare Then
            Dim refusal = ClassQsoContentGenerator.MembersOnlyRefusal(_cfg.UserCall)
            If pileWon Then
                Await PlayActiveLineAsync(caller, refusal)
                RemoveCaller(caller)
            Else
                station.Interject(refusal)
            End If
            _logLine("··", String.Format("S&P: {0} WORKS FOC MEMBERS ONLY", partnerCall))
            Return False
        End If

        ' Every active caller is demoted to waiting and every waiting caller is parked, so the new
        ' caller is the only active one. The standby and last-completed markers are cleared.
        SyncLock _lock
            For Each other In _callers
                If other.State = ContestCallerState.Active Then
                    other.State = ContestCallerState.Waiting
                End If
                If other.State = ContestCallerState.Waiting Then
                    other.Parked = True
                End If
            Next
            _callers.Add(caller)
            _standingBy = Nothing
            _lastCompleted = Nothing
        End SyncLock

        station.BeginUserQso()
        _logLine("··", String.Format("S&P: CALLING {0} @ {1}", partnerCall, ClassArenaVfo.Format(station.FrequencyHz)))

        ' A partial call caught in the pile always forces a query. Otherwise one roll is split
        ' into bands. With MyCallQueryShare 0.1 and MyCallBustShare 0.05, a roll of 0.07 asks,
        ' 0.12 busts one character, and 0.3 copies cleanly.
        If action = QsoUserActionKind.MyCall Then
            Dim partCall As String = Nothing
            Dim asks = False
            If caughtPart IsNot Nothing Then
                partCall = caughtPart
                asks = True
            Else
                Dim roll = _rnd.NextDouble()
                If roll < _cfg.MyCallQueryShare Then
                    asks = True
                    partCall = ClassArenaBandStation.PartOfCall(_cfg.UserCall, _rnd.NextDouble() < 0.5, _rnd)
                ElseIf roll < _cfg.MyCallQueryShare + _cfg.MyCallBustShare Then
                    caller.BustedMyCall = MangleOneChar(_cfg.UserCall)
                    _logLine("··", String.Format("S&P: {0} COPIED THE CALL AS {1}", partnerCall, caller.BustedMyCall))
                End If
            End If

            If asks Then
                caller.NeedsMyCallAgain = True
                ' With PartialAnswerShare the station answers using the fragment and carries on to
                ' ReactActiveAsync. Otherwise it plays a query, arms a nudge and returns False, so
                ' the user must send again.
                If partCall IsNot Nothing AndAlso _rnd.NextDouble() < _cfg.PartialAnswerShare Then
                    caller.PartialMyCall = partCall
                    _logLine("··", String.Format("S&P: {0} CAUGHT ONLY {1} OF THE CALL — ANSWERS WITH IT", partnerCall, partCall))
                Else
                    _logLine("··", String.Format("S&P: {0} CAUGHT ONLY PART OF THE CALL — ASKS", partnerCall))
                    Await PlayActiveLineAsync(caller, PickMyCallQuery(partCall))
                    ArmActiveNudge(caller)
                    Return False
                End If
            End If
        End If

        Return Await ReactActiveAsync(caller, action, sent, overSentNumeric, Nothing, overSentReport, overSentMyCall)
    End Function

    ''' <summary>
    ''' Waits a paced random delay built from 150 to 599. If Slept reports the wait was cut short,
    ''' nothing plays. Sounding is cleared in Finally even when playback throws.
    ''' </summary>
    Private Async Function PlayActiveLineAsync(caller As ClassContestCaller, text As String) As Task
        If Not Await ClassArenaQuietWait.Slept(Pace(150 + _rnd.Next(450)), _ct) Then Return
        caller.Sounding = True
        Try
            Await PlayCallerAsync(caller, text)
        Finally
            caller.Sounding = False
        End Try
    End Function

    ''' <summary>
    ''' The key stays in _oneShotVoices only while playback runs, and Finally removes it under _lock
    ''' even after an exception or cancellation.
    ''' </summary>
    Private Async Function PlayOneShotAsync(key As Object, text As String, wpm As Integer, pitchOffsetHz As Integer, amplitude As Double, fistVariationPercent As Double, stationHz As Long) As Task
        SyncLock _lock
            _oneShotVoices.Add(key)
        End SyncLock
        Try
            Await _audio.PlayStationAsync(key, text, wpm, pitchOffsetHz, amplitude, fistVariationPercent,
                                          0.0, 0.0, 3.0, 0.0, 0.0, 0.0, 2.0, stationHz, Nothing)
        Finally
            SyncLock _lock
                _oneShotVoices.Remove(key)
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' With a band configured, only the band occupant interjects, and the method returns without
    ''' consulting ActiveOccupant. Without one, the active occupant's defense is played and awaited
    ''' before the note.
    ''' </summary>
    Friend Async Function DefendAgainstQsyAsync() As Task
        If _cfg.Band IsNot Nothing Then
            Dim bandStation = BandOccupant()
            If bandStation IsNot Nothing Then
                bandStation.Interject(ClassQsoContentGenerator.Instance.BuildQrlDefense(bandStation.Persona))
                _note(String.Format("{0} WAS THERE FIRST — TUNE TO A CLEAR SPOT (QRL? AGN)", bandStation.Persona.Callsign))
            End If
            Return
        End If

        Dim occupant = ActiveOccupant()
        If occupant Is Nothing Then Return
        Await PlayOccupantAsync(occupant, ClassQsoContentGenerator.Instance.BuildQrlDefense(occupant.Persona))
        _note(String.Format("{0} WAS THERE FIRST — FIND A NEW SPOT (QRL? AGN)", occupant.Persona.Callsign))
    End Function

End Class
End Namespace
