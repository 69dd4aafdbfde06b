Namespace CW1

Partial Friend Class ClassContestCallerPool

    ''' <summary>
    ''' User-initiated QRL probe: the user asks whether the frequency is in use.
    ''' With a band picture, a station occupying the spot may answer that it is busy.
    ''' Otherwise an active occupant vacates the spot, or a new occupant may turn up
    ''' and answer "busy". Either way the probe is answered with one note.
    ''' </summary>
    Friend Async Function AnswerFrequencyCheckAsync(Optional allowOccupant As Boolean = True) As Task
        ' 1. A band station on the user's spot declares the frequency in use.
        If _cfg.Band IsNot Nothing Then
            Dim at As ClassArenaBandStation = BandOccupant()
            If at Is Nothing Then
                ' No station on it — clear and free to use.
                _note("QRL? — FREQUENCY IS CLEAR, GO AHEAD")
            ElseIf Await ClassArenaQuietWait.Slept(500 + _rnd.Next(900), _ct) Then
                at.Interject(ClassQsoContentGenerator.Instance.BuildQrlBusy())
                _note("FREQUENCY IN USE — TUNE TO A CLEAR SPOT (QRL? AGN)")
            End If
            Return
        End If

        ' 2. No band picture: an occupant already on the spot vacates it; otherwise
        '    a new occupant may turn up and answer that the frequency is in use.
        If ActiveOccupant() IsNot Nothing Then
            _occupant = Nothing
            _note("QRL? — NEW SPOT IS CLEAR, GO AHEAD")
            Return
        End If
        Dim occupantChance As Double
        If _cfg.Policy.Conversational Then
            occupantChance = If(_cfg.QrmEnabled, 0.3, 0.15)
        Else
            ' Chance that a new occupant appears. For example, a conversational policy gives 0.3
            ' with QRM and 0.15 without; otherwise heavy QRM uses
            ' ListeningAnnouncementFollowShare, light QRM 0.4 and no QRM 0.25.
            occupantChance = If(_cfg.QrmEnabled, If(_cfg.QrmHeavy, ListeningAnnouncementFollowShare, 0.4), 0.25)
        End If
        If allowOccupant AndAlso _rnd.NextDouble() < occupantChance Then
            ' Expiry falls 45 to 75 s ahead, speed is 24 to 33 WPM, and level is 8000 to 23999 of
            ' 32767, about 0.24 to 0.73.
            Dim newOcc As New FrequencyOccupant With {
                .Persona = CreateBystanderPersona(),
                .ExpiresUtc = Date.UtcNow.AddSeconds(45 + _rnd.Next(31)),
                .Wpm = 24 + _rnd.Next(10),
                .PitchHz = CInt(RndGaussLim(0, 250)),
                .Amp = (8000R + 16000R * _rnd.NextDouble()) / 32767R}
            ' The occupant is stored before the reply delay, so a CQ sent during that delay
            ' already counts as calling over it.
            _occupant = newOcc
            If Await ClassArenaQuietWait.Slept(500 + _rnd.Next(900), _ct) Then
                Await PlayOccupantAsync(newOcc, ClassQsoContentGenerator.Instance.BuildQrlBusy())
                _note("FREQUENCY IN USE — MOVE ON AND CHECK A NEW SPOT (QRL? AGN)")
            End If
        Else
            _note("QRL? — FREQUENCY IS CLEAR, GO AHEAD")
        End If
    End Function

    ''' <summary>
    ''' The station occupying the user's spot protests when the user calls CQ over it.
    ''' After more than two protests it gives up and leaves the frequency to the user.
    ''' Returns True while the frequency is still held by the occupant.
    ''' </summary>
    Friend Async Function OccupantProtestsCqAsync() As Task(Of Boolean)
        If _cfg.Band IsNot Nothing Then
            Dim at As ClassArenaBandStation = BandOccupant()
            If at Is Nothing Then Return False
            at.Protests += 1
            ' The counter is raised before the check, so the first two CQs draw a protest and the
            ' third frees the spot.
            If at.Protests > 2 Then
                at.RequestMove()
                _note($"{at.Persona.Callsign} GAVE UP AND QSYED — FREQUENCY IS YOURS")
                Return False
            End If
            ' If the wait returns False, the occupant still holds the spot and the raised count
            ' stands, but no protest is sent.
            If Not Await ClassArenaQuietWait.Slept(HeldReplyGraceMs + _rnd.Next(600), _ct) Then Return True
            at.Interject(ClassQsoContentGenerator.Instance.BuildQsyProtest(_cfg.UserCall))
            _note("YOU ARE CQING OVER A STATION — NOBODY ANSWERS (TUNE TO A CLEAR SPOT, QRL? AGN)")
            Return True
        End If

        Dim occ As FrequencyOccupant = ActiveOccupant()
        If occ Is Nothing Then Return False
        occ.Protests += 1
        If occ.Protests > 2 Then
            _occupant = Nothing
            _note($"{occ.Persona.Callsign} GAVE UP AND QSYED — FREQUENCY IS YOURS")
            Return False
        End If
        If Not Await ClassArenaQuietWait.Slept(HeldReplyGraceMs + _rnd.Next(600), _ct) Then Return True
        Await PlayOccupantAsync(occ, ClassQsoContentGenerator.Instance.BuildQsyProtest(_cfg.UserCall))
        _note("YOU ARE CQING OVER A QSO — NOBODY ANSWERS (QSY, THEN QRL? AGN)")
        Return True
    End Function

    ''' <summary>
    ''' One simulated occupant plays a line with its own fixed pitch, speed and level,
    ''' so it sounds like the same station each time. The line is logged and shown,
    ''' and the call completes when the burst has been played.
    ''' </summary>
    Private Async Function PlayOccupantAsync(occ As FrequencyOccupant, text As String) As Task
        If String.IsNullOrEmpty(text) Then Return

        ' A new object serves as the voice key, so each call holds and releases its own voice.
        Dim voice As Object = New Object()
        Try
            _logLine("RXh", $"(QRL {occ.Persona.Callsign}): {text}")
            _stationText($"QRL {occ.Persona.Callsign}", text)
            Await PlayOneShotAsync(voice, text, occ.Wpm, occ.PitchHz, occ.Amp, 4, BandHzFor(occ.PitchHz))
        Finally
            ' Release on whatever path ends playback, including cancellation.
            _audio.ReleaseVoice(voice)
        End Try
    End Function

    ''' <summary>
    ''' A short tuning burst from a station on a nearby spot: either a few Ts, or one
    ''' or two "VVV VVV" lines (the second only with QRM enabled, after a short pause).
    ''' Cancellation ends the burst quietly.
    ''' </summary>
    Private Async Function RunTunerUpperAsync() As Task
        Dim voice As Object = New Object()
        Dim tunerPitch As Integer = CInt(RndGaussLim(0, 250))
        Dim tunerAmp As Double = (6000R + 16000R * _rnd.NextDouble()) / 32767R
        Dim tunerHz As Long = BandHzFor(tunerPitch)
        Try
            ' Cancellation is caught here, so the task ends normally and the outer Finally still
            ' releases the voice.
            Try
                If _rnd.NextDouble() < 0.5 Then
                    ' Three to five Ts, sent slowly at 5 to 7 WPM.
                    Dim tunerLine As String = New String("T"c, 3 + _rnd.Next(3))
                    _logLine("RXh", $"(TUNER): {tunerLine}")
                    ' The line is always logged but shown only when the tuner is audible.
                    If OneShotAudible(tunerHz) Then _stationText("TUNER", tunerLine)
                    Await PlayOneShotAsync(voice, tunerLine, 5 + _rnd.Next(3), tunerPitch, tunerAmp, 2, tunerHz)
                Else
                    ' One or two lines, and only the first is sent without QRM.
                    Dim tLines As Integer = 1 + _rnd.Next(2)
                    For t As Integer = 1 To tLines
                        _logLine("RXh", "(TUNER): VVV VVV")
                        If OneShotAudible(tunerHz) Then _stationText("TUNER", "VVV VVV")
                        Await PlayOneShotAsync(voice, "VVV VVV", 18 + _rnd.Next(10), tunerPitch, tunerAmp, 5, tunerHz)
                        If Not _cfg.QrmEnabled Then Exit For
                        ' The 700 to 1499 ms pause comes only between lines, never after the last.
                        If t < tLines AndAlso Not Await ClassArenaQuietWait.Slept(700 + _rnd.Next(800), _ct) Then Exit For
                    Next
                End If
            Catch ex As OperationCanceledException
            End Try
        Finally
            _audio.ReleaseVoice(voice)
        End Try
    End Function

End Class

End Namespace
