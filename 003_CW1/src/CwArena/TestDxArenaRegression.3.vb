' Regression checks for contest-specific exchange handling in the CW simulator. A Goertzel helper
' measures signal energy at one frequency. The test routine parses sample transmissions through
' the intent parser with a fixed vocabulary context, then drives simulated operators through
' ReactTo sequences. Two lambdas are reused across checks: parse builds the context and tokens,
' and fillElements samples PickFillElement 200 times to collect the possible fill requests. Order
' matters: a station must first get HisCallAndExchange before NAME? or LOC? can be answered with
' content.
Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>Goertzel-Energie bei einer Frequenz (fuer den Sidetone-Test).</summary>
    Private Function Goertzel(buf As Single(), hz As Double, rate As Integer) As Double
        ' w is the bin frequency in radians per sample, and coeff drives the recurrence; for
        ' example, 700 Hz at 8000 Hz gives w of about 0.550 and coeff of about 1.705.
        Dim w = 2 * Math.PI * hz / rate
        Dim coeff = 2 * Math.Cos(w)
        Dim s1 = 0.0, s2 = 0.0
        For Each sm In buf
            ' Second-order recurrence that keeps only the two previous states, so memory stays
            ' constant for any buffer length.
            Dim s0 = sm + coeff * s1 - s2
            s2 = s1
            s1 = s0
        Next
        ' Squared bin magnitude from the final states, divided by N²/4 so a sine of amplitude A
        ' exactly at hz yields about A²; for example, amplitude 0.5 gives about 0.25. An empty
        ' buffer gives 0/0, which is NaN for Double.
        Return (s1 * s1 + s2 * s2 - coeff * s1 * s2) / (CDbl(buf.Length) * buf.Length / 4)
    End Function

    ''' <summary>
    ''' Checks contest-dependent parsing of bare names and locators, the station's fill repertoire,
    ''' the generator's fill wording, and how a station answers targeted queries.
    ''' </summary>
    Private Sub TestContestFillElements()
        Dim contests = ClassContestDefinition.BuiltIns()
        Dim cwtContest = contests.Single(Function(c) c.Id = "cwt")
        Dim marconiContest = contests.Single(Function(c) c.Id = "marconi")
        Dim cqwwContest = contests.Single(Function(c) c.Id = "cqww")

        ' Every parse shares one partner call and candidate list; only the marconi style gets an
        ' own locator, so other styles parse with an empty UserLocator.
        Dim parse As Func(Of String, String, CwParsedTransmission) =
        Function(styleId, text)
            Dim parseContext As New CwVocabularyContext With {
                .UserCall = "RENREDEX", .StyleId = styleId,
                .UserName = "FRANK",
                .UserLocator = If(styleId = "marconi", "JN48WM", ""),
                .PartnerCall = "W1SIM", .CandidateCalls = New List(Of String) From {"W1SIM"}}
            ' Splitting on single spaces means doubled spaces would produce empty tokens; all test
            ' strings use single spaces.
            Return ClassCwIntentParser.Parse(text.Split(" "c).Select(Function(w) New CwToken(w, "")).ToList(), parseContext)
        End Function

        ' ---- CWT: a name alone is the exchange; NAME? is asked for it ----
        For Each nameText In {"FRANK", "FRANK FRANK", "NAME FRANK"}
            Dim transmission = parse("cwt", nameText)
            Check($"CWT: '{nameText}' answers NAME? as the exchange",
                  transmission.Action = QsoUserActionKind.ExchangeOnly AndAlso transmission.NameValue = "FRANK")
        Next
        ' ---- IARU VHF: a bare locator alone is the exchange ----
        For Each locText In {"JN48WM", "JN48WM JN48WM", "LOC JN48WM", "QTH JN48WM", "JN48"}
            Dim transmission = parse("marconi", locText)
            Check($"IARU VHF: '{locText}' answers LOC? as the exchange",
                  transmission.Action = QsoUserActionKind.ExchangeOnly AndAlso transmission.QthValue.Length > 0)
        Next
        ' The locator here equals the UserLocator from parse, so it must not be taken as a partner
        ' call. Trimming zeros lets both "001" and "1" pass.
        Dim ownLocator = parse("marconi", "5NN 001 JN48WM")
        Check("IARU VHF: the own locator in the exchange is no call attempt",
              ownLocator.Action = QsoUserActionKind.ExchangeOnly AndAlso ownLocator.PartnerCallText = "" AndAlso
              ownLocator.NumericExchangeValue.TrimStart("0"c) = "1")
        ' A call is unambiguous: a call + locator pair addresses the call.
        Dim callAndLocator = parse("marconi", "W1SIM 5NN 001 JN48WM")
        Check("IARU VHF: call + exchange + locator addresses the call",
              callAndLocator.Action = QsoUserActionKind.HisCallAndExchange AndAlso callAndLocator.PartnerCallText = "W1SIM")
        ' ---- a cut-letter locator is not a digit group ----
        Dim cutLocator = ClassCwIntentParser.Parse(
            New List(Of CwToken) From {New CwToken("EN52", "")},
            New CwVocabularyContext With {.UserCall = "RENREDEX", .StyleId = "marconi", .UserLocator = "EN52WB", .PartnerCall = "W1SIM"})
        Check("IARU VHF: a cut-letter locator (EN52) is the locator, not the number 5952",
              cutLocator.QthValue = "EN52" AndAlso cutLocator.NumericExchangeValue = "")

        ' ---- contest station: its fill repertoire depends on the contest ----
        Dim fillElements As Func(Of ClassContestDefinition, Boolean, HashSet(Of String)) =
        Function(contest, sendsNumber)
            ' A copy probability of 1.0 and the AnsweredCq state give a station that has copied
            ' everything, so PickFillElement reflects only the contest and sendsNumber.
            Dim operatorSim As New ClassQsoSimOperator(ClassQsoContentGenerator.Instance,
                                                       New QsoPersona With {.Callsign = "W1SIM", .CopyProbability = 1.0},
                                                       contest.Id, "RENREDEX", QsoOperatorState.AnsweredCq, contest, sendsNumber)
            Dim result As New HashSet(Of String)
            ' 200 draws make it very likely that every option of a random choice shows up;
            ' SetEquals then demands the exact set, so a missing or extra element fails.
            For i = 1 To 200
                result.Add(CStr(InvokePrivateResult(operatorSim, "PickFillElement", New Object() {})))
            Next
            Return result
        End Function

        Check("CWT fills ask NR or NAME", fillElements(cwtContest, True).SetEquals({"NR", "NAME"}))
        Check("IARU VHF fills ask NR or LOC", fillElements(marconiContest, True).SetEquals({"NR", "LOC"}))
        Check("CQ WW fills still ask NR only", fillElements(cqwwContest, True).SetEquals({"NR"}))
        ' FOC is sampled with sendsNumber False, where AGN replaces NR in the expected set.
        Check("FOC non-member fills ask AGN or NAME", fillElements(contests.Single(Function(c) c.Id = "focm"), False).SetEquals({"AGN", "NAME"}))

        ' ---- generator: in a contest a missing name is asked tersely ----
        Dim generator = ClassQsoContentGenerator.Instance
        Dim nameFills As New HashSet(Of String)
        Dim locFills As New HashSet(Of String)
        ' The same sampling approach is used here, but the checks below use IsSubsetOf, so options
        ' that never appear are tolerated.
        For i = 1 To 200
            nameFills.Add(generator.BuildFillRequest("NAME", True, False, False))
            locFills.Add(generator.BuildFillRequest("LOC", True, False, False))
        Next
        Check("contest NAME fill is terse (NAME? / NAME AGN)",
              nameFills.IsSubsetOf({"NAME?", "NAME AGN"}))
        ' QTH? must appear at least once in 200 draws, besides the subset rule.
        Check("LOC fill asks LOC? / QTH? / LOC AGN / WWL?",
              locFills.IsSubsetOf({"LOC?", "QTH?", "LOC AGN", "WWL?"}) AndAlso locFills.Contains("QTH?"))

        ' ---- the station answers such a fill by sending the missing exchange part ----
        Dim silentOperator As New QsoPersona With {.Callsign = "W1SIM", .CopyProbability = 0.0}
        ' With CopyProbability 0 the station cannot copy the user's exchange and is expected to
        ' reply with a fill request.
        Dim cwtSim As New ClassQsoSimOperator(generator, silentOperator, cwtContest.Id, "RENREDEX", QsoOperatorState.AnsweredCq, cwtContest, True)
        Dim missed = cwtSim.ReactTo(QsoUserActionKind.HisCallAndExchange, "W1SIM", Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, Nothing, True)
        Check("a missed CWT exchange gets a fill request", missed.IsFillRequest)
        ' Raised on the persona passed to cwtSim before the next ReactTo, so the answered fill is
        ' copied and the exchange completes.
        silentOperator.CopyProbability = 1.0
        Dim answeredFill = cwtSim.ReactTo(QsoUserActionKind.ExchangeOnly, "", Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, Nothing, True)
        Check("the answered fill completes the exchange", Not answeredFill.IsFillRequest AndAlso answeredFill.ResponseText IsNot Nothing)
        ' ---- AGN aimed at one part: that part, not the whole exchange ----
        For Each agnCase In {("cwt", "NAME?", "NAME"), ("marconi", "LOC?", "LOC"),
                             ("marconi", "WWL?", "WWL"), ("marconi", "QTH?", "QTH")}
            Dim transmission = parse(agnCase.Item1, agnCase.Item2)
            Check($"'{agnCase.Item2}' asks the station for {agnCase.Item3}",
                  transmission.Action = QsoUserActionKind.Agn AndAlso transmission.QueryElement = agnCase.Item3)
        Next
        For Each callQuery In {"CL?", "CALL?"}
            Check($"'{callQuery}' asks for the call", parse("cwt", callQuery).Action = QsoUserActionKind.CallQuery)
        Next
        ' ---- the station reacts to NAME?, AGN, ? and CL? ----
        Dim larry As New QsoPersona With {.Callsign = "W1SIM", .OpName = "LARRY", .ClubMember = True, .MemberNumber = 3784,
                                          .CutNumberStyle = ClassQsoNumberStyle.CwContest,
                                          .PrefersCutNumbers = False, .CopyProbability = 1.0}
        Dim cwtStation As New ClassQsoSimOperator(generator, larry, cwtContest.Id, "RENREDEX", QsoOperatorState.AnsweredCq, cwtContest, True)

        ' NAME? asked before the station sent anything: no name is known yet.
        Dim tooEarly = cwtStation.ReactTo(QsoUserActionKind.Agn, "", Nothing, Nothing, Nothing, False, "NAME", Nothing, Nothing, Nothing, True)
        Check("NAME? before the station's exchange gets no name", tooEarly.ResponseText Is Nothing OrElse Not tooEarly.ResponseText.Contains("LARRY"))

        ' Repeated over 20 passes: CWT is unambiguous about the name.
        cwtStation.ReactTo(QsoUserActionKind.HisCallAndExchange, "W1SIM", Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, Nothing, True)
        ' Repeated because answers may vary between calls; each pass also shows that the query
        ' sequence can run again without the station getting stuck.
        For pass = 1 To 20
            Dim nameAnswer = cwtStation.ReactTo(QsoUserActionKind.Agn, "", Nothing, Nothing, Nothing, False, "NAME", Nothing, Nothing, Nothing, True).ResponseText
            Check("CWT: NAME? is answered with the name only",
                  nameAnswer IsNot Nothing AndAlso nameAnswer.Contains("LARRY") AndAlso
                  Not nameAnswer.Contains("3784"))
            ' The first follow-up comes right after NAME?, and the second after that AGN; both
            ' must carry the name and the number.
            For Each followUp In {QsoUserActionKind.Agn, QsoUserActionKind.QuestionMark}
                Dim repeated = cwtStation.ReactTo(followUp, "", Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, Nothing, True).ResponseText
                Check($"CWT: {followUp} after NAME? repeats the complete exchange",
                      repeated IsNot Nothing AndAlso repeated.Contains("LARRY") AndAlso repeated.Contains("3784"))
            Next
            Dim callAnswer = cwtStation.ReactTo(QsoUserActionKind.CallQuery, "", Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, Nothing, True).ResponseText
            Check("CWT: CL? is answered with the call", callAnswer IsNot Nothing AndAlso callAnswer.Contains("W1SIM"))
        Next
        ' WX? is not answered here.
        Dim uselessWeather = cwtStation.ReactTo(QsoUserActionKind.Agn, "", Nothing, Nothing, Nothing, False, "WX", Nothing, Nothing, Nothing, True)
        Check("a contest station still ignores WX?", uselessWeather.ResponseText Is Nothing)

        ' LOC?/QTH?/WWL? are answered with the locator only - IARU VHF is
        ' roll-out-the-band, so the exchange is safe by now.
        Dim messi As New QsoPersona With {.Callsign = "OK1KIM", .Locator = "JO70FD", .SerialGiven = 57,
                                          .CutNumberStyle = ClassQsoNumberStyle.CwContest,
                                          .PrefersCutNumbers = False, .CopyProbability = 1.0}
        Dim iaruSim As New ClassQsoSimOperator(generator, messi, marconiContest.Id, "RENREDEX", QsoOperatorState.AnsweredCq, marconiContest, True)
        ' Prerequisite for the locator answers, as with the CWT station above.
        iaruSim.ReactTo(QsoUserActionKind.HisCallAndExchange, "OK1KIM", Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, Nothing, True)
        For Each locAbbrev In {"LOC", "QTH", "WWL"}
            Dim answer = iaruSim.ReactTo(QsoUserActionKind.Agn, "", Nothing, Nothing, Nothing, False, locAbbrev, Nothing, Nothing, Nothing, True).ResponseText
            Check($"IARU VHF: {locAbbrev}? is answered with the locator only",
                  answer IsNot Nothing AndAlso answer.Contains("JO70FD") AndAlso Not answer.Contains("057"))
        Next
        ' A plain AGN with no queried element after the locator queries must bring back both the
        ' locator and the serial.
        Dim plainAgn = iaruSim.ReactTo(QsoUserActionKind.Agn, "", Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, Nothing, True).ResponseText
        Check("IARU VHF: AGN after LOC? repeats the complete exchange",
              plainAgn IsNot Nothing AndAlso plainAgn.Contains("JO70FD") AndAlso plainAgn.Contains("057"))

    End Sub

End Module
End Namespace
