Namespace CW1
Partial Module TestDxArenaStationSet

    ''' <summary>
    ''' Arena bands: the band's per-runner serial numbers. Every runner starts its log at "001"
    ''' and counts up with its own QSOs, also over an hour of ticks on 40 m, while the mode without a
    ''' tuned VFO keeps the callers' random serials.
    ''' </summary>
    Friend Async Function TestSerialsAsync(check As Action(Of String, Boolean)) As Task

        Dim contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "wpx")

        ' All runners on start at 001. Put a crowd on 20 m and make sure every one of them sends
        ' "001" first, and at most its third number after its first two QSOs.
        Dim engine As New ClassContestArenaEngine(New QuietRouter())
        Dim cfg20 As New ContestArenaSessionConfig With {.Contest = contest, .Style = QsoStyleDefinition.FromContest(contest), .MyCall = "RENREDEX", .Wpm = 30, .ToneHz = 600.0, .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0, .HeadlessAudio = True, .NoiseEnabled = False, .BandEnabled = True, .Crowd = 3, .Activity = 3}
        Try
            engine.StartSession(cfg20)
            Dim set20 = engine.StationSet
            Dim members = engine.Band.Stations.Select(Function(x) x.SetLease.Member).ToList()
            check($"Q6: every one of the {members.Count} runners starts its log at 001 (serials {String.Join(",", members.Take(6).Select(Function(m) m.Persona.SerialGiven.ToString("000")))} …)",
                  members.Count > 0 AndAlso members.All(Function(m) m.Persona.SerialGiven = m.QsoCount + 1 AndAlso m.QsoCount <= 2))
            ' A runner worked twice: the serial field of each QSO is graded against the number the runner sent
            ' in that QSO, not against the number it will send next.
            Dim sender = members.First()
            ' Built before any counting, so SentPersona later has to recover the serial this QSO
            ' carried, not the runner's current one.
            Dim senderCaller As New ClassContestCaller(sender.Persona, Nothing)
            Dim before = senderCaller.SerialSent                                       ' the number on the air right now
            InvokePrivate(engine, "CountSetQso", sender.Persona)                       ' completed pile-up QSO with the runner
            set20.CountQso(sender, 7, True)                                            ' seven more QSOs for the runner
            Dim afterCaller = New ClassContestCaller(sender.Persona, Nothing)          ' the runner's new number
            Dim set20sees = engine.SentPersona(senderCaller)                           ' what the first QSO sent
            ' One QSO from CountSetQso plus seven from CountQso make eight, e.g. 001 the first
            ' time and 009 the second.
            check($"Q6: worked twice, {sender.Callsign} sends {before:000} the first time and {afterCaller.SerialSent:000} the second (8 QSOs in between); the first QSO's truth stays {contest.ExpectedField1(set20sees)}",
                  afterCaller.SerialSent = before + 8 AndAlso contest.ExpectedField1(set20sees) = before.ToString() AndAlso contest.ExpectedField1(engine.SentPersona(afterCaller)) = afterCaller.SerialSent.ToString())
            ' A caller that is gone when the QSO is counted: its count moves on, but the logged QSO is
            ' graded against the number it sent.
            Dim pool = GetPrivate(Of ClassContestCallerPool)(engine, "_pool")
            Dim setWinner = set20.FreeOn(20, ArenaMemberState.Searching).FirstOrDefault()
            ' With no free searching member on 20 m, a fixed station joins instead; Join returns a
            ' tuple whose first item is the member.
            If setWinner Is Nothing Then setWinner = set20.Join(New QsoPersona With {.Callsign = "OK1ZZZ", .OpName = "JAN", .Qth = "PRAHA", .RstGiven = 599, .CopyProbability = 1.0}, New ArenaMemberPlace(ArenaMemberState.Searching, 20, 0), ArenaSetRole.Caller, Nothing, 30.0, False).Item1
            Dim gone As New ClassContestCaller(setWinner.Persona, Nothing) With {.State = ContestCallerState.Gone}
            Dim goneSerial = gone.SerialSent
            ' LogQso grades against the pool's last completed caller, so that private field is set
            ' to the departed caller; without it the entry would be graded against another caller
            ' or have no truth.
            GetType(ClassContestCallerPool).GetField("_lastCompleted", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(pool, gone)   ' the pool's last completed caller is the one that left
            InvokePrivate(engine, "CountSetQso", setWinner.Persona)                    ' the station's count moves on
            ' The serial typed by the operator goes into the OpName field, which is why the check
            ' reads NameOk and TrueName.
            InvokePrivate(engine, "LogQso", New QsoEntryFieldsSnapshot With {.Callsign = setWinner.Callsign, .RstSent = "599", .RstRcvd = "599", .OpName = goneSerial.ToString()})
            Dim goneEntry = GetPrivate(Of List(Of QsoLogEntry))(engine, "_sessionLog").Last()
            ' The count moved on by exactly one, e.g. sent 004 and now sends 005, but the entry
            ' keeps 004 as its truth.
            check($"Q6: the log right after the TU is graded against the number sent ({goneSerial:000}), though the station's count moved on ({setWinner.Persona.SerialGiven:000})",
                  setWinner.Persona.SerialGiven = goneSerial + 1 AndAlso goneEntry.HasTruth AndAlso goneEntry.NameOk AndAlso goneEntry.TrueName = goneSerial.ToString())

        Finally
            ' Stopping in Finally ends the session even when a check throws.
            engine.StopSession()
        End Try

        ' An hour on 40 m. The runners there from the start count up with their QSOs; a station that
        ' comes on the band ten minutes before the end starts at 001 and lags far behind in serial.
        Dim engine40 As New ClassContestArenaEngine(New QuietRouter())
        Dim cfg40 = BandsConfig(contest, 10, 22)
        Try
            engine40.StartSession(cfg40)
            Dim set40 = engine40.StationSet
            ' Lets the 40 m and 80 m populations form before the starting runners are read.
            Await WaitForOtherBandsAsync(set40, {40, 80})

            ' Taken as a list now, so the runner that joins later is not counted among the
            ' starting runners.
            Dim runnersInStart = set40.RunningOn(40).ToList()
            Dim newcomer As ArenaStationMember = Nothing
            For tickNo = 1 To 60
                engine40.StationSetTickOnce(cfg40)
                ' With sixty ticks to the hour, tick 50 leaves ten ticks of work for the newcomer.
                If tickNo = 50 Then                                                     ' ten minutes before the end: a new station comes on the band
                    Dim newPersona As Func(Of QsoPersona) = Function() (New QsoPersona With {.Callsign = "W9EVE", .OpName = "ADA", .Qth = "IL", .RstGiven = 599, .CopyProbability = 0.97}).WithRandomSerial
                    ' Join can return no member, so this retries with a fresh persona and a new
                    ' random serial each time.
                    Do While newcomer Is Nothing
                        newcomer = set40.Join(newPersona(), New ArenaMemberPlace(ArenaMemberState.Running, 40, 7015000L), Nothing, Nothing, 30.0, False).Item1
                    Loop
                End If
            Next
            Dim busiest = runnersInStart.OrderByDescending(Function(m) m.QsoCount).First()
            ' The newcomer must lag by both a ratio and a gap, e.g. 040 against 005 passes both.
            check($"Q6 after an hour on 40 m: the busiest runner from the start sends {busiest.Persona.SerialGiven:000}, a station that came on ten minutes ago {newcomer.Persona.SerialGiven:000}",
                  busiest.Persona.SerialGiven = busiest.QsoCount + 1 AndAlso newcomer.Persona.SerialGiven = newcomer.QsoCount + 1 AndAlso busiest.Persona.SerialGiven > 3 * newcomer.Persona.SerialGiven AndAlso busiest.Persona.SerialGiven - newcomer.Persona.SerialGiven >= 30)

        Finally
            engine40.StopSession()
        End Try

        ' The normal mode — NO VFO; there the callers' running number jumps randomly between 1 and 250.
        Dim engineNoBand As New ClassContestArenaEngine(New QuietRouter())
        Try
            engineNoBand.StartSession(New ContestArenaSessionConfig With {.Contest = contest, .Style = QsoStyleDefinition.FromContest(contest), .MyCall = "RENREDEX", .Wpm = 28, .ToneHz = 600.0, .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0, .HeadlessAudio = True, .NoiseEnabled = False, .BandEnabled = False})
            Dim serialsNoBand = Enumerable.Range(0, 300).Select(Function(i) New ClassContestCaller(New QsoPersona With {.Callsign = "DL1AAA", .Qth = "M", .RstGiven = 599}).SerialSent).ToList()
            ' Without the band no station set exists, and a spread above 150 with over 100
            ' distinct values in 300 shows the serials are random.
            check($"Q6 without the VFO: the callers' serials stay random 1–250 ({serialsNoBand.Min()}…{serialsNoBand.Max()}, {serialsNoBand.Distinct().Count()} different in 300)",
                  engineNoBand.StationSet Is Nothing AndAlso serialsNoBand.Min() >= 1 AndAlso serialsNoBand.Max() <= 250 AndAlso serialsNoBand.Max() > 150 AndAlso serialsNoBand.Distinct().Count() > 100)

        Finally
            engineNoBand.StopSession()
        End Try

    End Function


End Module
End Namespace
