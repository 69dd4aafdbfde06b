' Connects the form to a trainer box and runs the timed game loop that plays each target token,
' waits for a typed answer and scores it. ConnectBoxAsync either borrows an already-connected
' shared connection or opens its own over the network or a serial port, depending on the general
' settings. RunSummitLoopAsync drives each token through the Sending, Awaiting and Feedback phases
' and calls SendTokenAsync to play it on the box or through PC audio. The loop resets the
' per-attempt answer fields and then polls _answerSubmitted and _answerBuffer, which it never sets
' to an answer itself.
Namespace CW1
Partial Public Class FormCwSummit
    Inherits ClassRemoteControlV2FormBase

    Private Async Function ConnectBoxAsync() As Task
        ' A borrowed shared connection gets the same handlers but is marked not owned, so the form
        ' is not treated as its owner.
        If _sharedBoxConnection IsNot Nothing AndAlso _sharedBoxConnection.IsConnected Then
            Dim sharedConn = _sharedBoxConnection
            _boxConnection = sharedConn
            _ownsBoxConnection = False
            AddHandler sharedConn.ConnectionStatusChanged, AddressOf Box_ConnectionStatusChanged
            AddHandler sharedConn.TxEdgeReceived, AddressOf Box_TxEdgeReceived
            AddHandler sharedConn.KeyerStatusReported, AddressOf Box_KeyerStatusReported
            SetConnStatus("CONNECTED", True, False)
            Try
                Await sharedConn.EnableTrainingModeAsync()
                Await sharedConn.QueryKeyerStatusAsync()
            Catch ex As Exception
            End Try
            Return
        End If

        SetConnStatus("connecting...", False, False)

        Dim useNetwork As Boolean = False
        Dim comPort As String = ""
        Dim hostIp As String = ""
        ' If reading settings throws, the empty defaults make the check below report "not
        ' configured".
        Try
            useNetwork = ClassGeneralSettingsStore.HardwareConnectThroughNetwork
            If useNetwork Then
                hostIp = ClassGeneralSettingsStore.HardwareIPAddress
            Else
                comPort = If(ClassGeneralSettingsStore.ComboBoxLocalKeyerComPort, "").ToString()
            End If
        Catch
        End Try

        ' For example, network mode with a blank IP address stops here, and no connection object
        ' is created.
        If (useNetwork AndAlso String.IsNullOrWhiteSpace(hostIp)) OrElse
       (Not useNetwork AndAlso String.IsNullOrWhiteSpace(comPort)) Then
            SetConnStatus("not configured", False, False)
            Return
        End If

        Dim conn = New ClassTrainerBoxConnection()
        ' The connection is stored and its handlers are attached before connecting, so status
        ' events raised during the connect reach the form.
        _boxConnection = conn
        AddHandler conn.ConnectionStatusChanged, AddressOf Box_ConnectionStatusChanged
        AddHandler conn.TxEdgeReceived, AddressOf Box_TxEdgeReceived
        AddHandler conn.KeyerStatusReported, AddressOf Box_KeyerStatusReported

        Try
            If useNetwork Then
                Await conn.ConnectNetworkAsync(hostIp)
            Else
                conn.ConnectSerial(comPort)
            End If

            ' Give the firmware a moment before asking for status.
            Await Task.Delay(500)

        Catch ex As Exception
            ' After a connect error the next block still runs, but it does nothing unless the
            ' connection reports itself connected.
            SetConnStatus($"error: {ex.Message}", False, True)
        End Try

        Try
            ' The identity check skips setup if _boxConnection was replaced during the awaits
            ' above.
            If _boxConnection Is conn AndAlso conn.IsConnected Then
                Await conn.EnableTrainingModeAsync()
                Await conn.QueryKeyerStatusAsync()
            End If
        Catch ex As Exception
        End Try
    End Function

    Private Async Function RunSummitLoopAsync(ct As Threading.CancellationToken) As Task
        Try
            ' _runStartedAt is stamped only after the cancellable get-ready delay.
            Await Task.Delay(GetReadyMs, ct)
            _runStartedAt = Stopwatch.GetTimestamp()

            Do While Not ct.IsCancellationRequested AndAlso RemainingSeconds() > 0
                Dim token = CreateTargetToken()
                ' An empty token ends the run the same way as the clock running out.
                If String.IsNullOrWhiteSpace(token) Then Exit Do

                Dim attempts As Integer = 0
                Dim submittedOk As Boolean = False
                Dim submittedBuffer As String = ""
                Dim submittedAnswerMs As Integer = 0
                Dim timerExpiredMidAnswer As Boolean = False

                ' Each pass is one attempt, so a token gets one try plus up to _repeats repeats.
                ' For example, with _repeats = 2 and three wrong answers, attempts goes 1 and 2
                ' (both repeat), then 3, which exits with submittedOk False.
                Do
                    ' Fresh attempt state
                    _currentToken = token
                    _answerBuffer = ""
                    _answerCaret = 0
                    _answerSubmitted = False
                    _decoder.Reset()
                    _decodeStartedAt = 0
                    _tokenPhase = TokenPhase.Sending
                    PnlCanvas.Invalidate()

                    Await SendTokenAsync(token, ct)

                    ' Answer window has just begun (after final inter-token gap)
                    _tokenPhase = TokenPhase.Awaiting
                    _answerWindowStart = Stopwatch.GetTimestamp()
                    PnlCanvas.Invalidate()

                    ' Snapshot the window length per attempt so a mid-await slider change doesn't span boundaries
                    Dim windowMs As Integer = _answerTimeoutMs

                    ' The loop polls every 30 ms until an answer is submitted or the window
                    ' elapses. On timeout, whatever is in the buffer is judged as the answer.
                    While Not _answerSubmitted AndAlso ElapsedMs(_answerWindowStart) < windowMs
                        ' Returning here skips EndRun, as on external cancellation.
                        If ct.IsCancellationRequested Then Return
                        If RemainingSeconds() <= 0 Then
                            timerExpiredMidAnswer = True
                            Exit While
                        End If
                        Await Task.Delay(30, ct)
                    End While
                    ' When the clock expires mid-answer, the token is abandoned and no result is
                    ' applied.
                    If timerExpiredMidAnswer Then Exit Do

                    Dim bufferSnapshot = _answerBuffer
                    Dim answerMs = ElapsedMs(_answerWindowStart)
                    ' The comparison ignores case, so "cq" matches "CQ".
                    Dim isCorrect = String.Equals(bufferSnapshot, token, StringComparison.OrdinalIgnoreCase)
                    submittedBuffer = bufferSnapshot
                    submittedAnswerMs = answerMs
                    submittedOk = isCorrect

                    If Not isCorrect Then
                        attempts += 1
                        If attempts <= _repeats Then
                            ' Reveal this wrong attempt on the canvas before repeating
                            AppendRepeatMissSegment(token, bufferSnapshot, answerMs)
                            _tokenPhase = TokenPhase.Feedback
                            _feedbackIsRepeat = True
                            ' The miss sound task is handed to WaitForFeedbackAsync together with
                            ' the answer pause rather than awaited on its own.
                            Dim missFeedback = ClassGameSoundPlayer.PlayFeedbackAsync(ClassGameSoundPlayer.FeedbackSound.Miss, ct)
                            PnlCanvas.Invalidate()
                            Await ClassCwSummitTiming.WaitForFeedbackAsync(missFeedback, _answerPauseMs, ct)
                            _feedbackIsRepeat = False
                            Continue Do
                        End If
                    End If
                    Exit Do
                Loop

                If timerExpiredMidAnswer Then Exit Do

                ' Failed or succeeded, the final attempt becomes part of the history so the student sees
                ' the sentence in progress inline with other tokens.
                RevealPendingSegments()

                ' attempts holds the number of wrong answers, so a first-try success passes 0.
                Dim feedback = ApplyTokenResult(token, submittedBuffer, submittedOk, attempts, submittedAnswerMs, ct)
                _tokenPhase = TokenPhase.Feedback
                PnlCanvas.Invalidate()
                Await ClassCwSummitTiming.WaitForFeedbackAsync(feedback, _answerPauseMs, ct)
                _revealMatches = Nothing
                _tokenPhase = TokenPhase.None
            Loop

            ' A run that ends normally calls EndRun(False). The exception path below calls
            ' EndRun(True), and only while the game is still in the Playing phase.
            If Not ct.IsCancellationRequested Then EndRun(False)
        Catch ex As OperationCanceledException
            ' Player was stopped externally — nothing to finalise here.
        Catch ex As Exception
            If Not ct.IsCancellationRequested AndAlso _phase = GamePhase.Playing Then EndRun(True)
        End Try
    End Function

    ''' <summary>Plays one token. On the box path the WPM, Farnsworth spacing and tone frequency are
    ''' sent together with the text, and the call waits for the estimated playback time. On the PC-audio
    ''' path the shared player is used.</summary>
    Private Async Function SendTokenAsync(token As String, ct As Threading.CancellationToken) As Task
        ' The tone frequency is clamped into the listen range before either path uses it.
        Dim freq As Integer = Math.Max(ListenFreqMin, Math.Min(ListenFreqMax, _baseFreq))
        ' Farnsworth spacing is used only when it is slower than the character speed; otherwise 0
        ' disables it.
        Dim farnsworth As Integer = If(_farnsworthWpm > 0 AndAlso _farnsworthWpm < _currentWpm, _farnsworthWpm, 0)

        If _audioBox AndAlso _boxConnection IsNot Nothing AndAlso _boxConnection.IsConnected Then
            ' The keep-alive is stopped on the box path and started on the PC-audio path.
            _bluetoothKeepAlive.Stop()
            Await _boxConnection.AnnounceAsync(token, _currentWpm, farnsworth, freq)
            Dim playMs As Integer = ClassMorsePlayer.EstimateBoxPlaybackDurationMs(token, _currentWpm)
            If farnsworth > 0 AndAlso token.Length > 1 Then
                ' The extra time covers the token's Length-1 inter-character gaps of 3 units each,
                ' with a unit of 1200/wpm ms. For example, "ABC" at 20 WPM with Farnsworth 10 adds
                ' 2*3*(120-60) = 360 ms.
                playMs += CInt((token.Length - 1) * 3 * (1200.0 / farnsworth - 1200.0 / _currentWpm))
            End If
            Await Task.Delay(Math.Max(0, playMs), ct)
            Return
        End If

        If _player Is Nothing Then _player = New ClassMorsePlayer()
        ct.ThrowIfCancellationRequested()
        _bluetoothKeepAlive.Start(CSng(TrkVolume.Value / 100.0))
        _player.Frequency = freq
        _player.Volume = CSng(TrkVolume.Value / 100.0)
        ' -1 is passed to mean no Farnsworth spacing.
        Await _player.PlayTextAsync(token, _currentWpm, If(farnsworth > 0, farnsworth, -1), False)
    End Function

    ''' <summary>
    ''' The game's overall state; the loop's error path checks for Playing.
    ''' </summary>
    Private Enum GamePhase
        Idle
        Playing
        RunOver
    End Enum

    ''' <summary>
    ''' The kinds of source a target token can be drawn from.
    ''' </summary>
    Private Enum TargetSourceMode
        Characters
        Groups
        Words
        Callsigns
    End Enum

    ''' <summary>
    ''' The current token's stage, set by the loop before each canvas redraw.
    ''' </summary>
    Private Enum TokenPhase
        None
        GetReady
        Sending
        Awaiting
        Feedback
    End Enum

End Class
End Namespace
