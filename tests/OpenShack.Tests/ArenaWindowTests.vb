Imports System.Net.Sockets
Imports CW1

''' <summary>The DX Arena window and its companions: the Logger Link (telnet cluster, contacts, TS-2000 CAT), the window's rules and its meter.</summary>
Public Class ArenaWindowTests

    ''' <summary>The virtual COM pairs are registered in a registry of the test run's own (Mono reads
    ''' MONO_REGISTRY_PATH once, at its first registry access).</summary>
    Shared Sub New()
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")) Then
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", IO.Path.Combine(IO.Path.GetTempPath(), "openshack-registry-" & Guid.NewGuid().ToString("N")))
        End If
    End Sub

    ''' <summary>A telnet client on the arena's cluster port logs in and receives the arena's
    ''' spots as skimmer lines.</summary>
    <Fact>
    Public Sub TelnetClientReceivesTheArenasSpots()
        Using server As New ClassArenaClusterServer() With {.Spotter = "DL1ARENA-#"}
            Dim failure As String = ""
            Assert.True(server.Start(0, failure), failure)
            Using client As New TcpClient("localhost", server.Port)
                Dim stream = client.GetStream()
                stream.ReadTimeout = 5000
                Dim deadline = Date.UtcNow.AddSeconds(5)
                Do While server.ClientCount = 0 AndAlso Date.UtcNow < deadline
                    Threading.Thread.Sleep(20)
                Loop
                server.Publish({New ClassArenaClusterServer.SkimmerReport With {.Callsign = "OH2XYZ", .Hz = 14025100, .SnrDb = 21, .Wpm = 28}}, Date.UtcNow)
                Dim received As New Text.StringBuilder()
                Dim buffer(4095) As Byte
                Do While Not received.ToString().Contains("OH2XYZ") AndAlso Date.UtcNow < deadline
                    Dim n = stream.Read(buffer, 0, buffer.Length)
                    If n <= 0 Then Exit Do
                    received.Append(Text.Encoding.ASCII.GetString(buffer, 0, n))
                Loop
                Dim spotLine = received.ToString().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(Function(l) l.Contains("OH2XYZ"))
                Assert.NotNull(spotLine)
                Assert.StartsWith("DX de DL1ARENA-#:", spotLine)
                Assert.Contains("14025.1", spotLine)
            End Using
        End Using
    End Sub

    ''' <summary>The window's rules: a prefix is complete once a digit follows a letter; a knob
    ''' chord tunes one, five or ten STEPs (the button none); the meter reads S9 key down, nothing
    ''' in the own over's gaps, the detector otherwise; a blank QTH goes out as MY QTH; a cluster
    ''' filter with an unclosed bracket matches nothing.</summary>
    <Fact>
    Public Sub WindowRules()
        Assert.True({"K1LT", "LT1", "4X4AB", "3DA0RS", "1A0KM"}.All(AddressOf FormContestArena.HasCompletePrefix))
        Assert.False({"LT", "1LT", "K", ""}.Any(AddressOf FormContestArena.HasCompletePrefix))
        Assert.Equal({0, -1, 1, -10, 10, -5, 5}, Enumerable.Range(0, 7).Select(AddressOf FormContestArena.VfoKnobClicks).ToArray())
        Dim s5 = ClassQsoContentGenerator.AmplitudeForSUnits(5.0)
        Assert.Equal(0.833, FormContestArena.MeterReading(s5, True, True))
        Assert.Equal(0.0, FormContestArena.MeterReading(s5, False, True))
        Assert.InRange(FormContestArena.MeterReading(s5, False, False), 0.4528, 0.4728)
        Dim styles = QsoStyleDefinition.BuiltInStyles()
        Assert.Equal("MY QTH", FormContestArena.QsoOwnQth(styles.Single(Function(st) st.Id = "standard"), "  "))
        Assert.Equal("DM/BW-001", FormContestArena.QsoOwnQth(styles.Single(Function(st) st.Id = "sota"), "dm/bw-001"))
        Assert.Equal("", FormContestArena.QsoOwnQth(styles.Single(Function(st) st.Id = "rst"), ""))
        Assert.False(ClassArenaClusterFeed.Matches("DL1ABC", "[DL*"))
    End Sub

    ''' <summary>The logger's contacts write the arena's log: a contact is logged once, a replace
    ''' amends it, a delete takes it out, and a contact outside a run logs nothing.</summary>
    <Fact>
    Public Sub LoggerContactsWriteTheArenasLog()
        Dim contest = ClassContestDefinition.Builtin("cqww")
        Dim engine As New ClassContestArenaEngine()
        Dim reconciler As New ClassArenaContactReconciler()
        Dim contact = Function(kind As String, callsign As String, oldCall As String) New N1mmContact With {
            .Kind = kind, .CallSign = callsign, .OldCall = oldCall, .Snt = "599", .Rcv = "599", .Zone = "15",
            .Timestamp = "2026-12-14 22:00:00", .OldTimestamp = "2026-12-14 22:00:00"}
        Assert.Equal(ClassArenaContactReconciler.ContactOutcome.NoRun, reconciler.Apply(contact("contactinfo", "OH2XYZ", ""), engine, "cqww").Outcome)
        engine.StartSession(New ContestArenaSessionConfig With {
            .Contest = contest, .Style = QsoStyleDefinition.FromContest(contest), .MyCall = "DL1AAA",
            .Mode = ContestArenaMode.SingleCalls, .HeadlessAudio = True, .NoiseEnabled = False, .DurationMinutes = 0})
        Try
            Dim logged = reconciler.Apply(contact("contactinfo", "OH2XYZ", ""), engine, "cqww")
            Assert.Equal(ClassArenaContactReconciler.ContactOutcome.Logged, logged.Outcome)
            Assert.Equal(ClassArenaContactReconciler.ContactOutcome.Edited, reconciler.Apply(contact("contactinfo", "OH2XYZ", ""), engine, "cqww").Outcome)
            Assert.Equal(1, engine.LoggedQsos.Count)
            Dim replaced = reconciler.Apply(contact("contactreplace", "OH2XY", "OH2XYZ"), engine, "cqww")
            Assert.Equal(ClassArenaContactReconciler.ContactOutcome.Edited, replaced.Outcome)
            Assert.Equal("OH2XY", engine.LoggedQsos(0).Callsign)
            Assert.Equal(ClassArenaContactReconciler.ContactOutcome.Removed, reconciler.Apply(contact("contactdelete", "OH2XY", ""), engine, "cqww").Outcome)
            Assert.Equal(0, engine.LoggedQsos.Count)
        Finally
            engine.StopSession()
        End Try
    End Sub

    ''' <summary>The Logger Link's self-test: TS-2000 CAT sessions, the WinKey endpoint and its
    ''' status bytes, the rig adapter, the cluster server, a keyed over as a paddle over, and the
    ''' guards against the Box's and the logger's echoes.</summary>
    <Fact>
    Public Sub LoggerLinkSelfTest()
        SelfTestReport.AssertPassed(TestDxArenaLoggerLink.RunAlone())
    End Sub

    ''' <summary>The TX side of the window's meter block: the lamp, the key trace, the sidetone latch.</summary>
    <Fact>
    Public Sub TxMeterSelfTest()
        Dim report = ""
        SelfTestReport.OnOwnUiThread(Sub() report = TestDxArenaTxMeter.RunAlone())
        SelfTestReport.AssertPassed(report)
    End Sub

    ''' <summary>The Logger Link on virtual COM pairs (stubs/com0com): Hamlib's rigctl with its TS-2000
    ''' model on the other end of the CAT pair reads DX Arena's VFO and tunes it.</summary>
    <Fact>
    Public Sub RigctlReadsAndTunesTheArenasVfo()
        Dim holders = StartComPairs()
        Dim contest = ClassContestDefinition.Builtin("cqww")
        Dim engine As New ClassContestArenaEngine()
        Using link As New ClassArenaLoggerLink(engine, Nothing)
            Try
                engine.StartSession(New ContestArenaSessionConfig With {
                    .Contest = contest, .Style = QsoStyleDefinition.FromContest(contest), .MyCall = "DL1AAA", .BandEnabled = True, .BandMeters = 20,
                    .Mode = ContestArenaMode.SingleCalls, .HeadlessAudio = True, .NoiseEnabled = False, .DurationMinutes = 0})
                Dim problems = link.Start("COM41", "COM43", 0)
                Assert.True(problems.Count = 0, String.Join(" | ", problems))
                engine.VfoHz = 14027500
                Assert.Equal("14027500", Rigctl("f"))
                Rigctl("F 14031000")
                Assert.Equal(14031000L, engine.VfoHz)
            Finally
                link.Stop()
                engine.StopSession()
                StopComPairs(holders)
            End Try
        End Using
    End Sub

    ''' <summary>The CAT pair COM41-COM42 and the WinKey pair COM43-COM44 (stubs/com0com) in the
    ''' working folder; gives the ids that stop them.</summary>
    Private Shared Function StartComPairs() As List(Of Integer)
        Dim script = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "com0com", "com0com-pairs.sh"))
        Dim pairs = Process.Start(New ProcessStartInfo("sh", $"""{script}"" ""{Environment.CurrentDirectory}"" ""{Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")}"" 41:42 43:44") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' One line per pair, "pair <id> COM41<->COM42"; the pairs run on in the background.
        Dim holders = Enumerable.Range(0, 2).Select(Function(i) CInt(pairs.StandardOutput.ReadLine().Split(" "c)(1))).ToList()
        pairs.WaitForExit(5000)
        Dim deadline = Date.UtcNow.AddSeconds(5)
        Do Until IO.File.Exists("COM41") AndAlso IO.File.Exists("COM44") OrElse Date.UtcNow > deadline
            Threading.Thread.Sleep(50)
        Loop
        Return holders
    End Function

    Private Shared Sub StopComPairs(holders As List(Of Integer))
        For Each holder In holders
            Process.Start("kill", holder.ToString()).WaitForExit()
        Next
    End Sub

    ''' <summary>LOGGER on the station row: without the CW licence shown locked, unticked, its setup
    ''' hint with the licence note, and a tick refused; with the licence (granted for this run) a
    ''' tick on the saved COM pairs switches the Logger Link on.</summary>
    <Fact>
    Public Sub LoggerSwitchIsLockedWithoutTheLicenceAndLinksWithIt()
        Dim holders = StartComPairs()
        Dim saved = ClassContestArenaSettingsStore.Load()
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim clusterPort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        ClassContestArenaSettingsStore.Save(New ContestArenaSettings With {.MyCall = "DL1AAA", .WelcomeDone = True,
            .LoggerCatPort = "COM41", .LoggerWinkeyPort = "COM43", .LoggerClusterPort = clusterPort})
        Dim priorLicense = FormContestArena.BandLicenseCheck
        SelfTestReport.OnOwnUiThread(
            Sub()
                Try
                    Using locked As New FormContestArena()
                        locked.Show()
                        Dim hint = CType(GetType(FormContestArena).GetField("_toolTip", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(locked), Windows.Forms.ToolTip).GetToolTip(locked.ChkLogger)
                        Assert.True(locked.ChkLogger.Visible AndAlso Not locked.ChkLogger.Enabled, hint)
                        Assert.StartsWith("Drive DX Arena from your logger", hint)
                        Assert.EndsWith(" (needs OpenShack CW license)", hint)
                        locked.ChkLogger.Checked = True
                        Assert.False(locked.ChkLogger.Checked)
                        locked.Close()
                    End Using
                    FormContestArena.BandLicenseCheck = Function() True
                    Using arena As New FormContestArena()
                        arena.Show()
                        Assert.True(arena.ChkLogger.Visible AndAlso arena.ChkLogger.Enabled)
                        arena.ChkLogger.Checked = True
                        Assert.True(SelfTestReport.Pump(Function() arena.RtbConversation.Text.Contains("LOGGER ON"), 20000), arena.RtbConversation.Text)
                        arena.ChkLogger.Checked = False
                        arena.Close()
                    End Using
                Finally
                    FormContestArena.BandLicenseCheck = priorLicense
                    ClassContestArenaSettingsStore.Save(saved)
                    StopComPairs(holders)
                End Try
            End Sub)
    End Sub

    ''' <summary>One rigctl command to the TS-2000 on COM42; what it prints.</summary>
    Private Shared Function Rigctl(command As String) As String
        Using tool = Process.Start(New ProcessStartInfo("rigctl", $"-m 2014 -r COM42 -s 57600 {command}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim output = tool.StandardOutput.ReadToEnd().Trim()
            tool.WaitForExit()
            Return output
        End Using
    End Function
End Class
