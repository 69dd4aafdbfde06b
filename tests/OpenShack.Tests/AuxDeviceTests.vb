Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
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

    ''' <summary>The module needs the com0com pair COM25/COM26, which only Windows has; without
    ''' it the module reports SKIPPED and so does this test.</summary>
    <SkippableFact>
    Public Sub Kat500Power()
        Dim report = TestKat500Power.RunTests()
        Skip.If(report.Contains("SKIPPED:"), report)
        SelfTestReport.AssertPassed(report)
    End Sub

    ''' <summary>Job: the host reads an amplifier's telemetry off its serial port and passes the
    ''' operator's operate and standby on to it. The KPA500 stand-in of stubs/ runs on a socat
    ''' pseudo-terminal pair, with stubs/ptymodem preloaded (README).</summary>
    <SkippableFact>
    Public Sub AmplifierTelemetryAndStandbyThroughItsPort()
        Skip.IfNot(File.Exists("/usr/bin/socat"), "socat is not installed")
        ' Mono sets DTR and RTS on open, which a pseudo-terminal refuses without stubs/ptymodem.
        Skip.IfNot(If(Environment.GetEnvironmentVariable("LD_PRELOAD"), "").Contains("ptymodem"), "stubs/ptymodem is not preloaded")
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim dir = Path.Combine(Path.GetTempPath(), "aux-kpa-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim hostEnd = Path.Combine(dir, "host")
        Dim deviceEnd = Path.Combine(dir, "device")
        Dim heard As New ConcurrentQueue(Of String)
        Dim payloads As New ConcurrentQueue(Of String)
        Using socat = Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={hostEnd} pty,raw,echo=0,link={deviceEnd}") With {.UseShellExecute = False})
            Assert.True(WaitFor(Function() File.Exists(hostEnd) AndAlso File.Exists(deviceEnd), 5000), "socat made no pseudo-terminal pair")
            Dim info As New ProcessStartInfo("python3", $"""{Path.Combine(root, "stubs", "kpa500", "kpa500_standin.py")}"" {deviceEnd}") With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            Using standIn = Process.Start(info)
                AddHandler standIn.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then heard.Enqueue(e.Data)
                standIn.BeginOutputReadLine()
                Assert.True(WaitFor(Function() heard.Count > 0, 5000), "the stand-in did not start")
                Dim amp As New ClassAuxDevElecraftKpa500(New Kpa500Config With {.Enabled = True, .ComPort = hostEnd})
                amp.SetSlot(2)
                AddHandler amp.AmpModelUpdated, Sub(s, m) payloads.Enqueue(ClassAuxDevicePayload.SerializeAmp(m))
                Try
                    amp.StartAsync().Wait()
                    amp.SendCommandAsync("OPERATE").Wait()
                    Assert.True(WaitFor(Function() payloads.Select(AddressOf ClassAuxDevicePayload.ParseAmp).
                        Any(Function(m) Not m.Standby AndAlso m.OutputPower = 450 AndAlso m.Band = "20M"), 10000),
                        "no telemetry in operate; the stand-in heard: " & String.Join(" | ", heard))
                    amp.SendCommandAsync("STANDBY").Wait()
                    Assert.True(WaitFor(Function() heard.Contains("command ^OS0;"), 5000), "the stand-in heard: " & String.Join(" | ", heard))
                    Assert.True(WaitFor(Function() ClassAuxDevicePayload.ParseAmp(payloads.Last()).Standby, 5000), "no standby read back")
                Finally
                    amp.Stop()
                    standIn.Kill()
                    socat.Kill()
                End Try
            End Using
        End Using
    End Sub

    Private Shared Function WaitFor(condition As Func(Of Boolean), timeoutMs As Integer) As Boolean
        Dim deadline = DateTime.UtcNow.AddMilliseconds(timeoutMs)
        While DateTime.UtcNow < deadline
            If condition() Then Return True
            Thread.Sleep(100)
        End While
        Return condition()
    End Function

    <Fact>
    Public Sub AuxLinkFault()
        SelfTestReport.AssertPassed(TestAuxLinkFault.RunTests())
    End Sub

    <Fact>
    Public Sub DenkoviRelay()
        SelfTestReport.AssertPassed(TestDenkoviRelay.RunTests())
    End Sub

End Class
