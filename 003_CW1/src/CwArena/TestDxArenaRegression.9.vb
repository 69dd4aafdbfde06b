' Regression test for the pile-up, LID and SOTA/POTA behaviour of the arena QSO engine, run in
' three engine fixtures plus direct calls to the shared content generator. Each fixture builds an
' engine with a fresh router that counts partner messages, reaches into its private config by
' reflection, drives it with free text, and tears it down in a Finally block. The checks read the
' pile-up snapshot, the partner and the router's message list. The shared generator singleton is
' given the trainee's location first and is used again at the end for the 44/73 sampling.
Imports System.Threading
Imports System.Text.RegularExpressions

Namespace CW1
Partial Module TestDxArenaRegression

    ' ------------------------------------------------------------------- '
    '  STATIONS — pile-ups, LIDs and the SOTA/POTA style                  '
    ' ------------------------------------------------------------------- '

    ''' <summary>
    ''' New exchanges open a pile-up: the trainee picks one of the stations calling at once
    ''' by transmitting their call. STATIONS (MAX VOICES) sets how many callers may be
    ''' waiting in the pile-up at once; with STATIONS 1 nobody joins the first station.
    ''' With the LID switch on, impatient callers join too.
    ''' </summary>
    Private Async Function TestQsoPileUpAsync() As Task
        ' Single throws unless exactly one built-in style has the Id, so a renamed or duplicated
        ' style fails here rather than in a check.
        Dim styles = QsoStyleDefinition.BuiltInStyles()
        Dim standardStyle = styles.Single(Function(x) x.Id = "standard")
        Dim sotaStyle = styles.Single(Function(x) x.Id = "sota")
        ' Answer and copy probabilities of 1.0 keep the message-count checks below from depending
        ' on a caller declining.
        Dim alwaysLevel As New QsoLevelPreset With {
            .Id = "beginner",
            .DisplayName = "always",
            .AnswerProbability = 1.0,
            .CopyProbability = 1.0,
            .Patience = 5,
            .FuzzyLeniency = 1,
            .AlwaysGive599 = True,
            .PoliteHalfDuplex = True
        }
        ' The generator is a shared singleton; this location matches the call passed to every
        ' engine below and stays set for the sampling at the end.
        ClassQsoContentGenerator.Instance.SetUserLocation("RENREDEX")

        Dim router = New FarewellRouter()
        Dim qsoEngine = TestDxArenaRegression.QsoEngine(router, standardStyle, QsoTrainerMode.RunMode, alwaysLevel, "RENREDEX", "OTTO", "KIEL")
        ' The test mutates this config object and expects the engine to see each change before its
        ' next call.
        Dim cfg = GetField(Of ContestArenaSessionConfig)(qsoEngine, "_cfg")
        Try
            ' A high ACTIVITY is what lets the STATIONS 3 check require that most samples reach
            ' the maximum.
            cfg.Activity = 9

            cfg.MaxVoices = 1
            Check("STATIONS 1: nobody joins the first station (the defaults behave as before)",
                  Enumerable.Range(0, 50).All(Function(i) qsoEngine.QsoPileUpJoiners(i) = 0))

            cfg.MaxVoices = 3
            ' With MaxVoices 3 the first station leaves room for two joiners, so each of 200
            ' samples must lie in 0..2 and over 100 must be 2. Index 3 must give 0.
            Dim samples = Enumerable.Range(0, 200).Select(Function(i) qsoEngine.QsoPileUpJoiners(i)).ToList()
            Check("STATIONS 3: up to two join the first, by ACTIVITY",
                  samples.All(Function(j) j >= 0 AndAlso j <= 2) AndAlso
                  samples.Where(Function(j) j = 2).Count() > 100 AndAlso
                  qsoEngine.QsoPileUpJoiners(3) = 0)

            ' An empty caller list with a count of 3 should yield three waiting callers, one
            ' partner message each, and no active operator.
            Await qsoEngine.RaisePileUpAsync(New List(Of ClassContestCaller), 3, "RENREDEX", CancellationToken.None)
            Dim snapshot = qsoEngine.QsoPileUpSnapshot()
            Check($"the pile-up: three stations call at once, none is the partner yet ({String.Join(" | ", router.PartnerMessages)})",
                  snapshot.Count = 3 AndAlso Not qsoEngine.HasActiveOperator AndAlso
                  router.PartnerMessages.Count = 3 AndAlso
                  snapshot.All(Function(c) c.State = ContestCallerState.Waiting))

            'a three-character call must not be picked by a bare "?"
            snapshot(0).Persona.Callsign = "G3L"
            ' The count of 6 means each of the three waiting callers sent exactly one more message
            ' and none was dropped from the pile-up.
            Await qsoEngine.SendFreeTextAsync("?")
            Check("'?' to the pile-up: they call again, a three-character call is not picked by it",
                  router.PartnerMessages.Count = 6 AndAlso qsoEngine.QsoPileUpSnapshot().Count = 3)

            'Choose the partner
            Dim partnerEntry = snapshot(1).Persona.Callsign
            ' The reply opens with the chosen caller's call. That caller must become the partner,
            ' leaving two in the pile-up and at least one new message.
            Await qsoEngine.SendFreeTextAsync($"{partnerEntry} DE RENREDEX UR RST 599 599 NAME OTTO OTTO QTH KIEL KIEL HW? K")
            Check($"my call picks one: it is the partner and answers, the other two wait ({router.PartnerMessages.LastOrDefault()})",
                  QsoPartner(qsoEngine) IsNot Nothing AndAlso QsoPartner(qsoEngine).Persona.Callsign = partnerEntry AndAlso
                  qsoEngine.QsoPileUpSnapshot().Count = 2 AndAlso router.PartnerMessages.Count >= 7)

            'LIDs: impatient callers only with the switch on
            cfg.LidsEnabled = False
            ' Each attempt starts from the first pool operator, so only the LID switches differ
            ' between the two sample sets.
            Dim newOperator = Function() qsoEngine.Sim.Pool(0)
            Dim lids1 = Enumerable.Range(0, 100).Select(Function(i) qsoEngine.Sim.TryCreateLid(newOperator())).ToList()
            cfg.LidsEnabled = True
            cfg.LidsHeavy = True
            ' More than 40 of 200 impatient callers, over 20%, is required at HEAVY. With the
            ' switch off none of 100 may be impatient.
            Dim lids = Enumerable.Range(0, 200).Select(Function(i) qsoEngine.Sim.TryCreateLid(newOperator())).ToList()
            ' Both switches are reset before the Check so the fixture is not left with LIDs on.
            cfg.LidsEnabled = False
            cfg.LidsHeavy = False
            Check(String.Format("LIDS: impatient callers only with the switch on ({0} of 200 at HEAVY)",
                                lids.Where(Function(c) c.LidImpatient).Count()),
                  lids1.All(Function(c) Not c.LidImpatient) AndAlso lids.Where(Function(c) c.LidImpatient).Count() > 40)
        Finally
            ' In Finally so the engine is torn down even if an awaited call throws.
            EndFixture(qsoEngine)
        End Try

        '=== a lone '?' to a one-station pile-up is QRZ?: others join, up to STATIONS ===
        Dim qrzRouter = New FarewellRouter()
        Dim qsoEngine1 = TestDxArenaRegression.QsoEngine(qrzRouter, standardStyle, QsoTrainerMode.RunMode, alwaysLevel, "RENREDEX", "OTTO", "KIEL")
        Dim cfg1 = GetField(Of ContestArenaSessionConfig)(qsoEngine1, "_cfg")
        Try
            cfg1.Activity = 9
            ' STATIONS is 1 while raising so exactly one station waits; raising it to 6 afterwards
            ' leaves room for the '?' to draw in others.
            cfg1.MaxVoices = 1
            Await qsoEngine1.RaisePileUpAsync(New List(Of ClassContestCaller), 1, "RENREDEX", CancellationToken.None)
            cfg1.MaxVoices = 6
            Dim piledUp As New List(Of Integer)()
            ' The pile-up size is recorded after each of two '?'. It must exceed 1 and not pass 6
            ' at some point, with more than two partner messages.
            For fill = 1 To 2
                Await qsoEngine1.SendFreeTextAsync("?")
                piledUp.Add(qsoEngine1.QsoPileUpSnapshot().Count)
            Next
            Check($"a lone '?' to the pile-up is QRZ?: the waiting station calls again and others join, up to STATIONS (pile-up {String.Join(" → ", piledUp)})",
                  piledUp.Max() > 1 AndAlso piledUp.Max() <= 6 AndAlso qrzRouter.PartnerMessages.Count > 2)
        Finally
            EndFixture(qsoEngine1)
        End Try

        'SOTA/POTA-------------------------------
        Dim rqrActivator = New FarewellRouter()
        Dim qsoEngineS = TestDxArenaRegression.QsoEngine(rqrActivator, sotaStyle, QsoTrainerMode.RunMode, alwaysLevel, "RENREDEX", "OTTO", "")
        Dim cfgS = GetField(Of ContestArenaSessionConfig)(qsoEngineS, "_cfg")
        ' Band on and an empty MY REF are the conditions under which a CQ should get the activator
        ' hint.
        cfgS.BandEnabled = True
        cfgS.MyQth = ""
        Dim activatorVfo = New ClassArenaVfo(14025000L, Nothing)
        activatorVfo.MarkCq()
        ' The seeded Random keeps the band repeatable. The pool is built only after the band and
        ' the VFO are installed.
        SetField(qsoEngineS, "_band", New ClassArenaBand(New Random(31), Nothing))
        SetField(qsoEngineS, "_vfo", activatorVfo)
        SetField(qsoEngineS, "_pool", qsoEngineS.CreateSessionPool(cfgS))
        Try
            Dim engineHints As New List(Of String)()
            ' Every conversation line is collected regardless of kind; the check needs an exact
            ' match of the hint text.
            AddHandler qsoEngineS.ConversationAppend, Sub(kind As QsoConversationKind, text As String) engineHints.Add(text)

            Await qsoEngineS.SendFreeTextAsync("CQ SOTA DE RENREDEX RENREDEX K")
            Check($"SOTA/POTA on the band: a CQ without MY REF gets the activator hint ({String.Join(" | ", engineHints)})",
                  engineHints.Contains("YOUR CQ MAKES YOU THE ACTIVATOR — ENTER YOUR SUMMIT OR PARK REFERENCE IN MY REF"))
        Finally
            EndFixture(qsoEngineS)
        End Try

        ' ------------------------------------------------------------------- '
        '  SOTA / POTA house style
        '
        ' The QSO style carries its house style (goodbye and courtesy reply: common
        ' 73 vs SOTA/POTA 44).
        ' ------------------------------------------------------------------- '
        Dim gen = ClassQsoContentGenerator.Instance

        Dim farewellsSota = Enumerable.Range(0, 200).Select(Function(i) gen.TuBlock(isSingle:=False, isBareTrainee:=False, styleId:="sota")).ToList()
        Dim reportAnswers = Enumerable.Range(0, 200).Select(Function(i) gen.ReportExchange(Nothing, styleId:="sota")).ToList()
        Dim farewellsStandard = Enumerable.Range(0, 200).Select(Function(i) gen.TuBlock(isSingle:=False, isBareTrainee:=False, styleId:=standardStyle.Id)).ToList()

        ' Share of 44 among texts that mention 44 or a standalone 73, or 0 if none do. For
        ' example, 150 with 44, 30 with only 73 and 20 with neither give 150/180 ≈ 0.83.
        Dim shareOf = Function(texts As List(Of String)) As Double
                          Dim mentions44 = texts.Where(Function(t) t.Contains("44") OrElse Regex.IsMatch(t, "\b73\b")).ToList()
                          Return If(mentions44.Count = 0, 0, mentions44.Where(Function(t) t.Contains("44")).Count / mentions44.Count)
                      End Function
        ' Both SOTA shares must exceed 0.6, while no standard farewell may contain 44 at all.
        Check($"SOTA/POTA: most goodbyes and courtesy replies say 44, other styles 73 ({shareOf(farewellsSota):P0}, {shareOf(reportAnswers):P0}; {reportAnswers(0)})",
              shareOf(farewellsSota) > 0.6 AndAlso shareOf(reportAnswers) > 0.6 AndAlso
              farewellsStandard.All(Function(t) Not t.Contains("44")))
    End Function

End Module
End Namespace
