Namespace CW1
Partial Public Class FormContestArena
    Inherits ClassRemoteControlV2FormBase

#Region "Hotkeys"

    ''' <summary>Quick keyboard his-call + exchange</summary>
    Private Async Sub QuickHisCallExch()
        If BlockKeyboardInPaddleCompetition() Then Return
        CancelCqRepeat("his call + exchange")
        If Not Await EnsureSessionRunningAsync(False) Then Return
        Dim f = Snapshot()
        PrefillFromDatabases()
        Await ActiveEngine.SendHisCallAndExchAsync(CurrentKeySet(), f, Nothing)
        UpdateEsmGlow()
    End Sub

    ''' <summary>Quick "TU + log" keyboard — closes a QSO and enters the log same-click</summary>
    Private Async Sub QuickTuLog()
        If BlockKeyboardInPaddleCompetition() OrElse String.IsNullOrWhiteSpace(TxtCall.Text) Then Return
        CancelCqRepeat("TU + log")
        If Not Await EnsureSessionRunningAsync(False) Then Return
        Await ActiveEngine.SendTuAndLogAsync(CurrentKeySet(), Snapshot())
        UpdateEsmGlow()
    End Sub

    ''' <summary>Quick repeat last</summary>
    Private Async Sub QuickRepeatLast()
        If BlockKeyboardInPaddleCompetition() OrElse Not ActiveEngine.IsRunning Then Return
        CancelCqRepeat("repeat last")
        Await ActiveEngine.RepeatLastAsync(Snapshot())
    End Sub

    ''' <summary>Flush the keyboard send box as a single message</summary>
    Private Sub BtnKeyboardSend_Click(sender As Object, e As EventArgs) Handles BtnKeyboardSend.Click
        FlushKeyboardSend()
    End Sub

    Private Async Sub FlushKeyboardSend()
        If BlockKeyboardInPaddleCompetition() Then Return
        ' Generation and revision are captured before the box is cleared, so after the await the
        ' code can tell whether a newer flush or an edit has happened since. The clear below starts
        ' this flush's generation.
        Dim generation = _keyboardSendGeneration + 1
        Dim revision = _keyboardEditRevision
        Dim txt As String = If(TxtKeyboardSend.Text, "")
        Dim flushed As String = txt
        ' The box is cleared before any await, so typing can continue at once; txt keeps the copy
        ' for a possible restore.
        ClearKeyboardSend()
        If String.IsNullOrWhiteSpace(flushed) Then Return
        CancelCqRepeat("free TX")
        ' Free text is arbitrary operator TX — allow it regardless of Esm.
        If Not Await EnsureSessionRunningAsync(True) Then
            ' The text is restored only if no newer flush ran, no edit was made and the box is
            ' still empty, so the operator's newer typing is never overwritten.
            If generation = _keyboardSendGeneration AndAlso revision = _keyboardEditRevision AndAlso
                    TxtKeyboardSend.TextLength = 0 Then
                ' Keyboard event handling is suppressed so the restore is not treated as operator
                ' typing; Finally clears the flag even if the assignment throws.
                _suppressKeyboardEvents = True
                Try
                    ' 16992 / 4.100 — the session-start guard declined, so put
                    ' the unsent text back into the box.
                    TxtKeyboardSend.Text = txt
                Finally
                    _suppressKeyboardEvents = False
                End Try
            End If
            Return
        End If
        ' A newer flush started during the await, so this one is dropped rather than sent out of
        ' order.
        If generation <> _keyboardSendGeneration Then Return
        Await ActiveEngine.SendFreeTextAsync(flushed)
    End Sub

#End Region

#Region "QSO Logger Link"

    ''' <summary>Toggle the external-logger link (CAT + WinKey virtual COM
    ''' pairs and a local DX cluster port).</summary>
    Private Async Sub ChkLogger_CheckedChanged(sender As Object, e As EventArgs) Handles ChkLogger.CheckedChanged
        If ClassDesignerHelper.IsInDesignerHost() OrElse _loggerStarting Then Return
        If Not ChkLogger.Checked Then
            StopLoggerLink()
            Return
        End If
        If Not LoggerLinkAvailable Then
            ChkLogger.Checked = False
            Return
        End If
        If ChkN1MMBridge.Checked Then
            AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ",
                "UNTICK N1MM+ LINK FIRST — ONE LOGGER LINK AT A TIME")
            ChkLogger.Checked = False
            Return
        End If
        ' While a start is in flight, every toggle returns early at the top; the check after the
        ' await then acts on an untick made meanwhile.
        _loggerStarting = True
        Dim started As Boolean
        Try
            started = Await StartLoggerLinkAsync()
        Catch ex As Exception
            ' 16980 / 4.88 — a failed start must not propagate out of the
            ' WinForms handler. Revert the toggle and log the cause.
            started = False
            _engine.LogDiagnostic($"LOGGER LINK start failed: {ex.Message}")
            ' Best-effort stop; its own exceptions are swallowed so the Catch block cannot throw.
            Try : _loggerLink?.Stop() : Catch : End Try
        Finally
            _loggerStarting = False
        End Try
        If Not started Then
            ' Setting Checked to False raises this handler again, which takes the StopLoggerLink
            ' branch.
            ChkLogger.Checked = False
            Return
        End If
        ' The CAT serial probe takes seconds. If the operator unticks the
        ' checkbox before it finishes, honour the latest UI intent instead of
        ' leaving a completed background link running.
        If Not ChkLogger.Checked Then
            StopLoggerLink()
        End If
    End Sub

    ''' <summary>Start the external-logger link with the saved ports, showing
    ''' the port picker for as long as the start reports problems.
    ''' Returns True once the link is up.</summary>
    Private Async Function StartLoggerLinkAsync() As Task(Of Boolean)
        ' The link is created once and kept, so its handlers are attached only once across
        ' toggles.
        If _loggerLink Is Nothing Then
            _loggerLink = New ClassArenaLoggerLink(_engine, AddressOf PostToUi)
            AddHandler _loggerLink.Note, AddressOf LoggerLink_Note
            AddHandler _loggerLink.StatusChanged, AddressOf LoggerLink_StatusChanged
            AddHandler _loggerLink.ContactApplied, AddressOf LoggerLink_ContactApplied
            AddHandler _loggerLink.AutoLogRequested, AddressOf LoggerLink_AutoLogRequested
            AddHandler _loggerLink.Diagnostic, AddressOf Diagnostic
        End If
        Dim defaults = ClassArenaLoggerLink.InstallerPorts()
        ' A blank setting means the installer default; a cluster port of zero or below falls back
        ' to 7373.
        Dim catPort = If(String.IsNullOrWhiteSpace(_settings.LoggerCatPort), defaults.CatRenredex, _settings.LoggerCatPort)
        Dim winkeyPort = If(String.IsNullOrWhiteSpace(_settings.LoggerWinkeyPort), defaults.WinkeyRenredex, _settings.LoggerWinkeyPort)
        Dim clusterPort = If(_settings.LoggerClusterPort > 0, _settings.LoggerClusterPort, 7373)
        Dim decodingForm As FormDecoding = Nothing
        If IsBoxHardwareConfigured() AndAlso Await EnsureDecodingFormReadyAsync() Then
            decodingForm = _decodingForm
        End If

        Dim problems = Await _loggerLink.StartAsync(catPort, winkeyPort, clusterPort, decodingForm)
        ' The picker is shown again until a start reports no problems; Cancel returns False and
        ' leaves the saved ports unchanged.
        Do While problems.Count > 0
            Using f As New FormArenaLoggerLink(catPort, winkeyPort, clusterPort,
                                               defaults.CatRenredex, defaults.WinkeyRenredex,
                                               ClassCom0comPairs.Load(), problems, _loggerLink.StatusText())
                If f.ShowDialog(Me) <> DialogResult.OK Then Return False
                catPort = f.CatPort : winkeyPort = f.WinkeyPort : clusterPort = f.ClusterPort
            End Using
            problems = Await _loggerLink.StartAsync(catPort, winkeyPort, clusterPort, decodingForm)
        Loop

        ' Ports equal to the installer defaults are saved as empty, so they keep following the
        ' defaults.
        _settings.LoggerCatPort = If(String.Equals(catPort, defaults.CatRenredex, StringComparison.OrdinalIgnoreCase), "", catPort)
        _settings.LoggerWinkeyPort = If(String.Equals(winkeyPort, defaults.WinkeyRenredex, StringComparison.OrdinalIgnoreCase), "", winkeyPort)
        _settings.LoggerClusterPort = clusterPort
        SaveSettingsFromUi()
        _preLoggerAutoLog = ChkAutoLog.Checked
        Dim pairs = ClassCom0comPairs.Load()
        Dim catPartner = If(pairs.PartnerOf(catPort).Length > 0, pairs.PartnerOf(catPort), "the CAT pair's other end")
        Dim winkeyPartner = If(pairs.PartnerOf(winkeyPort).Length > 0, pairs.PartnerOf(winkeyPort), "the WinKey pair's other end")
        AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ",
            $"LOGGER ON — IN YOUR LOGGER: TS-2000 ON {catPartner.ToUpperInvariant()}, WINKEYER ON {winkeyPartner.ToUpperInvariant()}, " &
            $"DX CLUSTER TELNET 127.0.0.1:{clusterPort}. MY CALL HERE MUST BE THE LOGGER'S CALL" &
            If(_loggerLink.BoxVariant, ". THE LOGGER KEYS YOUR BOX, YOUR PADDLES STAY LIVE", ""))
        ' 17154 / 4.262 — Arm the RUN-detector: if the engine was already
        ' running when Logger Link came up, report the current RUN now.
        ' Otherwise the next RUN transition picks it up.
        _loggerRunSeen = False
        ' The RUN transition has already passed, so it is reported now.
        If ActiveEngine.IsRunning Then
            _loggerRunSeen = True
            _loggerLink.OnRunStarted(TxtMyCall.Text, SelectedContest()?.Id)
        End If
        ' Refresh the status readout right away.
        UpdateStatus()
        Return True
    End Function

#End Region

End Class
End Namespace
