Imports System.Text
Imports System.Threading
Imports CW1

''' <summary>Remote station: a host and an operator session connected over the SIPSorcery stand-in.</summary>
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

    <Fact>
    Public Async Function HostAndOperatorConnectAndExchangeCatBytes() As Task
        Dim host As New ClassRemoteWebRtcSession(True, "DL1HOST", "")
        Dim op As New ClassRemoteWebRtcSession(False, "DL2OP", "")
        ' The signaling backend's broadcast, in order: what one end posts, the other receives.
        host.Signaling.Publisher = Function(name, json)
                                      op.Signaling.Receive(json)
                                      Return Task.CompletedTask
                                  End Function
        op.Signaling.Publisher = Function(name, json)
                                    host.Signaling.Receive(json)
                                    Return Task.CompletedTask
                                End Function
        Dim received As New TaskCompletionSource(Of String)()
        Dim log As New StringBuilder()
        AddHandler op.CatDataReceived, Sub(data) received.TrySetResult(Encoding.ASCII.GetString(data))
        Dim note As Action(Of String) = Sub(t)
                                            SyncLock log
                                                log.AppendLine(t)
                                            End SyncLock
                                        End Sub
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
        End Try
    End Function

End Class
