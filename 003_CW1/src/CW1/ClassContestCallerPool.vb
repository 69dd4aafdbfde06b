Namespace CW1
Partial Friend Class ClassContestCallerPool

#Region "Voice"

    Private Async Function PlayCallerAsync(caller As ClassContestCaller, text As String) As Task(Of Boolean)
        text = caller.ShapeText(text)
        ' ConfirmAtTuAsync sizes its wait from OverText, so this must hold the shaped text, not
        ' the raw text.
        caller.OverText = text
        _logLine.Invoke("RXh", $"{caller.Persona.Callsign}: {text}")
        _stationText.Invoke(If(_cfg.Policy.Conversational, "", caller.Persona.Callsign), text)
        ' A QRM stranger who is asking whether the frequency is in use and
        ' can hear this over gets woken.
        Dim ep = _qrmEpisode
        ' Read once into a local so the checks and the Release act on the same episode even if the
        ' field is replaced meanwhile.
        If ep IsNot Nothing AndAlso ep.AskingQrl AndAlso Not ep.Transmitting AndAlso
           StrangerHears(ep, caller.FrequencyHz) Then
            ep.HeardTraffic = True
            ep.Wake.Release()
        End If
        ' Cleared before playback so a cut left from an earlier over cannot fail this one. Both
        ' the return value and the confirmation gate read it.
        caller.VoiceCut = False
        caller.KeySpans = ClassArenaBand.MorseKeySpans(text, caller.Persona.Wpm)
        caller.OverStartedUtc = DateTime.UtcNow
        ' The partner voice, when set, replaces the base synthesis.
        Dim partnerVoice = _cfg.PartnerVoice
        Dim ok As Boolean
        If partnerVoice IsNot Nothing Then
            ok = Await partnerVoice(caller, text)
        Else
            ok = Await _audio.PlayStationAsync(
                caller, text, caller.Persona.Wpm, caller.PitchOffsetHz,
                caller.Amplitude, caller.Persona.FistVariationPercent,
                caller.QsbPercent, caller.FlutterPercent,
                caller.Persona.DotDashRatio, caller.Persona.KeyClickPercent,
                caller.Persona.ChirpShiftHz, caller.Persona.HumPercent,
                caller.Persona.KeyEnvelopeMs, caller.FrequencyHz, Nothing)
        End If
        ' The base synthesis' playback tail is taken off the sounding end.
        caller.SoundingEndedUtc = DateTime.UtcNow _
            .AddMilliseconds(-(If(partnerVoice Is Nothing,
                                  _audio.LastOverTailMs(caller), 0)))
        ' "Completed" = the over played through and was not cut.
        Return ok AndAlso Not caller.VoiceCut
    End Function

    ''' <summary>
    ''' The confirmation gate: hold the caller until the over has had time to
    ''' be copied (<see cref="ConfirmationMs"/> plus the lead-in), then confirm
    ''' only if the wait ran out before the over's playback resolved and no
    ''' station over cut us short. Skipped when no confirmation handler is set
    ''' or the confirmation time is negative.
    ''' </summary>
    Private Async Function ConfirmAtTuAsync(caller As ClassContestCaller,
                                            play As Task(Of Boolean)) As Task
        Dim confirmed = _cfg.QsoConfirmed
        If confirmed Is Nothing Then Return
        Dim ms = ConfirmationMs(caller.OverText, caller.Persona.Wpm)
        If ms < 0 Then Return
        Dim slept = ClassArenaQuietWait.Slept(ms + ConfirmLeadMs, _ct)
        ' Stop waiting the instant the over's playback resolves.
        Dim first = Await Task.WhenAny(play, slept)
        ' If playback resolves first, nothing is confirmed, even when it played through uncut.
        ' Only a timed wait that wins and reports True can confirm.
        If first IsNot play AndAlso slept.Result AndAlso Not caller.VoiceCut Then
            SyncLock _lock
                ' Set before the handler runs, so it stays recorded even if the handler throws.
                _lastCompleted = caller
            End SyncLock
            ' A failing handler is logged, not rethrown, so this task still completes normally.
            Try
                confirmed(caller)
            Catch ex As Exception
                _logLine.Invoke("!!", $"QSO CONFIRMED HANDLER FAILED: {ex.Message}")
            End Try
        End If
    End Function

#End Region

End Class
End Namespace
