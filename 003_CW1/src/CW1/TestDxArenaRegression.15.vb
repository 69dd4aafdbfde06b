' Runs a DX-pileup regression in which the user's over must confirm a caller's call before the QSO
' can close, first awaiting two related tests. A caller pool is built with no-op callbacks except
' the caller-transmission one, which appends each keyed text to a list so each check can inspect
' what the station sent last. Callers are pushed straight into the pool's private caller list,
' then user overs are driven one after another. Each check depends on the state the previous over
' left behind, so the steps cannot be reordered.
Option Strict Off
Option Explicit On

Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' Regression guard for the "5NN pile" — up your call instead of Agn?, the
    ''' caller answers with the report, you cannot ask for his call, he QSLs
    ''' without report, TU closes without anything left unreported.
    ''' </summary>
    Private Async Function TestArenaPileUp5nnDialogueAsync() As Task

        Await TestReportShapedNumberAnswerAsync()
        Await TestBarePowerAnswerAsync()

        ' Both injected callers are placed on this same frequency.
        Const Freq As Long = 14_025_000
        Dim c As ClassContestDefinition = ClassContestDefinition.Dxpedition()
        Dim style = QsoStyleDefinition.FromContest(c)
        ' Only the sixth constructor argument writes here, so the list holds caller transmissions
        ' and nothing the user sends.
        Dim sentLog As New List(Of String)()
        Using cts As New CancellationTokenSource()
            Using band As New ClassContestBandAudio()
                Dim cfg As New ContestPoolConfig() _
                    With {.Contest = c, .StyleId = style.Id, .UserCall = "DL9XYZ",
                          .MaxVoices = 2, .RequireReport = True}
                Dim pool As New ClassContestCallerPool(
                    cfg, band, cts.Token,
                    Function() Persona("K1ABC"),
                    Sub(text)
                    End Sub,
                    Sub(callSign, text)
                    End Sub,
                    Sub(callSign, text) sentLog.Add(text),
                    Sub()
                    End Sub,
                    Sub()
                    End Sub)

                Dim p1 = Persona("JA1XYZ")
                ' Copy probability zero for this caller, where the second caller gets one; the
                ' first check expects a repeated call rather than AGN?.
                p1.Wpm = 60 : p1.CopyProbability = 0
                Dim x As New ClassContestCaller(p1,
                    New ClassQsoSimOperator(ClassQsoContentGenerator.Instance,
                        p1, style.Id, "DL9XYZ", QsoOperatorState.AnsweredCq, c, True))
                x.State = ContestCallerState.Active : x.FrequencyHz = Freq : x.Patience = 10
                ' Reflection adds the caller to the private "_callers" list by name, so renaming
                ' that field breaks this test at run time.
                GetField(Of List(Of ClassContestCaller))(pool, "_callers").Add(x)

                Await pool.HandleUserOverAsync(QsoUserActionKind.HisCallAndExchange, "JA1XYZ",
                                               False, False, Nothing, True, False, Nothing, False)
                Check("5NN pile: instead of AGN? the station repeats its call",
                      x.AwaitingCallConfirm AndAlso sentLog.Count > 0 _
                      AndAlso sentLog.Last.Contains("JA1XYZ") AndAlso Not sentLog.Last.Contains("AGN") _
                      AndAlso Not sentLog.Last.Contains("5NN"))

                ' The log length is remembered so the next check looks only at what was keyed
                ' after this point.
                Dim mark As Integer = sentLog.Count
                ' "JA1XYC" still differs from the real call in its last letter, so nothing may be
                ' confirmed and no reply may start with R.
                Await pool.HandleUserOverAsync(QsoUserActionKind.HisCallOnly, "JA1XYC",
                                               False, False, Nothing, False, False, Nothing, False)
                Check("5NN pile: a call still wrong confirms nothing — the station keys its call again",
                      x.AwaitingCallConfirm AndAlso pool.ActiveCaller Is x _
                      AndAlso sentLog.Skip(mark).Any(Function(t) t.Contains("JA1XYZ")) _
                      AndAlso sentLog.Skip(mark).All(Function(t) Not t.StartsWith("R")))

                ' A TU with no call text stands for a QSL that carries no report.
                Await pool.HandleUserOverAsync(QsoUserActionKind.Tu, "", False, False, Nothing, False, False, Nothing, False)
                Check("5NN pile: a QSL confirms the call without the report — the station sends its report",
                      Not x.AwaitingCallConfirm AndAlso x.Op.HasSentExchange _
                      AndAlso pool.ActiveCaller Is x _
                      AndAlso (sentLog.Last.Contains("5NN") OrElse sentLog.Last.Contains("599")))

                ' The Boolean result reports whether this over closed the QSO; the check also
                ' expects the caller to move to LastCompletedCaller.
                Dim closed As Boolean = Await pool.HandleUserOverAsync(
                    QsoUserActionKind.Tu, "", False, False, Nothing, False, False, Nothing, False)
                Check("TU closes the QSO",
                      closed AndAlso pool.ActiveCaller Is Nothing AndAlso pool.LastCompletedCaller Is x)

                Dim p2 = Persona("LZ9QX")
                p2.Wpm = 60 : p2.CopyProbability = 1
                Dim y As New ClassContestCaller(p2,
                    New ClassQsoSimOperator(ClassQsoContentGenerator.Instance,
                        p2, style.Id, "DL9XYZ", QsoOperatorState.AnsweredCq, c, True))
                y.State = ContestCallerState.Active : y.FrequencyHz = Freq : y.Patience = 10
                GetField(Of List(Of ClassContestCaller))(pool, "_callers").Add(y)
                Await pool.HandleUserOverAsync(QsoUserActionKind.HisCallAndExchange, "LZ9QX",
                                               False, False, Nothing, True, False, Nothing, False)
                ' Clearing UserSentReport after the first over makes the pool treat the report as
                ' never sent, so the following TU leaves the call unconfirmed.
                y.UserSentReport = False
                Await pool.HandleUserOverAsync(QsoUserActionKind.Tu, "", False, False, Nothing, False, False, Nothing, False)
                Check($"5NN pile: no report — after the TU the station asks for its call to be confirmed ({sentLog.Last})",
                      y.AwaitingCallConfirm AndAlso y.Op.HasSentExchange _
                      AndAlso pool.ActiveCaller Is y)

                ' This TU carries the call, which confirms it and is expected to close the QSO
                ' without a report.
                Dim again As Boolean = Await pool.HandleUserOverAsync(
                    QsoUserActionKind.Tu, "LZ9QX", False, False, Nothing, False, False, Nothing, False)
                Check("5NN pile: the call confirmed with the TU ends the QSO — the report is not needed",
                      again AndAlso pool.ActiveCaller Is Nothing AndAlso pool.LastCompletedCaller Is y)

                ' The pool is stopped before the token is cancelled and before the band audio and
                ' token source are disposed.
                pool.StopAll()
                cts.Cancel()
            End Using
        End Using
    End Function

End Module
End Namespace
