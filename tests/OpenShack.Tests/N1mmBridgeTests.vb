Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports CW1

''' <summary>
''' The N1MM+ link: the bridge (002_MorseRunnerStub, under the stand-in window manager of
''' stubs/user32) relays what N1MM+ sends to DX Arena's pipe server and reports its TX state back.
''' The installer's rules are regression piece 13's (ArenaRegressionTests).
''' </summary>
Public Class N1mmBridgeTests

    <Fact>
    Public Sub StubRelaysKeysAndCopyDataToThePipeAndReportsTx()
        Dim stubDir = StubOutputDir()
        Dim windowsDir = Path.Combine(Path.GetTempPath(), "openshack-windows-" & Guid.NewGuid().ToString("N"))
        Dim server = New ClassN1mmBridgeServer()
        Dim hello = New ManualResetEventSlim()
        Dim lines = New BlockingCollection(Of String)()
        AddHandler server.ClientConnected, Sub(radio) If radio = "r1" Then hello.Set()
        AddHandler server.CommandReceived, Sub(radio, verb, arg) lines.Add(verb & " " & arg)
        server.StartServer()
        Dim stub = StartProcess("mono", """" & Path.Combine(stubDir, "MorseRunnerStub.exe") & """ -r1", windowsDir)
        Try
            Assert.True(hello.Wait(20000), "the bridge did not say HELLO r1")
            Dim sender = Sub(args As String) Send(stubDir, windowsDir, args)
            sender("key F1 copy 32775 DL1ABC copy 32778 32 post 32771")
            Dim got = New List(Of String)()
            Dim line As String = Nothing
            While got.Count < 4 AndAlso lines.TryTake(line, 5000)
                got.Add(line)
            End While
            Assert.Equal({"KEY F1", "CALL DL1ABC", "WPM 32", "START CQWW"}, got.ToArray())

            server.SendTx(True)
            Thread.Sleep(300)
            Assert.Equal("1", Send(stubDir, windowsDir, "tx"))
            server.SendTx(False)
            Thread.Sleep(300)
            Assert.Equal("0", Send(stubDir, windowsDir, "tx"))
        Finally
            Try : Send(stubDir, windowsDir, "post 32797") : Catch : End Try
            If Not stub.WaitForExit(5000) Then stub.Kill()
            server.StopServer()
            Try : Directory.Delete(windowsDir, True) : Catch : End Try
        End Try
    End Sub

    ''' <summary>DX Arena with its N1MM+ link on: what N1MM+ sends through the bridge acts on the
    ''' window (the CQ WW run with F1's CQ sent right after its START, the call, the speed the
    ''' session keys, QRN), and the bridge reads TX 1 while the arena keys its CQ and TX 0 after.</summary>
    <Fact>
    Public Sub ArenaLinkActsOnTheRelayedVerbsAndReportsItsTx()
        Dim stubDir = StubOutputDir()
        Dim windowsDir = Path.Combine(Path.GetTempPath(), "openshack-windows-" & Guid.NewGuid().ToString("N"))
        Dim userDir = Path.Combine(Path.GetTempPath(), "openshack-n1mm-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(userDir)
        File.WriteAllText(Path.Combine(userDir, "N1MM Logger.ini"), "[Settings]")
        Assert.Equal("", ClassN1mmBridgeInstaller.Install(userDir))
        ' The arena opens as a user's who has been welcomed, chosen the N1MM+ folder and entered his call.
        Dim saved = ClassContestArenaSettingsStore.Load()
        Dim settings = ClassContestArenaSettingsStore.Load()
        settings.WelcomeDone = True
        settings.N1mmUserDir = userDir
        settings.MyCall = "DL1AAA"
        settings.Wpm = 25
        ClassContestArenaSettingsStore.Save(settings)
        SelfTestReport.OnOwnUiThread(
            Sub()
                Dim stub As Process = Nothing
                Using arena As New FormContestArena()
                    arena.Show()
                    Dim engine = CType(GetType(FormContestArena).GetField("_engine", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(arena), ClassContestArenaEngine)
                    Try
                        arena.ChkN1MMBridge.Checked = True
                        stub = StartProcess("mono", """" & Path.Combine(stubDir, "MorseRunnerStub.exe") & """ -r1", windowsDir)
                        Assert.True(SelfTestReport.Pump(Function() arena.RtbConversation.Text.Contains("N1MM+ CONNECTED (R1)"), 30000), arena.RtbConversation.Text)
                        Send(stubDir, windowsDir, "post 32771")
                        Assert.True(SelfTestReport.Pump(Function() engine.IsRunning, 30000), arena.RtbConversation.Text)
                        ' N1MM+ starts the run again and sends F1 at once.
                        Send(stubDir, windowsDir, "post 32771 key F1")
                        ' The bridge reads TX 1 on its own for 0.8 s after a key; DX Arena's word counts after that.
                        Dim keyed = Stopwatch.StartNew()
                        SelfTestReport.Pump(Function() keyed.ElapsedMilliseconds > 1000, 30000)
                        Assert.True(SelfTestReport.Pump(Function() Send(stubDir, windowsDir, "tx") = "1", 30000), arena.RtbConversation.Text)
                        Assert.True(SelfTestReport.Pump(Function() Send(stubDir, windowsDir, "tx") = "0", 30000), arena.RtbConversation.Text)
                        Send(stubDir, windowsDir, "copy 32775 DL1ABC copy 32778 30 post 32790 32785 1")
                        Assert.True(SelfTestReport.Pump(Function() arena.TxtCall.Text = "DL1ABC" AndAlso arena.SegWpm.DisplayText = "30" AndAlso arena.ChkQrn.Checked, 30000),
                                    $"{arena.TxtCall.Text} {arena.SegWpm.DisplayText} {arena.ChkQrn.Checked}")
                        Assert.Equal(30, engine.ActiveSessionConfig.Wpm)
                    Finally
                        If stub IsNot Nothing Then
                            Try : Send(stubDir, windowsDir, "post 32797") : Catch : End Try
                            If Not stub.WaitForExit(5000) Then stub.Kill()
                        End If
                        arena.ChkN1MMBridge.Checked = False
                        arena.Close()
                        ClassContestArenaSettingsStore.Save(saved)
                        Try : Directory.Delete(windowsDir, True) : Catch : End Try
                        Try : Directory.Delete(userDir, True) : Catch : End Try
                    End Try
                End Using
            End Sub)
    End Sub

    ''' <summary>The stub's own build folder, where the stand-ins of stubs/ are built beside it.</summary>
    Private Shared Function StubOutputDir() As String
        Dim here = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        Dim configuration = here.Parent.Name
        Dim root = here
        While Not Directory.Exists(Path.Combine(root.FullName, "002_MorseRunnerStub"))
            root = root.Parent
        End While
        Return Path.Combine(root.FullName, "002_MorseRunnerStub", "src", "bin", configuration)
    End Function

    Private Shared Function StartProcess(file As String, args As String, windowsDir As String) As Process
        Dim info = New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("OPENSHACK_WINDOWS_DIR") = windowsDir
        Return Process.Start(info)
    End Function

    ''' <summary>Runs the stand-in N1MM+ sender on the bridge's radio window; returns what it printed.</summary>
    Private Shared Function Send(stubDir As String, windowsDir As String, commands As String) As String
        Using p = StartProcess(Path.Combine(stubDir, "n1mm-sender"), """Morse Runner:  R1"" " & commands, windowsDir)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
            Return output.Trim()
        End Using
    End Function

End Class
