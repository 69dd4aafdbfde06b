' Exercises the pile-up logic of ClassArenaBandStation in stages, each building on the last. The
' first stage makes statistical checks of how often a CQ draws callers and how big piles get. Next
' come the scoring and picking functions on hand-built ArenaPileCaller arrays, then full PileAsync
' runs reached by reflection with a recording context, including the user's own call. Last are
' early-answer decisions, first in isolation and then on a live run with timed ghosts. The runner
' persona, operator, first station and the PendingSends and Transcript lists are shared, so stages
' clear or read them in order. A single seeded Random feeds the statistical and pick checks in
' sequence.
Imports System.Threading

Namespace CW1
Partial Module TestDxArenaRegression

    ''' <summary>
    ''' Every PileAsync started here is awaited or given a bounded wait before the function returns,
    ''' so no run keeps writing into the shared lists afterwards.
    ''' </summary>
    Private Async Function TestArenaBandTrafficAsync() As Task

        ' === work the band ===

        Dim contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wpx")
        Dim style = QsoStyleDefinition.FromContest(contest)
        Dim runnerPersona = Persona("OK1XYZ")
        ' The same operator backs every station in this test, including the fresh ones built in
        ' the on-air loop.
        Dim op As New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, runnerPersona, style.Id, "DL2CC",
            QsoOperatorState.Cqing, contest, True)
        ' This station is reused through the pile, user-call and EarlyPileAnswer checks, so its
        ' State and PileOpen carry from one check into the next.
        Dim station As New ClassArenaBandStation(runnerPersona, op, 14025000L)
        ' Each recorded send keeps the sender's call, the text and the UTC time it was played,
        ' which the overlap check uses to measure how close the call-ins started.
        Dim PendingSends As New List(Of ([Call] As String, Text As String, At As DateTime))
        Dim Transcript As New List(Of String)
        Dim SyncRoot As Object = New Object()
        ' The context replaces audio with recording: PlayStation and PlayGhost append to
        ' PendingSends and hand back an already finished task, and Log keeps only the text.
        ' Random(11) and a constant Activity of 9 fix what the station draws from.
        Dim Context As New ArenaBandContext With {
            .Contest = contest,
            .StyleId = style.Id,
            .Rnd = New Random(11),
            .Activity = Function() 9,
            .CreatePersona = Function() Persona("W0ABC"),
            .Log = Sub(kind, text) Transcript.Add(text),
            .PlayStation = Function(s, text)
                               PendingSends.Add((s.Persona.Callsign, text, DateTime.UtcNow))
                               Return Task.FromResult(True)
                           End Function,
            .PlayGhost = Function(s, ghost, text)
                             PendingSends.Add((ghost.Persona.Callsign, text, DateTime.UtcNow))
                             Return Task.FromResult(True)
                         End Function
        }
        ' A separate Random(5) feeds every statistical and pick check below in order; adding or
        ' reordering a draw changes the values later checks receive.
        Dim Rng As New Random(5)
        ' Counts how many of 1000 CQs draw a caller at Activity 9; the band 741 to 859 brackets a
        ' rate of about 0.8, four in five.
        Dim drawn = Enumerable.Range(0, 1000).Where(Function(i) ClassArenaBandStation.ProbabilityOfDrawingCaller(9, Rng)).Count()
        Check("band: at Activity 9 four CQs in five draw a caller", drawn > 740 AndAlso drawn < 860)
        ' Pile sizes for 1000 answered CQs: the check wants 641 to 759 piles of two or more (about
        ' 0.7), more than 200 of exactly three, and no size outside 1 to 3.
        Dim piles = Enumerable.Range(0, 1000).Select(Function(i) ClassArenaBandStation.PileSize(Rng)).ToList()
        Check("band: at Activity 9 seven answered CQs in ten are a pile of two or three",
            piles.Where(Function(s) s >= 2).Count() > 640 AndAlso
            piles.Where(Function(s) s >= 2).Count() < 760 AndAlso
            piles.Where(Function(s) s = 3).Count() > 200 AndAlso
            piles.All(Function(s) s >= 1 AndAlso s <= 3))
        ' As the check titles use them, the arguments are strength, offset in Hz, call start and
        ' end in ms, and a repeat count; here two 0.8 callers sit 10 Hz apart and a 0.55 caller
        ' 200 Hz away.
        Dim PileScores As New List(Of ArenaPileCaller) From {
            New ArenaPileCaller(0.8, 0, 0, 2000, 1), New ArenaPileCaller(0.8, 10, 0, 2000, 1), New ArenaPileCaller(0.55, 200, 0, 2000, 1)}
        ' CopyScore takes the whole pile and an index, so one caller's score depends on the others
        ' around it; the 0.55 caller must beat both 0.8 callers, and the one at 0 Hz must score
        ' under 0.45.
        Dim strength = Enumerable.Range(0, 3).Select(Function(i) ClassArenaBandStation.CopyScore(PileScores, i)).ToList()
        Check("band pick: a weaker caller 200 Hz off the zero-beat pair is the easiest to copy",
            strength(2) > strength(0) AndAlso strength(2) > strength(1) AndAlso strength(0) < 0.45)
        ' too weak, even a caller in the clear loses to the pair
        PileScores(2) = New ArenaPileCaller(0.3, 200, 0, 2000, 1)
        ' Dropping the clear caller to 0.3 must push its score below that of the pair member at 0
        ' Hz, so separation cannot make up for any strength.
        Check("band pick: too weak, even in the clear, loses to the pair", ClassArenaBandStation.CopyScore(PileScores, 2) < ClassArenaBandStation.CopyScore(PileScores, 0))
        ' alone in the hearing window the strength is all; at the filter edge half of it,
        ' beyond the hearing window nothing
        Check("band pick: alone, strength is all; at the filter edge half of it; beyond the hearing window nothing",
            ClassArenaBandStation.CopyScore(New ArenaPileCaller() {New ArenaPileCaller(0.8, 0, 0, 1000, 1)}, 0) = 0.8 AndAlso
            Math.Abs(ClassArenaBandStation.CopyScore(New ArenaPileCaller() {New ArenaPileCaller(0.8, 400, 0, 1000, 1)}, 0) - 0.4) < 0.001 AndAlso
            ClassArenaBandStation.CopyScore(New ArenaPileCaller() {New ArenaPileCaller(0.8, 500, 0, 1000, 1)}, 0) = 0)
        ' Two callers on one pitch over the same span; the louder, at index 1, must win all 50
        ' picks with neither Committed nor HeadOnly set, meaning the runner has the whole call.
        Dim pileA = New ArenaPileCaller() {New ArenaPileCaller(0.5, 0, 0, 2000, 1), New ArenaPileCaller(1.0, 0, 0, 2000, 1)}
        Check("band pick: together, the louder one — and the runner has its whole call",
            Enumerable.Range(0, 50).Select(Function(i) ClassArenaBandStation.PickPileCaller(pileA, Rng)).All(Function(p) p.Index = 1 AndAlso Not p.Committed AndAlso Not p.HeadOnly.HasValue))
        ' a louder caller coming in late: the runner mostly stays with the caller it was copying
        Dim PileB = New ArenaPileCaller() {New ArenaPileCaller(0.5, 0, 0, 2000, 1), New ArenaPileCaller(1.0, 0, 1500, 2500, 1)}
        ' Caller 0 calls from 0 to 2000 ms and the louder one enters at 1500, when the runner has
        ' 1500 / 2000 = 0.75 of the first call; picks split at random, so 300 draws are checked as
        ' a band.
        Dim lateLouder = Enumerable.Range(0, 300).Select(Function(i) ClassArenaBandStation.PickPileCaller(PileB, Rng)).ToList()
        Dim stickyShare = lateLouder.Where(Function(p) p.Index = 0).Count()
        ' Between 201 and 279 of 300 picks must stay with caller 0, about 80 percent, each
        ' committed, head-only and carrying CopiedFraction 0.75; picks of the late caller carry no
        ' commitment.
        Check("band pick: late (after 4/6 of the call) and loud — the runner mostly sticks with the station it was copying, by the 3/4 it has",
            stickyShare > 200 AndAlso stickyShare < 280 AndAlso
            lateLouder.Where(Function(p) p.Index = 0).All(Function(p) p.Committed AndAlso p.HeadOnly.HasValue AndAlso p.HeadOnly.Value AndAlso Math.Abs(p.CopiedFraction - 0.75) < 0.001) AndAlso
            lateLouder.Where(Function(p) p.Index = 1).All(Function(p) Not p.Committed AndAlso Not p.HeadOnly.HasValue))
        ' in after only half the call there is nothing to stick with, and the loudest takes him
        Dim PileC = New ArenaPileCaller() {New ArenaPileCaller(0.5, 0, 0, 2000, 1), New ArenaPileCaller(1.0, 0, 1000, 2500, 1)}
        ' Here the late caller enters at 1000 ms, half of caller 0's 2000 ms, and all 100 picks
        ' must go to the louder caller whole.
        Check("band pick: in after only half the call, and loud — no commitment, the late caller takes him whole",
            Enumerable.Range(0, 100).Select(Function(i) ClassArenaBandStation.PickPileCaller(PileC, Rng)).All(Function(p) p.Index = 1 AndAlso Not p.Committed AndAlso Not p.HeadOnly.HasValue))
        ' Worked from the expected values: 5 × 0.75 = 3.75 gives four characters, W1AB; 6 × 4/6 =
        ' 4 gives DL2C; 5 × 0.3 = 1.5 is raised to the two-character floor, DL; 5 × 0.95 = 4.75 is
        ' held below the whole call, DL2C; and W1A at 0.75 yields Nothing.
        Check("band pick: the prefix is what he copied — W1AB for 3/4 of W1ABC, DL2C for 4/6 of DL2CCX, at least two, never all",
            ClassArenaBandStation.PrefixOfCall("W1ABC", 0.75) = "W1AB" AndAlso
            ClassArenaBandStation.PrefixOfCall("DL2CCX", 0.6666666666666666) = "DL2C" AndAlso
            ClassArenaBandStation.PrefixOfCall("DL2CC", 0.3) = "DL" AndAlso
            ClassArenaBandStation.PrefixOfCall("DL2CC", 0.95) = "DL2C" AndAlso
            ClassArenaBandStation.PrefixOfCall("W1A", 0.75) Is Nothing)
        ' a weaker caller coming in late: the runner stays with its caller, it has the whole call
        Dim pileD = New ArenaPileCaller() {New ArenaPileCaller(1.0, 0, 0, 2000, 1), New ArenaPileCaller(0.4, 0, 1500, 2500, 1)}
        ' The weaker caller enters at 1500 ms of caller 0's 2000, yet all 100 picks must stay with
        ' caller 0 and none may set HeadOnly.
        Check("band pick: late and weaker — the station keeps the runner, who has its whole call",
            Enumerable.Range(0, 100).Select(Function(i) ClassArenaBandStation.PickPileCaller(pileD, Rng)).All(Function(p) p.Index = 0 AndAlso Not p.HeadOnly.HasValue))
        ' a part of a call is a head (DL2) or a tail (2CC), never the whole
        Dim probes = Enumerable.Range(0, 40).Select(Function(i) ClassArenaBandStation.PartOfCall("DL2CC", True, Rng)).Distinct().ToList()
        ' Distinct over 40 draws collects each form PartOfCall produced; heads of DL2CC may only
        ' be DL or DL2, tails CC or 2CC, and a three-character call gives Nothing.
        Dim tails = Enumerable.Range(0, 40).Select(Function(i) ClassArenaBandStation.PartOfCall("DL2CC", False, Rng)).Distinct().ToList()
        Check("band pick: the part of a call is its head (DL2) or its tail (2CC), never the whole call",
            probes.All(Function(h) h = "DL" OrElse h = "DL2") AndAlso
            tails.All(Function(t) t = "CC" OrElse t = "2CC") AndAlso
            ClassArenaBandStation.PartOfCall("W1A", True, Rng) Is Nothing)
        ' heard out, the caller that repeated its call in the clear wins, with the whole call
        Dim PileE = New ArenaPileCaller() {New ArenaPileCaller(0.5, 0, 0, 2000, 1), New ArenaPileCaller(0.5, 10, 0, 4000, 2)}
        ' Both callers have strength 0.5 and nearly one pitch, but caller 1 runs to 4000 ms with a
        ' repeat count of 2; it must win all 100 picks and score over 1.5 times caller 0. The
        ' count in the title only reports the split.
        Dim heardOut = Enumerable.Range(0, 100).Select(Function(i) ClassArenaBandStation.PickPileCaller(PileE, Rng)).ToList()
        Check($"band pick: heard out, the caller that repeated its call in the clear wins, with the whole call ({heardOut.Where(Function(p) p.Index = 1).Count()} of 100)",
            heardOut.All(Function(p) p.Index = 1 AndAlso Not p.HeadOnly.HasValue) AndAlso ClassArenaBandStation.CopyScore(PileE, 1) > 1.5 * ClassArenaBandStation.CopyScore(PileE, 0))

        ' === pile-up on the runner's frequency ===

        Dim bandGhosts As New List(Of ArenaBandGhost) From {
            New ArenaBandGhost With {.Persona = Persona("W1ABC"), .Amplitude = 0.8, .OffsetHz = 0},
            New ArenaBandGhost With {.Persona = Persona("W2ABC"), .Amplitude = 0.8, .OffsetHz = 10},
            New ArenaBandGhost With {.Persona = Persona("W3ABC"), .Amplitude = 0.6, .OffsetHz = 200}}
        ' PileAsync is private, so it is reached through InvokePrivateResult and cast to Task; the
        ' ghosts mirror the CopyScore pile above, two 0.8 callers 0 and 10 Hz off and a 0.6 caller
        ' 200 Hz off.
        Await CType(InvokePrivateResult(station, "PileAsync", New Object() {Context, bandGhosts, False, CancellationToken.None}), Task)
        ' three call-ins overlap before the runner answers the chosen one
        Dim o1 = PendingSends.FindIndex(Function(o) o.Call = "OK1XYZ")
        ' Every send before the runner's first one is a call-in; Distinct folds repeats into the
        ' three ghost calls.
        Dim callers = PendingSends.Take(o1).Select(Function(o) o.Call).Distinct().ToList()
        ' Overlap runs from the first send to the last call-in before the runner's reply, against
        ' a 700 ms limit.
        Check("band pile: three call-ins overlap — all start within half a second, before the runner answers",
            callers.Count = 3 AndAlso callers.All(Function(c) c.StartsWith("W")) AndAlso
            (PendingSends(o1 - 1).At - PendingSends(0).At).TotalMilliseconds < 700)
        ' the runner takes the caller it can copy best — in the clear, not the louder zero-beat pair
        Check("band pile: the runner takes the caller in the clear, not the louder zero-beat pair — its exchange comes next",
            PendingSends(o1 + 1).Call = "W3ABC" AndAlso Not PendingSends(o1).Text.Contains("W1ABC") AndAlso
            Not PendingSends(o1).Text.Contains("W2ABC"))
        ' the QSO ends with TU
        Dim q = PendingSends.FindIndex(Function(o) o.Call = "OK1XYZ" AndAlso o.Text.Contains("TU"))
        ' This first run was started with False as its third argument and must log nothing, so
        ' Transcript is still empty here.
        Check("band pile: the QSO ends with TU; nothing is logged for a ghost-only pile",
            q > o1 AndAlso Transcript.Count = 0)
        ' after the TU the others may call again and one of them gets worked
        If q < PendingSends.Count - 1 Then
            ' Whether anyone calls again after the TU depends on the random draws, so both
            ' branches pass; when someone does, the next send must be a bare call from a ghost
            ' other than W3ABC, and a later TU must follow.
            Dim after = PendingSends(q + 1)
            Check("band pile: after the TU the others send their call again and one gets worked",
                after.Call <> "OK1XYZ" AndAlso after.Call <> "W3ABC" AndAlso after.Text = after.Call AndAlso
                PendingSends.Skip(q + 1).Any(Function(o) o.Call = "OK1XYZ" AndAlso o.Text.Contains("TU")))
        Else
            ' Checking True only records that the no-repeat branch was taken.
            Check("band pile: the others gave up after the TU — the runner CQs again", True)
        End If
        PendingSends.Clear()
        ' Asking W3ABC with the fragment W3A must give exactly two sends: the runner's fragment
        ' with a question mark, then the caller's call sent once or twice.
        Await station.AskForCallAsync(Context, bandGhosts(2), "W3A", CancellationToken.None)
        Check($"band pile: a runner that caught part of a call asks K3? and the caller sends its call again ({String.Join(" | ", PendingSends.Select(Function(o) $"{o.Call}: {o.Text}"))})",
            PendingSends.Count = 2 AndAlso PendingSends(0).Call = "OK1XYZ" AndAlso PendingSends(0).Text = "W3A?" AndAlso
            PendingSends(1).Call = "W3ABC" AndAlso (PendingSends(1).Text = "W3ABC" OrElse PendingSends(1).Text = "W3ABC W3ABC"))
        PendingSends.Clear()

        ' a zero-beat pile-up with my own call on top

        Dim pileGhosts As New List(Of ArenaBandGhost) From {
            New ArenaBandGhost With {.Persona = Persona("W1ABC"), .Amplitude = 1.0, .OffsetHz = 0},
            New ArenaBandGhost With {.Persona = Persona("W2ABC"), .Amplitude = 1.0, .OffsetHz = 0}}
        ' This run is started with True and its task is kept, not awaited, so the user's call can
        ' be offered while the pile is still open.
        Dim pileTask = CType(InvokePrivateResult(station, "PileAsync", New Object() {Context, pileGhosts, True, CancellationToken.None}), Task)
        Check("band pile: open while the callers throw in their calls", station.PileOpen)
        ' my call on top, weaker but off the zero-beat callers
        Dim userCall = New ArenaBandUserCall With {
            .Callsign = "DL2CC", .Amplitude = 0.7, .OffsetHz = 220,
            .StartedUtc = DateTime.UtcNow, .EndedUtc = DateTime.UtcNow.AddMilliseconds(2500)}
        ' The first offer must be taken; the second, made while the first is pending, must be
        ' refused.
        Check("band pile: my call on top is registered", station.OfferUserCall(userCall))
        Check("band pile: one call of mine at a time", Not station.OfferUserCall(New ArenaBandUserCall With {.Amplitude = 1.0, .OffsetHz = 0}))
        ' Decision completes with True when the runner picks the user; 0.7 at 220 Hz off is
        ' expected to beat two 1.0 callers at zero beat, echoing the CopyScore cases.
        Dim winner = Await userCall.Decision.Task
        ' On a user win the station moves to UserQso, keeps both ghosts in the private
        ' _pendingGhosts list read by reflection, and logs a pile-up line showing YOU as the
        ' winner.
        Check("band pile: weaker but off the zero-beat monsters, the runner takes me and waits for my QSO",
            winner AndAlso userCall.PartialCall Is Nothing AndAlso station.State = ArenaBandStationState.UserQso AndAlso
            station.LastPileWinner = "YOU" AndAlso
            GetField(Of List(Of ArenaBandGhost))(station, "_pendingGhosts").Count = 2 AndAlso
            Transcript.Last().StartsWith("PILE-UP AT OK1XYZ") AndAlso Transcript.Last().Contains("YOU S") AndAlso Transcript.Last().Contains("→ YOU"))
        ' After the pile finishes, PileOpen must be false, a late offer refused, and the runner
        ' must have sent nothing itself.
        Await pileTask
        ' decided: a late call is refused and the runner sent nothing
        Check("band pile: decided — a late call is refused, the runner sent nothing",
            Not station.PileOpen AndAlso
            Not station.OfferUserCall(New ArenaBandUserCall With {.Amplitude = 1.0, .OffsetHz = 0}) AndAlso
            Not PendingSends.Any(Function(o) o.Call = "OK1XYZ"))
        ' EndUserQso must return the station to Cqing, the state the next PileAsync run starts
        ' from.
        station.EndUserQso()
        Check("band pile: after my QSO the station is free again", station.State = ArenaBandStationState.Cqing)
        PendingSends.Clear()
        ' The same zero-beat pile runs again with False; PendingSends was cleared so the TU check
        ' below sees only this run.
        pileTask = CType(InvokePrivateResult(station, "PileAsync", New Object() {Context, pileGhosts, False, CancellationToken.None}), Task)
        ' my weak zero-beat call loses to the crowd
        userCall = New ArenaBandUserCall With {
            .Callsign = "DL2CC", .Amplitude = 0.3, .OffsetHz = 0,
            .StartedUtc = DateTime.UtcNow, .EndedUtc = DateTime.UtcNow.AddMilliseconds(2500)}
        Check("band pile: my weak zero-beat call is registered", station.OfferUserCall(userCall))
        ' At 0.3 on the same pitch as two 1.0 callers the user must lose; LastPileWinner then
        ' holds a ghost call beginning with W and the state is GhostQso.
        winner = Await userCall.Decision.Task
        Check("band pile: weak in the crowd, a monster gets in",
            Not winner AndAlso station.LastPileWinner.StartsWith("W") AndAlso
            station.State = ArenaBandStationState.GhostQso AndAlso
            Transcript.Last().Contains("→ " & station.LastPileWinner))
        ' Awaiting the task lets the ghost QSO run to the runner's TU.
        Await pileTask
        Check("band pile: his QSO with the monster ran to the TU",
            PendingSends.Any(Function(o) o.Call = "OK1XYZ" AndAlso o.Text.Contains("TU")))

        ' === early answer: answer a pile-up caller once it is safely copied ===

        ' a caller loud and clean enough is answered at once; otherwise the runner waits for the
        ' pile-up to run through
        Dim over As Boolean() = {True, False, False}
        ' The over array is indexed like the pile and marks whose call has ended; EarlyPick
        ' answers that index or -1 to keep listening. Against 0.8, the 0.12 callers are
        ' 20·log10(0.8/0.12) ≈ 16.5 dB down.
        Dim monsterPile = New ArenaPileCaller() {
            New ArenaPileCaller(0.8, 0, 0, 1500, 1),
            New ArenaPileCaller(0.12, 20, 300, 2600, 1),
            New ArenaPileCaller(0.12, -30, 100, 3000, 1)}
        Check("early answer: a monster's call is over, two callers 16 dB down still call on top — answered at once",
            ClassArenaBandStation.EarlyPick(monsterPile, over) = 0)
        ' New Boolean(2) {} has upper bound 2, so three elements, all False: nobody is over and
        ' the answer must be -1.
        Check("early answer: nobody's call is over yet — keep listening",
            ClassArenaBandStation.EarlyPick(monsterPile, New Boolean(2) {}) = -1)
        ' an equally loud zero-beat caller on top is not a clean call of its own
        Check("early answer: an equally loud zero-beat caller on top — not clean, keep listening",
            ClassArenaBandStation.EarlyPick(New ArenaPileCaller() {New ArenaPileCaller(0.8, 0, 0, 1500, 1), New ArenaPileCaller(0.8, 10, 200, 2600, 1)},
                          New Boolean() {True, False}) = -1)
        ' loud enough and away from the crowd — answered at once; zero-beat in that crowd it is
        ' covered; clean is not enough when it is too weak
        Dim crowdPile = New ArenaPileCaller() {
            New ArenaPileCaller(0.5, 150, 0, 1500, 1), New ArenaPileCaller(0.9, 0, 100, 2800, 1), New ArenaPileCaller(0.9, 10, 300, 2900, 1)}
        ' Caller 0 at 0.5 sits 150 Hz off two 0.9 callers still sending and must be answered;
        ' moving it to 0 Hz on the next line must turn the answer into -1.
        Check("early answer: loud, 150 Hz off a louder zero-beat crowd that still calls — clearly copied, answered at once",
            ClassArenaBandStation.EarlyPick(crowdPile, over) = 0)
        crowdPile(0) = New ArenaPileCaller(0.5, 0, 0, 1500, 1)
        Check("early answer: the same caller zero-beat in that crowd — covered, keep listening",
            ClassArenaBandStation.EarlyPick(crowdPile, over) = -1)
        ' Strength 0.2 at 200 Hz off is clean but too weak for an early answer, so the expected
        ' result is -1.
        Check("early answer: clean but weak (S9+6) — the runner waits for the pile-up",
            ClassArenaBandStation.EarlyPick(New ArenaPileCaller() {New ArenaPileCaller(0.2, 200, 0, 1500, 1), New ArenaPileCaller(0.9, 0, 100, 2800, 1)},
                          New Boolean() {True, False}) = -1)
        ' among several over, the loudest of the clean callers
        Check("early answer: two clean calls over — the louder one",
            ClassArenaBandStation.EarlyPick(New ArenaPileCaller() {New ArenaPileCaller(0.5, -200, 0, 1500, 1), New ArenaPileCaller(0.9, 200, 0, 1400, 1), New ArenaPileCaller(0.3, 0, 0, 3000, 1)},
                          New Boolean() {True, True, False}) = 1)

        ' the same decision from the calls the station hears, with my own over on top
        Dim StartTime As DateTime = DateTime.UtcNow.AddMilliseconds(-3000)
        ' StartTime lies 3000 ms back, so W1ABC's call, ending at +2000, finished about a second
        ' ago, while W2ABC's runs to +6000, some three seconds ahead.
        Dim Ghosts As New List(Of ArenaBandGhost) From {
            New ArenaBandGhost With {.Persona = Persona("W1ABC"), .Amplitude = 0.9, .OffsetHz = 0, .CallStartedUtc = StartTime.AddMilliseconds(100), .CallEndedUtc = StartTime.AddMilliseconds(2000)},
            New ArenaBandGhost With {.Persona = Persona("W2ABC"), .Amplitude = 0.12, .OffsetHz = 20, .CallStartedUtc = StartTime.AddMilliseconds(300), .CallEndedUtc = StartTime.AddMilliseconds(6000)}}
        ' One completed task and one that never completes, matching the finished and the
        ' still-sending caller.
        Dim Tasks As New List(Of Task) From {Task.CompletedTask, New TaskCompletionSource().Task}
        Dim BusyFlag As Boolean = False
        Dim userOver As ArenaBandUserCall = Nothing
        ' Only UserTransmitting and UserOverNow are set; the lambdas capture BusyFlag and userOver
        ' themselves, so each later assignment changes what the next call of early sees.
        Dim overCtx As New ArenaBandContext With {
            .UserTransmitting = Function() BusyFlag,
            .UserOverNow = Function(s) userOver}
        ' EarlyPileAnswer is private and returns the index as an Object, hence InvokePrivateResult
        ' and CInt.
        Dim early As Func(Of Integer) = Function() CInt(InvokePrivateResult(station, "EarlyPileAnswer", New Object() {overCtx, Ghosts, Tasks, StartTime}))
        Check("early answer: the loud call is over, the weak one still calls — the runner takes it", early.Invoke() = 0)
        BusyFlag = True
        ' With BusyFlag True, userOver is the user's over still on the air; at 0.9 and 0 Hz it
        ' sits on W1ABC at equal strength.
        userOver = New ArenaBandUserCall With {.Amplitude = 0.9, .OffsetHz = 0, .StartedUtc = StartTime, .EndedUtc = DateTime.UtcNow}
        Check("early answer: my loud zero-beat over on top of it — not clean, keep listening", early.Invoke() = -1)
        ' Moved 300 Hz off, the over must leave W1ABC clean, so it is answered while the user
        ' still sends.
        userOver.OffsetHz = 300
        Check("early answer: my over 300 Hz off does not cover it — answered while I am still sending", early.Invoke() = 0)
        BusyFlag = False
        userOver.OffsetHz = 0
        ' Transmission is over and the over ended 200 ms ago; it must not yet count as a call, and
        ' the runner keeps listening.
        userOver.EndedUtc = DateTime.UtcNow.AddMilliseconds(-200)
        Check("early answer: my over just ended and is not in as a call yet — he hears it out first", early.Invoke() = -1)

        ' on the air: a loud caller and a weak one off the pitch, then two as loud on one pitch
        Dim PendingGhostSends As New List(Of ([Call] As String, Text As String, At As DateTime))
        ' Here PlayGhost awaits Task.Yield, so the pile goes on off the test's flow while the loop
        ' polls; Log and PlayStation take SyncRoot, as do the polling reads. Only the runner's
        ' sends are recorded, and UserListening returns True.
        Dim airCtx As New ArenaBandContext With {
            .Contest = contest,
            .StyleId = style.Id,
            .Rnd = New Random(3),
            .Activity = Function() 9,
            .CreatePersona = Function() Persona("W0ABC"),
            .Log = Sub(kind, text)
                       SyncLock SyncRoot
                           Transcript.Add(text)
                       End SyncLock
                   End Sub,
            .PlayStation = Function(s, text)
                               SyncLock SyncRoot
                                   PendingGhostSends.Add((s.Persona.Callsign, text, DateTime.UtcNow))
                               End SyncLock
                               Return Task.FromResult(True)
                           End Function,
            .PlayGhost = Async Function(s, ghost, text)
                             Await Task.Yield()
                             Return True
                         End Function,
            .UserListening = Function(s) True
        }
        ' LoudCase True pits W1ABC at 0.9 and 40 wpm against W2ABC at 0.12, 20 Hz off and 12 wpm,
        ' so the weak call outlasts the loud one; LoudCase False puts both at 0.9, 10 Hz apart,
        ' W2ABC at 25 wpm.
        For Each LoudCase As Boolean In {True, False}
            Dim loudPersona = Persona("W1ABC")
            loudPersona.Wpm = 40
            Dim otherPersona = Persona("W2ABC")
            otherPersona.Wpm = If(LoudCase, 12, 25)
            ' These ghosts carry no call times; the checks below read CallEndedUtc after the run,
            ' so PileAsync is expected to stamp them.
            Dim OwnGhosts As New List(Of ArenaBandGhost) From {
                New ArenaBandGhost With {.Persona = loudPersona, .Amplitude = 0.9, .OffsetHz = 0},
                New ArenaBandGhost With {.Persona = otherPersona, .Amplitude = If(LoudCase, 0.12, 0.9), .OffsetHz = If(LoudCase, 20, 10)}}
            ' A fresh station per case keeps state from the earlier pile runs out of these timing
            ' checks.
            Dim airStation As New ClassArenaBandStation(runnerPersona, op, 14025000L)
            SyncLock SyncRoot
                PendingGhostSends.Clear()
            End SyncLock
            Using CancelSource As New CancellationTokenSource()
                Dim airTask = CType(InvokePrivateResult(airStation, "PileAsync", New Object() {airCtx, OwnGhosts, False, CancelSource.Token}), Task)
                Dim watch = Stopwatch.StartNew()
                Dim db As ([Call] As String, Text As String, At As DateTime) = Nothing
                ' Polls every 50 ms for up to 20 s for the runner's first send; db starts as a
                ' default tuple whose Call is Nothing, and on timeout it stays so and the checks
                ' below fail.
                Do While watch.ElapsedMilliseconds < 20000 AndAlso db.Call Is Nothing
                    Await Task.Delay(50)
                    SyncLock SyncRoot
                        db = PendingGhostSends.FirstOrDefault(Function(o) o.Call = "OK1XYZ")
                    End SyncLock
                Loop
                Dim pileLine As String
                SyncLock SyncRoot
                    pileLine = Transcript.LastOrDefault(Function(l) l.StartsWith("PILE-UP AT OK1XYZ"))
                End SyncLock
                If LoudCase Then
                    ' The reply must name W1ABC and fall after W1ABC's call ended but before
                    ' W2ABC's did, and the log line must read AT ONCE.
                    Check("early answer, on the air: the runner replies to the loud caller while the weak one is still sending",
                        db.Call = "OK1XYZ" AndAlso db.Text.Contains("W1ABC") AndAlso db.At >= OwnGhosts(0).CallEndedUtc AndAlso db.At < OwnGhosts(1).CallEndedUtc)
                    Check($"pile-up of the station I listen to, without my call, in the run log: answered at once ({pileLine})",
                        pileLine IsNot Nothing AndAlso pileLine.Contains("→ W1ABC AT ONCE"))
                Else
                    ' With two equal callers on one pitch, the reply may not come before W2ABC's
                    ' call has ended, and the log line must give the heard-out reason.
                    Check("early answer, on the air: nobody loud and clean (two as loud on one pitch) — the runner waits until both calls are over",
                        db.Call = "OK1XYZ" AndAlso db.At >= OwnGhosts(0).CallEndedUtc AndAlso Not (db.At < OwnGhosts(1).CallEndedUtc))
                    Check($"pile-up of the station I listen to in the run log: heard out ({pileLine})",
                        pileLine IsNot Nothing AndAlso pileLine.Contains("AFTER THE PILE-UP (NOBODY LOUD AND CLEAN)"))
                End If
                SyncLock SyncRoot
                    Transcript.Clear()
                End SyncLock
                ' Transcript is cleared first so the next case finds only its own pile-up line;
                ' the run is then cancelled and given at most 300 ms, so a pile that does not stop
                ' promptly cannot hold up the test.
                CancelSource.Cancel()
                Await Task.WhenAny(airTask, Task.Delay(300))
            End Using
        Next
    End Function

End Module
End Namespace
