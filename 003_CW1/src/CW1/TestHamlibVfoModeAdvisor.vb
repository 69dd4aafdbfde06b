' Runs one self-contained test pass and returns its report as text. RunTests records each result
' through a local check lambda that appends PASS or FAIL lines and counts them, and it prepends
' the totals only after every section has run. The live sections depend on the bundled Hamlib
' binaries, and each appends a SKIP line instead when its binary is absent. The private helpers
' serve only the session section, which starts a dummy rigctld on a free loopback port, waits
' until it accepts connections and kills it afterwards.
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace CW1
Public Module TestHamlibVfoModeAdvisor

    ' Tests for the --vfo advisor of ClassHamlibVfoModeAdvisor:
    '
    '  - caps-text parsing on canned rigctl caps output (with and
    '    without FREQ on the targetable-features list);
    '
    '  - the advisor run against the bundled rigctl.exe for known models;
    '
    '  - the rigctld command-line helpers of FormRemoteConnect;
    '
    '  - that ClassRemoteRigctldSession detects --vfo from chk_vfo on a
    '    local dummy rigctld, and that ForgetVfoMode clears it again.
    '
    ' Each runs without a radio (binaries-only).

    Private Function FreeLocalPort() As Integer
        ' Binding to port 0 lets the OS choose an unused loopback port. The listener is stopped
        ' straight away so the dummy rigctld can bind the same number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreeLocalPort = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Function StartDummyRigctld(exe As String, port As Integer,
                                       withVfo As Boolean) As Process
        Dim args = $"-m 1 -t {port} -T 127.0.0.1" & If(withVfo, " --vfo", "")
        Dim psi As New ProcessStartInfo(exe, args) With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .WorkingDirectory = Path.GetDirectoryName(exe)
        }
        StartDummyRigctld = Process.Start(psi)
        ' Both redirected streams are read asynchronously and discarded, so the child cannot stall
        ' on a full output pipe while the test runs.
        StartDummyRigctld.BeginOutputReadLine()
        StartDummyRigctld.BeginErrorReadLine()
    End Function

    Private Function WaitForPort(port As Integer, timeoutMs As Integer) As Boolean
        Dim deadline = DateTime.UtcNow.AddMilliseconds(timeoutMs)
        ' Polls with a fresh TcpClient each time. A refused connection raises SocketException and
        ' waits 100 ms, so 8000 ms allows roughly 80 tries before returning False.
        Do While DateTime.UtcNow < deadline
            Try
                Using client As New TcpClient
                    client.Connect("127.0.0.1", port)
                    Return True
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Loop
        Return False
    End Function

    Private Sub StopProcess(p As Process)
        ' Errors from HasExited or Kill, such as a process that has already exited, are swallowed
        ' so that cleanup cannot replace a test result with an exception.
        Try
            If Not p.HasExited Then
                p.Kill()
                p.WaitForExit(3000)
            End If
        Catch
        End Try
    End Sub

    Public Function RunTests() As String

        Dim out As New StringBuilder
        Dim passed As Integer = 0
        Dim failed As Integer = 0
        ' Closure over passed, failed and out. Every check in RunTests goes through it, so the
        ' totals match the PASS and FAIL lines.
        Dim [check] = Sub(condition As Boolean, name As String)
                          If condition Then
                              passed += 1
                              out.AppendLine("PASS: " & name)
                          Else
                              failed += 1
                              out.AppendLine("FAIL: " & name)
                          End If
                      End Sub

        ' == Caps-text parsing: canned rigctl caps output ===================
        out.AppendLine("== From caps text ==")
        Dim capsWithFreq = "Model name:" & vbTab & "IC-7300" & vbLf &
                           "Has targetable VFO: Y" & vbLf &
                           "Targetable features: FREQ MODE" & vbLf
        Dim capsWithoutFreq = "Model name:" & vbTab & "IC-7410" & vbLf &
                              "Has targetable VFO: N" & vbLf &
                              "Targetable features: None" & vbLf
        Dim rec = ClassHamlibVfoModeAdvisor.RecommendFromCaps(3073, capsWithFreq)
        [check](rec.HasValue AndAlso rec.Value.VfoMode, "targetable FREQ: on")
        rec = ClassHamlibVfoModeAdvisor.RecommendFromCaps(3067, capsWithoutFreq)
        [check](rec.HasValue AndAlso Not rec.Value.VfoMode, "no targetable FREQ: off")
        rec = ClassHamlibVfoModeAdvisor.RecommendFromCaps(1035, "Targetable features: FREQ" & vbCrLf)
        [check](rec.HasValue AndAlso rec.Value.VfoMode, "FREQ alone, CRLF: on")
        rec = ClassHamlibVfoModeAdvisor.RecommendFromCaps(9999, "Targetable features: MODE" & vbLf)
        [check](rec.HasValue AndAlso Not rec.Value.VfoMode, "MODE without FREQ: off")
        ' Model 2036 is given caps that do list FREQ, so this passes only if the model number
        ' alone forces the answer to off.
        rec = ClassHamlibVfoModeAdvisor.RecommendFromCaps(2036, capsWithFreq)
        [check](rec.HasValue AndAlso Not rec.Value.VfoMode, "FlexRadio 6xxx (2036): off whatever its caps say")
        ' Without a Targetable features line, or with no text at all, the result must be Nothing
        ' rather than off.
        [check](Not ClassHamlibVfoModeAdvisor.RecommendFromCaps(3073, "Model name: IC-7300" & vbLf).HasValue, "no Targetable line: no recommendation")
        [check](Not ClassHamlibVfoModeAdvisor.RecommendFromCaps(3073, "").HasValue, "empty caps: no recommendation")

        ' == Live: the bundled rigctl.exe ==================================
        out.AppendLine("== Live: bundled rigctl.exe -u ==")
        ' Looked up where the program finds Hamlib: Dependencies\hamlib beside it on Windows.
        Dim rigctlExe = ClassRigctldProcessManager.HamlibToolPath("rigctl")
        If Not File.Exists(rigctlExe) Then
            out.AppendLine("SKIP: no rigctl.exe at " & rigctlExe)
        Else
            ' Each tuple pairs a Hamlib model number with the VFO mode the advisor is expected to
            ' derive from the bundled rigctl.
            Dim cases As (Model As Integer, Rig As String, WithFreq As Boolean)() = {
                (3073, "IC-7300", True),
                (3078, "IC-7610", True),
                (3092, "IC-7760", True),
                (3085, "IC-705", True),
                (2043, "K3S", True),
                (2047, "K4", True),
                (2041, "TS-890S", True),
                (2028, "TS-480", True),
                (1040, "FTDX-101D", True),
                (1036, "FT-891", True),
                (3067, "IC-7410", False),
                (3061, "IC-7200", False),
                (1020, "FT-817", False),
                (1022, "FT-857", False),
                (2036, "FlexRadio 6xxx", False)
            }
            For Each c In cases
                ' The async advisor is run to completion synchronously. The check name carries the
                ' advisor's own verdict and Reason, or "no answer" when it returned Nothing, so a
                ' FAIL line shows what came back.
                Dim r = ClassHamlibVfoModeAdvisor.RecommendAsync(c.Model, rigctlExe).GetAwaiter().GetResult()
                [check](r.HasValue AndAlso r.Value.VfoMode = c.WithFreq,
                        $"{c.Rig} ({c.Model}): VFO-Mode {If(c.WithFreq, "on", "off")}" &
                        If(r.HasValue, $" - got {If(r.Value.VfoMode, "on", "off")}: {r.Value.Reason}", " - no answer"))
            Next
            ' Model 0 and a nonexistent executable path must both yield Nothing rather than
            ' throwing.
            [check](Not ClassHamlibVfoModeAdvisor.RecommendAsync(0, rigctlExe).GetAwaiter().GetResult().HasValue, "model 0: no recommendation")
            [check](Not ClassHamlibVfoModeAdvisor.RecommendAsync(3073, rigctlExe & ".missing").GetAwaiter().GetResult().HasValue, "missing rigctl.exe: no recommendation")
        End If

        ' == Command line: applying --vfo tests the --vfo flag, not
        ' "on/off/auto" and not the chk_vfo answer ========================
        out.AppendLine("== Command line: --vfo and model ==")
        [check](FormRemoteConnect.RigctldCommandLineHasVfo("-m 3073 -r COM3 -s 19200 -t 4532 -T 127.0.0.1 --vfo"), "--vfo at the end: on")
        [check](FormRemoteConnect.RigctldCommandLineHasVfo("-m 3073 --vfo --civaddr=94"), "--vfo in the middle: on")
        [check](Not FormRemoteConnect.RigctldCommandLineHasVfo("-m 3073 -r COM3 -s 19200 -t 4532 -T 127.0.0.1"), "no --vfo: off")
        ' A longer option that merely starts with --vfo must not count.
        [check](Not FormRemoteConnect.RigctldCommandLineHasVfo("-m 1 --vfo-x"), "--vfo-x is not --vfo")
        [check](Not FormRemoteConnect.RigctldCommandLineHasVfo(Nothing), "no line: off")
        [check](FormRemoteConnect.RigctldModelIdFromCommandLine("-m 3073 -r COM3 --vfo") = 3073, "-m 3073: model 3073")
        ' The model is read from both the -m form and the --model= form. A non-numeric or absent
        ' model yields 0.
        [check](FormRemoteConnect.RigctldModelIdFromCommandLine("-r 127.0.0.1:60000 --model=2036 -t 4532") = 2036, "--model=2036: model 2036")
        [check](FormRemoteConnect.RigctldModelIdFromCommandLine("-m abc -r COM3") = 0, "-m abc: no model")
        [check](FormRemoteConnect.RigctldModelIdFromCommandLine("-r COM3 -s 9600") = 0, "no -m: no model")
        [check](FormRemoteConnect.RigctldModelIdFromCommandLine("") = 0, "empty line: no model")

        ' == Live: the rig session asks the rigctld it connects to, and
        ' never sends --vfo itself ========================================
        ' A dummy rigctld answers chk_vfo from whether it was given --vfo.
        ' The verdict must come from the reply in BOTH cases (a single
        ' case would still pass if --vfo were appended along the way).
        out.AppendLine("== Live: rig session asks rigctld chk_vfo ==")
        Dim rigctldExe = ClassRigctldProcessManager.HamlibToolPath("rigctld")
        If Not File.Exists(rigctldExe) Then
            out.AppendLine("SKIP: no rigctld.exe at " & rigctldExe)
        Else
            ' Each setting gets its own port, process and session.
            For Each withVfo In {True, False}
                Dim label = If(withVfo, "rigctld --vfo", "rigctld without --vfo")
                Dim port = FreeLocalPort()
                Using dummy = StartDummyRigctld(rigctldExe, port, withVfo)
                    Try
                        [check](WaitForPort(port, 8000), $"{label}: listening on {port}")
                        ' The callback may run on the session's async continuations, so additions
                        ' and the later search share a lock on the list.
                        Dim log As New Generic.List(Of String)
                        Dim session As New ClassRemoteRigctldSession(
                            "127.0.0.1", port, True, False, "", "",
                            Sub(m)
                                SyncLock log
                                    log.Add(m)
                                End SyncLock
                            End Sub, 8000, 3000)
                        ' VfoMode stays Nothing until StartAsync has asked chk_vfo.
                        [check](Not session.VfoMode.HasValue, $"{label}: VFO mode unknown before the start")
                        [check](session.StartAsync().GetAwaiter().GetResult(), $"{label}: session start reads the frequency")
                        [check](session.VfoMode.HasValue AndAlso session.VfoMode.Value = withVfo,
                                $"{label}: VFO mode {If(withVfo, "on", "off")} from chk_vfo - got {If(session.VfoMode.HasValue, If(session.VfoMode.Value, "on", "off"), "nothing")}")
                        ' The VFO argument follows the chk_vfo answer too.
                        Dim vfoArg = session.VfoArgumentAsync(CancellationToken.None).GetAwaiter().GetResult()
                        ' The argument carries its own leading space, so appending it yields
                        ' "+\get_freq currVFO" with --vfo and a bare "+\get_freq" without it.
                        [check](vfoArg = If(withVfo, " currVFO", ""), $"{label}: VFO argument '{vfoArg}'")
                        ' The plus prefix asks rigctld for its extended reply, which labels the
                        ' value with "Frequency:".
                        Dim resp = session.ExchangeAsync("+\get_freq" & vfoArg, 3000, CancellationToken.None).GetAwaiter().GetResult()
                        [check](resp.Contains("Frequency:"), $"{label}: +\get_freq{vfoArg} answers a frequency")
                        SyncLock log
                            [check](log.Any(Function(m) m.Contains(If(withVfo, "runs with --vfo", "runs without --vfo"))),
                                    $"{label}: logged")
                        End SyncLock
                        ' ForgetVfoMode returns VfoMode to Nothing, the same state as before
                        ' StartAsync.
                        session.ForgetVfoMode()
                        [check](Not session.VfoMode.HasValue, $"{label}: forgotten after ForgetVfoMode")
                        ' The session is ended before Finally kills the dummy, and Using then
                        ' disposes the Process object.
                        session.EndAsync("test").GetAwaiter().GetResult()
                    Finally
                        StopProcess(dummy)
                    End Try
                End Using
            Next

            ' -- No rigctld ------------------------------------------------
            ' No dummy is listening here: the start must still go through.
            Dim lonePort = FreeLocalPort()
            ' Nothing binds lonePort, so every connect fails. StartAsync must still return True
            ' and leave VfoMode as Nothing.
            Dim lone As New ClassRemoteRigctldSession(
                "127.0.0.1", lonePort, False, False, "", "",
                Sub(m)
                End Sub, 30000, 9000)
            [check](lone.StartAsync().GetAwaiter().GetResult(), "no rigctld, no power-on: start succeeds as before")
            [check](Not lone.VfoMode.HasValue, "no rigctld: VFO mode unknown")
        End If

        ' The summary is inserted at position 0 only now, when both counters are final.
        out.Insert(0, $"HamlibVfoModeAdvisor tests: {passed} passed, {failed} failed.{vbCrLf}{vbCrLf}")
        RunTests = out.ToString()

    End Function

End Module
End Namespace
