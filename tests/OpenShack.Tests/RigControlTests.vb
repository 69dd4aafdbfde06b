Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports CW1

''' <summary>Rig control: the rigctld command hub, CAT and the vendor extensions.</summary>
Public Class RigControlTests

    <Fact>
    Public Sub RigctldCommandHub()
        SelfTestReport.AssertPassed(TestRigctldCommandHub.RunTests())
    End Sub

    <Fact>
    Public Sub IcomVendorExtension()
        SelfTestReport.AssertPassed(TestIcomVendorExtension.RunTests())
    End Sub

    <Fact>
    Public Sub RemoteControlReplyParser()
        SelfTestReport.AssertPassed(TestRemoteControlReplyParser.RunTests())
    End Sub

    <Fact>
    Public Sub ElecraftVendorExtension()
        SelfTestReport.AssertPassed(TestElecraftVendorExtension.RunTests())
    End Sub

    <Fact>
    Public Sub FlexVendorExtension()
        SelfTestReport.AssertPassed(TestFlexVendorExtension.RunTests())
    End Sub

    <Fact>
    Public Sub IcomWaterfallSources()
        SelfTestReport.AssertPassed(TestIcomWaterfallSources.RunTests())
    End Sub

    <Fact>
    Public Sub RemoteControlV2DigiSelLayout()
        SelfTestReport.OnOwnUiThread(Sub() SelfTestReport.AssertPassed(TestRemoteControlV2DigiSelLayout.RunTests()))
    End Sub

    <Fact>
    Public Sub RemoteControlV2VfoArrows()
        SelfTestReport.OnOwnUiThread(Sub() SelfTestReport.AssertPassed(TestRemoteControlV2VfoArrows.RunTests()))
    End Sub

    ''' <summary>Starts Hamlib's dummy rig on a free loopback port.</summary>
    Private Shared Function StartDummyRig(ByRef port As Integer, Optional vfoMode As Boolean = False) As Process
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return ClassRigctldProcessManager.StartRigctld($"-m 1{If(vfoMode, " --vfo", "")} -T 127.0.0.1 -t {port}")
    End Function

    ''' <summary>What Hamlib's rigctl reads back from the rig.</summary>
    Private Shared Function RigctlRead(port As Integer, command As String) As String
        Dim rigctl = Process.Start(New ProcessStartInfo(ClassRigctldProcessManager.HamlibToolPath("rigctl"), $"-m 2 -r 127.0.0.1:{port} {command}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output = rigctl.StandardOutput.ReadToEnd().Trim()
        rigctl.WaitForExit()
        Return output
    End Function

    ''' <summary>
    ''' A QSY through the hub reaches Hamlib's dummy rig: rigctl reads the new frequency back. With
    ''' --vfo the hub adds the VFO argument that the consumer leaves out.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub QsyThroughHubSetsRigctldFrequency(vfoMode As Boolean)
        Dim port As Integer
        Using rigctld = StartDummyRig(port, vfoMode)
            Try
                Dim hub As New ClassRigctldCommandHub()
                Dim replies As New Concurrent.ConcurrentQueue(Of String)
                hub.RegisterConsumer("Cluster", Sub(data, command) replies.Enqueue(command & "=" & Encoding.ASCII.GetString(data)))
                Dim backend As ClassRigctldBackend = Nothing
                For attempt = 1 To 50
                    Try
                        backend = ClassRigctldBackend.ConnectAsync(hub, "127.0.0.1", port).GetAwaiter().GetResult()
                        Exit For
                    Catch ex As SocketException
                        Threading.Thread.Sleep(100)
                    End Try
                Next
                hub.SendCommand("Cluster", Encoding.ASCII.GetBytes("F 7025000" & vbLf & "+f" & vbLf))
                Dim until = DateTime.UtcNow.AddSeconds(10)
                While replies.Count < 2 AndAlso DateTime.UtcNow < until
                    Threading.Thread.Sleep(20)
                End While
                Assert.Equal(7025000L, hub.GetCachedVfoAFrequency())
                Assert.Contains(replies, Function(r) r.StartsWith("+f=get_freq:") AndAlso r.Contains("Frequency: 7025000"))
                backend.Close()
                Assert.Equal("7025000", RigctlRead(port, "f"))
            Finally
                rigctld.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Remote Station's rig panel on the session's hub, joined as FormRemoteConnect joins it: it shows
    ''' the rig's frequency when it opens, and a QSY from it tunes the rig (read back with rigctl).
    ''' </summary>
    <Fact>
    Public Sub RigPanelReadsAndTunesRigThroughHub()
        Dim port As Integer
        Using rigctld = StartDummyRig(port)
            Try
                SelfTestReport.OnOwnUiThread(
                    Sub()
                        Dim hub As New ClassRigctldCommandHub()
                        Dim panel As FormRemoteControlV2 = Nothing
                        hub.RegisterConsumer("rig-panel", Sub(reply, name) panel?.HandleRigDataReceived(reply))
                        panel = New FormRemoteControlV2(Sub(bytes) hub.SendCommand("rig-panel", bytes))
                        panel.SetCommandHub(hub)
                        Dim backend = ConnectBackend(hub, port)
                        Dim readout = CType(GetType(FormRemoteControlV2).GetField("_vfoAReadout", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(panel), ClassRemoteControlV2SegmentDisplay)
                        Try
                            panel.Show()
                            Dim until = DateTime.UtcNow.AddSeconds(10)
                            While readout.DisplayText <> "145.000.000" AndAlso DateTime.UtcNow < until
                                Windows.Forms.Application.DoEvents()
                                Threading.Thread.Sleep(20)
                            End While
                            Assert.Equal("145.000.000", readout.DisplayText)
                            panel.QSY(7030000)
                            until = DateTime.UtcNow.AddSeconds(10)
                            While hub.IsFrequencySetPending() AndAlso DateTime.UtcNow < until
                                Threading.Thread.Sleep(20)
                            End While
                            Assert.Equal("7030000", RigctlRead(port, "f"))
                        Finally
                            panel.Close()
                            backend.Close()
                        End Try
                    End Sub)
            Finally
                rigctld.Kill()
            End Try
        End Using
    End Sub

    Private Shared Function ConnectBackend(hub As ClassRigctldCommandHub, port As Integer) As ClassRigctldBackend
        For attempt = 1 To 50
            Try
                Return ClassRigctldBackend.ConnectAsync(hub, "127.0.0.1", port).GetAwaiter().GetResult()
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return ClassRigctldBackend.ConnectAsync(hub, "127.0.0.1", port).GetAwaiter().GetResult()
    End Function

    ''' <summary>The remote station host reads the rig through its tap, and a QSY request tunes it (frequency and mode).</summary>
    <Fact>
    Public Sub HostTapReadsRigAndQsyTunesIt()
        Dim port As Integer
        Using rigctld = StartDummyRig(port)
            Dim tap As New ClassHostRigFrequencyTap() With {.TrackMode = True}
            Try
                tap.Configure("127.0.0.1", port)
                tap.Start()
                Dim until = DateTime.UtcNow.AddSeconds(10)
                While Not tap.IsRigAnswering() AndAlso DateTime.UtcNow < until
                    Threading.Thread.Sleep(50)
                End While
                Assert.True(tap.IsRigAnswering())
                Assert.Equal(145000000L, tap.GetCurrentFrequencyHz())
                Assert.Equal("", tap.RequestQsyAsync(7030000, "CW", Threading.CancellationToken.None).GetAwaiter().GetResult())
                Assert.Equal("7030000", RigctlRead(port, "f"))
                Assert.StartsWith("CW", RigctlRead(port, "m"))
                Assert.Contains("out of range", tap.RequestQsyAsync(5, "CW", Threading.CancellationToken.None).GetAwaiter().GetResult())
            Finally
                tap.Stop()
                rigctld.Kill()
            End Try
        End Using
    End Sub

End Class
