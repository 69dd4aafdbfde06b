Namespace CW1
Partial Public Class ClassContestArenaEngine
    ' ══════════════════════════════════════════════════════════════════
    '  Smart TX shortcuts — F-key dispatching
    ' ══════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' Jouent le texte d'un fantôme de bande à la fréquence <paramref name="st"/>
    ''' + <c>ghost.OffsetHz</c>, exactement comme une station classique
    ''' (voix awakée via <see cref="ClassBandAudio.PlayStationAsync"/>) mais
    ''' avec l'identité et le profil WPM déterministes du <paramref name="ghost"/>.
    ''' Pas de backlog retardé : les fantômes sont purement audio.
    ''' </summary>
    Private Async Function PlayBandGhostAsync(st As ClassArenaBandStation,
                                              ghost As ArenaBandGhost,
                                              text As String) As Task(Of Boolean)
        ' When the engine is stopped this returns False without logging or playing anything.
        If Not _IsRunning Then Return False
        Dim identity = ghost.Persona
        ' The ghost's offset moves it off the station's frequency, e.g. 7,025,000 + 300 gives
        ' 7,025,300 Hz. This sum is also what the audibility check uses.
        Dim voiceFreqHz = st.FrequencyHz + ghost.OffsetHz
        ' RX bandeau : situationnel (donner des tuilages ne sert à rien).
        If _bandAudio.IsAudible(voiceFreqHz) Then
            ' Only audible ghosts are logged and shown as text. Inaudible ones still play audio
            ' below.
            LogLine("RXb", $"{identity.Callsign} @ {ClassArenaVfo.Format(voiceFreqHz)}: {text}")
            PostStationText(identity.Callsign, text)
        End If

        ' A fresh object gives this playback its own identity, so PlayStationAsync and
        ' ReleaseVoice refer to this voice alone.
        Dim voice As Object = New Object()
        Try
            Return Await _bandAudio.PlayStationAsync(
                voice, text,
                identity.Wpm, 0,
                ghost.HeardAmplitude,
                identity.FistVariationPercent,
                0.0,
                ghost.FlutterPercent,
                identity.DotDashRatio,
                identity.KeyClickPercent,
                identity.ChirpShiftHz,
                identity.HumPercent,
                identity.KeyEnvelopeMs,
                voiceFreqHz,
                Nothing
            )
        Finally
            ' In Finally so the voice is released even when playback throws or is cancelled.
            _bandAudio.ReleaseVoice(voice)
        End Try
    End Function

    ''' <summary>Envoie la touche <paramref name="index"/> du F-key set via dispatch intelligent (transmet + réagit).</summary>
    Public Async Function SendFunctionKeyAsync(index As Integer,
                                               keySet As QsoFunctionKeySet,
                                               fields As QsoEntryFieldsSnapshot,
                                               Optional onCompleted As System.Action = Nothing) As Task Implements IQsoTrainingEngine.SendFunctionKeyAsync
        ' Every guard returns silently, so a refused key press leaves all state unchanged.
        If Not IsRunning OrElse _cfg Is Nothing OrElse RefuseKeyboardInPaddleCompetition("F-KEY") Then Return
        ' The index is zero-based. Out-of-range values are ignored, not thrown.
        If index < 0 OrElse index >= keySet.Keys.Count Then Return
        Dim result = ClassCwMessageMacros.ExpandMacros(keySet.Keys(index).Message, BuildMacroContext(fields, keySet.ExchangeOverride))
        ' An empty expansion returns before any state flag changes, so nothing is sent and nothing
        ' is committed.
        If String.IsNullOrWhiteSpace(result.Text) Then Return

        ' CQ committed when F5 is sent on-air (contacts log on the ON-AIR tab
        ' must land under the CQ section) — reset the serial BEFORE transmit.
        If index = 4 Then
            _loggedQsoSerialOnAir = 0
            _HisCallSent = True
            _TuSent = False
            ' Callsign must not be Nothing, or Trim throws after the flags above are already
            ' changed.
            _lastSentHisCall = fields.Callsign.Trim.ToUpperInvariant
        End If

        ' Committing a MANUAL pounce (F4 — call is on the air) : open the
        ' 20 s offender-correction window (does nothing for CQ Run's F4, the
        ' called CQ itself).
        If index = 3 AndAlso Not EffectiveRunMode Then OpenSearchPounceAttempt()

        ' Marquer ExchSent DÈS le dispatch du F1 / F6 — sinon le clone
        ' auto-déclenche un envoi auto d'échange dès la première lettre
        ' tapée (bug "F1 puis call → F1 redémarre").
        If index = 1 OrElse index = 5 Then _ExchSent = True
        ' Set before transmitting, so the flag holds even if the transmission is cut short.
        If index = 2 Then _TuSent = True

        ' ESM : corriger l'indicatif reçu avant l'envoi du TU
        Dim finalText = If(index = 2 AndAlso EsmEnabled,
                               ApplyCorrectedCall(result.Text, fields.Callsign), result.Text)

        ' Identifier si la macro utilise ! ou {HISCALL} → signal de réaction appelé
        Dim pk = keySet.Keys(index).Message
        ' The raw macro is checked, not the expanded text, because expansion replaces the
        ' {HISCALL} token.
        Dim needsCallReaction = pk IsNot Nothing AndAlso
                                (pk.Contains("!") OrElse pk.Contains("{HISCALL}"))
        ' Mode QSO/SP OU Call-For-Pounce (index=3) : pattern QSO = toutes les
        ' touches actives sauf F-TU. F-TU est géré à part par SendTuAndLogAsync.
        ' Hors-pounce (Run / S&P normal), les touches gardent leur sémantique
        ' historique (F-CQ ⇒ Cq appelé ⇒ station appelante, etc.).
        Await TransmitOwnAndReactAsync(finalText,
                                       If(IsQsoStyleSession, SemanticForQsoKey(index, finalText), SemanticForKey(index)),
                                       fields,
                                       If(needsCallReaction, fields.Callsign, ""), onCompleted)
    End Function

    ''' <summary>
    ''' Répétition : rejoue <see cref="_lastOwnText"/> avec sa sémantique
    ''' d'origine. Utilisé par <c>F7</c> ET par le clic sur le numéro de série
    ''' d'une carte ESM. S'appuie sur <see cref="_lastOwnText"/>,
    ''' donc ne repasse PAS par <see cref="SendFunctionKeyAsync"/> et ne fait
    ''' rien s'il n'y a rien à rejouer.
    ''' </summary>
    Public Async Function RepeatLastAsync(fields As QsoEntryFieldsSnapshot) As Task
        ' Nothing is sent when there is no previous text. The replay reuses the stored action kind
        ' and passes no reaction call.
        If Not IsRunning OrElse String.IsNullOrEmpty(_lastOwnText) OrElse
           RefuseKeyboardInPaddleCompetition("REPEAT") Then Return
        ' On NE reset PAS le buffer RX : _lastOwnText affiché à l'opérateur
        ' y reste. Le sélecteur de message décide du contenu du TX —
        ' pas du RX.
        Await TransmitOwnAndReactAsync(_lastOwnText, _lastOwnAction, fields, "", Nothing)
    End Function

    ''' <summary>
    ''' F4 : envoie le HISCALL via càpi, puis F-échange enchaîné via le
    ''' same pipeline que F-TU (transmission unique avec callback qui
    ''' d'appeler la station et F-échange).
    ''' </summary>
    Public Async Function SendHisCallAndExchAsync(keySet As QsoFunctionKeySet,
                                                   fields As QsoEntryFieldsSnapshot,
                                                   Optional onCallSent As System.Action = Nothing) As Task Implements IQsoTrainingEngine.SendHisCallAndExchAsync
        ' Unlike SendFunctionKeyAsync, this path has no empty-text guard before the QRZ check.
        If Not IsRunning OrElse _cfg Is Nothing OrElse RefuseKeyboardInPaddleCompetition("HIS CALL + EXCHANGE") Then Return
        ' Both keys ("{HISCALL}" and the exchange key, normally "{RST} {NR}",
        ' or "{HISNR}" for the grid custom-exchange layout) are expanded in a
        ' single ExpandMacros call so seeded #NNN tokens advance by 2.
        Dim ctx = BuildMacroContext(fields, keySet.ExchangeOverride)
        ' This needs at least five keys, because indexes 4 and 1 are read without a bounds check.
        Dim cSent = ClassCwMessageMacros.ExpandMacros(keySet.Keys(4).Message, ctx)
        Dim exSent = ClassCwMessageMacros.ExpandMacros(keySet.Keys(1).Message, ctx)

        ' This returns before the call and exchange flags are set, so a QRZ query leaves the QSO
        ' state untouched.
        If PendingOwnTx.IsQrzQuery(cSent.Text) Then
            ' Fallback : N1MM n'aura pas d'indicatif → F4 devient un QRZ?.
            ResetInterruptedTxProgress()
            Await TransmitOwnAndReactAsync(cSent.Text, QsoUserActionKind.Cq, fields, "", Nothing)
            Return
        End If

        ' His call IS transmitted now (F4 sent) — reset the on-air serial
        ' so the contact-log card starts fresh while the operator keeps
        ' typing the call.
        _loggedQsoSerialOnAir = 0

        ' F4 peut committer F1 (exchange) en même temps : entrée contact-log
        ' dès que les deux segments partent sur l'air. On reset les numéros
        ' de série pour anticiper l'envoi du F-Ech suivant.
        _HisCallSent  = True
        _ExchSent     = True
        _TuSent       = False
        _lastSentHisCall = fields.Callsign.Trim.ToUpperInvariant

        ' Si l'une ou les deux macros sont vides — on tombe sur le parcours
        ' unitaire simple (un envoi par touche). Le caller a
        ' déjà filtré cette situation, mais double sécurité ici.
        If String.IsNullOrWhiteSpace(cSent.Text) OrElse String.IsNullOrWhiteSpace(exSent.Text) Then
            ' Combiner ce qui est disponible, en silence si partial.
            Await TransmitOwnAndReactAsync(
                (cSent.Text & " " & exSent.Text).Trim(),
                QsoUserActionKind.HisCallAndExchange, fields, cSent.Text, onCallSent)
            ' The call text is still passed as the reaction call, even when it is the empty half.
            Return
        End If

        ' Enchaînement : F4 (sans réaction — c'est la station qu'on appelle qui
        ' réagira) puis F1 (son échange). Les deux TX sont lancés avant d'être
        ' awaités l'un après l'autre : chaque TransmitOwnAndReactAsync séquence
        ' ses appels opérateur.
        Dim callTask = TransmitOwnAndReactAsync(cSent.Text,
                                               QsoUserActionKind.HisCallOnly, fields, cSent.Text, onCallSent)
        ' Both transmissions are already started. If callTask throws, exchangeTask is never
        ' awaited and its exception goes unobserved.
        Dim exchangeTask = TransmitOwnAndReactAsync(exSent.Text,
                                                    QsoUserActionKind.ExchangeOnly, fields, "", Nothing)
        Await callTask
        Await exchangeTask
    End Function

    ''' <summary>
    ''' F2 (TU) : envoie uniquement F2 (+ ESM corrigé si activé) et LOG
    ''' automatiquement l'échange dans les statistiques — c'est la touche
    ''' "end of QSO" pour l'opérateur, elle joint les deux. Pas de cascade
    ''' de réaction (c'est un acquittement, pas un nouvel échange).
    ''' </summary>
    Public Async Function SendTuAndLogAsync(keySet As QsoFunctionKeySet, fields As QsoEntryFieldsSnapshot) As Task Implements IQsoTrainingEngine.SendTuAndLogAsync
        If Not IsRunning OrElse _cfg Is Nothing OrElse RefuseKeyboardInPaddleCompetition("TU + LOG") Then Return

        ' This needs at least three keys, because index 2 is read without a bounds check.
        Dim resTu = ClassCwMessageMacros.ExpandMacros(keySet.Keys(2).Message, BuildMacroContext(fields, keySet.ExchangeOverride))
        ' ESM : le reçu corrigé est envoyé par le F2 TU
        Dim tuFinal = ApplyCorrectedCall(resTu.Text, fields.Callsign)

        ' Enregistrer l'échange dans RunStats (F2 est aussi le LOG)
        LogQso(fields)

        ' The contact is logged before this transmission, so a stopped or failed send does not
        ' undo the log entry.
        Await TransmitOwnAndReactAsync(tuFinal, QsoUserActionKind.Tu, fields, "", Nothing)
    End Function

End Class
End Namespace
