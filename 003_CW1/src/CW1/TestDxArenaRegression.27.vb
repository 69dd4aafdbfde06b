' Two async regression tests live here. The first renders a pile-up Morse voice into an in-memory
' player and compares the sample count and a rolling hash with pinned values. The second builds an
' arena band with one running station and drives a contest caller pool through a fixed sequence of
' user overs. After each over it checks the latest note, the caller list and private station
' fields. The steps share the band, VFO, station and notes, so each check depends on the state
' left by the ones before it.
Option Strict On
Option Explicit On

Imports System.Threading
Imports NAudio.Wave

Namespace CW1
Partial Module TestDxArenaRegression

    ' -----------------------------------------------------------------------
    '  The pile-up voice with a fixed RandomForTest seed must reproduce the
    '  pinned render: same sample count, same checksum.
    ' -----------------------------------------------------------------------
    Private Async Function TestPileUpRenderIdentityAsync() As Task
        ' The factory hands back this same capturing instance, so its Pcm and diagnostics can be
        ' read after playback finishes.
        Dim player = New CapturingPlayer()
        Dim voice = New ClassPileUpMorsePlayer() With {
            .PlaybackFactory = Function() CType(player, IWavePlayer)
        }
        ' The seed is set before PlayTextAsync so that the random parts of the render repeat; any
        ' change of seed, text or parameter changes the output and fails the pinned comparison.
        voice.SeedRandomForTest(4711)
        Dim parameter = New ClassPileUpParameter() With {
            .Wpm = 28,
            .Frequency = 640.0R,
            .Amplitude = 0.7R,
            .VariationPercent = 6.0R,
            .DotDashRatio = 3.2R,
            .ChirpShiftHz = 25.0R,
            .ChirpDurationPercent = 30.0R,
            .HumPercent = 4.0R,
            .AddNoisePercent = 35.0R,
            .FadingPercent = 50.0R,
            .FadingFrequencyHz = 0.4R,
            .Flutter2Percent = 60.0R,
            .Qsb2Percent = 40.0R,
            .KeyClickPercent = 20.0R,
            .FadeDuration = 2.5R
        }
        Await voice.PlayTextAsync("CQ TEST DE TORBERIA TORBERIA TEST", parameter, Nothing, CancellationToken.None)
        Dim pcm As Short() = player.Pcm
        Dim hash As Long = 0
        For Each sample As Short In pcm
            ' Each sample is shifted into 0..65535 and folded into a base-31 hash modulo
            ' 1000000007. For samples 0 then -32768: 32768, then 32768*31+0 = 1015808. The hash
            ' stays below the modulus, so hash*31+65535 fits easily in a Long.
            hash = (hash * 31 + (CLng(sample) + 32768L)) Mod 1000000007L
        Next
        ' The extra length floor keeps an empty or truncated render from passing.
        Check($"voice render: {pcm.Length} samples, hash {hash} (init {player.InitCalls}, first read {player.FirstRead}, format {player.FormatText}, error {player.[Error]}) — identical to the pinned render ({PinnedRenderSamples}, {PinnedRenderHash})",
              pcm.Length = PinnedRenderSamples AndAlso hash = PinnedRenderHash AndAlso pcm.Length > 100000)
    End Function


    '  The caller pool on the arena band: QRL? on an occupied and on a clear spot,
    '  the band station's protests against CQ on its frequency until it gives up,
    '  a settling station that is no occupant, and a newcomer that moves on.

    Private Async Function TestArenaBandPoolAsync() As Task
        ' Single throws unless exactly one built-in contest has this id.
        Dim contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wpx")
        Dim style = QsoStyleDefinition.FromContest(contest)
        ' The band gets a seeded Random, and the run station sits 100 Hz above the VFO, so it
        ' occupies the user's spot.
        Dim band = New ClassArenaBand(New Random(7), Nothing)
        Dim vfo = New ClassArenaVfo(14025000L, Nothing)
        Dim runPersona = Persona("OK1XYZ")
        Dim runStation = New ClassArenaBandStation(runPersona,
            New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, runPersona, style.Id, "DL2CC", QsoOperatorState.Cqing, contest, True),
            14025100L)
        band.Add(runStation)
        Dim notes As New List(Of String)()
        Using cts As New CancellationTokenSource(),
              audio As New ClassContestBandAudio()
            ' Only the note callback records anything; the other callbacks are empty. The checks
            ' read notes.Last as the pool's latest reaction.
            Dim pool = New ClassContestCallerPool(
                New ContestPoolConfig() With {.Contest = contest, .StyleId = style.Id, .UserCall = "DL2CC", .MaxVoices = 2, .SingleCalls = True, .Band = band, .Vfo = vfo},
                audio,
                cts.Token,
                Function() Persona("K1ABC"),
                Sub(n) notes.Add(n),
                Sub(x, y)
                End Sub,
                Sub(x, y)
                End Sub,
                Sub()
                End Sub,
                Sub()
                End Sub)
            ' Counts are read through this reference after later overs, so the checks assume the
            ' pool keeps the same list instance.
            Dim callers = GetField(Of List(Of ClassContestCaller))(pool, "_callers")
            Dim expectPlan = New Func(Of String)(
                Function()
                    ' The frequency is passed in kHz by integer division: 14025100 \ 1000 = 14025,
                    ' giving "TM14025". Nothing is returned when the planner plans no
                    ' correspondence.
                    Dim plan = ClassContestPlanner.PlanCaller(runStation.Operator, $"TM{runStation.RunFrequencyHz \ 1000}")
                    If plan.Kind = PlannedCorrespondenceKind.None Then Return Nothing
                    Return plan.Callsign
                End Function)

            ' an occupied spot: QRL? gets the busy answer
            Dim handled = Await pool.HandleUserOverAsync(QsoUserActionKind.Qrl, "", False, False, Nothing, False, False, Nothing, False)
            Check("QRL? on an occupied spot: the band station answers busy",
                  notes.Last.StartsWith("FREQUENCY IN USE") AndAlso expectPlan() IsNot Nothing)

            ' CQ over a station's spot: it protests, and on the third CQ it gives up
            SetField(runStation, "_interjection", Nothing)

            ' The station's interjection is cleared just before this, so the first CQ starts from
            ' no pending reaction. The protest count must then climb 1, 2 and give up on the third
            ' CQ.
            handled = Await pool.HandleUserOverAsync(QsoUserActionKind.Cq, "", False, False, Nothing, False, False, Nothing, False)
            Check("CQ on top of a band station: its protest, no callers",
                  notes.Last.StartsWith("YOU ARE CQING OVER A STATION") AndAlso runStation.Protests = 1 AndAlso expectPlan().Contains("QSY") AndAlso callers.Count = 0)

            handled = Await pool.HandleUserOverAsync(QsoUserActionKind.Cq, "", False, False, Nothing, False, False, Nothing, False)
            Check("second CQ: second protest",
                  runStation.Protests = 2 AndAlso callers.Count = 0)

            handled = Await pool.HandleUserOverAsync(QsoUserActionKind.Cq, "", False, False, Nothing, False, False, Nothing, False)
            ' After giving up, a single caller must appear within 300 Hz of the transmit
            ' frequency.
            Check("third CQ: the station gives up and a caller comes on the run frequency",
                  notes.Any(Function(n) n.Contains("GAVE UP AND QSYED")) AndAlso GetField(Of Boolean)(runStation, "_moveRequested") AndAlso callers.Count = 1 AndAlso Math.Abs(callers(0).FrequencyHz - vfo.TxHz) <= 300L)

            ' a clear spot: QRL? is answered as clear
            vfo.SetRx(14040000L)

            handled = Await pool.HandleUserOverAsync(QsoUserActionKind.Qrl, "", False, False, Nothing, False, False, Nothing, False)
            ' The receive frequency is now 15 kHz from the run station.
            Check("QRL? on a clear spot: clear", notes.Last.StartsWith("QRL? — FREQUENCY IS CLEAR"))

            ' a station still settling on the spot is not an occupant
            Dim visitor = New ClassArenaBandStation(Persona("SP9XYZ"), Nothing, 14040050L)
            ' The visitor is 50 Hz from the receive frequency, but it is set to Moving, so the
            ' QRL? must still be answered as clear.
            band.Add(visitor)
            visitor.State = ArenaBandStationState.Moving

            handled = Await pool.HandleUserOverAsync(QsoUserActionKind.Qrl, "", False, False, Nothing, False, False, Nothing, False)
            Check("a station still settling on the spot does not answer QRL? as an occupant",
                  notes.Last.StartsWith("QRL? — FREQUENCY IS CLEAR"))

            ' a newcomer that asked QRL? moves on when I transmit
            SetField(visitor, "_checkingFrequency", 1)

            ' Marking the visitor as checking the frequency is enough; even an over of kind Other
            ' must request its move.
            handled = Await pool.HandleUserOverAsync(QsoUserActionKind.Other, "", False, False, Nothing, False, False, Nothing, False)
            Check("after its QRL?, any over of mine makes the newcomer move on",
                  GetField(Of Boolean)(visitor, "_moveRequested") AndAlso notes.Last.Contains("HEARD YOU"))

            ' Both flags are reset so the same visitor can be reused for the distance case.
            SetField(visitor, "_checkingFrequency", 0)
            SetField(visitor, "_moveRequested", False)

            ' a newcomer 10 kHz away hears nothing of me
            vfo.SetRx(14050000L)
            ' Receive is now 14050000, which is 9950 Hz from the visitor, so its move flag must
            ' stay False.
            SetField(visitor, "_checkingFrequency", 1)

            handled = Await pool.HandleUserOverAsync(QsoUserActionKind.Other, "", False, False, Nothing, False, False, Nothing, False)
            Check("a newcomer 10 kHz away hears nothing of me",
                  Not GetField(Of Boolean)(visitor, "_moveRequested"))

            ' cleanup
            pool.StopAll()
            ' Cancellation follows StopAll and comes before the Using block disposes the token
            ' source and audio.
            cts.Cancel()
        End Using
    End Function

End Module
End Namespace
