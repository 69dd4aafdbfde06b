Namespace CW1
Module TestDxArenaRealism

    ' Realism checks for the DX arena, each from the operator's ear:
    '   - a caller copies the user according to the user's strength at
    '     its end, and deep QSB costs copy, down to a floor
    '   - how many call depends on the runner: a big gun draws a larger
    '     pile than an ordinary station, a top station a larger one still,
    '     and a stronger runner's CQ is answered more often
    '   - the CQ follows the going: right after a QSO it is short, after
    '     CQs that went unanswered it grows longer, while a pile-up
    '     station keeps its one CQ
    '   - a runner gives its call only every few QSOs and otherwise closes
    '     with a bare TU
    '   - nobody comes through when two equal callers share one pitch
    '   - on the DX side an UP announcement moves part of the pile-up up
    '     the band
    '   - fading goes on between a station's overs
    '   - hum is a rough note: sidebands at twice the mains frequency
    '   - the band AGC follows fades, pauses and static crashes, and the
    '     mix AGC and soft limiter keep peaks under a ceiling
    '   - the dial is continuous: stations are not placed on a 10 Hz grid
    Private _check As Action(Of String, Boolean)

    Public Sub RunRealismChecks(check As Action(Of String, Boolean))
        _check = check
        TestCopyFollowsStrength()
        TestPileUpFollowsTheRunner()
        TestCqLengthAndCallHabit()
        TestNobodyCameThrough()
        TestUpAnnouncement()
        TestFadingGoesOn()
        TestHumIsARoughNote()
        TestAgcFollowsFadePauseAndStatic()
        TestLimiterAndGrid()
    End Sub

    Private Function Persona(callText As String) As QsoPersona
        Return New QsoPersona With {.Callsign = callText, .OpName = "LARS",
            .Qth = "BERLIN", .Reference = "DL/AL-001", .RstGiven = 599,
            .CopyProbability = 1.0, .Wpm = 25}
    End Function

    Private Function Op(p As QsoPersona, contest As ClassContestDefinition) As ClassQsoSimOperator
        Return New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, p,
            QsoStyleDefinition.FromContest(contest).Id, "RENREDEX", _
            QsoOperatorState.AnsweredCq, contest, True)
    End Function

    ''' <summary>
    ''' Only finds instance fields declared on the object's own runtime type. Private fields of a
    ''' base class are not found, and an unknown name leads to a NullReferenceException.
    ''' </summary>
    Private Function Field(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name,
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
            GetValue(target), T)
    End Function

    Private Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name,
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
            SetValue(target, value)
    End Sub

    Private Function Morse() As Dictionary(Of Char, String)
        Dim tmp As New ClassPileUpMorsePlayer()
        ' Builds a throwaway player only to read its private "MorseCode" table, once per call.
        Return DirectCast(GetType(ClassPileUpMorsePlayer).GetField("MorseCode",
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
            GetValue(tmp), Dictionary(Of Char, String))
    End Function

    ' The S-meter on the user's side and on the caller's side are the
    ' same meter: a weaker signal at the caller's end costs copy, a
    ' stronger one helps a little, and deep QSB costs more, down to a floor.
    Private Sub TestCopyFollowsStrength()
        Dim amp As Func(Of Double, Double) = Function(s) _
            ClassQsoContentGenerator.AmplitudeForSUnits(s)
        Dim atS9 = ClassContestCallerPool.CopyProbabilityFor(0.9, amp(9), 0)
        Dim atS5 = ClassContestCallerPool.CopyProbabilityFor(0.9, amp(5), 0)
        ' The check treats 29 as S9+20, so values above 9 stand for S9 plus that many dB.
        Dim atS9Plus20 = ClassContestCallerPool.CopyProbabilityFor(0.9, amp(29), 0)
        Dim inFade = ClassContestCallerPool.CopyProbabilityFor(0.9, amp(9), 100)
        Dim anyway = ClassContestCallerPool.CopyProbabilityFor(0.9, amp(1), 100)
        _check($"a caller copies the user by its own strength: S9 {atS9:0.00}, " & _
               $"S5 {atS5:0.00}, S9+20 {atS9Plus20:0.00}, " & _
               $"S9 in deep QSB {inFade:0.00}, never under {anyway:0.00}",
            Math.Abs(atS9 - 0.9) < 0.001 AndAlso Math.Abs(atS5 - 0.78) < 0.001 AndAlso _
            Math.Abs(atS9Plus20 - 0.94) < 0.001 AndAlso _
            Math.Abs(inFade - 0.85) < 0.001 AndAlso _
            Math.Abs(anyway - 0.72) < 0.001)
    End Sub

    ' How many call depends on who runs: an ordinary station has at most
    ' three waiting, a big gun notably more, a top station more still, but
    ' never more than five. And a stronger runner's CQ is answered more
    ' often, never above 95 %.
    Private Sub TestPileUpFollowsTheRunner()
        Dim measure As Func(Of Integer, (Avg As Double, Peak As Integer)) =
            Function(tier)
                ' Each tier gets a fresh Random(7), so all three tiers draw the same random
                ' sequence and any difference in average or peak comes from the tier alone.
                Dim rng As New Random(7)
                Dim total = 0
                Dim peak = 0
                For i = 1 To 4000
                    Dim c = ClassArenaBandStation.RollPileSizeFor(rng, 5, tier)
                    total += c
                    If c > peak Then peak = c
                Next
                Return (total / 4000.0, peak)
            End Function
        ' Tier 1 is the top station and tier 2 the big gun, which is why measure(1) is stored as
        ' topStation. CallerDrawShare below uses the same numbering. Swapping the two makes both
        ' checks fail.
        Dim unknown = measure(0)
        Dim bigGun = measure(2)
        Dim topStation = measure(1)
        _check($"the pile-up follows the runner: {unknown.Avg:0.00} callers " & _
               $"on average for everybody (at most {unknown.Peak}), " & _
               $"{bigGun.Avg:0.00} for a big gun, {topStation.Avg:0.00} for a top " & _
               $"station (at most {topStation.Peak})",
            unknown.Peak <= 3 AndAlso bigGun.Avg > unknown.Avg + 0.2 AndAlso _
            topStation.Avg > bigGun.Avg + 0.3 AndAlso topStation.Peak <= 5)
        _check("a top station's CQ is answered more often (ACTIVITY 3: " & _
               "50 %, a big gun 58 %, the top 65 %; never above 95 %)",
            Math.Abs(ClassArenaBandStation.CallerDrawShare(3, 0) - 0.50) < 0.001 AndAlso _
            Math.Abs(ClassArenaBandStation.CallerDrawShare(3, 2) - 0.58) < 0.001 AndAlso _
            Math.Abs(ClassArenaBandStation.CallerDrawShare(3, 1) - 0.65) < 0.001 AndAlso _
            ClassArenaBandStation.CallerDrawShare(9, 1) <= 0.95)
    End Sub

    ' A runner gives its call only every few QSOs and otherwise thanks
    ' with a bare TU; its CQ follows the going.
    Private Sub TestCqLengthAndCallHabit()
        Dim contests = ClassContestDefinition.BuiltIns()
        Dim cq = contests.Single(Function(c) c.Id = "cqww")
        Dim p = Persona("K3LR")
        Dim st As New ClassArenaBandStation(p, Op(p, cq), 14030000L)
        Dim ctx As New ArenaBandContext With {.Contest = cq}
        ' How often the runner's call appears in a text
        Dim countCall = Function(text As String) text.Split(" "c).Where(Function(w) w = "K3LR").Count()
        ' Taken before any state is changed. It is later compared with the CQ at one unanswered
        ' CQ, so a new station's CQ must be that usual one.
        Dim loud = st.CqTextNow(ctx)
        ' A station that gives its call with every third QSO
        SetField(st, "_idEveryQsos", 3)
        Dim rng As New Random(3)
        ' Each ClosingText call advances the station's QSO count, so the order of these four calls
        ' matters. The inputs differ on purpose: with the call every third QSO, the third closing
        ' comes out as "TU K3LR" even though its input is a bare "TU", and the others lose the
        ' call even when their input has it.
        Dim heard = {st.ClosingText("TU K3LR", rng), st.ClosingText("TU K3LR", rng),
            st.ClosingText("TU", rng), st.ClosingText("TU K3LR", rng)}
        _check("a runner that gives its call every third QSO: " & _
               String.Join(" / ", heard),
            heard(0) = "TU" AndAlso heard(1) = "TU" AndAlso _
            heard(2) = "TU K3LR" AndAlso heard(3) = "TU")
        ' The CQ follows the going: right after a QSO a short CQ with the
        ' call once, after one unanswered CQ the usual one, after three a
        ' longer one with the call twice.
        st.UnansweredCqs = 0
        Dim fresh = st.CqTextNow(ctx)
        st.UnansweredCqs = 1
        Dim again = st.CqTextNow(ctx)
        st.UnansweredCqs = 3
        Dim after = st.CqTextNow(ctx)
        _check($"the CQ follows the going: right after a QSO ""{fresh}"", " & _
               $"its usual ""{again}"", after three into nothing ""{after}""",
            again = loud AndAlso countCall(fresh) = 1 AndAlso _
            fresh.Length <= 14 AndAlso _
            countCall(after) = 2 AndAlso after.StartsWith("CQ") AndAlso _
            after.Length > fresh.Length)
        ' A station whose crew only works the pile-up keeps its one CQ.
        Dim dx = ClassContestDefinition.Dxpedition()
        Dim pedition As New ClassArenaBandStation(p, Op(p, dx), 14030000L)
        Dim dxCtx As New ArenaBandContext With {.Contest = dx}
        Dim cq1 = pedition.CqTextNow(dxCtx)
        pedition.ClosingText("TU", rng)
        ' Neither the closing above nor four unanswered CQs may change the pile-up station's CQ.
        pedition.UnansweredCqs = 4
        _check("a pile-up station (no contest) keeps its one CQ",
            pedition.CqTextNow(dxCtx) = cq1)
        ' A runner that gives its call with every TU keeps its own closing.
        Dim talker As New ClassArenaBandStation(p, Op(p, cq), 14030000L)
        ' With a call on every QSO, the closing text is expected back unchanged.
        SetField(talker, "_idEveryQsos", 1)
        _check("a runner that gives its call with every TU keeps its own closing",
            talker.ClosingText("QSL TU K3LR", rng) = "QSL TU K3LR")
    End Sub

    ' Two equal callers on one pitch at the same time garble each other
    ' and the runner asks again; a single caller, two calling in turn or
    ' two 500 Hz apart come through.
    Private Sub TestNobodyCameThrough()
        Dim rng As New Random(5)
        Dim twoOnOnePitch = {
            New ArenaPileCaller(0.3, 0, 0.0, 1500.0, 1),
            New ArenaPileCaller(0.3, 10, 20.0, 1520.0, 1)}
        Dim one = {New ArenaPileCaller(0.3, 0, 0.0, 1500.0, 1)}
        Dim inTurn = {
            New ArenaPileCaller(0.3, 0, 0.0, 1500.0, 1),
            New ArenaPileCaller(0.3, 10, 1700.0, 3200.0, 1)}
        Dim apart500 = {
            New ArenaPileCaller(0.3, -250, 0.0, 1500.0, 1),
            New ArenaPileCaller(0.3, 250, 20.0, 1520.0, 1)}
        ' All four picks share one Random, so changing their order changes the rolls each one
        ' sees.
        Dim r1 = ClassArenaBandStation.PickFromPile(twoOnOnePitch, rng)
        Dim r2 = ClassArenaBandStation.PickFromPile(one, rng)
        Dim r3 = ClassArenaBandStation.PickFromPile(inTurn, rng)
        Dim r4 = ClassArenaBandStation.PickFromPile(apart500, rng)
        _check("two equal calls on one pitch, on top of each other: nobody " & _
               "came through (the runner asks again); one caller, two in turn " & _
               "or two 500 Hz apart came through",
            r1.Garbled AndAlso Not r2.Garbled AndAlso Not r3.Garbled AndAlso Not r4.Garbled)
    End Sub

    ' On the DX side an announcement with a distance ("UP 3") moves part
    ' of the waiting pile-up to about that distance above the DX's
    ' transmit frequency; a bare UP moves nobody. Outside the DX side an
    ' UP means nothing to the pile-up.
    Private Sub TestUpAnnouncement()
        Dim contest = ClassContestDefinition.DxpeditionDxSide()
        Dim band = ClassArenaBandPlan.Band20
        Dim vfo = New ClassArenaVfo(band.SplitTxHz, band) With {.Split = True}
        Dim audio As New ClassContestBandAudio()
        audio.Dispose()
        Dim cfg As New ContestPoolConfig With {.Contest = contest,
            .StyleId = QsoStyleDefinition.FromContest(contest).Id, .UserCall = "RENREDEX",
            .MaxVoices = 4, .Vfo = vfo, .DxSideSplit = True}
        ' The token is created already cancelled. The do-nothing lambdas fill the pool's
        ' callbacks.
        Dim pool As New ClassContestCallerPool(cfg, audio, New Threading.CancellationToken(True),
            Function() Persona("K1AA"),
            Sub(m)
            End Sub,
            Sub(a, b)
            End Sub,
            Sub(a, b)
            End Sub,
            Sub()
            End Sub,
            Sub()
            End Sub)
        ' The returned List is the pool's own object, so callers added here are the ones
        ' NoteListeningAnnouncement sees and moves.
        Dim list = Field(Of List(Of ClassContestCaller))(pool, "_callers")
        ' Forty callers waiting 12 kHz and more above the transmit frequency
        For i = 1 To 40
            ' VB's Mod binds tighter than +, so i = 1 gives "K1AB" and i = 40 gives "K0AO". Within
            ' 1..40 no callsign repeats.
            Dim p = Persona($"K{i Mod 10}A{ChrW(65 + i Mod 26)}")
            ' Callers start from 12,010 Hz up to 12,400 Hz above TxHz. Anything later found below
            ' TxHz + 12000 can only have been moved by the announcement.
            list.Add(New ClassContestCaller(p, Op(p, contest)) _
                With {.FrequencyHz = vfo.TxHz + 12000 + i * 10})
        Next
        ' The bare UP must be tried first. Once "UP 3" has moved callers, allUp could no longer
        ' show that a bare UP moved nobody.
        Dim bare = pool.NoteListeningAnnouncement("CQ RENREDEX UP")
        Dim allUp = list.All(Function(c) c.FrequencyHz >= vfo.TxHz + 12000)
        Dim moved = pool.NoteListeningAnnouncement("TU RENREDEX UP 3")
        ' The check accepts 12 to 36 of the 40 callers moving (30 % to 90 %). Each must sit within
        ' 610 Hz of TxHz + 3000, which leaves 10 Hz of slack over the stated ±600 Hz.
        Dim going = list.Where(Function(c) c.FrequencyHz < vfo.TxHz + 12000).ToList()
        _check($"DX side: ""UP 3"" moves the pile-up — {going.Count} of 40 " & _
               "waiting callers go to 3 kHz up (±600 Hz), the rest stay; a bare " & _
               "UP moves nobody",
            Not bare AndAlso allUp AndAlso moved AndAlso
            going.Count >= 12 AndAlso going.Count <= 36 AndAlso
            going.All(Function(c) Math.Abs(c.FrequencyHz - (vfo.TxHz + 3000)) <= 610))
        ' Outside the DX side: a normal VFO and a DX-pedition contest.
        Dim vfo2 = New ClassArenaVfo(14025000L, band)
        Dim locals As New ContestPoolConfig With {.Contest = ClassContestDefinition.Dxpedition(),
            .UserCall = "RENREDEX", .Vfo = vfo2}
        Dim normalPool As New ClassContestCallerPool(locals, audio, New Threading.CancellationToken(True),
            Function() Persona("K1AA"),
            Sub(m)
            End Sub,
            Sub(a, b)
            End Sub,
            Sub(a, b)
            End Sub,
            Sub()
            End Sub,
            Sub()
            End Sub)
        _check("outside the DX side an UP in the over means nothing to the pile-up",
            Not normalPool.NoteListeningAnnouncement("CQ RENREDEX UP 3"))
    End Sub

    ' Plays a text through a voice generator to the end, optionally
    ' keeping the samples.
    Private Function RunOver(text As String, params As ClassPileUpParameter,
                             seed As Integer,
                             Optional keep As List(Of Short) = Nothing) _
        As ClassPileUpMorsePlayer.VoiceGenerator
        Dim gen As New ClassPileUpMorsePlayer.VoiceGenerator(text, params,
            New Random(seed), Morse(), Threading.CancellationToken.None, False)
        Dim buffer(4095) As Short
        Do
            Dim n = gen.Fill(buffer, 0, buffer.Length)
            If n <= 0 Then Exit Do
            If keep IsNot Nothing Then keep.AddRange(buffer.Take(n))
        Loop
        Return gen
    End Function

    ' The generator's fade state (Re/Im of the second QSB oscillator),
    ' read by reflection from its private effects field.
    Private Function QsbState(gen As ClassPileUpMorsePlayer.VoiceGenerator) _
        As (Re As Double, Im As Double)
        Dim fx = gen.GetType().GetField("_fx",
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(gen)
        ' Public is included with NonPublic so that Qsb2Re and Qsb2Im are found whether or not
        ' they are public.
        Dim readField = Function(name As String) CDbl(fx.GetType().GetField(name,
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or
            Reflection.BindingFlags.NonPublic).GetValue(fx))
        Return (readField("Qsb2Re"), readField("Qsb2Im"))
    End Function

    ' A station's fading goes on between its overs: with a fade memory the
    ' next over starts where the last one ended, at the same rate; without
    ' it the start is rolled anew. After half a minute of silence the fade
    ' has moved on.
    Private Sub TestFadingGoesOn()
        Dim mem As New PileUpFadeMemory()
        Dim qsoParams = Function() New ClassPileUpParameter With {.Wpm = 28,
            .Frequency = 600, .Amplitude = 0.5, .Qsb2Percent = 80, .Flutter2Percent = 30,
            .FadeMemory = mem}
        Dim gen = RunOver("CQ TEST K3LR", qsoParams(), 11)
        Dim lastState = QsbState(gen)
        gen.SaveFadeTo(mem)
        ' Read after SaveFadeTo. The check requires QsbRateHz to be unchanged after the next over
        ' has also saved, and to lie between 0.1 and 0.7 Hz.
        Dim rate = mem.QsbRateHz
        ' The next over of the same station starts from the saved fade
        Dim gen2 = New ClassPileUpMorsePlayer.VoiceGenerator("K3LR", qsoParams(),
            New Random(99), Morse(), Threading.CancellationToken.None, False)
        Dim firstState = QsbState(gen2)
        ' Saves gen2's starting state back into the memory. The half-minute check further down
        ' compares against firstState, so this line must stay.
        gen2.SaveFadeTo(mem)
        ' Without the memory the start is rolled at random
        Dim other = QsbState(New ClassPileUpMorsePlayer.VoiceGenerator("K3LR",
            New ClassPileUpParameter With {.Wpm = 28, .Frequency = 600, .Amplitude = 0.5,
            .Qsb2Percent = 80}, New Random(99), Morse(), Threading.CancellationToken.None, False))
        _check($"a station's fading goes on between its overs: the fade's " & _
               $"state ends an over at ({lastState.Re:0.0000}, {lastState.Im:0.0000}) " & _
               $"and starts the next there ({firstState.Re:0.0000}, " & _
               $"{firstState.Im:0.0000}), at the same rate " & _
               $"({rate:0.00} Hz); without the memory the next over starts anew " & _
               $"({other.Re:0.0000}, {other.Im:0.0000})",
            mem.HasQsb AndAlso mem.HasFlutter AndAlso rate >= 0.1 AndAlso rate <= 0.7 AndAlso
            mem.QsbRateHz = rate AndAlso
            Math.Abs(firstState.Re - lastState.Re) < 0.02 AndAlso
            Math.Abs(firstState.Im - lastState.Im) < 0.02 AndAlso
            (Math.Abs(other.Re - lastState.Re) > 0.001 OrElse
             Math.Abs(other.Im - lastState.Im) > 0.001) AndAlso
            gen2.FadeGain > 0.0 AndAlso gen2.FadeGain <= 1.0)
        ' Half a minute later the fade has moved on.
        mem.SavedUtc = DateTime.UtcNow.AddSeconds(-30)
        Dim later = QsbState(New ClassPileUpMorsePlayer.VoiceGenerator("K3LR",
            qsoParams(), New Random(5), Morse(), Threading.CancellationToken.None, False))
        _check($"after half a minute of silence the fade has moved on " & _
               $"(({later.Re:0.0000}, {later.Im:0.0000}))",
            Math.Abs(later.Re - firstState.Re) > 0.001 OrElse
            Math.Abs(later.Im - firstState.Im) > 0.001)
    End Sub

    ' The power at one frequency (Goertzel), for the sideband test
    Private Function PowerAt(samples As IList(Of Short), hz As Double) As Double
        ' Assumes 44,100 Hz samples. For 600 Hz, theta is 2π × 600 / 44100 ≈ 0.0855 rad.
        Dim theta = 2.0 * Math.PI * hz / 44100.0
        Dim c = 2.0 * Math.Cos(theta)
        Dim s0 = 0.0, s1 = 0.0
        For Each s In samples
            Dim s2 = s1
            s1 = s0
            ' Scales a Short sample to about ±1.
            s0 = s / 32768.0 + c * s1 - s2
        Next
        ' CDbl keeps Count × Count out of Integer arithmetic, which would overflow above 46,340
        ' samples. Dividing by N² makes the power independent of length, so ratios between runs of
        ' different lengths stay comparable.
        Return (s0 * s0 + s1 * s1 - c * s0 * s1) / (CDbl(samples.Count) * samples.Count)
    End Function

    ' Hum as a modulation of the tone makes a rough note: sidebands at
    ' twice the mains frequency beside the tone (120 Hz on 60 Hz mains,
    ' 100 Hz on 50 Hz mains). Keyed with the tone, the hum is gone in the
    ' gaps between characters; hum added on its own plays on there.
    Private Sub TestHumIsARoughNote()
        Dim tone = Function(hum As Double, asMod As Boolean, mains As Double) As List(Of Short)
                       Dim keep As New List(Of Short)
                       RunOver("TTTT TTTT", New ClassPileUpParameter With {.Wpm = 12,
                           .Frequency = 600, .Amplitude = 0.5, .HumPercent = hum,
                           .HumAsModulation = asMod, .HumMainsHz = mains}, 3, keep)
                       Return keep
                   End Function
        Dim cleanA = tone(0, True, 60)    ' clean tone — the reference
        Dim cleanB = tone(5, True, 60)    ' hum as modulation, 60 Hz mains
        Dim cleanC = tone(5, True, 50)    ' hum as modulation, 50 Hz mains
        Dim milled = tone(5, False, 60)   ' hum added, not as modulation
        ' Sideband power relative to the carrier
        Dim relative = Function(samples As List(Of Short), hz As Double) As Double
                           Return (PowerAt(samples, 600 + hz) + PowerAt(samples, 600 - hz)) /
                               Math.Max(1.0E-30, PowerAt(samples, 600))
                       End Function
        ' At 12 wpm a dit lasts 1200 / 12 = 100 ms, which is 4,410 samples.
        Dim period = CInt(44100 / 10)   ' a dit at 12 wpm
        ' A stretch in a gap between characters, where the tone is off
        Dim gapFrom = 22 * period
        Dim gap = cleanB.Skip(gapFrom).Take(period * 2).ToList()
        Dim gapMilled = milled.Skip(gapFrom).Take(period * 2).ToList()
        ' On 50 Hz mains the sidebands must sit at 100 Hz and not at 120 Hz, hence the factor-2
        ' comparison. In the gap, modulated hum must be exact silence, while added hum must not
        ' be.
        _check("hum as a rough note: sidebands 120 Hz beside the tone on 60 Hz " & _
               $"mains ({relative(cleanB, 120):0.0000} of the carrier; clean " & _
               $"{relative(cleanA, 120):0.000000}), 100 Hz on 50 Hz mains " & _
               $"({relative(cleanC, 100):0.0000}), and nothing in the gaps " & _
               "(the added hum plays on there)",
            relative(cleanB, 120) > 0.005 AndAlso
            relative(cleanB, 120) > 50.0 * relative(cleanA, 120) AndAlso
            relative(cleanC, 100) > 0.005 AndAlso relative(cleanC, 100) > 2 * relative(cleanC, 120) AndAlso
            gap.All(Function(v) v = 0S) AndAlso gapMilled.Any(Function(v) v <> 0S))
    End Sub

    ' The band AGC follows a station's level, its fade and its pauses;
    ' a static crash pulls voices and noise down for its duration.
    Private Sub TestAgcFollowsFadePauseAndStatic()
        Dim agc As New BandAgcController With {.Enabled = True}
        Dim station = New Object()
        ' With nothing sounding the target is the cap, 3.5. Every "back at full" check compares
        ' against it.
        Dim g0 = agc.TargetGain
        ' a station at full strength pulls the gain down
        agc.SetSounding(station, 0.8F)
        Dim atFullStrength = agc.TargetGain
        ' faded to half, the gain comes up again
        agc.SetLive(station, 0.5F, False)
        Dim halfFaded = agc.TargetGain
        ' silent beyond the hang time, the gain is back at full
        agc.SetLive(station, 1.0F, True)
        Dim afterHang = agc.TargetGain
        ' keyed again, the gain goes down again
        agc.SetLive(station, 1.0F, False)
        Dim keyedAgain = agc.TargetGain
        ' a station that is gone no longer counts
        agc.ClearSounding(station)
        ' After ClearSounding this SetLive must not bring the station back into the gain.
        agc.SetLive(station, 0.5F, False)
        Dim gone = agc.TargetGain
        ' The expected figures fit a gain of 0.9 over the live level, capped at 3.5. At full
        ' strength that is 0.9 / 0.8 = 1.125. Half faded it is 0.9 / (0.8 × 0.5) = 2.25. A 0.5
        ' crash gives 0.9 / 0.5 = 1.8.
        _check($"the AGC follows a station's fade and its pauses: gain " &
               $"{atFullStrength:0.00} at full strength, {halfFaded:0.00} half " &
               $"faded, {afterHang:0.00} while it is silent beyond the hang time, " &
               $"{keyedAgain:0.00} keyed again, {gone:0.00} when it is gone",
            Math.Abs(g0 - 3.5) < 0.001 AndAlso
            Math.Abs(atFullStrength - 1.125) < 0.001 AndAlso
            Math.Abs(halfFaded - 2.25) < 0.001 AndAlso
            Math.Abs(afterHang - 3.5) < 0.001 AndAlso
            Math.Abs(keyedAgain - 1.125) < 0.001 AndAlso
            Math.Abs(gone - 3.5) < 0.001)
        ' A static crash pulls voices and noise down while it lasts
        agc.SetTransient(0.5F)
        Dim during = agc.TargetGain
        Dim noiseDuring = agc.NoiseTargetGain
        agc.SetTransient(0.0F)
        _check($"a static crash pulls the gain down like a signal of its " &
               $"strength (voices ×{during:0.00}, noise ×{noiseDuring:0.00}); " &
               $"over, the band comes back (×{agc.TargetGain:0.00})",
            Math.Abs(during - 1.8) < 0.001 AndAlso
            Math.Abs(noiseDuring - 0.35) < 0.001 AndAlso
            Math.Abs(agc.TargetGain - 3.5) < 0.001 AndAlso
            Math.Abs(agc.NoiseTargetGain - 3.5) < 0.001)
        ' The run's end lets go of everything, a crash included
        agc.SetSounding(station, 0.8F)
        agc.SetTransient(0.3F)
        agc.Reset()
        _check("the run's end lets go of everything, a crash included",
            Math.Abs(agc.TargetGain - 3.5) < 0.001)
    End Sub

    ' Runs a sample function through the mix AGC and returns the input,
    ' the output and the look-ahead delay in samples (2 ms).
    Private Function RunMixAgc(f As Func(Of Long, Single), samples As Integer) _
        As (Keying As Single(), Output As Single(), Delay As Integer)
        Dim provider As New ClassArenaBandOutput.MixAgcProvider(
            New ScriptSource(f))
        Dim result(samples - 1) As Single
        Dim offset = 0
        ' Reads in 441-sample (10 ms) blocks, so the provider is driven in pieces as in playback
        ' rather than in one call.
        Do While offset < samples
            Dim n = Math.Min(441, samples - offset)
            provider.Read(result, offset, n)
            offset += n
        Loop
        ' The input is rebuilt by calling f again. This only matches what the provider saw if f
        ' depends on the sample index alone.
        Dim input(samples - 1) As Single
        For i = 0 To samples - 1
            input(i) = f(i)
        Next
        ' 2 ms at 44,100 Hz is 88 samples. The output is compared with the input shifted by this
        ' much.
        Return (input, result, CInt(44100 * 2.0 / 1000.0))
    End Function

    ' The mix AGC ahead of the limiter, with a 2 ms look-ahead: a station
    ' below the ceiling passes untouched, two loud ones are scaled down
    ' together, a loud burst is caught before its first peak, and the
    ' gain then holds instead of pumping, coming back within two seconds.
    Private Sub TestMixAgc()
        Dim ceiling = 0.7F
        Dim gen As Func(Of Double, Double, Long, Single) =
            Function(amp, hz, n) CSng(amp * Math.Sin(2 * Math.PI * hz * n / 44100.0))
        ' One station below the ceiling passes untouched, 2 ms late
        Dim quiet = RunMixAgc(Function(n) gen(0.5, 600, n), 44100)
        Dim quietIdentical = True
        ' Exact equality, so even the smallest gain change on the quiet station fails the check.
        For i = quiet.Delay To quiet.Output.Length - 1
            If quiet.Output(i) <> quiet.Keying(i - quiet.Delay) Then
                quietIdentical = False
                Exit For
            End If
        Next
        _check("one station below the ceiling passes untouched, " &
               $"{quiet.Delay} samples ({2:0} ms) late",
            quietIdentical)
        ' Two loud stations together duck as one — scaled, not bent
        Dim loud = RunMixAgc(Function(n) gen(0.6, 600, n) + gen(0.6, 640, n), 44100)
        Dim loudPeak = 0.0F, gl As Double = Double.MaxValue, gh As Double = Double.MinValue
        ' Starts at 4,410 samples (100 ms) so the gain's settling is left out.
        For i = 4410 To loud.Output.Length - 1
            loudPeak = Math.Max(loudPeak, Math.Abs(loud.Output(i)))
            Dim keyed = loud.Keying(i - loud.Delay)
            ' Near zero crossings the ratio output / input is dominated by rounding, so only
            ' samples above 0.1 are used.
            If Math.Abs(keyed) > 0.1F Then
                Dim g = CDbl(loud.Output(i) / keyed)   ' the gain applied to this sample
                gl = Math.Min(gl, g)
                gh = Math.Max(gh, g)
            End If
        Next
        _check($"two loud stations together duck as one (peak {loudPeak:0.000}, " &
               $"gain {gl:0.000}..{gh:0.000}): scaled, not bent",
            loudPeak <= ceiling + 0.0001F AndAlso gh - gl < 0.01 AndAlso
            Math.Abs(gh - ceiling / 1.2) < 0.02)
        ' The monster: a loud burst in the middle of a quiet station
        Dim burstStart = 22050, burstEnd = 30870
        ' The burst runs from 0.5 s to 0.7 s at 1.5, over a 0.3 quiet station, in 4 s of audio.
        ' That leaves room for the 2 s recovery check.
        Dim monster = RunMixAgc(Function(n) If(n >= burstStart AndAlso n < burstEnd,
            gen(1.5, 600, n), gen(0.3, 700, n)), 44100 * 4)
        Dim monsterPeak = Aggregate s In monster.Output Into Max(Math.Abs(s))
        _check("the look-ahead catches the monster's first peak " &
               $"(highest sample {monsterPeak:0.0000}, ceiling {ceiling:0.00})",
            monsterPeak <= ceiling + 0.0001F)
        Dim pumpingG = Function(fromSample As Integer) As Double
                           ' The highest gain over 10 ms from the given sample on,
                           ' taken where the input is clearly keyed.
                           Dim g = 0.0
                           ' The loop is inclusive, so it covers 442 samples. The 0.2 threshold
                           ' picks the quiet station's samples near its 0.3 peaks.
                           For i = fromSample + monster.Delay To fromSample + monster.Delay + 441
                               Dim keyed = monster.Keying(i - monster.Delay)
                               If Math.Abs(keyed) > 0.2F Then _
                                 g = Math.Max(g, CDbl(monster.Output(i) / keyed))
                           Next
                           Return g
                       End Function
        ' 2,646 samples is 60 ms, and 88,200 below is 2 s. The last index read stays under the
        ' 176,400 samples produced.
        Dim gShort = pumpingG(burstEnd + 2646)             ' 60 ms after the burst
        Dim gLong = pumpingG(burstEnd + 88200)             ' 2 s after the burst
        _check("after the monster the gain holds (" &
               $"×{gShort:0.00} 60 ms later, no pumping on the keying) and " &
               $"comes back (×{gLong:0.000} 2 s later)",
            gShort < 0.5 AndAlso gLong > 0.99)
    End Sub

    ' The output stage: the soft limiter leaves levels up to 0.8 alone
    ' and bends higher ones below full scale; the mix keeps every peak at
    ' a 0.7 ceiling. Then the mix AGC, and the continuous dial.
    Private Sub TestLimiterAndGrid()
        ' A fresh provider for each level, so no state carries over from one level to the next.
        Dim softLimit = Function(level As Single) As Single
                            Dim provider As New ClassArenaBandOutput.SoftLimitProvider(
                                New LevelSource(level))
                            Dim buffer(2047) As Single
                            provider.Read(buffer, 0, buffer.Length)
                            Return Aggregate s In buffer Into Max(Math.Abs(s))
                        End Function
        Dim brought = softLimit(0.5F)
        Dim heard = softLimit(0.8F)
        Dim piled = softLimit(1.6F)
        Dim driven = softLimit(6.0F)
        _check("the soft limiter: 0.5 stays " &
               $"{brought:0.000}, 0.8 stays {heard:0.000}, 1.6 comes out at " &
               $"{piled:0.000}, 6.0 at {driven:0.000} — never full scale",
            brought = 0.5F AndAlso heard = 0.8F AndAlso
            piled > 0.9F AndAlso piled < 1.0F AndAlso driven > piled AndAlso driven <= 1.0F)
        ' The ceiling of the whole mix
        Dim mixPeak = Function(level As Single) As Single
                          Using bandOutput As New ClassArenaBandOutput()
                              bandOutput.Mixer.AddMixerInput(New LevelSource(level))
                              Dim buffer(8191) As Single
                              bandOutput.Output.Read(buffer, 0, buffer.Length)
                              Return Aggregate s In buffer Into Max(Math.Abs(s))
                          End Using
                      End Function
        Dim ceiling = 0.7F
        Dim mixEars = mixPeak(0.5F)
        Dim mixOver = mixPeak(0.8F)
        Dim mixDriven = mixPeak(1.6F)
        Dim mixSumeter = mixPeak(6.0F)
        _check($"the mix has a ceiling of {ceiling:0.00}: 0.5 stays " &
               $"{mixEars:0.000}, 0.8 comes out at {mixOver:0.0000}, 1.6 at " &
               $"{mixDriven:0.0000}, 6.0 at {mixSumeter:0.0000}",
            mixEars = 0.5F AndAlso {mixOver, mixDriven, mixSumeter}.All(
            Function(p) p <= ceiling + 0.0001F AndAlso
            p > ceiling - 0.001F))
        ' The mix AGC checks run from here, not from RunRealismChecks.
        TestMixAgc()
        ' The dial is continuous: new stations are not placed on a 10 Hz grid.
        Dim band As New ClassArenaBand(New Random(4), ClassArenaBandPlan.Band20)
        Dim offGrid = 0
        For i = 1 To 40
            Dim f = band.PickFrequencyForNewStation(False)
            ' A dial picked at random lands off a multiple of 10 about nine times in ten. The
            ' check only asks for 25 of 40.
            If f Mod 10 <> 0 Then offGrid += 1
            ' Each pick is added to the band before the next, so later picks see the stations
            ' already placed.
            band.Add(New ClassArenaBandStation(Persona($"K{i Mod 10}Z{ChrW(65 + i Mod 26)}"),
                Nothing, f))
        Next
        _check("stations sit where their operators stopped the dial, not " &
               $"on a 10 Hz grid ({offGrid} of 40 off it)",
            offGrid >= 25)
    End Sub

    ' Mono float samples given by a function of the sample index.
    Private NotInheritable Class ScriptSource
        Implements NAudio.Wave.ISampleProvider

        Private ReadOnly _f As Func(Of Long, Single)
        ''' <summary>
        ''' Kept across Read calls, so the sample index runs on from block to block.
        ''' </summary>
        Private _n As Long

        Sub New(f As Func(Of Long, Single))
            _f = f
        End Sub

        ReadOnly Property WaveFormat As NAudio.Wave.WaveFormat _
            Implements NAudio.Wave.ISampleProvider.WaveFormat
            Get
                Return NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(
                    44100, 1)
            End Get
        End Property

        Function Read(buffer As Single(), offset As Integer, count As Integer) _
            As Integer Implements NAudio.Wave.ISampleProvider.Read
            For i = 0 To count - 1
                buffer(offset + i) = _f(_n)
                _n += 1
            Next
            ' Never signals an end. The source is endless and callers decide how much to read.
            Return count
        End Function
    End Class

    ' A constant amplitude, alternating between the positive and the
    ' negative value, for the limiter tests.
    Private NotInheritable Class LevelSource
        Implements NAudio.Wave.ISampleProvider

        Private ReadOnly _level As Single

        Sub New(level As Single)
            _level = level
        End Sub

        ReadOnly Property WaveFormat As NAudio.Wave.WaveFormat _
            Implements NAudio.Wave.ISampleProvider.WaveFormat
            Get
                Return NAudio.Wave.WaveFormat.CreateIeeeFloatWaveFormat(
                    44100, 1)
            End Get
        End Property

        Function Read(buffer As Single(), offset As Integer, count As Integer) _
            As Integer Implements NAudio.Wave.ISampleProvider.Read
            For i = 0 To count - 1
                ' Alternates on i within one call, so an odd count would repeat a sign at the next
                ' block's start. Every sample is at full level, so peaks equal the level exactly.
                buffer(offset + i) = If(i Mod 2 = 0, _level, -_level)
            Next
            Return count
        End Function
    End Class

End Module
End Namespace
