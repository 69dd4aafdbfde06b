Namespace CW1

    Partial Public Class ClassContestArenaEngine
        Implements IQsoTrainingEngine

        ''' <summary>
        ''' Plays only while running and only if this caller is still the current partner and still
        ''' calling CQ; otherwise returns False without transmitting.
        ''' </summary>
        Private Async Function PlaySpCqAsync(caller As ClassContestCaller, text As String) As Task(Of Boolean)
            If Not IsRunning OrElse Not IsCurrentPartner(caller.Op) OrElse caller.Op.State <> QsoOperatorState.Cqing Then Return False
            Dim result = Await PlayQsoPartnerAsync(caller, text)
            ' The marks are taken after the await, so they hold the TX times of the transmission
            ' just played.
            _spOwnMark = _lastPartnerTxUtc
            _spUserMark = _lastOwnTxUtc
            Return result
        End Function

        ''' <summary>
        ''' A user call to the band station nearest our TX frequency. Declines to engage
        ''' a station that is no longer free. True = the QSO is engaged; False = the call
        ''' failed; Nothing = the call was not meant for this station.
        ''' </summary>
        Private Async Function EngageQsoBandStationAsync(action As QsoUserActionKind, sentCallText As String,
                                                         ct As System.Threading.CancellationToken) As Task(Of Boolean?)
            ' Reads the fields once so the awaits below keep working on the same band, VFO and
            ' pool.
            Dim band = _band
            Dim vfo = _vfo
            Dim contestPool = _pool
            If band Is Nothing OrElse vfo Is Nothing Then Return Nothing
            Dim userCallsAway = action = QsoUserActionKind.MyCall OrElse
                                action = QsoUserActionKind.HisCallOnly OrElse
                                action = QsoUserActionKind.HisCallAndExchange
            Dim st = band.NearestStation(vfo.TxHz, 400)
            If st Is Nothing Then
                ' With no station in range, only a plain MyCall gets a note; any other action
                ' returns Nothing, meaning the call was not meant for this station.
                If action <> QsoUserActionKind.MyCall Then Return Nothing
                ' A station beyond 400 Hz but within the wider distance means the user is near one
                ' but has not tuned onto it.
                If band.NearestStation(vfo.TxHz, KeptClearReleaseDistanceHz) IsNot Nothing Then
                    PostNote("NOBODY ANSWERS — TUNE THE VFO ONTO THE STATION (RIT DOES NOT MOVE YOUR TX)")
                Else
                    PostNote("NOBODY ANSWERS — NO STATION ON THIS FREQUENCY")
                End If
                Return False
            End If
            Dim theirCallsign = st.Persona.Callsign
            Dim heard = If(sentCallText, "").Trim().ToUpperInvariant()
            If action = QsoUserActionKind.HisCallOnly OrElse action = QsoUserActionKind.HisCallAndExchange Then
                ' He answers only when the call we sent is close enough to his own.
                If heard.Length > 0 AndAlso ClassQsoSimOperator.CallMatchPenaltyWithFragments(heard, theirCallsign) > 2 Then
                    Return Nothing
                End If
            End If
            ' THE S&P TARGET CAN STILL BE LEFT BEHIND: RESUME IT IN PREFERENCE TO A
            ' FRESH S&P CALL.
            Dim targetCaller = If(contestPool IsNot Nothing, contestPool.LeftBehind, Nothing)
            ' Resumes only if the left-behind target is this very station object; if the resume
            ' yields Nothing, a fresh call follows.
            If targetCaller IsNot Nothing AndAlso Object.ReferenceEquals(targetCaller.BandStation, st) Then
                Dim resumed = contestPool.TryResumeLeftBehind()
                If resumed IsNot Nothing Then
                    contestPool.AddPartner(resumed)
                    _currentQsoIsSp = True
                    Return True
                End If
            End If
            Dim tookFromPile = False
            If st.State = ArenaBandStationState.GhostQso Then
                ' WE CALL INTO HIS PILE-UP AND WAIT FOR HIS PICK.
                Dim offer = If(userCallsAway AndAlso st.PileOpen AndAlso contestPool IsNot Nothing,
                               contestPool.CreateUserCallOffer(st), Nothing)
                ' Without a sent call, an open pile and a pool there is no offer, and the station
                ' is treated as busy.
                If offer Is Nothing OrElse Not st.OfferUserCall(offer) Then
                    If userCallsAway Then PostNote($"{theirCallsign} IS IN A QSO — WAIT FOR ITS 73")
                    Return False
                End If
                LogLine("··", $"S&P: CALLING {theirCallsign} ON TOP OF HIS PILE-UP — {ClassQsoContentGenerator.SMeter(offer.Amplitude)} {offer.OffsetHz:+#;-#;0} HZ")
                Dim decision = Await st.AwaitUserCallDecisionAsync(offer, ct)
                If ct.IsCancellationRequested Then Return False
                ' Nothing means he never picked anyone; False means he picked another caller.
                If Not decision.HasValue Then
                    LogLine("··", $"S&P: {theirCallsign} NEVER PICKED FROM HIS PILE-UP — CALL WITHDRAWN")
                    PostNote($"{theirCallsign} DID NOT COME BACK TO YOU — CALL AGAIN")
                    Return False
                End If
                If Not decision.Value Then
                    LogLine("··", $"S&P: {theirCallsign} TOOK {st.LastPileWinner} OUT OF THE PILE-UP")
                    PostNote($"{st.LastPileWinner} GOT IN — LOUDER OR IN THE CLEAR; CALL AGAIN AFTER HIS 73")
                    Return False
                End If
                ' HE TOOK US OUT OF THE PILE-UP — THE QSO IS OURS FROM HERE ON.
                LogLine("··", $"S&P: {theirCallsign} TOOK ME OUT OF THE PILE-UP")
                tookFromPile = True
            ElseIf st.State <> ArenaBandStationState.Ready Then
                ' HE IS ALREADY IN A QSO: WE CANNOT BARGE INTO IT.
                If userCallsAway Then PostNote($"{theirCallsign} IS IN A QSO — WAIT FOR ITS 73")
                Return False
            End If
            ' Once he has taken us from the pile, his own sending no longer loses the call.
            If Not tookFromPile AndAlso st.IsTransmitting Then
                ' HE WAS STILL SENDING WHEN WE CALLED — THE CALL IS LOST.
                PostNote($"DOUBLED — {theirCallsign} WAS STILL SENDING; CALL WHEN HE LISTENS")
                Return False
            End If
            ' A user call: he may have worked us before (QSOB4), or may not hear the call.
            If userCallsAway Then
                ' A dupe that escapes the 75% QSOB4 check still faces the unheard check below
                ' before he answers.
                If IsDupe(theirCallsign) AndAlso _rnd.NextDouble() < 0.75 Then
                    ' The pick from the pile is released before he sends QSOB4.
                    If tookFromPile Then st.EndUserQso() 'retract the call we racked up
                    st.Interject($"{_cfg.MyCall} QSOB4")
                    LogLine("··", $"S&P: {theirCallsign} ANSWERS QSOB4 (WORKED BEFORE)")
                    PostNote($"{theirCallsign} SAYS QSOB4 — ALREADY IN YOUR LOG")
                    Return False
                ElseIf Not tookFromPile AndAlso _rnd.NextDouble() < QsoBandUnheardShare() Then
                    ' Half of the unheard calls put him into a QSO with someone else; the other
                    ' half he calls CQ again.
                    If _rnd.NextDouble() < 0.5 Then
                        st.RequestGhostQso()
                        LogLine("··", $"S&P: {theirCallsign} DID NOT HEAR THE CALL — SOMEBODY LOUDER")
                        PostNote($"SOMEBODY LOUDER GOT IN FIRST — CALL AGAIN WHEN {theirCallsign} IS FREE")
                    Else
                        st.Interject(st.Op.CqText())
                        LogLine("··", $"S&P: {theirCallsign} DID NOT HEAR THE CALL — CQ AGAIN")
                        PostNote($"{theirCallsign} DID NOT HEAR YOU — HE CALLS CQ AGAIN; CALL AGAIN")
                    End If
                    Return False
                End If
            End If
            ' HE ANSWERS US AND BECOMES OUR QSO PARTNER.
            Dim caller = New ClassContestCaller(st.Persona, st.Op) With {
            .FrequencyHz = st.FrequencyHz, .Amplitude = st.Amplitude,
            .QsbPercent = st.QsbPercent, .FlutterPercent = st.FlutterPercent,
            .BandStation = st, .Patience = 10, .Skill = 2}
            If contestPool IsNot Nothing Then contestPool.AddPartner(caller)
            st.BeginUserQso() ' he is in a QSO with us now
            _currentQsoIsSp = True
            LogLine("··", $"S&P: CALLING {theirCallsign} @ {ClassArenaVfo.Format(st.FrequencyHz)}")
            Return True
        End Function

    End Class
End Namespace
