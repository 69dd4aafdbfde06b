' Regression checks for a simulated contact and contest arena, with one routine run from this part
' of the module. The first test drives a simulated partner through free-text fill requests and
' reads each reply from the router's recorded partner messages. It then grades a manually logged
' entry and samples the content generator's thanks phrasing to check how often each wording
' appears. The second test builds a FOC Marathon engine, places a scorer and a caller pool into
' its fields, and then checks how non-members are sent away and how a report-only contact is
' logged and scored.
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' The steps run in order and each one depends on the partner state left by the one before. For
    ''' example, the bare AGN can only repeat the compound fill because it comes straight after that
    ''' fill.
    ''' </summary>
    Private Async Function TestTargetedFillsAsync() As Task
        Dim router As New FarewellRouter
        Dim engine = FarewellFixture(router)
        Dim op As ClassQsoSimOperator
        Try
            Dim p = Persona("G4AAA")
            p.OpName = "PETER"
            p.Qth = "BRISTOL"
            p.PrefersCutNumbers = False ' sends full numbers
            p.ReactionSpeedFactor = 0
            ' The operator starts in the SentExchange state, so the requests that follow arrive
            ' after the partner has already given the exchange.
            op = New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, p, "standard", "DL1AAA", QsoOperatorState.SentExchange, Nothing, True)
            SetQsoPartner(engine, op)

            ' a compound request for name and QTH
            Await engine.SendFreeTextAsync("PSE NAME ES QTH AGN")
            ' Last is the reply to the most recent free text, so each check reads only the
            ' partner's answer to the request just sent.
            Dim sent = router.PartnerMessages.Last
            Check("G4AAA repeats PETER and BRISTOL without an RST", sent.Contains("PETER PETER") AndAlso
                                                                  sent.Contains("BRISTOL BRISTOL") AndAlso
                                                                  Not sent.Contains("599") AndAlso Not sent.Contains("RST"))
            ' Splitting on spaces counts only whole BK words. A reply such as "PETER PETER BRISTOL
            ' BRISTOL BK" has one BK and ends with " BK", so it passes.
            Check("compound fill uses one final BK",
                  sent.Split(" "c).Count(Function(w) w = "BK") = 1 AndAlso sent.EndsWith(" BK"))
            Check("a targeted fill keeps the QSO active and reveals both fields",
                  engine.HasActiveOperator AndAlso op.RevealedName AndAlso op.RevealedQth)

            ' AGN repeats the requested fields in the same form, not the report
            Await engine.SendFreeTextAsync("AGN")
            ' The reply is compared with the whole compound reply stored earlier, so any change in
            ' wording between repeats fails the check.
            Check("AGN repeats the requested fields exactly", router.PartnerMessages.Last = sent)
            Check("the next silence nudge repeats the requested fields", op.NudgeWhenUserSilent() = sent)

            ' a fresh single-field request replaces the compound fill, not adds to it
            Await engine.SendFreeTextAsync("QTH AGN")
            ' The reply must contain BRISTOL but no PETER, which shows the pending fill was
            ' replaced by the new request rather than added to.
            Check("a fresh single-field request replaces the compound fill",
                  router.PartnerMessages.Last.Contains("BRISTOL") AndAlso Not router.PartnerMessages.Last.Contains("PETER"))

            ' an explicit RST request still returns the report
            Await engine.SendFreeTextAsync("RST?")
            Check("an explicit RST request still returns the report",
                  router.PartnerMessages.Last.Contains("599") AndAlso Not router.PartnerMessages.Last.Contains("BRISTOL"))

            ' Copied fields pass manual QSO grading like typed ones
            Dim copied As QsoLogEntry = Nothing
            ' The handler keeps the record raised by LogManually, and the grading check below
            ' reads it.
            AddHandler engine.QsoLogged, Sub(r) copied = r
            Dim entry = Fields("G4AAA")
            entry.OpName = "PETER"
            entry.Qth = "BRISTOL"
            engine.LogManually(entry)
            Check("name/QTH copied from fills are accepted by log grading",
                  copied.NameOk AndAlso copied.QthOk)
        Finally
            ' EndFixture runs even when a Check or an awaited call throws.
            EndFixture(engine)
        End Try

        ' Most exchanges are acknowledged with TU, only a few thank for the report
        For Each style In {"standard", "ragchew"}
            Dim speaker = Persona("DL7AAA")
            speaker.Verbosity = 1
            speaker.PrefersCutNumbers = False
            speaker.Chattiness = 0.5
            ' With 1000 samples, the bounds below mean plain TU must appear in 451 to 799 replies
            ' (about 45 to 80 percent) and report thanks in 1 to 199 replies.
            Dim samples = Enumerable.Range(1, 1000).Select(
                Function(ignored) ClassQsoContentGenerator.Instance.SentThanks(style, speaker)).ToArray()
            ' The TU count matches whole words only. The report count below matches the substrings
            ' RPRT or RPT anywhere in the text.
            Dim plainTU = samples.Count(Function(s) s.Split(" "c).Contains("TU"))
            Dim reportThanks = samples.Count(Function(s) s.Contains("RPRT") OrElse s.Contains("RPT"))
            Check(style & " usually acknowledges with TU", plainTU > 450 AndAlso plainTU < 800)
            Check(style & " only occasionally thanks for the report", reportThanks > 0 AndAlso reportThanks < 200)
            ' PrefersCutNumbers is False, so every sample must carry the full 599.
            Check(style & " still sends the actual exchange", samples.All(Function(s) s.Contains("599")))
        Next
    End Function

    Private Async Function TestFocMarathonNonMemberAsync() As Task
        ' Single throws if the built-in list holds no contest with the id "focm", or more than
        ' one.
        Dim focm = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "focm")
        Dim style = QsoStyleDefinition.FromContest(focm)

        Dim router As New ControlledRouter With {.CompleteNormally = True}
        Dim engine As New ClassContestArenaEngine(router)
        SeedEngine(engine, New ContestArenaSessionConfig With {
            .Style = style, .Contest = focm, .MyCall = "DL1AAA", .MyName = "HANS", .MyNumber = "1234"})
        ' A new scorer for this contest is put in place so that the final check reads its score
        ' from this same field.
        SetField(engine, "_scorer", New ClassContestScorer(focm))
        Dim partnerMessages = New List(Of String)
        Using cts As New CancellationTokenSource, audio As New ClassContestBandAudio
            ' the coordinator's pool
            Dim config As New ContestPoolConfig With {.Contest = focm, .StyleId = style.Id, .UserCall = "DL1AAA",
                                                       .UserSendsNumber = True, .MaxVoices = 2, .RequireReport = True}
            ' Of the callbacks, only the one that takes a call and a text records anything. It
            ' collects partner messages, and the others do nothing.
            Dim pool As New ClassContestCallerPool(config, audio, cts.Token,
                Function() Persona("K1ABC"), Sub(s) Return, Sub(a, b) Return, Sub(call_, text) partnerMessages.Add(text), Sub() Return, Sub() Return)
            SetField(engine, "_pool", pool)
            ' The callers list is read from the pool's _callers field so the checks can see which
            ' callers remain.
            Dim callers = GetField(Of List(Of ClassContestCaller))(pool, "_callers")
            ' The helper registers a heard station with a single empty-string entry and then sets
            ' ToldContest to mark the station as a member or not.
            Dim noteMember = Function(call_ As String, isMember As Boolean) As ClassContestCaller
                                 Dim caller = pool.ObserveStationHeard(call_, {String.Empty}, focm, 8)
                                 caller.Op.ToldContest = isMember
                                 Return caller
                             End Function

            ' SRI ONLY FOC: only his own members file in; a non-member is sent away at once, a member waits on
            Dim nonMember = noteMember("DL9ZZZ", False)
            Dim member = noteMember("K1ZZ", True)
            ' This over is addressed to the non-member. Afterwards he must be Gone and out of the
            ' callers list, while the member stays.
            Await pool.HandleUserOverAsync(QsoUserActionKind.HisCallOnly, "DL9ZZZ SRI ONLY FOC 73", False, False, Nothing, False, False, Nothing, True)
            Check("Marathon: SRI ONLY FOC sends the non-member away; the member waits on",
                  nonMember.State = ContestCallerState.Gone AndAlso
                  Not callers.Contains(nonMember) AndAlso Not member.State = ContestCallerState.Gone)
            Await pool.HandleUserOverAsync(QsoUserActionKind.HisCallOnly, "K1ZZ SRI ONLY FOC 73", False, False, Nothing, False, False, Nothing, True)
            Check("Marathon: SRI ONLY FOC to a member sends nobody away",
                  Not member.State = ContestCallerState.Gone)

            ' The member is removed so the next over deals with the new non-member. The check then
            ' confirms that he became ActiveCaller.
            callers.Remove(member)
            Dim nonMember2 = noteMember("DL8ZZZ", False)
            ' Only messages added after this count are joined, and the joined text also appears in
            ' the check's label when it fails.
            Dim sentBefore = partnerMessages.Count
            ' worked with the report he sends: he answers with his own report alone, no NR? question
            Await pool.HandleUserOverAsync(QsoUserActionKind.HisCallAndExchange, "DL8ZZZ", False, False, Nothing, True, False, Nothing, False)
            Dim exchange = String.Join(" | ", partnerMessages.Skip(sentBefore))
            ' The reply must contain 5NN, must not contain NR, and must not contain the caller's
            ' operator name.
            Check("Marathon: worked with the report, the non-member answers with his report alone, no NR? (" & exchange & ")",
                  pool.ActiveCaller Is nonMember2 AndAlso nonMember2.Op.HasSentExchange AndAlso
                  exchange.Contains("5NN") AndAlso Not exchange.Contains("NR") AndAlso
                  Not exchange.Contains(nonMember2.Persona.OpName))

            ' TU ends it; with the report alone sent, the entry needs no name or number at all
            Dim entry As New QsoEntryFieldsSnapshot With
                {.Callsign = "DL8ZZZ", .RstSent = "599", .RstRcvd = "599", .OpName = "", .Qth = ""}
            Check("Marathon: with the report alone sent, the entry needs no name or number",
                  engine.IsExchangeValid(entry))
            ' The Boolean returned by the TU over is kept and used in the final check.
            Dim logged_ = Await pool.HandleUserOverAsync(QsoUserActionKind.Tu, "", False, False, Nothing, False, False, Nothing, False)
            Dim logged As QsoLogEntry = Nothing
            ' The handler is attached after the TU over, so it captures only the record raised by
            ' LogManually.
            AddHandler engine.QsoLogged, Sub(r) logged = r
            engine.LogManually(entry)
            ' A score of 0 confirms that the report-only contact with a non-member adds no points.
            Check("Marathon: the report-only QSO logs right with empty name and number and earns nothing",
                  logged_ AndAlso logged IsNot Nothing AndAlso logged.HasTruth AndAlso logged.NameOk AndAlso
                  logged.QthOk AndAlso GetField(Of ClassContestScorer)(engine, "_scorer").Score = 0)
            ' The pool is stopped and its token cancelled before the Using block disposes the
            ' token source and the audio.
            pool.StopAll()
            cts.Cancel()
        End Using
        EndFixture(engine)
    End Function

End Module
End Namespace
