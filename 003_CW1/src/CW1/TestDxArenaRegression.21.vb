' Regression tests for two contest behaviours. The first checks how a station handles a
' report-shaped number sent after it asks for NR. It adds one scripted caller to a caller pool,
' sends two user overs, and checks that WPX takes the number as the serial while CQ WW asks again.
' The second checks closing dits. For each scenario it builds a farewell fixture with a router
' that records partner messages. It then checks reply counts, the courtesy window after logging,
' and what the dit-final generator produces.
Imports System.Net.Sockets

Namespace CW1
Partial Module TestDxArenaRegression

    Private Async Function TestReportShapedNumberAnswerAsync() As Task
        ' Each plan pairs a built-in contest with the value for UserNumberCanLookLikeReport: true
        ' for WPX, false for CQ WW. Single throws unless exactly one built-in has the id.
        Dim plans = {
            (ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wpx"), True),
            (ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "cqww"), False)
        }

        For Each plan In plans
            Dim style = QsoStyleDefinition.FromContest(plan.Item1)
            Dim failures As New List(Of String)
            Dim caller As ClassContestCaller
            Dim pool As ClassContestCallerPool
            Dim userSentNumericAfterNr As Boolean
            ' The token source and audio are scoped to one plan, so each contest runs against a
            ' fresh pool.
            Using cts As New Threading.CancellationTokenSource(), audio As New ClassContestBandAudio()
                ' Of the callbacks passed to the pool, only the two-argument one that records "x:
                ' y" collects anything. Its entries are joined into each Check message; the other
                ' callbacks discard their arguments.
                pool = New ClassContestCallerPool(New ContestPoolConfig With {
                    .Contest = plan.Item1,
                    .StyleId = style.Id,
                    .UserCall = "RENREDEX",
                    .MaxVoices = 2,
                    .RequireReport = True,
                    .UserSendsNumber = True,
                    .UserNumberCanLookLikeReport = plan.Item2
                }, audio, cts.Token, Function() Persona("K1ABC"), Sub(x)
                                                                     End Sub, Sub(x, y)
                                                                               End Sub, Sub(x, y)
                                                                                        failures.Add(x & ": " & y)
                                                                                    End Sub, Sub()
                                                                                             End Sub, Sub()
                                                                                                      End Sub)
                Dim partnerPersona = Persona("JA1XYZ")
                partnerPersona.Wpm = 60
                ' The caller starts Active with its operator already in the AnsweredCq state. The
                ' first user over is therefore handled as part of a contact that is already under
                ' way.
                caller = New ClassContestCaller(partnerPersona,
                                                New ClassQsoSimOperator(ClassQsoContentGenerator.Instance,
                                                                         partnerPersona,
                                                                         style.Id,
                                                                         "RENREDEX",
                                                                         QsoOperatorState.AnsweredCq,
                                                                         plan.Item1,
                                                                         True)) With {
                    .State = ContestCallerState.Active,
                    .FrequencyHz = 14025000,
                    .Patience = 10
                }
                ' Reflection appends the caller straight to the pool's private _callers list. This
                ' makes it the station that receives both user overs.
                GetField(Of List(Of ClassContestCaller))(pool, "_callers").Add(caller)

                ' The first over carries his call and the exchange. Right after it, the flag
                ' records whether the station asked for NR while no numeric from the user had yet
                ' been counted.
                Await pool.HandleUserOverAsync(QsoUserActionKind.HisCallAndExchange,
                                               "JA1XYZ",
                                               False, False, Nothing, True, False, Nothing, False)
                userSentNumericAfterNr = caller.Op.LastFillElement = "NR" AndAlso
                                         Not caller.UserSentNumeric
                ' The second over is exchange-only with an empty call. Its result decides whether
                ' UserSentNumeric and HasSentExchange flip.
                Await pool.HandleUserOverAsync(QsoUserActionKind.ExchangeOnly,
                                               "",
                                               False, False, Nothing, True, False, Nothing, False)

                ' Both branches require the NR request after the first over. WPX then needs the
                ' numeric accepted and the exchange sent. CQ WW needs no numeric, NR still as the
                ' last fill, and no exchange sent.
                If plan.Item2 Then
                    Check("WPX: NR? answered with 599 — the station takes it as the serial and sends its exchange (" &
                          String.Join(" | ", failures) & ")",
                          userSentNumericAfterNr AndAlso
                          caller.UserSentNumeric AndAlso
                          caller.Op.HasSentExchange)
                Else
                    Check("CQ WW: a 5NN after NR? is no zone — the station asks again (" &
                          String.Join(" | ", failures) & ")",
                          userSentNumericAfterNr AndAlso
                          Not caller.UserSentNumeric AndAlso
                          caller.Op.LastFillElement = "NR" AndAlso
                          Not caller.Op.HasSentExchange)
                End If

                ' The pool is stopped and the token cancelled before Using disposes the audio and
                ' token source.
                pool.StopAll()
                cts.Cancel()
            End Using
        Next
    End Function

    Private Async Function TestClosingDitsAsync() As Task
        ' Closing dits get one short final and end the contact;
        ' a further EE gets no reply.
        For Each message In {"TU EE", "TU E E", "TUEE", "RR FB CUAGN ES TUEE"}
            ' A new router and fixture per message keeps PartnerMessages starting from zero. The
            ' Finally block tears down the fixture even when a Check or an await throws.
            Dim r As New FarewellRouter
            Dim arena = FarewellFixture(r)
            Try
                Await arena.SendFreeTextAsync(message)
                Check(message & " receives a short final",
                      r.PartnerMessages.Count = 1 AndAlso
                      {"TU EE", "EE"}.Contains(r.PartnerMessages(0)))
                Check(message & " completes the contact",
                      Not arena.HasActiveOperator)
                ' A second EE after the contact has ended must leave the count at one.
                Await arena.SendFreeTextAsync("EE")
                Check(message & " does not create endless EE replies",
                      r.PartnerMessages.Count = 1)
            Finally
                EndFixture(arena)
            End Try
        Next

        ' A "TU EE" macro must get the same closing-dit treatment.
        Dim rMacro As New FarewellRouter
        Dim macroArena = FarewellFixture(rMacro)
        Try
            ' The key set comes from the style in the session's private configuration. Slot 2 is
            ' then overwritten so the macro path sends the same text as the free-text cases.
            Dim keys = ClassCwMessageMacros.GetKeySet(
                GetField(Of ContestArenaSessionConfig)(macroArena, "_cfg").Style, True, Nothing)
            keys.Keys(2).Message = "TU EE"
            Await macroArena.SendFunctionKeyAsync(2, keys, Fields("WD0ENC"), Nothing)
            ' WaitAsync throws a TimeoutException if the partner has not started within three
            ' seconds, so the macro check never reads an empty list.
            Await rMacro.PartnerStarted.Task.WaitAsync(TimeSpan.FromSeconds(3))
            Check("a TU EE macro also receives closing dits",
                  {"TU EE", "EE"}.Contains(rMacro.PartnerMessages.Last))
        Finally
            EndFixture(macroArena)
        End Try

        ' A full 73 farewell is kept.  After logging, TU EE gets a single
        ' courtesy reply: no relogging and no change of the QSO state.
        Dim rLogged As New FarewellRouter
        Dim loggedArena = FarewellFixture(rLogged)
        Try
            ' A full 73 TU farewell is sent first, so the later TU EE arrives after a contact that
            ' ended normally.
            Await loggedArena.SendFreeTextAsync("73 TU")
            Check("ordinary 73 TU keeps the full farewell",
                  rLogged.PartnerMessages.Last.Contains("73"))
            loggedArena.LogManually(Fields("WD0ENC"))
            Await loggedArena.SendFreeTextAsync("TU EE")
            ' A count of 2 means the 73 reply plus exactly one dit reply.
            Check("TU EE after a logged full farewell gets one courtesy reply",
                  rLogged.PartnerMessages.Count = 2 AndAlso
                  {"TU EE", "EE"}.Contains(rLogged.PartnerMessages.Last))
            ' _completedOp must stay Nothing and the QSO count must stay 1, so the courtesy reply
            ' neither relogs nor revives the contact.
            Check("courtesy dits leave logging and QSO state alone",
                  loggedArena.QsoCount = 1 AndAlso
                  Not loggedArena.HasActiveOperator AndAlso
                  GetField(Of ClassQsoSimOperator)(loggedArena, "_completedOp") Is Nothing)
            ' A repeated TU EE must not add a third message.
            Await loggedArena.SendFreeTextAsync("TU EE")
            Check("the courtesy reply is sent only once",
                  rLogged.PartnerMessages.Count = 2)
        Finally
            EndFixture(loggedArena)
        End Try

        ' Courtesy replies are bound to the just-ended contact: an expired
        ' window, a new station and a premature call get none.
        For Each label In {"expired", "new station", "premature"}
            Dim r As New FarewellRouter
            Dim arena = FarewellFixture(r)
            Try
                ' Only the premature case skips the 73 TU, so it sends TU EE before any contact
                ' has ended.
                If label <> "premature" Then
                    Await arena.SendFreeTextAsync("73 TU")
                End If
                If label = "expired" Then
                    ' Moving _courtesyUntilUtc one second into the past closes the courtesy window
                    ' without waiting.
                    SetField(arena, "_courtesyUntilUtc", DateTime.UtcNow.AddSeconds(-1))
                Else
                    ' A different station replaces the partner. Its reaction speed factor is
                    ' zeroed, and the test expects it to stay active rather than get a dit
                    ' goodbye.
                    Dim next_ = New ClassQsoSimOperator(ClassQsoContentGenerator.Instance,
                        Persona("G3KNU"), "standard", "RENREDEX", QsoOperatorState.AnsweredCq, Nothing, True)
                    next_.Persona.ReactionSpeedFactor = 0
                    SetQsoPartner(arena, next_)
                End If
                Await arena.SendFreeTextAsync("TU EE")
                Check(label & " does not get a courtesy goodbye",
                      Not {"TU EE", "EE"}.Contains(r.PartnerMessages.Last))
                ' The expired case is skipped here because its contact already ended with 73 TU,
                ' so no active operator is expected.
                If label <> "expired" Then
                    Check(label & " keeps the unworked station active",
                          arena.HasActiveOperator)
                End If
            Finally
                EndFixture(arena)
            End Try
        Next

        ' Two hundred calls to BuildDitFinal sample its output. Every result must be TU EE or EE,
        ' TU EE must appear more than 100 times, and EE must appear at least once.
        Dim closers = Enumerable.Range(1, 200).Select(
            Function(i) ClassQsoContentGenerator.Instance.BuildDitFinal()).ToArray()
        Check("closing dits use only TU EE and EE",
              closers.All(Function(s) {"TU EE", "EE"}.Contains(s)))
        Check("TU EE is usual and bare EE also occurs",
              closers.Count(Function(s) s = "TU EE") > 100 AndAlso
              closers.Contains("EE"))
    End Function
End Module
End Namespace
