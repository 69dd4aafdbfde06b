' Exercises the wiring between the contest arena and logger software with synthetic traffic: a
' TS-2000 CAT emulator in the rig proxy, a WinKey endpoint and its status bytes, a CAT responder
' over the arena rig adapter, a local cluster server, the logger link that applies contact
' broadcasts, and the guards on port pairs and paddle keying. Each Test method takes a check
' callback that receives a description and a pass flag; RunAlone supplies one that throws on the
' first failure and collects a pass report. Many checks set private fields and call non-public
' methods by reflection, so they depend on the exact member names of the classes under test.
' PileFixture builds an engine with two waiting callers and no session loop, EndpointProbe records
' what a WinKey endpoint sends back to its host, and SilentRouter replaces audio with counters.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading

Namespace CW1
Module TestDxArenaLoggerLink

    ' ============================================================
    '  LOGGER LINK & TS-2000 CAT SERVER CHECKS
    '
    '  The Arena is wired to logger software through a TS-2000 CAT
    '  emulation, a WinKey endpoint, a rig adapter, a cluster server and
    '  the logger's contact broadcasts. These checks pin the observable
    '  behaviour of that wiring with synthetic traffic.
    ' ============================================================

    ''' <summary>
    ''' Feeds the pinned TS-2000 sessions, chunked as different hosts chunk
    ''' them, and compares every reply and every forwarded rigctld command
    ''' byte for byte.
    ''' </summary>
    Friend Sub TestTs2000Characterization(check As Action(Of String, Boolean))
        ' Ts2000Sessions builds a new array on each call, and each session runs on its own new
        ' proxy, so no session's state leaks into the next one.
        For Each session As CatSession In Ts2000Sessions()
            Dim transcript As String = RunTrxEmulatorSession(session.Chunks)
            ' The pass flag is plain string equality on the whole transcript, so any extra,
            ' missing, reordered or changed reply or forwarded command fails. The expected and
            ' actual texts are appended to the description only on a mismatch, which keeps passing
            ' lines short.
            check.Invoke($"TS-2000 emulator, {session.Name}: replies and forwarded rigctld commands byte-identical ({transcript.Length} chars)" &
                If(transcript = session.Expected, "",
                   vbCrLf & "  expected: " & session.Expected & vbCrLf & "  got:      " & transcript),
                transcript = session.Expected)
        Next
    End Sub

    ''' <summary>
    ''' The standalone run of the logger-link checks. Returns the transcript
    ''' for a message box; the first failing check throws.
    ''' </summary>
    Friend Function RunAlone() As String
        ' The report and the pass counter are captured by the check lambda, so every Test method
        ' called below adds to the same totals.
        Dim report As New StringBuilder()
        Dim passed As Integer = 0
        Dim check As Action(Of String, Boolean) =
            Sub(name As String, ok As Boolean)
                ' Throwing here ends the run at the first failing check; no later test runs and no
                ' failure is ever counted, which is why the summary line can always report zero
                ' failures.
                If Not ok Then Throw New InvalidOperationException("LOGGER LINK check failed: " & name)
                passed += 1
                report.AppendLine("[PASS] " & name)
            End Sub
        ' The tests run one after another in this fixed order. The async ones are blocked on with
        ' GetAwaiter().GetResult(), which rethrows the original exception rather than wrapping it
        ' in an AggregateException.
        TestTs2000Characterization(check)
        TestKeyedOverSeamAsync(check).GetAwaiter().GetResult()
        TestWinkeyEndpoint(check)
        TestRigAdapter(check)
        TestClusterServer(check)
        TestLoggerLinkEndToEnd(check)
        TestBoxVariantPaddleGuard(check)
        TestWinkeyStatusParity(check)
        TestBoxAudioEchoGuardAsync(check).GetAwaiter().GetResult()
        TestPortPairGuard(check)
        ' The returned text is the count line followed by one "[PASS]" line per check, in the
        ' order the checks ran.
        Return $"LOGGER LINK checks: {passed} passed, 0 failed." & vbCrLf & report.ToString()
    End Function

    ' The current transcripts of every pinned session, one line each.
    Friend Function DumpTs2000Transcripts() As String
        ' Each line holds a session name and the same '|'-joined transcript that
        ' TestTs2000Characterization compares with Expected, so a line has the shape of a
        ' session's Expected value.
        Dim dump As New StringBuilder()
        For Each session As CatSession In Ts2000Sessions()
            dump.AppendLine(session.Name & " = " & RunTrxEmulatorSession(session.Chunks))
        Next
        Return dump.ToString()
    End Function

    ' Runs one chunked stream through the TRX role of the proxy: every reply
    ' ('<') and every forwarded rigctld command ('>') in order, '|'-joined.
    Private Function RunTrxEmulatorSession(chunks As String()) As String
        ' A fresh proxy per call keeps the pinned state below as the only starting state; nothing
        ' from an earlier session is carried over.
        Dim proxy As New ClassRemoteRigctldProxyService()
        ' One list receives both kinds of entry, '<' replies and '>' forwarded commands, so their
        ' relative order is kept exactly as the proxy produced them.
        Dim forwarded As New List(Of String)()
        Dim gate As Object = New Object()
        ' Outbound bytes are decoded as ASCII with the trailing line feed trimmed, so a forwarded
        ' command appears as, for example, ">F 14030000".
        AddHandler proxy.BytesOutbound, Sub(bytes As Byte())
                                            ' The outbound handler and the reply callback both
                                            ' append under the same lock, so their appends never
                                            ' overlap.
                                            SyncLock gate
                                                forwarded.Add(">" & Encoding.ASCII.GetString(bytes).TrimEnd(ControlChars.Lf))
                                            End SyncLock
                                        End Sub

        ' A pinned ready state: VFO A 14.025 MHz, VFO B 14.030 MHz, mode 3.
        SetPrivate(proxy, "_trxVfoAFrequencyHz", 14025000L)
        SetPrivate(proxy, "_trxVfoBFrequencyHz", 14030000L)
        SetPrivate(proxy, "_trxModeCode", "3")
        ' The snapshot flag marks the pinned values as known, and the expected replies are
        ' answered from them.
        SetPrivate(proxy, "_hasTrxFrequencySnapshot", True)

        Dim replied As Action(Of String) = Sub(reply As String)
                                               SyncLock gate
                                                   forwarded.Add("<" & reply)
                                               End SyncLock
                                           End Sub
        ' ProcessTrxCatText is non-public and reached by reflection. It is invoked once per chunk
        ' in order, so a command split across chunks, such as "I" then "F;F" then "A;", has to be
        ' reassembled inside the proxy.
        Dim feed As MethodInfo = GetType(ClassRemoteRigctldProxyService).GetMethod("ProcessTrxCatText", BindingFlags.Instance Or BindingFlags.NonPublic)
        For Each chunk As String In chunks
            ' Every chunk gets the same reply callback, so replies from all chunks go into the
            ' shared list.
            feed.Invoke(proxy, New Object() {chunk, replied})
        Next
        ' The join runs under the lock, so the transcript is read only after the last append has
        ' finished.
        SyncLock gate
            Return String.Join("|", forwarded)
        End SyncLock
    End Function

    ''' <summary>
    ''' Writes a field found anywhere in the object's class chain; a missing name throws a
    ''' MissingFieldException naming the type and field, so a renamed member fails the run loudly.
    ''' </summary>
    Private Sub SetPrivate(target As Object, name As String, value As Object)
        Dim field As FieldInfo = FindField(target.GetType(), name)
        If field Is Nothing Then Throw New MissingFieldException(target.GetType().Name, name)
        field.SetValue(target, value)
    End Sub

    ''' <summary>
    ''' Reads a field found in the class chain and casts it with DirectCast; a field of another type
    ''' throws an InvalidCastException, and value types are unboxed.
    ''' </summary>
    Private Function GetPrivate(Of T)(target As Object, name As String) As T
        Dim field As FieldInfo = FindField(target.GetType(), name)
        If field Is Nothing Then Throw New MissingFieldException(target.GetType().Name, name)
        Return DirectCast(field.GetValue(target), T)
    End Function

    ''' <summary>
    ''' Walks from the runtime type up through BaseType because GetField with NonPublic does not
    ''' return private fields declared on a base class. It returns Nothing only after the whole
    ''' chain, up to Object, has been searched.
    ''' </summary>
    Private Function FindField(t As Type, name As String) As FieldInfo
        While t IsNot Nothing
            Dim field As FieldInfo = t.GetField(name, BindingFlags.Instance Or
                                                      BindingFlags.Public Or
                                                      BindingFlags.NonPublic)
            If field IsNot Nothing Then Return field
            t = t.BaseType
        End While
        Return Nothing
    End Function

    ' ============================================================
    '  Winkey endpoint: synthetic host traffic, echo and overs.
    ' ============================================================

    Friend Sub TestWinkeyEndpoint(check As Action(Of String, Boolean))
        ' The probe starts a detached endpoint in its constructor; the Finally below closes it
        ' whatever check fails.
        Dim probe As New EndpointProbe()
        Try
            ' Host open, then mode and speed.
            probe.Send(0, 2)
            ' Host open must produce exactly one upstream byte and that byte must be 23; any
            ' additional byte at this point fails the check.
            Dim opened As Boolean = probe.UpstreamCount() = 1 AndAlso
                                    probe.Upstream(0) = 23 ' WinKey 2 host-open response
            ' Only the speed is asserted in the check below; the mode byte just has to be accepted
            ' without breaking the following commands.
            probe.Send(14, 4)
            probe.Send(2, 90)
            check.Invoke($"LOGGER WinKey: host open answers WinKey 2 (0x17), mode and speed taken ({probe.Endpoint.Wpm} WPM)",
                         opened AndAlso probe.Endpoint.Wpm = 90)

            ' One over keyed in real time, echoed to the host, then idle.
            Dim startAt As Integer = probe.UpstreamCount()
            probe.SendText("CQ RENREDEX TEST")
            ' NextOver polls for up to 8 seconds; keying at 90 WPM in real time takes a noticeable
            ' part of that.
            Dim over = probe.NextOver(8000)
            ' A snapshot of every keying change so far; the check requires exactly one key-down
            ' followed by one key-up for the whole over.
            Dim keying As Boolean() = probe.Keying.ToArray()
            ' More than 50 key periods shows the text was keyed element by element. The echo is
            ' compared on printable bytes only, so the status byte 0xC0 (192) is filtered out of
            ' the text and checked separately with UpstreamHas.
            check.Invoke($"LOGGER WinKey: 'CQ RENREDEX TEST' keyed in real time is one over ('{over?.Text}' at {over?.Wpm} WPM, not cut), on and off the air ({String.Join("/", keying)}), {probe.Segments} key periods, echo '{probe.UpstreamText(startAt)}', idle status 0xC0",
                         over IsNot Nothing AndAlso over.Value.Text = "CQ RENREDEX TEST" AndAlso over.Value.Wpm = 90 AndAlso Not over.Value.Cut AndAlso
                         keying.SequenceEqual({True, False}) AndAlso
                         probe.Segments > 50 AndAlso
                         probe.UpstreamText(startAt) = "CQ RENREDEX TEST" AndAlso
                         probe.UpstreamHas(&HC0, startAt))

            ' A backspace before the last char is keyed replaces it; a
            ' pointer overwrite replaces the char at the pointer.
            probe.SendText("TU DL1ABX")
            ' The backspace arrives while the text is still being keyed in real time, before the
            ' last letter goes out, so it removes that letter and the following C takes its place.
            probe.Send(8) ' backspace
            probe.SendText("C")
            Dim decoded = probe.NextOver(8000)
            ' A second endpoint keeps the pointer test apart from the first probe's buffer, echo
            ' and over queue.
            Dim overwriter As New EndpointProbe()
            Dim overwritten As (Text As String, Wpm As Integer, Cut As Boolean)?
            Try
                ' Host open and the speed command go in one feed, showing the endpoint parses
                ' several commands from one chunk.
                overwriter.Send(0, 2, 2, 90)
                overwriter.SendText("TU DL1ABC 5NN")
                ' The expected result keeps the whole text and replaces a single letter of the
                ' call with X, so the pointer command overwrites in place rather than inserting.
                overwriter.Send(22, 1, 8)
                overwriter.SendText("X")
                overwritten = overwriter.NextOver(8000)
            Finally
                ' Wait returns False on timeout and that result is ignored, so a slow close only
                ' delays the test by up to 6 seconds.
                overwriter.Endpoint.CloseAsync().Wait(6000)
            End Try
            ' A missing over gives Nothing for Text, and VB's string equality compares Nothing
            ' like an empty string, so a missing over fails the check instead of throwing.
            check.Invoke($"LOGGER WinKey: a backspace before the X is keyed sends '{decoded?.Text}', a pointer overwrite of the B sends '{overwritten?.Text}'",
                         decoded?.Text = "TU DL1ABC" AndAlso overwritten?.Text = "TU DL1AXC 5NN")

            ' The exchange sent after the call went idle joins it in one over.
            startAt = probe.UpstreamCount()
            probe.SendText("DL1ABC")
            ' Waits up to 5 seconds for the idle byte after the call, so the exchange below is
            ' sent only after the endpoint has reported idle to the host.
            Dim waitClock As Stopwatch = Stopwatch.StartNew()
            While Not probe.UpstreamHas(&HC0, startAt) AndAlso waitClock.ElapsedMilliseconds < 5000
                Thread.Sleep(2)
            End While
            ' Although sent after idle, this text is expected to join the call in the same over;
            ' the over evidently stays open across that gap.
            probe.SendText(" 5NN 14")
            Dim waitedOver = probe.NextOver(8000)
            ' The short 400 ms wait shows that no second over follows the joined one.
            Dim secondOver = probe.NextOver(400)
            check.Invoke($"LOGGER WinKey: CALL then the exchange sent after the first went idle is one over ('{waitedOver?.Text}'), no second over",
                         waitedOver?.Text = "DL1ABC 5NN 14" AndAlso secondOver Is Nothing)

            ' A clear while keying cuts the over short and flushes the sound.
            probe.SendText("TU DL1ABC 5NN 14")
            ' 600 ms lets keying start before the clear, so the over is cut partway instead of
            ' being dropped before it began.
            Thread.Sleep(600)
            probe.Send(10) ' clear
            Dim cut = probe.NextOver(2000)
            Dim cutAfter = probe.NextOver(500)
            ' The cut text must be a prefix of the sent text that starts with "TU" and is shorter
            ' than its 16 characters; exactly one sound flush is allowed, and nothing may follow
            ' within 500 ms.
            check.Invoke($"LOGGER WinKey: a clear while keying ends the over cut short ('{cut?.Text}'), the sound is flushed ({probe.Flushes}), nothing follows",
                         cut IsNot Nothing AndAlso cut.Value.Cut AndAlso
                         cut.Value.Text.StartsWith("TU") AndAlso "TU DL1ABC 5NN 14".StartsWith(cut.Value.Text) AndAlso
                         cut.Value.Text.Length < 16 AndAlso
                         probe.Flushes = 1 AndAlso
                         cutAfter Is Nothing)

            ' Echo switched off: the over is keyed, nothing is echoed back.
            probe.Send(14, 0)
            ' Status bytes may still arrive with the echo off, but UpstreamText keeps only
            ' printable bytes, so an empty string means no echoed letters.
            startAt = probe.UpstreamCount()
            probe.SendText("TEST")
            Dim unechoed = probe.NextOver(8000)
            check.Invoke($"LOGGER WinKey: with the echo off the over is still '{unechoed?.Text}' and no echo goes to the logger ('{probe.UpstreamText(startAt)}')",
                         unechoed?.Text = "TEST" AndAlso probe.UpstreamText(startAt) = "")
        Finally
            probe.Endpoint.CloseAsync().Wait(6000)
        End Try
    End Sub

    ' ============================================================
    '  Rig adapter: the TRX role of the CAT server with DX Arena behind it.
    ' ============================================================

    Friend Sub TestRigAdapter(check As Action(Of String, Boolean))
        ' Single throws unless exactly one built-in contest has this id, so a duplicate or missing
        ' definition stops the test here.
        Dim cqww As ClassContestDefinition = ClassContestDefinition.BuiltIns().Single(Function(c As ClassContestDefinition) c.Id = "cqww")
        ' SilentRouter gives the engine an audio router that plays nothing.
        Dim engine As New ClassContestArenaEngine(New SilentRouter())
        ' BandsEnabled lets a CAT frequency on another band of the run switch bands; 20 m is the
        ' starting band, and headless audio with noise off keeps the session silent.
        Dim cfg As New ContestArenaSessionConfig() With {
                .Contest = cqww,
                .Style = QsoStyleDefinition.FromContest(cqww),
                .MyCall = "RENREDEX",
                .MyLocator = "JN48",
                .MyLocatorTyped = True,
                .Wpm = 28, .ToneHz = 600,
                .Mode = ContestArenaMode.PileUp,
                .DurationMinutes = 0,
                .HeadlessAudio = True, .NoiseEnabled = False,
                .BandEnabled = True, .BandsEnabled = True, .BandMeters = 20,
                .Crowd = 2, .Activity = 2, .SunSetting = ClassArenaSolarService.SunSetting.Mid}
        Dim lines As New List(Of String)()
        Try
            Dim cat As ClassTs2000CatResponder
            engine.StartSession(cfg)
            ' The dispatcher runs work inline, so every CAT command has already changed the engine
            ' when say returns and the checks can read the engine at once.
            Dim adapter As New ClassArenaRigAdapter(engine, Sub(work As Action) work.Invoke())
            ' Adapter notes are collected so that checks can count how often a refusal, clamp or
            ' mode note was given.
            AddHandler adapter.Note, Sub(t As String) lines.Add(t)
            cat = New ClassTs2000CatResponder(adapter)
            ' Feeds one command string to the responder and concatenates all replies; a set
            ' command that gives no reply yields an empty string.
            Dim say = Function(command As String)
                          Dim replies As New List(Of String)()
                          cat.Feed(command, Sub(r As String) replies.Add(r))
                          Return String.Join("", replies)
                      End Function
            ' Called after StartSession so the adapter takes up the running session before the
            ' logger's first commands.
            adapter.OnRunStateChanged()

            ' The logger's usual start-up polls; the replies are not checked here, only that the
            ' following sets work after them.
            say("AI0;ID;IF;FA;MD;")
            say("FA00014031000;")
            ' The engine's VFO right after an FA set; 14031000 shows the set reached the engine.
            Dim before = engine.VfoHz
            ' Setting VfoHz directly acts like a waterfall click, so the next FA read must report
            ' the engine's frequency, not the last value the logger sent.
            engine.VfoHz = 14027500
            Dim readBack = say("FA;")
            check.Invoke($"LOGGER CAT: FA tunes DX Arena ({ClassArenaVfo.Format(before)}), a waterfall click reads back ({readBack})",
                         before = 14031000 AndAlso readBack = "FA00014027500;")

            ' A frequency on another band of the run is a band change.
            say("FA00007025000;")
            check.Invoke($"LOGGER CAT: FA on 40 m is the band change with BANDS ({engine.CurrentBandPlan.Label} {ClassArenaVfo.Format(engine.VfoHz)}), read back {say("FA;")}",
                         engine.CurrentBandPlan.Meters = 40 AndAlso engine.VfoHz = 7025000 AndAlso
                         say("FA;") = "FA00007025000;" AndAlso Not engine.RigOutsideSegment)
            ' The CAT frequency and the engine frequency part ways here: the engine stays at
            ' 7040000 on the segment edge with its voices muted, while FA still reads back the
            ' logger's 7100000.
            say("FA00007100000;")   ' 40 m, outside the CW segment
            Dim readBackEdge = say("FA;")
            check.Invoke($"LOGGER CAT: 7.100 is 40 m outside the CW segment — voices muted, the engine at the edge ({ClassArenaVfo.Format(engine.VfoHz)}), the logger keeps its dial ({readBackEdge})",
                         engine.RigOutsideSegment AndAlso engine.VfoHz = 7040000 AndAlso readBackEdge = "FA00007100000;")
            ' A band that is not part of the run is refused and said once.
            say("FA00010120000;")
            check.Invoke($"LOGGER CAT: 10.120 (30 m, no CQ WW band) is refused and said once ('{lines.LastOrDefault()}'), the band stays 40 m, the dial {say("FA;")}",
                         engine.CurrentBandPlan.Meters = 40 AndAlso engine.RigOutsideSegment AndAlso
                         say("FA;") = "FA00010120000;" AndAlso
                         lines.Where(Function(n As String) n.Contains("NOT A BAND OF THIS RUN")).Count() = 1)
            ' A frequency inside the 40 m segment clears the outside flag and moves the engine
            ' back to the exact dial frequency.
            say("FA00007012000;")   ' back inside the segment
            check.Invoke($"LOGGER CAT: back inside 40 m the voices sound again ({ClassArenaVfo.Format(engine.VfoHz)})",
                         Not engine.RigOutsideSegment AndAlso engine.VfoHz = 7012000)

            ' RIT is clamped, a mode set is answered but DX Arena stays CW.
            say("RT1;RU00800;")
            check.Invoke($"LOGGER CAT: RIT +800 Hz reaches DX Arena clamped to {engine.RitHz:+0;-0} Hz, said once",
                         engine.RitHz = 500 AndAlso
                         lines.Where(Function(n As String) n.Contains("CLAMPED")).Count() = 1)
            ' RC must take the RIT back to zero before the mode test, so the RitHz check below
            ' sees the cleared value.
            say("RC;")
            ' A mode set is stored for the reply, so MD reads back 2, while the engine itself
            ' stays in CW and a note says so.
            say("MD2;")
            check.Invoke($"LOGGER CAT: RC clears the RIT ({engine.RitHz}), a mode set is answered ({say("MD;")}) and DX Arena stays CW",
                         engine.RitHz = 0 AndAlso say("MD;") = "MD2;" AndAlso
                         lines.Any(Function(n As String) n.Contains("STAYS CW")))
        Finally
            ' StopSession runs in Finally so a failing check does not leave a session running when
            ' the DX side test starts.
            engine.StopSession()
        End Try

        ' DX side: the logger's TX VFO (B) is DX Arena's TX, its RX VFO (A) the receiver.
        Dim dxSide As ClassContestDefinition = ClassContestDefinition.DxpeditionDxSide()
        Dim engineDx As New ClassContestArenaEngine(New SilentRouter())
        Dim cfgDx As New ContestArenaSessionConfig() With {
                .Contest = dxSide,
                .Style = QsoStyleDefinition.FromContest(dxSide),
                .MyCall = "RENREDEX", .Wpm = 28, .ToneHz = 600,
                .Mode = ContestArenaMode.PileUp, .DurationMinutes = 0,
                .HeadlessAudio = True, .NoiseEnabled = False,
                .BandEnabled = True, .BandMeters = 20,
                .Crowd = 2, .Activity = 2}
        Try
            Dim cat As ClassTs2000CatResponder
            engineDx.StartSession(cfgDx)
            Dim adapter As New ClassArenaRigAdapter(engineDx, Sub(work As Action) work.Invoke())
            cat = New ClassTs2000CatResponder(adapter)
            Dim say = Function(command As String)
                          Dim replies As New List(Of String)()
                          cat.Feed(command, Sub(r As String) replies.Add(r))
                          Return String.Join("", replies)
                      End Function
            adapter.OnRunStateChanged()
            ' Receive on VFO A and transmit on VFO B: the FB set below goes to the engine's TX and
            ' the FA set to its receiver.
            say("FR0;FT1;")
            say("FB00014029000;")
            say("FA00014040000;")
            Dim vfo As ClassArenaVfo = engineDx.Vfo
            ' Split must be on with TX at 14029000 and RX at 14040000, and the read back returns
            ' each VFO unchanged, showing the mapping is not swapped.
            check.Invoke($"LOGGER CAT, DX Side: the logger's TX VFO (B) is DX Arena's TX ({ClassArenaVfo.Format(vfo.TxHz)}), its RX VFO (A) the receiver up ({ClassArenaVfo.Format(vfo.RxHz)}); read back {say("FA;FB;")}",
                         vfo.Split AndAlso vfo.TxHz = 14029000 AndAlso vfo.RxHz = 14040000 AndAlso
                         say("FA;FB;") = "FA00014040000;FB00014029000;")
        Finally
            ' Stops the DX side session whether or not its check passed.
            engineDx.StopSession()
        End Try
    End Sub

    ' ============================================================
    '  Cluster server: skimmer spots on a local socket.
    ' ============================================================

    Friend Sub TestClusterServer(check As Action(Of String, Boolean))
        ' A fixed UTC time makes the time field of every formatted line deterministic.
        Dim utc As New DateTime(2026, 10, 29, 14, 23, 0, DateTimeKind.Utc)
        ' Frequency is given in Hz and shown in kHz with one decimal, so 14025000 becomes
        ' "14025.0"; a non-empty comment is written after "CQ", as the second expected line shows.
        Dim rbn As String = ClassArenaClusterServer.FormatSkimmerLine("RENREDEX-#", 14025000, "DL1ABC", 24, 28, "", utc)
        Dim detail As String = ClassArenaClusterServer.FormatSkimmerLine("RENREDEX-#", 14062000, "OE5XYZ", 18, 22, "OE/OO-123", utc)
        check.Invoke($"cluster line: the RBN format FormDXCluster writes ('{rbn}'), a SOTA/POTA reference after CQ ('{detail}')",
                     rbn = "DX de RENREDEX-#:   14025.0  DL1ABC       CW   24 dB  28 WPM  CQ      1423Z" AndAlso
                     detail = "DX de RENREDEX-#:   14062.0  OE5XYZ       CW   18 dB  22 WPM  CQ OE/OO-123 1423Z")

        ' The spotter name set here is the one each pushed line must start with after "DX de".
        Dim server As New ClassArenaClusterServer() With {.Spotter = "RENREDEX-#"}
        Dim actualError As String = ""
        ' Port 0 lets the system choose a free port; server.Port reports the actual one, which
        ' every client below connects to.
        Dim started As Boolean = server.Start(0, actualError)
        ' Every report has the same SNR and speed, so only callsign and frequency tell spots
        ' apart.
        Dim station = Function(callText As String, hz As Long) New ClassArenaClusterServer.SkimmerReport() With {.Callsign = callText, .Hz = hz, .SnrDb = 20, .Wpm = 26, .Comment = ""}
        ' The clients are declared outside the Try so the Finally can close whichever of them were
        ' created.
        Dim anonymous As TcpClient = Nothing
        Dim named As TcpClient = Nothing
        Dim spare As TcpClient = Nothing
        Try
            ' Spots published before any client connects are sent to each new client on connect,
            ' which is what the greeting read below expects.
            server.Publish({station("DL1ABC", 14025000), station("W1AW", 14031500)},
                           utc)

            ' A new client gets the current spots at once; its login and
            ' commands are ignored.
            anonymous = New TcpClient()
            anonymous.Connect(IPAddress.Loopback, server.Port)
            Dim reader As New StreamReader(anonymous.GetStream(), Encoding.ASCII)
            ' With a 3 second read timeout a missing line ends ReadLine with an IOException
            ' instead of hanging the run.
            anonymous.GetStream().ReadTimeout = 3000
            Dim greeting As String() = {reader.ReadLine(), reader.ReadLine()}
            ' Login text and two commands are written to the server; the next lines read are still
            ' only spots, so the server acts on none of them.
            Dim charge As Byte() = Encoding.ASCII.GetBytes("RENREDEX" & vbCrLf & "sh/dx" & vbCrLf & "set/skimmer" & vbCrLf)
            anonymous.GetStream().Write(charge, 0, charge.Length)
            check.Invoke($"cluster: on 127.0.0.1:{server.Port} a client gets the current spots at once ({greeting(0)?.Substring(0, 28)} …, {greeting(1)?.Substring(0, 28)} …)",
                         started AndAlso greeting(0) IsNot Nothing AndAlso
                         greeting(0).Contains("DL1ABC") AndAlso greeting(1).Contains("W1AW") AndAlso
                         greeting(0).StartsWith("DX de RENREDEX-#:"))

            ' A new station is one line to both clients.
            named = New TcpClient()
            named.Connect(IPAddress.Loopback, server.Port)
            Dim namedReader As New StreamReader(named.GetStream(), Encoding.ASCII)
            named.GetStream().ReadTimeout = 3000
            ' The second client's two greeting lines are read and discarded so its next line is
            ' the one the coming publish sends.
            namedReader.ReadLine()
            namedReader.ReadLine()
            ' Waits until the server has registered both clients, so the next publish goes to
            ' both.
            WaitFor(Function() server.ClientCount = 2, 2000)
            ' The third station is the only new one, so each client must receive exactly one line
            ' containing it.
            server.Publish({station("DL1ABC", 14025000), station("W1AW", 14031500), station("JA1ABC", 14018000)},
                           utc.AddSeconds(1))
            Dim firstAnonymous As String = reader.ReadLine()
            Dim firstNamed As String = namedReader.ReadLine()

            ' The same five minutes later is nothing, a moved station a new
            ' line, and after ten minutes the stations still there are
            ' spotted again.
            server.Publish({station("DL1ABC", 14025000), station("W1AW", 14031500), station("JA1ABC", 14018000)},
                           utc.AddMinutes(5))
            ' Only the moved station, 14031500 to 14033000 Hz, produces a line, which must contain
            ' "14033.0".
            server.Publish({station("DL1ABC", 14025000), station("W1AW", 14033000), station("JA1ABC", 14018000)},
                           utc.AddMinutes(6))
            Dim movedOnly As String = reader.ReadLine()
            ' Ten minutes and five seconds after their first spots the two unmoved stations are
            ' spotted again; the moved one was last spotted only four minutes earlier, so exactly
            ' two refresh lines are expected.
            server.Publish({station("DL1ABC", 14025000), station("W1AW", 14033000), station("JA1ABC", 14018000)},
                           utc.AddMinutes(10).AddSeconds(5))
            Dim refresh As String() = {reader.ReadLine(), reader.ReadLine()}
            check.Invoke($"cluster: the client's login and commands are ignored; a new station is one line to both clients ({firstAnonymous?.Contains("JA1ABC")}/{firstNamed?.Contains("JA1ABC")}), the same five minutes later nothing, a moved one a new line ({movedOnly?.Substring(26, 20).Trim()}), after ten minutes the stations still there are spotted again",
                         firstAnonymous IsNot Nothing AndAlso firstAnonymous.Contains("JA1ABC") AndAlso
                         firstNamed IsNot Nothing AndAlso firstNamed.Contains("JA1ABC") AndAlso
                         movedOnly IsNot Nothing AndAlso movedOnly.Contains("W1AW") AndAlso movedOnly.Contains("14033.0") AndAlso
                         refresh.Count(Function(r As String) r IsNot Nothing AndAlso (r.Contains("DL1ABC") OrElse r.Contains("JA1ABC"))) = 2)
            ' A small per-client queue limit lets a client that stops reading overflow quickly.
            server.MaxQueuedLines = 50
            ' This client never reads and has a small receive buffer, so the server's sends back
            ' up for it first.
            spare = New TcpClient() With {.ReceiveBufferSize = 1024}
            spare.Connect(IPAddress.Loopback, server.Port)
            WaitFor(Function() server.ClientCount = 3, 2000)

            ' A client that stops reading is dropped without slowing down
            ' the publishing for the others.
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Dim worst As Long = 0
            ' Each batch holds 50 new calls on new frequencies, 14000000 + serial × 100 + index
            ' Hz, for example 14000100 Hz for serial 1 and index 0, so every report is new and
            ' every publish sends 50 lines to each client.
            For serial As Integer = 1 To 400
                Dim batch As New List(Of ClassArenaClusterServer.SkimmerReport)()
                For index As Integer = 0 To 49
                    batch.Add(station($"K{serial}X{index}", 14000000L + serial * 100 + index))
                Next
                Dim before As Long = clock.ElapsedMilliseconds
                server.Publish(batch, utc.AddHours(1).AddSeconds(serial))
                ' worst keeps the slowest single Publish, which must stay under 500 ms even while
                ' one client has stopped reading.
                worst = Math.Max(worst, clock.ElapsedMilliseconds - before)
                ' The loop stops as soon as the server drops a client; up to 400 rounds are
                ' allowed for the queue to overflow.
                If server.ClientCount < 3 Then Exit For
                ' The two reading clients are drained every round so that only the non-reading
                ' client can exceed the queue limit.
                While anonymous.Available > 0
                    reader.ReadLine()
                End While
                While named.Available > 0
                    namedReader.ReadLine()
                End While
            Next
            ' Gives the server up to 3 seconds to finish the drop before counting clients.
            WaitFor(Function() server.ClientCount <= 2, 3000)
            check.Invoke($"cluster: a client that stops reading is dropped ({server.ClientCount} clients left), the slowest publish took {worst} ms",
                         server.ClientCount = 2 AndAlso worst < 500)
        Finally
            ' Each client is closed separately with errors swallowed, so one failing close does
            ' not keep the others or the server open.
            For Each client As TcpClient In {anonymous, named, spare}
                Try
                    client?.Close()
                Catch
                End Try
            Next
            server.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Polls every 10 ms and returns silently on timeout; callers must check the condition again
    ''' themselves, which every check after a WaitFor does.
    ''' </summary>
    Private Sub WaitFor(condition As Func(Of Boolean), timeoutMs As Integer)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        While Not condition() AndAlso clock.ElapsedMilliseconds < timeoutMs
            Thread.Sleep(10)
        End While
    End Sub

    ' ============================================================
    '  Logger Link end to end: WinKey endpoint, contest engine and the
    '  logger's contact broadcasts.
    ' ============================================================

    Friend Sub TestLoggerLinkEndToEnd(check As Action(Of String, Boolean))
        Dim pileupRig As New SilentRouter()
        ' The fixture engine has two waiting callers and a running flag, but no session loop.
        Dim pileup As ClassContestArenaEngine = PileFixture(pileupRig)
        ' AUTO LOG starts on so the check below can see the logger's contact switch it off.
        pileup.AutoLogEnabled = True
        ' The inline dispatcher makes the link's engine updates happen before each call returns.
        Dim link As New ClassArenaLoggerLink(pileup, Sub(work As Action) work.Invoke())
        Dim notes As New List(Of String)()
        Dim outcomes As New List(Of ClassArenaContactReconciler.ContactOutcome)()
        AddHandler link.Note, Sub(t As String) notes.Add(t)
        ' The link only requests the AUTO LOG change; this handler is what writes it into the
        ' engine.
        AddHandler link.AutoLogRequested, Sub(enabled As Boolean) pileup.AutoLogEnabled = enabled
        AddHandler link.ContactApplied, Sub(c As N1mmContact, r As ClassArenaContactReconciler.ContactResult) outcomes.Add(r.Outcome)
        Try
            ' Setting the private active flag makes the link act as started without opening any
            ' serial ports.
            SetPrivate(link, "_active", True)
            link.OnRunStarted("RENREDEX", "cqww")
            ' The upstream sink discards every byte, since this test looks only at the engine
            ' side.
            link.Winkey.StartDetached(Sub(b As Byte)
                                      End Sub)
            Dim upstream = Sub(bytes As Byte()) link.Winkey.Feed(bytes, bytes.Length)
            ' Host open and speed, then the logger's over.
            upstream(New Byte() {0, 2, 2, 80})
            upstream(Encoding.ASCII.GetBytes("W1AW 5NN 14"))
            Dim pool As ClassContestCallerPool = GetPrivate(Of ClassContestCallerPool)(pileup, "_pool")
            ' Waits for a caller to be addressed and the endpoint to finish keying, then another
            ' 100 ms so the engine's handling after the over has run.
            WaitFor(Function() pool.ActiveCaller IsNot Nothing AndAlso Not link.Winkey.OnAir, 8000)
            Thread.Sleep(100)
            Dim sentWpm As Integer = GetPrivate(Of ContestArenaSessionConfig)(pileup, "_cfg").Wpm
            ' More than 20 key periods at the router show the over was sounded as own
            ' transmission, and the user keying flag false shows the transmitter was let go
            ' afterwards.
            check.Invoke($"LOGGER LINK: the logger's 'W1AW 5NN 14' through the WinKey endpoint addresses W1AW ({pool.ActiveCaller?.Persona.Callsign}) at its 80 WPM ({sentWpm}); {pileupRig.ExternalSegments} key periods sounded, the transmitter released",
                         pool.ActiveCaller IsNot Nothing AndAlso pool.ActiveCaller.Persona.Callsign = "W1AW" AndAlso
                         sentWpm = 80 AndAlso pileupRig.ExternalSegments > 20 AndAlso
                         Not GetPrivate(Of Boolean)(pileup, "_userKeyingActive"))
            ' The logger's contact logs the QSO and turns AUTO LOG off; the
            ' TU after it logs nothing more.
            Dim loggerContact As New N1mmContact() With {
                .Kind = "contactinfo", .CallSign = "W1AW", .Snt = "599", .Rcv = "599", .Zone = "5",
                .Timestamp = "2026-10-29 14:30:00"}
            link.ApplyContact(loggerContact)
            ' The count is taken before the TU, so the check can tell the contact logged the QSO
            ' and the TU added nothing.
            Dim loggedBefore As Integer = pileup.QsoCount
            upstream(Encoding.ASCII.GetBytes("TU RENREDEX"))
            ' At least two overs, the exchange and the TU, have to be keyed before the count is
            ' read.
            WaitFor(Function() link.Winkey.OversKeyed >= 2 AndAlso Not link.Winkey.OnAir, 8000)
            Thread.Sleep(100)
            check.Invoke($"LOGGER LINK: the logger's contact logs W1AW ({pileup.LoggedQsos.FirstOrDefault()?.Callsign} {pileup.LoggedQsos.FirstOrDefault()?.OpName}) and turns AUTO LOG off ({pileup.AutoLogEnabled}); the TU after it logs nothing more ({pileup.QsoCount} QSO)",
                         loggedBefore = 1 AndAlso pileup.QsoCount = 1 AndAlso
                         Not pileup.AutoLogEnabled AndAlso
                         pileup.LoggedQsos(0).Callsign = "W1AW" AndAlso
                         pileup.LoggedQsos(0).OpName = "5" AndAlso
                         notes.Any(Function(n As String) n.Contains("AUTO LOG OFF")))
            ' The logger's edit and delete follow.
            link.ApplyContact(
                New N1mmContact() With {.Kind = "contactinfo", .CallSign = "W1AW", .Snt = "599", .Rcv = "579", .Zone = "5",
                                        .Timestamp = "2026-10-29 14:30:00"})
            link.ApplyContact(
                New N1mmContact() With {.Kind = "contactdelete", .CallSign = "W1AW", .Timestamp = "2026-10-29 14:30:00"})
            ' The outcomes must be exactly Logged, Edited, Removed in that order, leaving no QSO
            ' in the engine.
            check.Invoke($"LOGGER LINK: the logger's edit and delete follow ({String.Join(", ", outcomes)}), {pileup.QsoCount} QSOs left",
                         outcomes.SequenceEqual({ClassArenaContactReconciler.ContactOutcome.Logged,
                                                 ClassArenaContactReconciler.ContactOutcome.Edited,
                                                 ClassArenaContactReconciler.ContactOutcome.Removed}) AndAlso
                         pileup.QsoCount = 0)
        Finally
            ' The endpoint is closed before the fixture ends, both in Finally so a failed check
            ' leaves nothing running.
            link.Winkey.CloseAsync().Wait(6000)
            EndPileFixture(pileup)
        End Try

        ' Ports that are no virtual pair are refused before anything opens.
        Dim lostEngine As New ClassContestArenaEngine(New SilentRouter())
        Dim lostLink As New ClassArenaLoggerLink(lostEngine, Sub(work As Action) work.Invoke())
        Try
            ' Start returns a list of problems instead of throwing; a non-empty list means nothing
            ' was opened.
            Dim names As List(Of String) = lostLink.Start("COM250", "COM251", 0)
            Dim emptyNames As List(Of String) = lostLink.Start("", "", 0)
            ' Three message forms count as refusals because the result depends on this PC's port
            ' map: with no pairs at all the message is about missing pairs, otherwise the named
            ' port is not a pair end, and empty names give a message starting with "No ".
            Dim refusedPort = Function(p As String) p.Contains("not a virtual COM port pair") OrElse p.Contains("No virtual COM port pairs") OrElse p.StartsWith("No ")
            ' A message containing "in use" would mean an open was attempted, so its absence
            ' together with IsActive false shows the refusal came before any port was touched.
            check.Invoke($"LOGGER LINK: ports that are no com0com pair are refused before anything opens ('{names.FirstOrDefault()}'), no ports at all too ('{emptyNames.FirstOrDefault()}'); nothing stays open",
                         names.Count >= 1 AndAlso names.All(refusedPort) AndAlso
                         Not names.Any(Function(p As String) p.Contains("in use")) AndAlso
                         emptyNames.Count >= 1 AndAlso emptyNames.All(refusedPort) AndAlso
                         Not lostLink.IsActive)
        Finally
            ' Dispose runs in Finally so the link is released even when the check throws.
            lostLink.Dispose()
        End Try
    End Sub

    ' ============================================================
    '  Port pairs and paddle guards.
    ' ============================================================

    Friend Sub TestPortPairGuard(check As Action(Of String, Boolean))
        ' com0com ends pair up by their device number; other serial ports
        ' (USB, Bluetooth) are no pair ends.
        Dim ports As (String, String)() = {
            ("\Device\com0com10", "COM21"), ("\Device\com0com20", "COM22"),
            ("\Device\com0com11", "COM23"), ("\Device\com0com21", "COM24"),
            ("\Device\com0com12", "COM25"),
            ("\Device\Silabser0", "COM12"), ("\Device\BthModem0", "COM13")}
        ' The pair reader takes device-name to port-name pairs, so the tuples are turned into
        ' KeyValuePairs.
        Dim portMap As IEnumerable(Of KeyValuePair(Of String, String)) =
            ports.Select(Function(e As (String, String)) New KeyValuePair(Of String, String)(e.Item1, e.Item2))
        Dim pairs As New ClassCom0comPairs(portMap)
        ' Ends lists only ports with a partner, in pair order. PartnerOf accepts any letter case
        ' and answers in upper case, for example "com24" gives "COM23", and gives an empty string
        ' for a port without a partner; PairOf gives 1 for the second pair and -1 for a port in
        ' none.
        check.Invoke($"LOGGER ports: the com0com ends with a partner are {String.Join(" ", pairs.Ends)}; COM21 pairs with {pairs.PartnerOf("COM21")}, COM24 with {pairs.PartnerOf("com24")}; COM25 (no partner), COM12 (USB) and COM13 (Bluetooth) are none",
                     pairs.Ends.SequenceEqual(New String() {"COM21", "COM22", "COM23", "COM24"}) AndAlso
                     pairs.PartnerOf("COM21") = "COM22" AndAlso pairs.PartnerOf("com24") = "COM23" AndAlso
                     pairs.PartnerOf("COM25") = "" AndAlso pairs.PartnerOf("COM12") = "" AndAlso pairs.PartnerOf("COM13") = "" AndAlso
                     pairs.PairOf("COM23") = 1 AndAlso pairs.PairOf("COM12") = -1)
        ' An empty problem list means the two ports pass; every refused case below yields exactly
        ' one message, checked by its start.
        Dim verdict As List(Of String) = ClassArenaLoggerLink.PortPairProblems("COM21", "COM23", pairs)
        Dim usbProblem As List(Of String) = ClassArenaLoggerLink.PortPairProblems("COM12", "COM23", pairs)
        Dim strayEnd As List(Of String) = ClassArenaLoggerLink.PortPairProblems("COM21", "COM25", pairs)
        ' Both ends of one pair are refused, because the two roles must sit on different pairs.
        Dim sharedPair As List(Of String) = ClassArenaLoggerLink.PortPairProblems("COM21", "COM22", pairs)
        Dim noCat As List(Of String) = ClassArenaLoggerLink.PortPairProblems("", "COM23", pairs)
        ' A map built from Nothing has no pairs, so even ports that pass above are refused with
        ' the no-pairs message.
        Dim noPairs As List(Of String) = ClassArenaLoggerLink.PortPairProblems("COM21", "COM23",
                                 New ClassCom0comPairs(Nothing))
        check.Invoke($"LOGGER ports: COM21 + COM23 pass ({verdict.Count}); refused: the rig's USB port ('{usbProblem.FirstOrDefault()}'), a pair end without partner ('{strayEnd.FirstOrDefault()}'), CAT and WinKey on one pair ('{sharedPair.FirstOrDefault()}'), no CAT port ('{noCat.FirstOrDefault()}'), no pairs on the PC ('{noPairs.FirstOrDefault()}')",
                     verdict.Count = 0 AndAlso
                     usbProblem.Count = 1 AndAlso usbProblem(0).StartsWith("COM12 is not a virtual COM port pair") AndAlso
                     strayEnd.Count = 1 AndAlso strayEnd(0).StartsWith("COM25 is not a virtual COM port pair") AndAlso
                     sharedPair.Count = 1 AndAlso sharedPair(0).StartsWith("CAT and WinKey are on the same pair") AndAlso
                     noCat.Count = 1 AndAlso noCat(0).StartsWith("No CAT port") AndAlso
                     noPairs.Count = 1 AndAlso noPairs(0).StartsWith("No virtual COM port pairs"))
        ' The same reader on this PC's real serial port map: a pair is
        ' either whole or absent.
        Dim map As ClassCom0comPairs = ClassCom0comPairs.Load()
        check.Invoke($"LOGGER ports: this PC's serial port map reads without error ({map.Ends.Count} com0com ends: {String.Join(" ", map.Ends)})",
                     map IsNot Nothing AndAlso map.Ends.All(Function(p As String) map.PartnerOf(p).Length > 0))
    End Sub

    ' While the logger keys through a Box, paddle overs are ignored.
    Friend Sub TestBoxVariantPaddleGuard(check As Action(Of String, Boolean))
        ' The fixture engine with the guard switched on that drops paddle overs around the
        ' logger's keying.
        Dim pileup As ClassContestArenaEngine = PileFixture(New SilentRouter())
        pileup.IgnorePaddleDuringExternalKeying = True
        ' Turns text into one token per word with the element pattern for that word, the form of a
        ' decoded paddle over.
        Dim decode = Function(text As String) text.Split(" "c).Select(Function(w As String) New CwToken(w, ClassCwIntentParser.ElementsForText(w))).ToList()
        ' Paddle_OverCompleted and Paddle_KeyingActivityChanged are non-public handlers, invoked
        ' by reflection to act as the paddle decoder raising its events.
        Dim paddleOver = Sub(text As String) _
                GetType(ClassContestArenaEngine).GetMethod("Paddle_OverCompleted",
                BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(pileup,
                New Object() {decode(text), text, False})
        Dim activity = Sub(active As Boolean) _
                GetType(ClassContestArenaEngine).GetMethod("Paddle_KeyingActivityChanged",
                BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(pileup,
                New Object() {active})
        Try
            Dim pool As ClassContestCallerPool = GetPrivate(Of ClassContestCallerPool)(pileup, "_pool")
            ' External keying is switched on first, and the paddle activity after it acts as the
            ' paddle echo of that keying.
            pileup.SetExternalKeying(True)            ' the logger keys
            activity(True)
            activity(False)
            ' Read after the paddle activity has ended: the transmitter must still be held,
            ' because the external keying holds it.
            Dim externalKeyed As Boolean = GetPrivate(Of Boolean)(pileup, "_userKeyingActive")
            ' A paddle over during the logger's keying; after 200 ms no caller may have been
            ' addressed.
            paddleOver("W1AW 5NN 14")
            Thread.Sleep(200)
            Dim heldWho As ClassContestCaller = pool.ActiveCaller
            ' Ending external keying must release the transmitter; the paddle over right after it
            ' is inside the guard time and must be ignored too.
            pileup.SetExternalKeying(False)
            Dim released As Boolean = Not GetPrivate(Of Boolean)(pileup, "_userKeyingActive")
            paddleOver("W1AW 5NN 14")
            Thread.Sleep(200)
            Dim lateWho As ClassContestCaller = pool.ActiveCaller
            check.Invoke($"LOGGER with a Box: the paddle letting go mid-over keeps the transmitter ({externalKeyed}), the logger's end releases it ({released}); a paddle over during the logger's over or right after it is ignored ({If(heldWho Is Nothing, "none", heldWho.Persona.Callsign)}, {If(lateWho Is Nothing, "none", lateWho.Persona.Callsign)})",
                         externalKeyed AndAlso released AndAlso heldWho Is Nothing AndAlso lateWho Is Nothing)
            ' Five seconds after the logger's keying a paddle over counts again.
            SetPrivate(pileup, "_externalKeyingEndedUtc", DateTime.UtcNow.AddSeconds(-5))
            paddleOver("W1AW 5NN 14")
            ' Waits up to 2 seconds for the caller to be addressed, since the over is handled
            ' after the invoke returns.
            WaitFor(Function() pool.ActiveCaller IsNot Nothing, 2000)
            check.Invoke($"LOGGER with a Box: a paddle over of its own reaches the pile ({pool.ActiveCaller?.Persona.Callsign})",
                         pool.ActiveCaller IsNot Nothing AndAlso pool.ActiveCaller.Persona.Callsign = "W1AW")
            ' The paddle echo of the logger's keying does not hold the transmitter.
            pileup.SetExternalKeying(True)
            activity(True)
            pileup.SetExternalKeying(False)
            Dim keyingDuringEcho As Boolean = Not GetPrivate(Of Boolean)(pileup, "_userKeyingActive") AndAlso
                                              Not pool.UserTransmitting
            activity(False)
            Dim keyingAfter As Boolean = Not GetPrivate(Of Boolean)(pileup, "_userKeyingActive") AndAlso
                                         Not pool.UserTransmitting
            ' With the guard time passed, new paddle activity must set the keying flag and make
            ' the pool see the user transmitting.
            SetPrivate(pileup, "_externalKeyingEndedUtc", DateTime.UtcNow.AddSeconds(-5))
            activity(True)
            Dim afterPadded As Boolean = GetPrivate(Of Boolean)(pileup, "_userKeyingActive") AndAlso
                                         pool.UserTransmitting
            activity(False)
            check.Invoke($"LOGGER with a Box: the echo running on after the logger's over does not hold the transmitter ({keyingDuringEcho}, {keyingAfter}); a paddle over of its own keys it ({afterPadded})",
                         keyingDuringEcho AndAlso keyingAfter AndAlso afterPadded)
        Finally
            EndPileFixture(pileup)
        End Try
    End Sub

    ' ============================================================
    '  Winkey status bytes.
    ' ============================================================

    Friend Sub TestWinkeyStatusParity(check As Action(Of String, Boolean))
        ' Time is passed in as milliseconds by the test, so every edge is checked at exact moments
        ' without sleeping. As used here, the first flag of CurrentByte and TakeNotification means
        ' keying in progress and the second means input pending; TakeNotification returns -1 when
        ' there is nothing to send.
        Dim reporter As New ClassWinkeyStatusReporter()
        Dim stamp As Long = 1000
        ' With no input yet, a poll answers idle, 0xC0.
        Dim idleBefore As Boolean = reporter.CurrentByte(stamp, False, False) = &HC0
        ' Input plus queued work makes the poll answer busy, 0xC4, before any keying has begun.
        reporter.NoteInput(stamp)
        reporter.NoteQueuedWork()
        Dim busyPoll As Boolean = reporter.CurrentByte(stamp, False, False) = &HC4
        ' The busy edge is handed out once; the second call gets -1 even though keying is still
        ' going on.
        Dim keyedUnsolicited As Boolean = reporter.TakeNotification(stamp, True, False) = &HC4 AndAlso
                                          reporter.TakeNotification(stamp, True, False) = -1
        stamp += 1000
        Dim sendingPoll As Boolean = reporter.CurrentByte(stamp, True, False) = &HC4
        ' When keying has ended, the idle edge 0xC0 is given once, then -1, and polls answer idle
        ' again.
        Dim doneOnce As Boolean = reporter.TakeNotification(stamp, False, False) = &HC0 AndAlso
                                  reporter.TakeNotification(stamp, False, False) = -1 AndAlso
                                  reporter.CurrentByte(stamp, False, False) = &HC0
        check.Invoke("WinKey status (firmware statusPolls): poll idle 0xC0; text queued: poll 0xC4 and one unsolicited 0xC4; sending: poll 0xC4; done: one 0xC0, then poll 0xC0",
                     idleBefore AndAlso busyPoll AndAlso keyedUnsolicited AndAlso
                     sendingPoll AndAlso doneOnce)

        ' A message finished between two evaluations still gets both edges.
        reporter.Reset()
        stamp = 5000
        reporter.NoteInput(stamp)
        reporter.NoteQueuedWork()
        stamp += 1000
        ' Here no notification was taken while busy, so after the message finished the two edges
        ' come out in order on successive calls, 0xC4, then 0xC0, then -1.
        Dim atomicEdge As Boolean = reporter.TakeNotification(stamp, False, False) = &HC4 AndAlso
                                    reporter.TakeNotification(stamp, False, False) = &HC0 AndAlso
                                    reporter.TakeNotification(stamp, False, False) = -1
        ' Completion waits while input is pending.
        reporter.NoteInput(stamp)
        reporter.NoteQueuedWork()
        Dim heldBack As Boolean = reporter.TakeNotification(stamp, True, False) = &HC4
        stamp += 1000
        ' With input pending the idle edge is held back (-1); the same moment without pending
        ' input gives 0xC0.
        heldBack = heldBack AndAlso reporter.TakeNotification(stamp, False, True) = -1 AndAlso
                   reporter.TakeNotification(stamp, False, False) = &HC0
        ' An Esc's idle comes after 100 ms quiet, polled busy until then.
        reporter.NoteInput(stamp)
        reporter.NoteQueuedWork()
        ' An Esc-like case: busy at the start, then new input 9 ms later.
        Dim escSettle As Boolean = reporter.TakeNotification(stamp, True, False) = &HC4
        stamp += 9
        reporter.NoteInput(stamp)
        escSettle = escSettle AndAlso reporter.TakeNotification(stamp, False, False) = -1
        stamp += 99
        ' 99 ms after the last input there is still no idle edge and a poll still answers busy.
        escSettle = escSettle AndAlso reporter.TakeNotification(stamp, False, False) = -1 AndAlso
                    reporter.CurrentByte(stamp, False, False) = &HC4
        stamp += 1
        ' At exactly 100 ms after the last input the idle edge 0xC0 comes.
        escSettle = escSettle AndAlso reporter.TakeNotification(stamp, False, False) = &HC0
        check.Invoke("WinKey status (firmware completionEdges): a message finished between two evaluations still gets 0xC4 then 0xC0; completion waits while input is pending; an Esc's 0xC0 comes after 100 ms quiet, polled busy until then",
                     atomicEdge AndAlso heldBack AndAlso escSettle)

        ' After a clear, the next macro's preamble reports no idle and its
        ' text no second busy.
        reporter.NoteInput(stamp)
        reporter.NoteQueuedWork()
        ' A new busy edge opens the macro that follows the earlier clear.
        Dim restart As Boolean = reporter.TakeNotification(stamp, True, False) = &HC4
        ' Each entry is a gap in milliseconds before the next input and whether input is pending
        ' after it; the 2500 ms gaps stand for parameters arriving late.
        Dim preamble As (GapMs As Integer, Pending As Boolean)() = {(9, False), (9, True), (2500, False), (9, True), (9, True), (2500, False), (9, True), (9, False)}
        Dim pending As Boolean = False
        For Each gap As (GapMs As Integer, Pending As Boolean) In preamble
            ' One millisecond before each new input, and again right after it, no notification may
            ' appear, so even 2499 ms of quiet inside the preamble gives no idle edge.
            stamp += gap.GapMs - 1
            restart = restart AndAlso reporter.TakeNotification(stamp, False, pending) = -1
            stamp += 1
            reporter.NoteInput(stamp)
            restart = restart AndAlso reporter.TakeNotification(stamp, False, gap.Pending) = -1
            pending = gap.Pending
        Next
        ' Queuing the macro's text must not bring a second busy edge.
        reporter.NoteQueuedWork()
        restart = restart AndAlso reporter.TakeNotification(stamp, False, False) = -1
        stamp += 5000
        ' While keying, 5 seconds later, still nothing; once keying ends, exactly one 0xC0 closes
        ' the macro.
        restart = restart AndAlso reporter.TakeNotification(stamp, True, False) = -1 AndAlso
                  reporter.TakeNotification(stamp, False, False) = &HC0
        check.Invoke("WinKey status (firmware abortRestartStatus): after a CLEAR the next macro's preamble — parameters 2.5 s late included — reports no idle, its text no second busy, its end one 0xC0",
                     restart)

        ' The same on the real endpoint, with timing.
        Dim probe As New EndpointProbe()
        Try
            ' A letter keyed before host open; the upstream count read after it must be zero, so
            ' the endpoint sends nothing at all, not even echo or status, until the host opens it.
            probe.SendText("E")
            probe.NextOver(2000)
            Thread.Sleep(200)
            Dim silentStart As Integer = probe.UpstreamCount()
            ' Host open and 40 WPM in one feed; the count after it marks where this test's status
            ' bytes begin.
            probe.Send(0, 2, 2, 40)
            Dim openAt As Integer = probe.UpstreamCount()
            ' The send time is kept to measure how soon the first busy byte follows the text; it
            ' must be under 60 ms.
            Dim sent As Long = probe.Clock.ElapsedMilliseconds
            probe.SendText("TEST")
            Thread.Sleep(250)
            ' A status poll 250 ms into the message must be answered busy.
            probe.Send(21)               ' status request
            Dim answered As Boolean = probe.WaitIdleByte(openAt, 3000)
            ' Exactly three status bytes are expected since host open: the busy edge, the busy
            ' poll reply and the idle edge. The time from the first to the last must be 600 to 900
            ' ms.
            Dim first As List(Of (Value As Byte, At As Long)) = probe.StatusFrom(openAt)
            Thread.Sleep(50)
            Dim pollStart As Integer = probe.UpstreamCount()
            ' A poll after idle must give a single 0xC0.
            probe.Send(21)
            Thread.Sleep(50)
            Dim second As List(Of (Value As Byte, At As Long)) = probe.StatusFrom(pollStart)
            Dim keyingTook As Long = If(first.Count = 3, first(2).At - first(0).At, -1L)
            check.Invoke($"LOGGER WinKey status: nothing unsolicited before host open ({silentStart} bytes); 'TEST' at 40 WPM: 0xC4 at once ({If(first.Count > 0, first(0).At - sent, -1L)} ms), the poll mid-message 0xC4, 0xC0 after the last element ({keyingTook} ms for 630 ms keyed), then the poll 0xC0 ({String.Join(" ", first.Select(Function(x As (Value As Byte, At As Long)) x.Value.ToString("X2")))})",
                         silentStart = 0 AndAlso answered AndAlso first.Count = 3 AndAlso
                         first(0).Value = &HC4 AndAlso first(0).At - sent < 60 AndAlso
                         first(1).Value = &HC4 AndAlso first(2).Value = &HC0 AndAlso
                         keyingTook >= 600 AndAlso keyingTook < 900 AndAlso
                         second.Count = 1 AndAlso second(0).Value = &HC0)
            ' Esc mid-message.
            probe.NextOver(1000)
            pollStart = probe.UpstreamCount()
            probe.SendText("TEST TEST")
            Thread.Sleep(200)
            Dim escAt As Long = probe.Clock.ElapsedMilliseconds
            ' A clear 200 ms into a two-word message; the idle byte must follow between 95 and 400
            ' ms after it, with exactly one busy byte before.
            probe.Send(10)
            answered = probe.WaitIdleByte(pollStart, 2000)
            first = probe.StatusFrom(pollStart)
            Dim fallAt As Long = If(first.Count = 2, first(1).At - escAt, -1L)
            check.Invoke($"LOGGER WinKey status: Esc mid-message — one 0xC4, one 0xC0 {fallAt} ms after the clear (the firmware's 100 ms settle)",
                         answered AndAlso first.Count = 2 AndAlso
                         first(0).Value = &HC4 AndAlso first(1).Value = &HC0 AndAlso
                         fallAt >= 95 AndAlso fallAt < 400)
            ' Esc, then the next macro's preamble and text.
            probe.NextOver(1000)
            pollStart = probe.UpstreamCount()
            probe.SendText("TEST TEST")
            Thread.Sleep(200)
            ' The clear is followed by a preamble of commands with short pauses, then new text;
            ' over that whole span only one busy and one idle byte may appear.
            probe.Send(10)
            Thread.Sleep(40)
            probe.Send(22, 0)
            Thread.Sleep(40)
            probe.Send(22, 2)
            Thread.Sleep(60)
            probe.Send(0)
            Thread.Sleep(30)
            probe.Send(28, 40)
            probe.SendText("DE RENREDEX")
            ' The cleared over is still reported, cut, before the new one, so both are taken off
            ' the queue in that order.
            Dim abortedOver = probe.NextOver(1000)
            Dim newOver = probe.NextOver(4000)
            answered = probe.WaitIdleByte(pollStart, 2000)
            ' 150 ms more lets any stray status byte arrive before the bytes are counted.
            Thread.Sleep(150)
            first = probe.StatusFrom(pollStart)
            check.Invoke($"LOGGER WinKey status: Esc and the next macro's preamble — no idle in between, the new text no second busy ({String.Join(" ", first.Select(Function(x As (Value As Byte, At As Long)) x.Value.ToString("X2")))}), it keys '{newOver?.Text}'",
                         abortedOver IsNot Nothing AndAlso newOver?.Text = "DE RENREDEX" AndAlso
                         answered AndAlso first.Count = 2 AndAlso
                         first(0).Value = &HC4 AndAlso first(1).Value = &HC0)
            ' Fast polling does not delay the idle.
            pollStart = probe.UpstreamCount()
            probe.SendText("E")
            Dim pollClock As Stopwatch = Stopwatch.StartNew()
            ' Three other single-byte commands are sent every 3 ms while a single letter keys;
            ' that input must not delay the idle edge, which has to arrive within 400 ms.
            While pollClock.ElapsedMilliseconds < 600 AndAlso Not probe.UpstreamHas(&HC0, pollStart)
                probe.Send(19)
                probe.Send(31)
                probe.Send(7)
                Thread.Sleep(3)
            End While
            Dim fastPoll As Long = pollClock.ElapsedMilliseconds
            check.Invoke($"LOGGER WinKey status: polls every 3 ms while 'E' keys — the idle still comes after {fastPoll} ms",
                         probe.UpstreamHas(&HC0, pollStart) AndAlso fastPoll < 400)
            ' Takes the keyed over off the queue before the endpoint closes.
            probe.NextOver(1000)
        Finally
            probe.Endpoint.CloseAsync().Wait(6000)
        End Try
    End Sub

    ' ============================================================
    '  Contest engine fixture: a CQ WW pile-up with W1AW and JA1ABC
    '  waiting, without a running session loop.
    ' ============================================================

    Private Function PileFixture(router As ClassQsoAudioRouter, Optional competitionPaddle As Boolean = False) As ClassContestArenaEngine
        ' Single throws unless exactly one built-in contest has this id.
        Dim contest As ClassContestDefinition = ClassContestDefinition.BuiltIns().Single(Function(c As ClassContestDefinition) c.Id = "cqww")
        Dim style As QsoStyleDefinition = QsoStyleDefinition.FromContest(contest)
        Dim engine As New ClassContestArenaEngine(router)
        Const userCall As String = "RENREDEX"
        Const userZone As String = "14"
        ' The competition flag selects the near-competition mode, which refuses keyed overs in
        ' TestKeyedOverSeamAsync.
        Dim cfg As New ContestArenaSessionConfig() With {
                .Style = style,
                .Contest = contest,
                .MyCall = userCall,
                .MyZone = userZone,
                .Wpm = 28,
                .Mode = If(competitionPaddle, ContestArenaMode.NearCompetition,
                                              ContestArenaMode.PileUp),
                .CompetitionPaddle = competitionPaddle}
        ' The engine is made to look running by setting private fields instead of calling
        ' StartSession, so no session loop or timer runs.
        SetPrivate(engine, "_cfg", cfg)
        SetPrivate(engine, "_IsRunning", True)
        ' This source is owned by the fixture; EndPileFixture cancels and disposes it.
        SetPrivate(engine, "_sessionCts", New CancellationTokenSource())
        SetPrivate(engine, "_sessionStartUtc", DateTime.UtcNow)
        ' The pool gets a token that is already cancelled, a fixed persona factory and no-op
        ' callbacks, so everything it does comes from the calls the tests make.
        Dim pool As New ClassContestCallerPool(
            New ContestPoolConfig() With {
                .Contest = contest, .StyleId = style.Id, .UserCall = userCall,
                .RequireReport = True, .MaxVoices = 4},
            Nothing, New CancellationToken(True),
            Function() PilePersona("K1ZZ", 5),
            Sub(s As String)
            End Sub,
            Sub(a As String, b As String)
            End Sub,
            Sub(a As String, b As String)
            End Sub,
            Sub()
            End Sub,
            Sub()
            End Sub)
        ' The engine is given this pool through its private field, so GetPrivate on "_pool" in the
        ' tests returns the same object.
        SetPrivate(engine, "_pool", pool)
        Dim callers As List(Of ClassContestCaller) = GetPrivate(Of List(Of ClassContestCaller))(pool, "_callers")
        ' Two callers with zones 5 and 25 are added straight into the pool's private list as
        ' waiting, each with patience 10 and an operator that has just answered the CQ.
        For Each pair As (String, Integer) In {("W1AW", 5), ("JA1ABC", 25)}
            Dim persona As QsoPersona = PilePersona(pair.Item1, pair.Item2)
            callers.Add(New ClassContestCaller(persona,
                New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, persona, style.Id, userCall,
                                        QsoOperatorState.AnsweredCq, contest, True)) With {
                    .State = ContestCallerState.Waiting,
                    .Patience = 10})
        Next
        Return engine
    End Function

    ''' <summary>
    ''' Every persona has the same name, QTH and report, and copy probability 1.0, so only callsign
    ''' and zone differ.
    ''' </summary>
    Private Function PilePersona(callText As String, zone As Integer) As QsoPersona
        Return New QsoPersona With {.Callsign = callText, .OpName = "OP",
                                    .Qth = "QTH", .CqZone = zone,
                                    .RstGiven = 599, .CopyProbability = 1.0}
    End Function

    ''' <summary>
    ''' Must follow every PileFixture, in a Finally; it clears the running flag, then cancels and
    ''' disposes the source the fixture created.
    ''' </summary>
    Private Sub EndPileFixture(engine As ClassContestArenaEngine)
        SetPrivate(engine, "_IsRunning", False)
        Dim cts As CancellationTokenSource = GetPrivate(Of CancellationTokenSource)(engine, "_sessionCts")
        cts.Cancel()
        cts.Dispose()
    End Sub

    ' Pinned TS-2000 sessions. Each is fed re-chunked as a different host
    ' would send it; '<' lines are replies, '>' lines forwarded rigctld
    ' commands, a dropped command has no line at all.
    Private Function Ts2000Sessions() As CatSession()
        ' Duplicates are dropped: in the second session the repeated TX gives one "T 1" and the
        ' repeated RX one "T 0", though RX is answered both times. RIT steps add up, 0 + 20 − 50 =
        ' −30, which the IF reply then shows. In the first session the repeated FA set adds no
        ' line, and MD2 forwards an "M USB 0" command. In the third, AG999 reads back as 0255,
        ' malformed text gives no line, and the zero FA and the FA01000000001 set are dropped.
        Return {
                New CatSession With {
                    .Name = "N1MM+ init, poll, VFO and split sets",
                    .Chunks = {"AI0;ID;", "IF;", "FA;FB;MD;FR;FT;DC;", "IF;IF;",
                               "FA00014030000;", "IF;", "FA00014030000;", "MD3;", "MD2;", "MD;", "MD3;",
                               "FR0;FT1;", "IF;FT;DC;", "FB00014035000;", "FB;", "FT0;", "IF;",
                               "FR1;", "IF;FR;", "FR0;"},
                    .Expected = "<AI0;|<ID019;|<IF000140250000010+0000000000030000000;|<FA00014025000;" &
                                "|<FB00014030000;|<MD3;|<FR0;|<FT0;|<DC0;" &
                                "|<IF000140250000010+0000000000030000000;|<IF000140250000010+0000000000030000000;" &
                                "|>F 14030000|<IF000140300000010+0000000000030000000;|>M USB 0|<MD2;|>M CW 0" &
                                "|>S 1 VFOB|<IF000140300000010+0000000000030010000;|<FT1;|<DC1;" &
                                "|>I 14035000|<FB00014035000;|>S 0 VFOA|<IF000140300000010+0000000000030000000;" &
                                "|<IF000140350000010+0000000000031000000;|<FR1;"
                },
                New CatSession With {
                    .Name = "DXLog.net chunked input, steps, RIT/XIT, PTT",
                    .Chunks = {"I", "F;F", "A;", "fa;", "UP;", "UP5;", "DN;", "DN200;", "IF;",
                               "RT1;", "RU00020;", "RD00050;", "IF;", "RT;", "RC;", "RC;",
                               "RT0;", "RT1;", "RT1;", "XT1;", "XT;", "XT0;", "XT0;",
                               "TX;", "TX;", "IF;", "RX;", "RX;", "IF;", "FR1;", "UP2;", "IF;", "FR0;"},
                    .Expected = "<IF000140250000010+0000000000030000000;|<FA00014025000;|<FA00014025000;" &
                                "|>F 14025010|>F 14025060|>F 14025050|>F 14024050" &
                                "|<IF000140240500010+0000000000030000000;" &
                                "|>J 0|>J 20|>J -30|<IF000140240500010-0003010000030000000;" &
                                "|<RT1;|>J 0|>J 0|>Z 0" &
                                "|<XT1;|>Z 0|>T 1|<IF000140240500010+0000010000130000000;" &
                                "|>T 0|<RX0;|<RX0;|<IF000140240500010+0000010000030000000;" &
                                "|>I 14030020|<IF000140300200010+0000010000031000000;"
                },
                New CatSession With {
                    .Name = "Win-Test dummies, DC split, selector digits, dropped commands",
                    .Chunks = {"AI;", "PS;", "PS1;", "PS0;", "KS;", "SL;", "SA;", "SA1;",
                               "AG0;", "AG;", "AG0100;", "AG;", "AG999;", "AG;",
                               "TN;", "TN12;", "TN;", "PA;", "PA10;", "PA;",
                               "NR;", "NR1;", "NR;", "NB1;", "NB;", "PR;", "PR050;", "PR;",
                               "GT;", "GT020;", "GT;", "SQ;", "SQ010;", "SQ;",
                               "SM0;", "SM1;", "DC1;", "DC;", "DC1;", "DC0;", "DC;",
                               "EX0270000;", "SB0;", "SH05;",
                               "XX:YY;", ";;;", " ; ",
                               "FA0014026000;", "FA100014027000;", "FA00000000000;",
                               "FA00099999999;", "FA01000000001;", "IF;",
                               "FB114028000000;", "FB;"},
                    .Expected = "<AI0;|<PS1;|<KS010;|<SL00;|<SA0;|<AG0050;|<AG0050;|<AG0100;|<AG0255;" &
                                "|<TN00;|<TN12;|<PA00;|<PA10;|<NR0;|<NR1;|<NB1;|<PR000;|<PR050;" &
                                "|<GT128;|<GT020;|<SQ000;|<SQ010;|<SM00000;|<SM10000;" &
                                "|>S 1 VFOB|<DC1;|<DC1;|<DC1;|>S 0 VFOA|<DC0;|<DC0;" &
                                "|>F 14026000|>F 14027000|>F 99999999" &
                                "|<IF000999999990010+0000000000030000000;|<FB00014030000;"
                }}
    End Function

    ' A WinKey endpoint as a serial logger host meets it, with the upstream
    ' bytes time-stamped and the keyed overs, keying changes, key periods
    ' and sound flushes counted.
    Private NotInheritable Class EndpointProbe
        ''' <summary>
        ''' Upstream and UpstreamAt are parallel lists, appended together under the Upstream lock,
        ''' so the same index gives a byte and the time it arrived.
        ''' </summary>
        Public ReadOnly Endpoint As New ClassArenaWinkeyEndpoint()
        Public ReadOnly Upstream As New List(Of Byte)()
        Public ReadOnly UpstreamAt As New List(Of Long)()
        Public ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
        ''' <summary>
        ''' Events may be raised from the endpoint's own threads, so overs and keying changes go
        ''' into concurrent queues and the counters are raised with Interlocked.
        ''' </summary>
        Public ReadOnly Overs As New ConcurrentQueue(Of (Text As String, Wpm As Integer, Cut As Boolean))()
        Public ReadOnly Keying As New ConcurrentQueue(Of Boolean)()
        Public Segments As Integer
        Public Flushes As Integer

        Public Sub New()
            ' The handlers are attached before StartDetached, so nothing raised right after the
            ' start is missed.
            AddHandler Endpoint.OverKeyed, Sub(t As String, w As Integer, c As Boolean) Overs.Enqueue((t, w, c))
            AddHandler Endpoint.KeyingChanged, Sub(a As Boolean) Keying.Enqueue(a)
            AddHandler Endpoint.KeySegment, Sub(k As Boolean, d As Double) Interlocked.Increment(Segments)
            AddHandler Endpoint.SoundFlushed, Sub() Interlocked.Increment(Flushes)
            ' The callback receives every byte the endpoint sends to its host and stamps it with
            ' the probe's own clock, the clock the tests read to time the bytes.
            Endpoint.StartDetached(
                Sub(b As Byte)
                    SyncLock Upstream
                        Upstream.Add(b)
                        UpstreamAt.Add(Clock.ElapsedMilliseconds)
                    End SyncLock
                End Sub)
        End Sub

        ''' <summary>
        ''' All bytes go in one Feed call, so a command with its arguments arrives as a single
        ''' chunk.
        ''' </summary>
        Public Sub Send(ParamArray bytes As Byte())
            Endpoint.Feed(bytes, bytes.Length)
        End Sub

        Public Sub SendText(text As String)
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
            Endpoint.Feed(bytes, bytes.Length)
        End Sub

        Public Function UpstreamCount() As Integer
            SyncLock Upstream
                Return Upstream.Count
            End SyncLock
        End Function

        ''' <summary>
        ''' Only printable ASCII, 32 to 127, is kept, so status bytes and the host-open reply drop
        ''' out and the result is the echoed text.
        ''' </summary>
        Public Function UpstreamText(fromIndex As Integer) As String
            SyncLock Upstream
                Return Encoding.ASCII.GetString(
                    Upstream.Skip(fromIndex).Where(Function(b As Byte) b >= 32 AndAlso b < 128).ToArray())
            End SyncLock
        End Function

        ' Status bytes (0xC0 bits set) since an index, each with the moment
        ' it was read off the line.
        Public Function StatusFrom(fromIndex As Integer) As List(Of (Value As Byte, At As Long))
            ' A byte counts as status when both top bits are set: 0xC4 And 0xC0 gives 0xC0 and
            ' passes, while 0x17 gives 0x00 and does not.
            SyncLock Upstream
                Return Enumerable.Range(fromIndex, Upstream.Count - fromIndex).
                    Where(Function(i As Integer) (Upstream(i) And &HC0) = &HC0).
                    Select(Function(i As Integer) (Value:=Upstream(i), At:=UpstreamAt(i))).ToList()
            End SyncLock
        End Function

        ''' <summary>
        ''' Polls every 2 ms for an idle byte after the given index and returns False once the
        ''' timeout has passed.
        ''' </summary>
        Public Function WaitIdleByte(fromIndex As Integer, timeoutMs As Integer) As Boolean
            Dim timer As Stopwatch = Stopwatch.StartNew()
            While timer.ElapsedMilliseconds < timeoutMs
                If UpstreamHas(&HC0, fromIndex) Then Return True
                Thread.Sleep(2)
            End While
            Return False
        End Function

        Public Function UpstreamHas(value As Byte, fromIndex As Integer) As Boolean
            SyncLock Upstream
                Return Upstream.Skip(fromIndex).Contains(value)
            End SyncLock
        End Function

        ''' <summary>
        ''' Takes the oldest keyed over off the queue, polling every 5 ms; it returns Nothing on
        ''' timeout. Each over is taken once, so repeated calls see the overs in the order they were
        ''' keyed.
        ''' </summary>
        Public Function NextOver(timeoutMs As Integer) As (Text As String, Wpm As Integer, Cut As Boolean)?
            Dim timer As Stopwatch = Stopwatch.StartNew()
            While timer.ElapsedMilliseconds < timeoutMs
                Dim over As (Text As String, Wpm As Integer, Cut As Boolean) = Nothing
                If Overs.TryDequeue(over) Then Return over
                Thread.Sleep(5)
            End While
            Return Nothing
        End Function
    End Class

    ' An audio router without sound that counts the externally keyed
    ' segments and flushes; BoxKeying is set by the tests.
    Private NotInheritable Class SilentRouter
        Inherits ClassQsoAudioRouter

        ''' <summary>
        ''' Counts external key periods and flushes instead of playing them; Interlocked keeps the
        ''' counts right when the engine calls from other threads.
        ''' </summary>
        Public ExternalSegments As Integer
        Public ExternalFlushes As Integer
        Public BoxKeying As Boolean

        ''' <summary>
        ''' Tests set BoxKeying to say whether the Box is keying, which is what the engine's echo
        ''' guard reads.
        ''' </summary>
        Public Overrides ReadOnly Property OwnBoxKeyingRecently As Boolean
            Get
                Return BoxKeying
            End Get
        End Property

        ''' <summary>
        ''' Completes at once with True, so the engine's own messages take no time and play nothing.
        ''' </summary>
        Public Overrides Function PlayOwnAsync(text As String, Optional turnaroundGate As Func(Of Boolean) = Nothing,
                                               Optional callToken As String = "") As Task(Of Boolean)
            Return Task.FromResult(True)
        End Function

        Public Overrides Sub PlayExternalOwnSegment(keyDown As Boolean, durationMs As Double)
            Interlocked.Increment(ExternalSegments)
        End Sub

        Public Overrides Sub FlushExternalOwnSound()
            Interlocked.Increment(ExternalFlushes)
        End Sub
    End Class

    ' The own keyer marks the Box keying a message, and a paddle over that
    ' begins while the Box keys is dropped.
    Friend Async Function TestBoxAudioEchoGuardAsync(check As Action(Of String, Boolean)) As Task
        Dim engine As ClassContestArenaEngine
        ' A Box sink at 60 WPM with a 50 ms turnaround keeps the message short; the send command
        ' completes at once, so nothing leaves the process.
        Dim keyer As New ClassQsoOwnTxKeyer() With {
            .Sink = QsoAudioSink.Box,
            .Wpm = 60,
            .TurnaroundMsOverride = 50}
        keyer.BoxSendCommand = Function(command As String) Task.CompletedTask
        Await keyer.StartAsync()
        Try
            Const laterMs As Integer = 400
            ' Each read asks whether the Box keyed within the last 250 ms: before the message
            ' false, 60 ms into it true, right after it true, and 400 ms later false.
            Dim keyingBefore As Boolean = keyer.BoxKeyingWithin(250)
            Dim messageTask As Task(Of Boolean) = keyer.PlayMessageAsync("TEST", "", Nothing)
            Await Task.Delay(60)
            Dim keyingDuring As Boolean = keyer.BoxKeyingWithin(250)
            ' WaitAsync ends with a TimeoutException after 3 seconds, so a message that never
            ' completes stops the run instead of hanging it.
            Dim messageCompleted As Boolean = Await messageTask.WaitAsync(TimeSpan.FromSeconds(3))
            Dim keyingAfter As Boolean = keyer.BoxKeyingWithin(250)
            Await Task.Delay(laterMs)
            Dim keyingLater As Boolean = keyer.BoxKeyingWithin(250)
            check.Invoke($"BOX AUDIO: the own keyer marks the Box keying a message (before {keyingBefore}, during {keyingDuring}, just after {keyingAfter}, {laterMs} ms later {keyingLater})",
                         messageCompleted AndAlso Not keyingBefore AndAlso keyingDuring AndAlso keyingAfter AndAlso Not keyingLater)
        Finally
            ' Abort before StopAsync ends any message still playing, so the stop does not wait for
            ' it.
            keyer.Abort()
            keyer.StopAsync().GetAwaiter().GetResult()
        End Try

        Dim rig As New SilentRouter()
        engine = PileFixture(rig)
        Dim decode = Function(text As String) text.Split(" "c).Select(Function(w As String) New CwToken(w, ClassCwIntentParser.ElementsForText(w))).ToList()
        Dim paddleOver = Sub(text As String) _
                GetType(ClassContestArenaEngine).GetMethod("Paddle_OverCompleted",
                BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(engine,
                New Object() {decode(text), text, False})
        Dim activity = Sub(active As Boolean) _
                GetType(ClassContestArenaEngine).GetMethod("Paddle_KeyingActivityChanged",
                BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(engine,
                New Object() {active})
        Try
            Dim pool As ClassContestCallerPool = GetPrivate(Of ClassContestCallerPool)(engine, "_pool")
            ' Paddle activity that starts while the Box keys must set neither the user nor the
            ' paddle keying flag.
            rig.BoxKeying = True
            activity(True)
            Dim keyedDuringBox As Boolean = GetPrivate(Of Boolean)(engine, "_userKeyingActive") OrElse
                                            GetPrivate(Of Boolean)(engine, "_paddleKeyingActive")
            paddleOver("W1AW 5NN 14")
            activity(False)
            Thread.Sleep(200)
            Dim heldWho As ClassContestCaller = pool.ActiveCaller
            ' This activity starts while the Box still keys and its over ends after the Box has
            ' finished; the over is still dropped, because it began during Box keying.
            activity(True)
            rig.BoxKeying = False
            paddleOver("W1AW 5NN 14")
            activity(False)
            Thread.Sleep(200)
            Dim lateWho As ClassContestCaller = pool.ActiveCaller
            check.Invoke($"BOX AUDIO: a paddle over beginning while the Box keys the own message does not key the transmitter ({keyedDuringBox}) and is dropped ({If(heldWho Is Nothing, "none", heldWho.Persona.Callsign)}), also when it ends after the Box finished ({If(lateWho Is Nothing, "none", lateWho.Persona.Callsign)})",
                         Not keyedDuringBox AndAlso heldWho Is Nothing AndAlso lateWho Is Nothing)
            ' Activity that starts after the Box finished keys the transmitter, and its over is
            ' addressed to the waiting caller.
            activity(True)
            Dim keyedAfterBox As Boolean = GetPrivate(Of Boolean)(engine, "_userKeyingActive")
            paddleOver("W1AW 5NN 14")
            activity(False)
            WaitFor(Function() pool.ActiveCaller IsNot Nothing, 2000)
            check.Invoke($"BOX AUDIO: a paddle over beginning after the Box finished keys the transmitter ({keyedAfterBox}) and reaches the pile ({pool.ActiveCaller?.Persona.Callsign})",
                         keyedAfterBox AndAlso pool.ActiveCaller IsNot Nothing AndAlso pool.ActiveCaller.Persona.Callsign = "W1AW")
        Finally
            EndPileFixture(engine)
        End Try
    End Function

    ' A keyed over from the logger acts like the same over from the paddle.
    Friend Async Function TestKeyedOverSeamAsync(check As Action(Of String, Boolean)) As Task
        ' The same two overs go once through the paddle path and once through the logger's keyed
        ' path, each on a new fixture, and the outcomes are compared field by field.
        Dim decode = Function(text As String) text.Split(" "c).Select(Function(w As String) New CwToken(w, ClassCwIntentParser.ElementsForText(w))).ToList()
        Dim outcomes As New Dictionary(Of String, (Callsign As String, Report As Boolean, Zone As Boolean,
                                                   Sent As Boolean, AutoCall As String, Logged As String, Wpm As Integer))()
        Dim paths As String() = {"paddle", "logger"}
        For Each source As String In paths
            Dim rig As New SilentRouter()
            Dim engine As ClassContestArenaEngine = PileFixture(rig)
            engine.AutoLogEnabled = True
            Try
                If source = "paddle" Then
                    ' ProcessDecodedOverAsync is non-public; its invoke result is cast to Task so
                    ' it can be awaited like the logger path.
                    Await DirectCast(GetType(ClassContestArenaEngine).GetMethod(
                        "ProcessDecodedOverAsync", BindingFlags.Instance Or
                        BindingFlags.NonPublic).Invoke(engine,
                        New Object() {decode("W1AW 5NN 14"), "W1AW 5NN 14", False,
                        QsoConversationKind.OwnPaddle, True}), Task)
                Else
                    ' The logger path passes 32 WPM against the fixture's 28, so the speed check
                    ' can tell which path changed the session speed.
                    Await engine.SubmitKeyedOverAsync("W1AW 5NN 14", 32, False)
                End If
                Dim pool As ClassContestCallerPool = GetPrivate(Of ClassContestCallerPool)(engine, "_pool")
                Dim active As ClassContestCaller = pool.ActiveCaller
                Dim autoCall As String = GetPrivate(Of String)(engine, "_autoCall")
                ' The active caller is set to SentExchange before the TU, so on both paths the TU
                ' meets a caller in the same state.
                If active IsNot Nothing Then active.Op.State = QsoOperatorState.SentExchange
                If source = "paddle" Then
                    Await DirectCast(GetType(ClassContestArenaEngine).GetMethod(
                        "ProcessDecodedOverAsync", BindingFlags.Instance Or
                        BindingFlags.NonPublic).Invoke(engine,
                        New Object() {decode("TU RENREDEX"), "TU RENREDEX", False,
                        QsoConversationKind.OwnPaddle, True}), Task)
                Else
                    Await engine.SubmitKeyedOverAsync("TU RENREDEX", 32, False)
                End If
                Dim loggedCall As String =
                    String.Join(",", engine.LoggedQsos.Select(Function(q As QsoLogEntry) q.Callsign & " " & q.OpName))
                ' Captures the addressed callsign, the report, zone and sent flags, the AUTO LOG
                ' call, the logged entries as "call opname" text and the session speed.
                outcomes(source) = (If(active?.Persona.Callsign, ""), active IsNot Nothing AndAlso active.UserSentReport,
                                    active IsNot Nothing AndAlso active.UserSentNumeric,
                                    active IsNot Nothing AndAlso active.Op.HasSentExchange,
                                    autoCall, loggedCall, GetPrivate(Of ContestArenaSessionConfig)(engine, "_cfg").Wpm)
            Finally
                ' Each path's fixture is ended inside the loop, so the second path starts from a
                ' fresh engine.
                EndPileFixture(engine)
            End Try
        Next
        Dim paddle = outcomes("paddle")
        Dim logger = outcomes("logger")
        check.Invoke($"keyed over = paddle over: 'W1AW 5NN 14' makes W1AW the active caller with report and zone ({logger.Callsign}, {logger.Report}, {logger.Zone}) and he sends his exchange ({logger.Sent}) on both paths",
                     paddle.Callsign = "W1AW" AndAlso logger.Callsign = paddle.Callsign AndAlso logger.Report AndAlso paddle.Report AndAlso
                     logger.Zone AndAlso paddle.Zone AndAlso logger.Sent = paddle.Sent AndAlso logger.Sent)
        check.Invoke($"keyed over: AUTO LOG takes the keyed call ({logger.AutoCall}, the paddle path {paddle.AutoCall}) and the TU's log outcome is the paddle path's ('{logger.Logged}' = '{paddle.Logged}')",
                     logger.AutoCall = "W1AW" AndAlso paddle.AutoCall = "W1AW" AndAlso logger.Logged = paddle.Logged)
        check.Invoke($"keyed over: the logger's 32 WPM becomes the session speed ({logger.Wpm}); the paddle path kept 28 ({paddle.Wpm})",
                     logger.Wpm = 32 AndAlso paddle.Wpm = 28)

        ' A keying cut short counts only its complete words; outside keying
        ' is the user's own transmitter.
        Dim cutRouter As New SilentRouter()
        Dim cutEngine As ClassContestArenaEngine = PileFixture(cutRouter)
        Try
            ' A cut-short keying keeps only complete words: "TU DL2" leaves "TU", and "CQ " leaves
            ' "CQ".
            Await cutEngine.SubmitKeyedOverAsync("TU DL2", 28, True)
            Dim afterTu As String = GetPrivate(Of String)(cutEngine, "_lastOwnText")
            Await cutEngine.SubmitKeyedOverAsync("CQ ", 28, True)
            Dim afterCq As String = GetPrivate(Of String)(cutEngine, "_lastOwnText")
            ' The last own text is cleared first, so an empty result after "DL" shows the lone
            ' word was not kept rather than an older value being left over.
            SetPrivate(cutEngine, "_lastOwnText", "")
            Await cutEngine.SubmitKeyedOverAsync("DL", 28, True)
            Dim afterDl As String = GetPrivate(Of String)(cutEngine, "_lastOwnText")
            check.Invoke($"keyed over cut short: 'TU DL2' counts as '{afterTu}', 'CQ ' (cleared after the space) as '{afterCq}', a lone 'DL' as nothing ('{afterDl}')",
                         afterTu = "TU" AndAlso afterCq = "CQ" AndAlso afterDl = "")
            ' External keying sets the user keying flag; the two key periods and one flush must
            ' reach the router's own TX sound.
            cutEngine.SetExternalKeying(True)
            Dim userKey As Boolean = GetPrivate(Of Boolean)(cutEngine, "_userKeyingActive")
            cutEngine.PlayExternalKeySegment(True, 43)
            cutEngine.PlayExternalKeySegment(False, 43)
            cutEngine.FlushExternalKeySound()
            cutEngine.SetExternalKeying(False)
            Dim released As Boolean = Not GetPrivate(Of Boolean)(cutEngine, "_userKeyingActive")
            check.Invoke($"outside keying: key down/up is the user's transmitter ({userKey}/{released}), {cutRouter.ExternalSegments} key periods and {cutRouter.ExternalFlushes} flush reach the own TX sound",
                         userKey AndAlso released AndAlso cutRouter.ExternalSegments = 2 AndAlso cutRouter.ExternalFlushes = 1)
        Finally
            EndPileFixture(cutEngine)
        End Try

        ' In a paddle competition a keyed over is refused like a keyboard over.
        Dim refusedEngine As ClassContestArenaEngine = PileFixture(New SilentRouter(), competitionPaddle:=True)
        Try
            Await refusedEngine.SubmitKeyedOverAsync("W1AW 5NN 14", 28, False)
            Dim refusedPool As ClassContestCallerPool = GetPrivate(Of ClassContestCallerPool)(refusedEngine, "_pool")
            check.Invoke("keyed over in a paddle competition: refused like a keyboard over (no caller addressed)",
                         refusedPool.ActiveCaller Is Nothing)
        Finally
            EndPileFixture(refusedEngine)
        End Try
    End Function

    ''' <summary>
    ''' Name labels the session in the check text, Chunks are fed in order one per call, and
    ''' Expected is the '|'-joined transcript of replies and forwarded commands.
    ''' </summary>
    Private Structure CatSession
        Public Name As String
        Public Chunks As String()
        Public Expected As String
    End Structure

End Module
End Namespace
