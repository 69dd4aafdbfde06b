Namespace CW1
Partial Public Class FormContestArena
  Inherits ClassRemoteControlV2FormBase
  Implements IVfoKnobListener

  Private Async Function StartBridgeRunAsync(contest As String) As Task(Of Boolean)
    If ActiveEngine.IsRunning Then
      ' A session is already running. Only a run that came over the N1MM+ link is
      ' restarted; a run from any other source is left alone.
      If Not _bridgeLinkActive Then Return False
      AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", "N1MM+ RESTARTS THE RUN")
      _engine.LogDiagnostic("N1MM+ restart: stopping the running bridge run")
      ActiveEngine.StopSession()
      ' Give the stopped session a moment before the new run starts.
      Await Task.Delay(PitchMinHz)
      ' If the old session is still running after the wait, no second run is started.
      If ActiveEngine.IsRunning Then Return False
    End If
    ' Clear any stale reconciler counts before a fresh bridge run.
    _contactReconciler.Reset()
    ' Any contest name other than CQWPX, in any case, maps to the cqww style.
    Dim contestId = If(contest.ToUpperInvariant() = "CQWPX", "wpx", "cqww")
    Dim styleIndex = _styles.FindIndex(Function(s) s.StyleKey = contestId)
    If styleIndex >= 0 Then CmbStyle.SelectedIndex = styleIndex
    Return Await StartSessionAsync(True, False)
  End Function

  Private Async Sub SendFunctionKey(index As Integer)
    ' A key that comes while a start is on its way (N1MM+'s F1 right after its START, also one
    ' that restarts the run) is carried out once that start has run.
    For Each start In {_bridgeStart, _sessionStart}
      If start IsNot Nothing AndAlso Not start.IsCompleted Then Await start
    Next
    If RunEndInputBlocked OrElse BlockKeyboardInPaddleCompetition() Then Return
    Dim keySet = CurrentKeySet()
    If index < 0 OrElse index >= keySet.Keys.Count Then Return
    Dim messageText = If(keySet.Keys(index).Message, "")
    Dim shouldWipe = messageText.Contains("{WIPE}")
    ' A macro that is empty or only {WIPE} touches the fields without starting a session.
    If messageText.Replace("{WIPE}", "").Trim().Length = 0 Then
      If shouldWipe Then WipeOrUnwipeFields()
      Return
    End If
    If Not Await EnsureSessionRunningAsync(False) Then Return
    ' F1 in a contest style may switch the engine back to Run for CQ; the key set
    ' is reloaded afterwards.
    If index = 0 AndAlso SelectedStyle().IsContest AndAlso _engine.SecondF1SwitchesToRun Then
      _engine.SwitchToRunForCq()
      keySet = CurrentKeySet()
      UpdateFKeyRow()
      ' After the switch, F1 may be missing or blank in the new key set, so nothing is sent.
      If index >= keySet.Keys.Count OrElse String.IsNullOrWhiteSpace(keySet.Keys(index).Message) Then Return
    End If
    If index = 0 AndAlso IsRunOperation() Then
      ArmCqRepeat()
    Else
      CancelCqRepeat($"F{index + 1}")
    End If
    Await ActiveEngine.SendFunctionKeyAsync(index, keySet, Snapshot(), Nothing)
    If shouldWipe Then WipeFields(True, True)
    UpdateEsmGlow()
  End Sub

  Private Async Sub RunEsmEnter()
    If BlockKeyboardInPaddleCompetition() OrElse Not Await EnsureSessionRunningAsync(False) Then Return
    Dim snap = Snapshot()
    Dim action = ClassCwMessageMacros.AdviseEnter(ActiveEngine.BuildEsmState(snap))
    ' ESM Enter cancels the CQ repeat unless the action is sending CQ.
    If action = EsmActionKind.SendCq Then
      ArmCqRepeat()
    Else
      CancelCqRepeat("ESM Enter")
    End If
    Dim engine = ActiveEngine
    Dim focus As Action = Nothing
    If action = EsmActionKind.SendHisCallAndExch Then
      focus = PrepareEsmFocus(engine)
    ElseIf action = EsmActionKind.SendMyCall Then
      ' Prefill from the databases before sending MyCall, then keep focus handling.
      PrefillFromDatabases()
      focus = PrepareEsmFocus(engine)
    End If
    Await engine.EsmEnterAsync(CurrentKeySet(), snap, focus)
    UpdateEsmGlow()
  End Sub

  Private Async Sub LogManually()
    If BlockKeyboardInPaddleCompetition() OrElse String.IsNullOrWhiteSpace(TxtCall.Text) Then Return
    If Not Await EnsureSessionRunningAsync(False) Then Return
    ActiveEngine.LogManually(Snapshot())
  End Sub
  ''' <summary>
  ''' As an Async Sub its exceptions must be caught here, since no caller can observe them.
  ''' </summary>
  Private Async Sub FireClubRosterEnsure(roster As ClassClubRosterService)
    Try
      Await EnsureClubRosterAsync(roster)
    Catch ex As Exception
      _engine.LogDiagnostic($"Roster preload failed: {ex.Message}")
    End Try
  End Sub
  Private Async Function EnsureClubRosterAsync(roster As ClassClubRosterService) As Task
    ' Skips the call while a refresh is already in progress, so only one runs and only one notice
    ' appears.
    If roster Is Nothing OrElse _rosterEnsureRunning Then Return
    _rosterEnsureRunning = True
    Try
      ' Wait briefly; the download notice is only shown when the refresh takes longer.
      Dim ensure = roster.EnsureFreshAsync()
      ' If the refresh finishes within 150 ms, no download notice is shown; WhenAny returns
      ' whichever task completed first.
      Dim winner = Await Task.WhenAny(ensure, Task.Delay(150))
      Dim downloading = Not ReferenceEquals(winner, ensure)
      If downloading Then
        Dim overlay = New FormThemedMessageBox(Me,
          $"Downloading the newest {roster.ClubName} member roster…", "CW DX ARENA",
          MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1,
          Nothing, Nothing, Nothing)
        overlay.Show(Me)
        Try
          ' A failure in the refresh still propagates once the notice is closed, and
          ' FireClubRosterEnsure logs it.
          Await ensure
        Finally
          ' Errors while closing the notice are swallowed so they cannot replace the refresh
          ' result.
          Try
            If Not overlay.IsDisposed Then overlay.Close()
          Catch
          End Try
        End Try
      End If

      Dim count = roster.Count
      Dim clubLabel = roster.ClubName.ToUpperInvariant()
      ' READY is reported only when the notice was shown; an empty roster is always reported, fast
      ' or slow.
      If downloading AndAlso count > 0 Then
        AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ",
          $"{clubLabel} ROSTER READY — {count} MEMBERS")
      ElseIf count = 0 Then
        AppendConversation(ClassTrainerConsoleTheme.ErrorText, "· ",
          $"{clubLabel} ROSTER UNAVAILABLE — SIMULATED MEMBERS THIS RUN")
      End If
      ' Refresh My Station now that the roster has members.
      If count > 0 Then FillMyStationFromCall()
    Finally
      ' Reset in Finally so a failed refresh does not block later attempts.
      _rosterEnsureRunning = False
    End Try
  End Function

  Private Async Sub PrepareBoxAtOpenAsync()
    Try
      If Not IsBoxHardwareConfigured() Then Return
      ' In keyboard-competition mode the box stays silent at open.
      If KeyboardCompetitionSelected() Then Return
      ' Only bring the link up when the decoding form is already open or the box
      ' is present.
      If (_decodingForm Is Nothing OrElse _decodingForm.IsDisposed) AndAlso
         Not IsBoxHardwarePresent() Then Return
      Await EnsureDecodingFormReadyAsync()
      ' The note appears only if the hardware link actually came up.
      If Not _decodingForm Is Nothing AndAlso _decodingForm.IsHardwareConnected Then
        AppendConversation(ClassTrainerConsoleTheme.NoteText, "· ", "PADDLE READY — PRESS START")
      End If
    Catch ex As Exception
      _engine.LogDiagnostic($"Box preparation at open failed: {ex.Message}")
    End Try
  End Sub

End Class
End Namespace
