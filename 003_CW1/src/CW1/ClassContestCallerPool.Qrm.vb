Imports System.Threading

Namespace CW1
''' <summary>The QRM stranger and the tuner-upper: while a run is on, now and then a station comes
''' onto the user's frequency (QRL?, a long CQ or a claim) or tunes up next to it.</summary>
Partial Friend Class ClassContestCallerPool

    ''' <summary>How many overs a stranger sends that nobody answers before it goes on its way.</summary>
    Private Const QrmStrangerOvers As Integer = 3

    ''' <summary>Rolls the QRM chances once a second while the run is on: a stranger or a tuner-upper
    ''' comes now and then, with QRM switched on, and never on the start frequency before the user's
    ''' first own transmission.</summary>
    Friend Sub StartQrmRolls()
        Task.Run(Async Function()
                     While Await ClassArenaQuietWait.Slept(1000, _ct)
                         If Not _cfg.QrmEnabled OrElse StartFrequencyStillFree() Then Continue While
                         Dim chances = QrmChancesPerSecond()
                         If _qrmEpisode Is Nothing AndAlso _rnd.NextDouble() < chances.Item1 Then
                             Dim episode = RunQrmEpisodeAsync()
                         ElseIf _rnd.NextDouble() < chances.Item2 Then
                             Dim tuner = RunTunerUpperAsync()
                         End If
                     End While
                 End Function, _ct)
    End Sub

    ''' <summary>One stranger's episode: it lands within 300 Hz of the user's frequency, opens with a
    ''' QRL?, a long CQ or a claim, and listens (on Wake) after each over. A protest makes it
    ''' apologize and leave; traffic it heard, with its CQ not covered by the user's, sends it on its
    ''' way; a QRL? nobody answered turns into a CQ; left behind or unanswered three times, it goes.</summary>
    Friend Async Function RunQrmEpisodeAsync() As Task
        Dim ep As New QrmEpisodeState With {.Persona = CreateBystanderPersona()}
        Dim p = ep.Persona
        If p Is Nothing Then Return
        Dim offsetHz = CInt(RndGaussLim(0, 150))
        ep.StationHz = UserTxHz() + offsetHz
        Dim wpm = If(p.Wpm > 0, p.Wpm, 24 + _rnd.Next(10))
        Dim amplitude = (8000R + 16000R * _rnd.NextDouble()) / 32767R
        Dim longCq = If(_cfg.Contest IsNot Nothing AndAlso Not _cfg.Policy.Conversational,
                        ClassQsoContentGenerator.Instance.BuildContestCqLong(p, _cfg.Contest.Id),
                        $"CQ CQ CQ DE {p.Callsign} {p.Callsign} K")
        Dim opening = QrmStrangerOpening(_rnd.Next(10), _rnd.Next(2) = 0, _rnd.Next(10), longCq)
        Dim text = opening.Item1
        ep.AskingQrl = opening.Item2
        _qrmEpisode = ep
        _logLine("OP", $"QRM {p.Callsign}  {offsetHz:+0;-0;0} HZ  {ClassQsoContentGenerator.SMeter(amplitude)}")
        Try
            For over = 1 To QrmStrangerOvers
                Await QrmStrangerSendAsync(ep, text, wpm, amplitude)
                If Not (ep.Protested OrElse ep.LeftBehind) Then
                    Await ep.Wake.WaitAsync(Pace(2500 + _rnd.Next(2000)), _ct)
                End If
                If ep.LeftBehind OrElse _qrmEpisode IsNot ep Then
                    _logLine("··", $"QRM {p.Callsign} LEFT BEHIND")
                    Return
                End If
                If ep.Protested Then
                    If Not Await ClassArenaQuietWait.Slept(HeldReplyGraceMs + _rnd.Next(600), _ct) Then Return
                    Await QrmStrangerSendAsync(ep, If(_rnd.Next(2) = 0, "SRI", "SRI QSY"), wpm, amplitude)
                    _note($"{p.Callsign} HEARD YOUR PROTEST AND LEFT")
                    Return
                End If
                If ep.HeardTraffic AndAlso Not ep.Deaf Then
                    _logLine("··", $"QRM {p.Callsign} HEARD THE FREQUENCY IN USE — IT MOVES ON")
                    Return
                End If
                ' Under the user's CQ it heard nothing: the frequency still seems free to it.
                ep.HeardTraffic = False
                If ep.AskingQrl Then
                    ep.AskingQrl = False
                    text = longCq
                End If
            Next
            _logLine("··", $"QRM {p.Callsign} WENT ON ITS WAY")
        Catch ex As OperationCanceledException
        Finally
            _audio.ReleaseVoice(ep)
            If _qrmEpisode Is ep Then _qrmEpisode = Nothing
        End Try
    End Function

    ''' <summary>One over of the stranger on its own spot: always logged, shown only when it is in the
    ''' user's passband; each over starts with the stranger hearing again.</summary>
    Private Async Function QrmStrangerSendAsync(ep As QrmEpisodeState, text As String, wpm As Integer, amplitude As Double) As Task
        ep.Deaf = False
        ep.Transmitting = True
        Try
            Dim name = "QRM " & ep.Persona.Callsign
            _logLine("RXh", $"({name}): {text}")
            If OneShotAudible(ep.StationHz) Then _stationText(name, text)
            Await PlayOneShotAsync(ep, text, wpm, CInt(ep.StationHz - UserTxHz()), amplitude, 4, ep.StationHz)
        Finally
            ep.Transmitting = False
        End Try
    End Function

    ''' <summary>The user keys while the stranger sends on his frequency: his CQ covers it, and it
    ''' hears nothing of that over.</summary>
    Private Sub CoverQrmStranger()
        Dim ep = _qrmEpisode
        If ep IsNot Nothing AndAlso ep.Transmitting AndAlso StrangerHears(ep, UserTxHz()) Then ep.Deaf = True
    End Sub

End Class
End Namespace
