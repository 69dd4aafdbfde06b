Imports System.Text
Imports System.Threading
Imports CW1

''' <summary>Remote station: sessions, presence and the Wavelog gateway, over the backend and SIPSorcery stand-ins.</summary>
Public Class RemoteStationTests

    <Fact>
    Public Sub TestRemoteAudioLossStatsPasses()
        SelfTestReport.AssertPassed(TestRemoteAudioLossStats.RunTests())
    End Sub

    <Fact>
    Public Sub TestWavelogGatewayPasses()
        SelfTestReport.AssertPassed(TestWavelogGateway.RunTests())
    End Sub

    <Fact>
    Public Sub TestRemoteControlV2PreampReadbackPasses()
        SelfTestReport.AssertPassed(TestRemoteControlV2PreampReadback.RunTests())
    End Sub

    <Fact>
    Public Sub TestPresenceMonitorRefreshPasses()
        SelfTestReport.AssertPassed(TestPresenceMonitorRefresh.RunTests())
    End Sub

    ''' <summary>The live roster refresh, with the signaling backend's broadcast kept in this process.</summary>
    <Fact>
    Public Sub TestPresenceMonitorRefreshLivePasses()
        ClassRemoteSignalingClient.Backend = Function(name, json)
                                                 ClassRemoteSignalingClient.Deliver(name, json)
                                                 Return Task.CompletedTask
                                             End Function
        Try
            SelfTestReport.AssertPassed(TestPresenceMonitorRefresh.RunLiveTest())
        Finally
            ClassRemoteSignalingClient.Backend = Nothing
        End Try
    End Sub

    ''' <summary>A host and an operator meet over the backend stand-in and the SIPSorcery stand-in; CAT bytes reach the operator.</summary>
    <Fact>
    Public Async Function HostAndOperatorConnectAndExchangeCatBytes() As Task
        Dim server As New OpenShackBackend.BackendServer(0)
        server.Start()
        Dim url = $"http://127.0.0.1:{server.Port}"
        Dim hostBackend As New ClassRemoteSignalingBackend(url, "anon")
        Dim opBackend As New ClassRemoteSignalingBackend(url, "anon")
        Dim host As New ClassRemoteWebRtcSession(True, "DL1HOST", "")
        Dim op As New ClassRemoteWebRtcSession(False, "DL2OP", "")
        hostBackend.Connect(host.Signaling)
        opBackend.Connect(op.Signaling)
        Dim received As New TaskCompletionSource(Of String)()
        Dim log As New StringBuilder()
        Dim note As Action(Of String) = Sub(t)
                                            SyncLock log
                                                log.AppendLine(t)
                                            End SyncLock
                                        End Sub
        AddHandler op.CatDataReceived, Sub(data) received.TrySetResult(Encoding.ASCII.GetString(data))
        AddHandler host.SessionStateChanged, Sub(t) note("host: " & t)
        AddHandler op.SessionStateChanged, Sub(t) note("op: " & t)
        Dim stationChannel = "test-" & Guid.NewGuid().ToString("N")
        Try
            Assert.True(Await host.ConnectAsync(stationChannel))
            Assert.True(Await op.ConnectAsync(stationChannel))
            Dim deadline = DateTime.UtcNow.AddSeconds(20)
            While Not host.SendCatData(Encoding.ASCII.GetBytes("FA00007025000;")) AndAlso DateTime.UtcNow < deadline
                Await Task.Delay(100)
            End While
            Dim done = Await Task.WhenAny(received.Task, Task.Delay(5000))
            Assert.True(done Is received.Task, "No CAT bytes arrived." & vbLf & log.ToString())
            Assert.Equal("FA00007025000;", received.Task.Result)
            Assert.True(op.IsOneToOneEstablished)
        Finally
            op.DisconnectAsync().Wait(3000)
            host.DisconnectAsync().Wait(3000)
            opBackend.Dispose()
            hostBackend.Dispose()
            server.Stop()
        End Try
    End Function

End Class
