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
    Public Sub ElecraftVendorExtension()
        SelfTestReport.AssertPassed(TestElecraftVendorExtension.RunTests())
    End Sub

    ''' <summary>A QSY through the hub reaches Hamlib's dummy rig: rigctl reads the new frequency back.</summary>
    <Fact>
    Public Sub QsyThroughHubSetsRigctldFrequency()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Using rigctld = ClassRigctldProcessManager.StartRigctld($"-m 1 -T 127.0.0.1 -t {port}")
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

                Dim rigctl = Process.Start(New ProcessStartInfo(ClassRigctldProcessManager.HamlibToolPath("rigctl"), $"-m 2 -r 127.0.0.1:{port} f") With {
                    .UseShellExecute = False, .RedirectStandardOutput = True})
                Dim readBack = rigctl.StandardOutput.ReadToEnd().Trim()
                rigctl.WaitForExit()
                Assert.Equal("7025000", readBack)
            Finally
                rigctld.Kill()
            End Try
        End Using
    End Sub

End Class
