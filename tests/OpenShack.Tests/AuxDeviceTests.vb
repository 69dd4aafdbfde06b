Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports CW1

''' <summary>The aux devices' first-commit self-test modules, and the aux device jobs.</summary>
Public Class AuxDeviceTests

    <Fact>
    Public Sub AcomProtocol()
        SelfTestReport.AssertPassed(TestAcomProtocol.RunTests())
    End Sub

    <Fact>
    Public Sub AcomAdapters()
        SelfTestReport.AssertPassed(TestAcomAdapters.RunTests())
    End Sub

    <Fact>
    Public Sub MicroHamStackMax()
        SelfTestReport.AssertPassed(TestMicroHamStackMax.RunTests())
    End Sub

    ''' <summary>The module on the com0com pair COM25/COM26, which stubs/com0com makes in the test
    ''' folder and registers in Mono's registry (README); where the port is held, the module reports
    ''' SKIPPED and so does this test.</summary>
    <SkippableFact>
    Public Sub Kat500Power()
        Dim registry = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        Skip.If(Not File.Exists("/usr/bin/socat") OrElse String.IsNullOrEmpty(registry), "needs socat and MONO_REGISTRY_PATH")
        Dim script = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "com0com", "com0com-pairs.sh"))
        Dim pairs = Process.Start(New ProcessStartInfo("sh", $"""{script}"" ""{Environment.CurrentDirectory}"" ""{registry}"" 25:26") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' "pair <id> COM25<->COM26"; the pair runs on in the background until its id is killed.
        Dim holder = pairs.StandardOutput.ReadLine().Split(" "c)(1)
        pairs.WaitForExit(5000)
        Try
            Pump(Function() File.Exists("COM25") AndAlso File.Exists("COM26"), 5000)
            Dim report = TestKat500Power.RunTests()
            Skip.If(report.Contains("SKIPPED:"), report)
            SelfTestReport.AssertPassed(report)
        Finally
            Process.Start("kill", holder).WaitForExit()
        End Try
    End Sub

    ''' <summary>Job: the aux device window shows an amplifier's telemetry that the host's hub
    ''' reads from the KPA500 stand-in of stubs/ on a socat pseudo-terminal pair (stubs/ptymodem
    ''' preloaded, README), and its Operate and Standby buttons reach the stand-in.</summary>
    <SkippableFact>
    Public Sub AuxWindowShowsAmplifierAndSendsStandby()
        Skip.IfNot(File.Exists("/usr/bin/socat"), "socat is not installed")
        Skip.IfNot(If(Environment.GetEnvironmentVariable("LD_PRELOAD"), "").Contains("ptymodem"), "stubs/ptymodem is not preloaded")
        SelfTestReport.OnOwnUiThread(
            Sub()
            Dim root = AppDomain.CurrentDomain.BaseDirectory
            While Not Directory.Exists(Path.Combine(root, "stubs"))
                root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
            End While
            Dim dir = Path.Combine(Path.GetTempPath(), "aux-kpa-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Dim hostEnd = Path.Combine(dir, "host")
            Dim deviceEnd = Path.Combine(dir, "device")
            Dim heard As New ConcurrentQueue(Of String)
            Using socat = Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={hostEnd} pty,raw,echo=0,link={deviceEnd}") With {.UseShellExecute = False})
                Assert.True(Pump(Function() File.Exists(hostEnd) AndAlso File.Exists(deviceEnd), 5000), "socat made no pseudo-terminal pair")
                Using standIn = Process.Start(New ProcessStartInfo("python3", $"""{Path.Combine(root, "stubs", "kpa500", "kpa500_standin.py")}"" {deviceEnd}") With {
                        .UseShellExecute = False, .RedirectStandardOutput = True})
                    AddHandler standIn.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then heard.Enqueue(e.Data)
                    standIn.BeginOutputReadLine()
                    Assert.True(Pump(Function() heard.Count > 0, 5000), "the stand-in did not start")
                    Dim hub As New ClassRemoteAuxDeviceHub()
                    Dim settings As New ClassAuxDeviceSettings()
                    settings.ElecraftKpa500 = New Kpa500Config With {.Enabled = True, .ComPort = hostEnd}
                    Using form As New FormRemoteConnectAuxDevice(2, New HubSink(hub)) With {
                            .StartPosition = FormStartPosition.Manual, .Location = New System.Drawing.Point(-4000, -4000), .ShowInTaskbar = False}
                        AddHandler hub.PayloadReadyToSend, Sub(p) If p.StartsWith("AMP_2:", StringComparison.Ordinal) Then form.UpdateFromPayload(p)
                        form.Show()
                        Try
                            hub.StartAsync(settings).Wait()
                            Assert.True(Pump(Function() form.tabControl1.SelectedTab Is form.tabKpaOnly, 5000), "no KPA500 page")
                            Click(form.btnKpaOnlyOperate)
                            Assert.True(Pump(Function() form.lblKpaOnlyStatus.Text = "OPERATE" AndAlso form.barKpaOnlyPwr.ValueText = "450 W", 10000),
                                        $"no telemetry shown: {form.lblKpaOnlyStatus.Text}, {form.barKpaOnlyPwr.ValueText}")
                            Assert.Equal("Band: 20M", form.lblKpaOnlyBand.Text)
                            Click(form.btnKpaOnlyStandby)
                            Assert.True(Pump(Function() heard.Contains("command ^OS0;") AndAlso form.lblKpaOnlyStatus.Text = "STANDBY", 5000),
                                        "the stand-in heard: " & String.Join(" | ", heard))
                        Finally
                            hub.Stop(False)
                            standIn.Kill()
                            socat.Kill()
                        End Try
                    End Using
                End Using
            End Using
            End Sub)
    End Sub

    Private Shared Sub Click(button As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(button, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>A SHUTDOWN that cannot be sent shows its failure, not a request in progress.</summary>
    <Fact>
    Public Sub ShutdownWindowShowsAFailedSend()
        Using form As New FormRemoteConnectShutdown(1, New FailingSink())
            Click(form.btnShutdown)
            Assert.Contains("send SHUTDOWN failed: link down", form.lblStatus.Text)
        End Using
    End Sub

    Private Class FailingSink
        Implements IAuxDevCommandSink
        Public Function SendAuxDevAsync(payload As String) As Task Implements IAuxDevCommandSink.SendAuxDevAsync
            Return Task.FromException(New IOException("link down"))
        End Function
    End Class

    ''' <summary>The host end of the window's commands: they go to the hub's adapters.</summary>
    Private Class HubSink
        Implements IAuxDevCommandSink
        Private ReadOnly _hub As ClassRemoteAuxDeviceHub
        Public Sub New(hub As ClassRemoteAuxDeviceHub)
            _hub = hub
        End Sub
        Public Function SendAuxDevAsync(payload As String) As Task Implements IAuxDevCommandSink.SendAuxDevAsync
            Return _hub.SendCommandAsync(payload)
        End Function
    End Class

    ''' <summary>The ACOM 2000A's port is lost while the amplifier is ready and the reopened port stays
    ''' silent: the amplifier shows OFF, not a stale OK.</summary>
    <Fact>
    Public Sub Acom2000AShowsOffAfterPortLost()
        Dim amp As New Acom2000AOnLostPort()
        Dim last As AuxAmpModel = Nothing
        AddHandler amp.AmpModelUpdated, Sub(sender, model) last = model
        Dim t0 = Date.UtcNow
        amp.ProcessReceived(New Byte() {255, &H41, &H4C, 0}, 4, t0)
        Assert.Equal("OK", last.Fault)
        amp.LosePort()
        amp.Tick(t0.AddSeconds(30))
        Assert.Equal("OFF", last.Fault)
    End Sub

    Private Class Acom2000AOnLostPort
        Inherits ClassAuxDevAcom2000A
        Public Sub New()
            MyBase.New(Nothing)
        End Sub
        Public Sub LosePort()
            OnPortUnavailable("COM9 lost")
        End Sub
    End Class

    <Fact>
    Public Sub AuxLinkFault()
        SelfTestReport.AssertPassed(TestAuxLinkFault.RunTests())
    End Sub

    <Fact>
    Public Sub AuxAntennaFault()
        SelfTestReport.OnOwnUiThread(Sub() SelfTestReport.AssertPassed(TestAuxAntennaFault.RunTests()))
    End Sub

    <Fact>
    Public Sub RotatorHoldTurn()
        SelfTestReport.OnOwnUiThread(Sub() SelfTestReport.AssertPassed(TestRotatorHoldTurn.RunTests()))
    End Sub

    <Fact>
    Public Sub DenkoviRelay()
        SelfTestReport.AssertPassed(TestDenkoviRelay.RunTests())
    End Sub

End Class
