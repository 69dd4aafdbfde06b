Imports CW1

''' <summary>The DX Arena engine: contests, callers, scoring.</summary>
Public Class ArenaEngineTests

    ''' <summary>ARRL DX: the side of a row is the side of its call; a W/VE call brings a state, a DX
    ''' call a power, and a row with the other side's column is skipped as wrong-sided.</summary>
    <Fact>
    Public Sub ArrlDxListTakesTheSideFromTheCall()
        Dim list = ClassArrlDxService.Parse("!!Order!!,Call,Name,State,Power" & vbCrLf &
                                            "W2ABC,,,KW," & vbCrLf & "DL9ZZ,,MA," & vbCrLf &
                                            "K1ZZ,,MA," & vbCrLf & "W1XX,,XX," & vbCrLf &
                                            "G3XYZ,,,100," & vbCrLf & "G1XX,,,C,")
        Assert.True(list.IsValid)
        Assert.Equal(2, list.WrongSide)
        Assert.Equal({"K1ZZ"}, list.Wve.Select(Function(x) x.Callsign).ToArray())
        Assert.Equal({"G3XYZ"}, list.Dx.Select(Function(x) x.Callsign).ToArray())
        Assert.False(ClassArrlDxService.Parse("!!Order!!,Call,Name,State" & vbCrLf & "K1ZZ,,MA,").IsValid)
        Assert.Equal("CA", ClassArrlDxService.FallbackExchange("W6XYZ", True))
        Assert.Equal("ON", ClassArrlDxService.FallbackExchange("VE3ABC", True))
        Assert.False(ClassArrlDxService.IsWveCall("KH6XYZ"))
    End Sub

    ''' <summary>DARC results: every row of a class table is an entrant, its DOK the exchange.</summary>
    <Fact>
    Public Sub DarcTableGivesEveryRow()
        Dim list = ClassArenaContestEntrantSources.ParseDarcTable(
            "<h3>Single Operator High Power</h3><thead><tr><th>Callsign</th><th>DOK</th><th>QSOs</th><th>Result</th></tr></thead>" &
            "<tbody><tr><td>DL1ABC</td><td>B01</td><td>300</td><td>90000</td></tr>" &
            "<tr><td>DK2XY</td><td>NM</td><td>200</td><td>50000</td></tr></tbody>", "WAG-2025")
        Assert.Equal({"DL1ABC B01", "DK2XY "}, list.Select(Function(e) e.Callsign & " " & e.Exchange).ToArray())
    End Sub

    ''' <summary>The arena's realism checks (copy by strength, pile size, CQ habits, UP, fading,
    ''' hum, AGC, limiter, dial).</summary>
    <Fact>
    Public Sub DxArenaRealism()
        SelfTestReport.AssertPassed(CheckReport(AddressOf TestDxArenaRealism.RunRealismChecks))
    End Sub

    ''' <summary>Runs checks that report one by one, as 'N passed, M failed' with the failed ones listed.</summary>
    Private Shared Function CheckReport(run As Action(Of Action(Of String, Boolean))) As String
        Dim passed = 0
        Dim failed As New List(Of String)
        run(Sub(name, ok)
                If ok Then passed += 1 Else failed.Add("FAIL " & name)
            End Sub)
        Return $"{passed} passed, {failed.Count} failed" & vbLf & String.Join(vbLf, failed)
    End Function

    ''' <summary>VHF locator contests: the robot's participants table gives call, WWL, the
    ''' cross-checked QSOs and the QSO list's id (a checklog without a list is left out), and the
    ''' callers come from the biggest log near the user's locator, never from a small one.</summary>
    <Fact>
    Public Sub VhfPoolFromTheBiggestLogNearby()
        Dim logs = ClassVhfLocatorService.ParseRobotParticipants(
            "<table><tr><th>Call</th><th>WWL</th><th>Claimed QSOs</th><th>Cross checked QSOs</th><th>QSOs</th></tr>" &
            "<tr><td>DR7Q</td><td>jn48eq</td><td>1251</td><td>1217</td><td><a href=""x?master_v_qsos_part_id=83796&y"">QSOs</a></td></tr>" &
            "<tr><td>DL0XX</td><td>JO40AA</td><td>10</td><td></td><td></td></tr></table>")
        Assert.Equal(1, logs.Count)
        Assert.Equal("JN48EQ", logs(0).Locator)
        Assert.Equal(1217, logs(0).Qsos)
        Assert.Equal(83796, logs(0).PartId)
        Dim pool As New List(Of ClassVhfLocatorService.RobotLog) From {
            New ClassVhfLocatorService.RobotLog With {.Callsign = "DR7Q", .Locator = "JN48EQ", .Qsos = 1217},
            New ClassVhfLocatorService.RobotLog With {.Callsign = "G9Q", .Locator = "JO01JA", .Qsos = 536},
            New ClassVhfLocatorService.RobotLog With {.Callsign = "DL1SMALL", .Locator = "JN48WM", .Qsos = 150}}
        Assert.Equal("DR7Q", ClassVhfLocatorService.ChooseLog(pool, "JN48WM").Callsign)
        Assert.Equal("G9Q", ClassVhfLocatorService.ChooseLog(pool, "IO91WM").Callsign)
        Assert.Null(ClassVhfLocatorService.ChooseLog(pool.Where(Function(l) l.Qsos < 200), "JN48WM"))
    End Sub

    ''' <summary>An own transmission that takes its time on the air without a sound card.</summary>
    Private NotInheritable Class SilentRouter
        Inherits ClassQsoAudioRouter
        Public ReadOnly Sent As New List(Of String)
        Public Overrides Async Function PlayOwnAsync(text As String, Optional turnaroundGate As Func(Of Boolean) = Nothing,
                                                     Optional callToken As String = "") As Task(Of Boolean)
            SyncLock Sent
                Sent.Add(text)
            End SyncLock
            Await Task.Delay(50)
            Return True
        End Function
    End Class

    ''' <summary>A CQ WW run: the CQ brings a caller; a wrong call gets his call again, a missing zone
    ''' his NR?; his call and the exchange go out, he answers with his zone, TU logs the QSO, graded
    ''' and scored; the logger's edit grades it again and its removal takes it off the score.</summary>
    <Fact>
    Public Async Function CqToLoggedScoredQso() As Task
        Dim engine As New ClassContestArenaEngine(New SilentRouter())
        Dim heard = Recorder(engine)
        Dim keys = StartCqWw(engine)
        Try
            Await engine.SendFunctionKeyAsync(0, keys, New QsoEntryFieldsSnapshot())
            Dim callsign = Await WaitFor(Function() StationCall(heard))
            Assert.True(callsign IsNot Nothing, String.Join(vbLf, heard))
            ' A wrong last letter: the caller keys his call again.
            Dim wrong = callsign.Substring(0, callsign.Length - 1) & If(callsign.EndsWith("Q"), "X", "Q")
            Dim before = heard.Count
            Await engine.SendFreeTextAsync(wrong)
            Dim again = Await WaitFor(Function() After(heard, before).FirstOrDefault(Function(h) h.StartsWith("Note: " & callsign & ": ") AndAlso h.Contains(callsign.Substring(1))))
            Assert.True(again IsNot Nothing, String.Join(vbLf, heard))
            ' His call with the report but no zone: he asks for the number.
            before = heard.Count
            Await engine.SendFreeTextAsync(callsign & " 5NN")
            Dim asked = Await WaitFor(Function() After(heard, before).FirstOrDefault(Function(h) h.StartsWith("Note: " & callsign & ": ")))
            Assert.True(asked IsNot Nothing AndAlso Not asked.Contains("TU"), String.Join(vbLf, heard))
            Assert.Equal(0, engine.QsoCount)
            before = heard.Count
            Await engine.SendHisCallAndExchAsync(keys, New QsoEntryFieldsSnapshot With {.Callsign = callsign})
            Dim exchange = Await WaitFor(Function() After(heard, before).FirstOrDefault(Function(h) h.StartsWith("Note: " & callsign & ": ") AndAlso h.Contains("NN ")))
            Assert.True(exchange IsNot Nothing, String.Join(vbLf, heard))
            Dim zone = exchange.Split(" "c).Last()
            Await engine.SendTuAndLogAsync(keys, New QsoEntryFieldsSnapshot With {.Callsign = callsign, .RstRcvd = "599", .OpName = zone})
            Assert.Equal(1, engine.QsoCount)
            Assert.True(engine.Score > 0, String.Join(vbLf, heard))
            ' The logger edits the call to a busted one: the QSO is graded again; a row that is
            ' not in the log is refused; removed, the QSO leaves the score.
            Dim edited = engine.EditLoggedQso(0, New QsoEntryFieldsSnapshot With {.Callsign = wrong, .RstRcvd = "599", .OpName = zone})
            Assert.False(edited.CallOk)
            Assert.Equal(0, engine.CleanQsoCount)
            Assert.Null(engine.EditLoggedQso(1, New QsoEntryFieldsSnapshot With {.Callsign = callsign}))
            Assert.True(engine.RemoveLoggedQso(edited))
            Assert.Equal(0, engine.QsoCount)
        Finally
            engine.StopSession()
        End Try
    End Function

    ''' <summary>STOP while a CQ is keyed cuts the own TX; START and F1 then key the new run's CQ,
    ''' and the own TX ends after it.</summary>
    <Fact>
    Public Async Function F1AfterRestartDuringACqKeysTheNewCq() As Task
        Dim router As New SilentRouter()
        Dim engine As New ClassContestArenaEngine(router)
        Dim keys = StartCqWw(engine)
        Try
            Dim oldCq = engine.SendFunctionKeyAsync(0, keys, New QsoEntryFieldsSnapshot())
            engine.StopSession()
            Assert.False(router.IsOwnTransmitting)
            StartCqWw(engine)
            Await engine.SendFunctionKeyAsync(0, keys, New QsoEntryFieldsSnapshot())
            Await oldCq
            Assert.NotNull(Await WaitFor(Function() If(router.Sent.Count = 2 AndAlso Not router.IsOwnTransmitting, router, Nothing), 2000))
        Finally
            engine.StopSession()
        End Try
    End Function

    ''' <summary>A standard QSO typed through the engine: the CQ brings the pile-up's partners, the
    ''' one called gets the report, name and QTH and sends his, and TU brings his 73; the QSO logs.</summary>
    <Fact>
    Public Async Function TypedQsoWithTheSimulatedPartner() As Task
        Dim style = QsoStyleDefinition.BuiltInStyles().First(Function(s) s.Id = "standard")
        Dim engine As New ClassContestArenaEngine(New SilentRouter())
        Dim heard = Recorder(engine)
        engine.StartSession(New ContestArenaSessionConfig With {
            .Style = style, .MyCall = "DL1AAA", .MyName = "OTTO", .MyQth = "ULM", .Wpm = 45,
            .Mode = ContestArenaMode.SingleCalls, .HeadlessAudio = True, .NoiseEnabled = False, .DurationMinutes = 0})
        Try
            ' A CQ may go unanswered ("NO ANSWER — CALL AGN"): then the operator calls again.
            Dim callsign As String = Nothing
            For attempt = 1 To 3
                Dim cqAt = heard.Count
                Await engine.SendFreeTextAsync("CQ CQ DE DL1AAA DL1AAA K")
                Await WaitFor(Function() If(QsoCaller(heard), After(heard, cqAt).FirstOrDefault(Function(h) h.Contains("NO ANSWER"))))
                callsign = QsoCaller(heard)
                If callsign IsNot Nothing Then Exit For
            Next
            Assert.True(callsign IsNot Nothing, String.Join(vbLf, heard))
            Dim before = heard.Count
            Await engine.SendFreeTextAsync(callsign & " DE DL1AAA UR RST 599 NAME OTTO QTH ULM K")
            Dim exchange = Await WaitFor(Function() After(heard, before).FirstOrDefault(Function(h) h.Contains("DE " & callsign) AndAlso h.Contains("NAME")))
            Assert.True(exchange IsNot Nothing, String.Join(vbLf, heard))
            Dim name = Text.RegularExpressions.Regex.Match(exchange, "NAME ([A-Z]+)").Groups(1).Value
            Dim qth = Text.RegularExpressions.Regex.Match(exchange, "QTH ([A-Z]+)").Groups(1).Value
            before = heard.Count
            Await engine.SendFreeTextAsync("R TU " & name & " 73 DE DL1AAA")
            Dim final = Await WaitFor(Function() After(heard, before).FirstOrDefault(Function(h) h.Contains(callsign) AndAlso h.Contains("73")))
            Assert.True(final IsNot Nothing, String.Join(vbLf, heard))
            engine.LogManually(New QsoEntryFieldsSnapshot With {.Callsign = callsign, .RstRcvd = "599", .OpName = name, .Qth = qth})
            Assert.Equal(1, engine.QsoCount)
        Finally
            engine.StopSession()
        End Try
    End Function

    ''' <summary>ARRL DX scores from the user's side: a W/VE station's QSO with a DX station is a
    ''' multiplier of its country; the DX user's multipliers are the states he hears.</summary>
    <Fact>
    Public Sub ArrlDxScoresFromTheUsersSide()
        Dim contest = ClassContestDefinition.BuiltIns().Single(Function(c) c.Id = "arrldx")
        For Each side In {("K1ZZ", "DL1ABC", "100"), ("DL1AAA", "K1ZZ", "MA")}
            Dim engine As New ClassContestArenaEngine(New SilentRouter())
            engine.StartSession(New ContestArenaSessionConfig With {
                .Contest = contest, .Style = QsoStyleDefinition.FromContest(contest), .MyCall = side.Item1, .Wpm = 28,
                .Mode = ContestArenaMode.SingleCalls, .HeadlessAudio = True, .NoiseEnabled = False, .DurationMinutes = 0})
            Try
                engine.LogManually(New QsoEntryFieldsSnapshot With {.Callsign = side.Item2, .RstRcvd = "599", .OpName = side.Item3})
                Assert.Equal(1, engine.Multipliers)
            Finally
                engine.StopSession()
            End Try
        Next
    End Sub

    ''' <summary>A QSO on the Box: the partner's replies go out as the Box's announcement at his
    ''' speed, pitched by the Box sidetone's offset from the own tone.</summary>
    <Fact>
    Public Async Function BoxQsoPartnerIsTheBoxAnnouncement() As Task
        Dim style = QsoStyleDefinition.BuiltInStyles().First(Function(s) s.Id = "standard")
        Dim commands As New List(Of String)
        Dim router As New SilentRouter() With {.BoxSidetoneHz = 650, .BoxSendCommand = Function(command As String)
                                                                                         SyncLock commands
                                                                                             commands.Add(command)
                                                                                         End SyncLock
                                                                                         Return Task.CompletedTask
                                                                                     End Function}
        Dim engine As New ClassContestArenaEngine(router)
        engine.StartSession(New ContestArenaSessionConfig With {
            .Style = style, .MyCall = "DL1AAA", .MyName = "OTTO", .MyQth = "ULM", .Wpm = 45, .ToneHz = 600,
            .AudioSource = QsoAudioSink.Box, .Mode = ContestArenaMode.SingleCalls, .HeadlessAudio = True,
            .NoiseEnabled = False, .DurationMinutes = 0})
        Try
            Dim announced As String = Nothing
            For attempt = 1 To 3
                Await engine.SendFreeTextAsync("CQ CQ DE DL1AAA DL1AAA K")
                announced = Await WaitFor(Function()
                                              SyncLock commands
                                                  Return commands.FirstOrDefault(Function(c) c.StartsWith("ANNOUNCEWPMFREQ:") AndAlso c.Contains("DL1AAA DE "))
                                              End SyncLock
                                          End Function, 8000)
                If announced IsNot Nothing Then Exit For
            Next
            Assert.True(announced IsNot Nothing, String.Join(vbLf, commands))
        Finally
            engine.StopSession()
        End Try
    End Function

    ''' <summary>The call of the first station that answered the CQ.</summary>
    Private Shared Function QsoCaller(heard As List(Of String)) As String
        SyncLock heard
            For Each line In heard
                Dim m = Text.RegularExpressions.Regex.Match(line, "^Note: DL1AAA DE ([A-Z0-9/]+) ")
                If m.Success Then Return m.Groups(1).Value
            Next
        End SyncLock
        Return Nothing
    End Function

    Private Shared Function After(heard As List(Of String), count As Integer) As List(Of String)
        SyncLock heard
            Return heard.Skip(count).ToList()
        End SyncLock
    End Function

    ''' <summary>The engine's conversation, a line "kind: text" each, as it comes.</summary>
    Private Shared Function Recorder(engine As ClassContestArenaEngine) As List(Of String)
        Dim heard As New List(Of String)
        AddHandler engine.ConversationAppend, Sub(kind, text)
                                                  SyncLock heard
                                                      heard.Add(kind.ToString() & ": " & text)
                                                  End SyncLock
                                              End Sub
        Return heard
    End Function

    ''' <summary>Starts a headless CQ WW run as DL1AAA and gives its run-mode keys.</summary>
    Private Shared Function StartCqWw(engine As ClassContestArenaEngine) As QsoFunctionKeySet
        Dim contest = ClassContestDefinition.Builtin("cqww")
        engine.StartSession(New ContestArenaSessionConfig With {
            .Contest = contest, .Style = QsoStyleDefinition.FromContest(contest), .MyCall = "DL1AAA", .Wpm = 45,
            .Mode = ContestArenaMode.SingleCalls, .HeadlessAudio = True, .NoiseEnabled = False, .DurationMinutes = 0})
        Return ClassCwMessageMacros.GetDefaultKeySet(QsoStyleDefinition.FromContest(contest), True)
    End Function

    ''' <summary>The call of the first station heard in the conversation.</summary>
    Private Shared Function StationCall(heard As List(Of String)) As String
        SyncLock heard
            For Each line In heard
                Dim m = Text.RegularExpressions.Regex.Match(line, "^Note: ([A-Z0-9/]+): \1")
                If m.Success Then Return m.Groups(1).Value
            Next
        End SyncLock
        Return Nothing
    End Function

    Private Shared Async Function WaitFor(Of T As Class)(probe As Func(Of T), Optional ms As Integer = 30000) As Task(Of T)
        Dim watch = Stopwatch.StartNew()
        Do
            Dim v = probe()
            If v IsNot Nothing Then Return v
            If watch.ElapsedMilliseconds > ms Then Return Nothing
            Await Task.Delay(50)
        Loop
    End Function

End Class
