Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports CW1

''' <summary>The Host Simulator: DX Arena as a remote demo station behind Remote Station.</summary>
Public Class HostSimulatorTests

    <Fact>
    Public Sub TestSimEchoTestPasses()
        SelfTestReport.AssertPassed(TestSimEchoTest.RunTests())
    End Sub

    ''' <summary>A CI-V rigctld port at the top of the range leaves the CAT port a valid one below it.</summary>
    <Fact>
    Public Sub CivCatPortStaysInRange()
        Dim settings As New SimHostSettings With {.CivRigctldPort = 65535, .CivCatPort = 65535}
        settings.Normalize()
        Assert.Equal(65534, settings.CivCatPort)
    End Sub

    ''' <summary>
    ''' The Host Simulator publishes its demo station over the backend stand-in and an operator's
    ''' Remote Station connects: he reads the simulated rig's frequency, a CW text from his side
    ''' is keyed by the virtual Box, the band's audio packets reach him, and he picks the contest the
    ''' station hosts from its menu.
    ''' </summary>
    <Fact>
    Public Sub OperatorWorksTheSimulatedStation()
        SelfTestReport.OnOwnUiThread(AddressOf OperatorWorksTheSimulatedStationOnUiThread)
    End Sub

    Private Sub OperatorWorksTheSimulatedStationOnUiThread()
        Dim server As New OpenShackBackend.BackendServer(0)
        server.Start()
        Dim saved = {ClassBackendProfileProvider.GetUserOverrideProfilePath(), ClassRemoteConnectSettingsStore.FilePath, ClassSimHostSettingsStore.FilePath}.
            ToDictionary(Function(p) p, Function(p) If(File.Exists(p), File.ReadAllText(p), Nothing))
        Dim savedCustom = ClassGeneralSettingsStore.UseCustomServers
        Directory.CreateDirectory(Path.GetDirectoryName(saved.Keys(0)))
        File.WriteAllText(saved.Keys(0), "{""SupabaseUrl"":""http://127.0.0.1:" & server.Port & """,""SupabaseAnonKey"":""anon""}")
        ClassGeneralSettingsStore.UseCustomServers = True
        ClassBackendProfileProvider.InvalidateCache()
        ClassRemoteConnectSettingsStore.Save(New ClassRemoteConnectSettings With {.OperatorCallsign = "DL2OP"})
        Dim ports = Enumerable.Range(0, 3).Select(Function(i) New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)).ToList()
        ports.ForEach(Sub(l) l.Start())
        Dim simSettings As New SimHostSettings With {.StationId = "SIMTEST", .Secret = "simsecret123",
            .CivRigctldPort = CType(ports(0).LocalEndpoint, Net.IPEndPoint).Port,
            .CivCatPort = CType(ports(1).LocalEndpoint, Net.IPEndPoint).Port,
            .RigctldPort = CType(ports(2).LocalEndpoint, Net.IPEndPoint).Port}
        ports.ForEach(Sub(l) l.Stop())
        ClassSimHostSettingsStore.Save(simSettings)
        Dim helpers As New List(Of Process)
        Dim simulator As New FormRemoteHostSimulator()
        Dim host As FormRemoteConnect = Nothing
        Dim client As FormRemoteConnect = Nothing
        Try
            simulator.Show()
            simulator.BeginAutoStart()
            Dim controllerOf = Function() CType(GetType(FormRemoteHostSimulator).GetField("_controller", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(simulator), ClassSimHostController)
            Assert.True(Pump(Function() controllerOf() IsNot Nothing AndAlso controllerOf().IsAttached, 15000), "The simulator did not start: " & simulator.LblStatus.Text)
            Dim controller = controllerOf()
            host = FormRemoteConnect.ActiveInstance
            Assert.True(Pump(Function() host.IsSignalingUp, 10000), "The demo station was not published.")
            ' Debian's Hamlib 4.5.4 has no IC-7760 (model 3092) and takes a network Icom for its UDP
            ' protocol: its IC-7610 driver at the IC-7760's CI-V address stands in, on a pty to the rig.
            Dim pty = Path.Combine(Path.GetTempPath(), "ic7760-" & Guid.NewGuid().ToString("N"))
            helpers.Add(Process.Start(New ProcessStartInfo("socat", $"pty,link={pty},raw,echo=0 tcp:127.0.0.1:{simSettings.CivRigctldPort}") With {.UseShellExecute = False}))
            Assert.True(Pump(Function() File.Exists(pty), 5000), "socat made no pty.")
            helpers.Add(Process.Start(New ProcessStartInfo("rigctld", $"-m 3078 -c 0xB2 -r {pty} -t {simSettings.RigctldPort} -T 127.0.0.1 --vfo") With {.UseShellExecute = False}))
            Dim logOf = Function(f As FormRemoteConnect) CType(GetType(FormRemoteConnect).GetField("txtLog", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), TextBox).Text
            Assert.True(Pump(Function() logOf(host).Contains($"rigctld at 127.0.0.1:{simSettings.RigctldPort} connected"), 12000), "The station's rig link did not come up:" & vbLf & logOf(host))

            client = New FormRemoteConnect()
            client.Show()
            client.cmbInstanceRole.SelectedItem = "Client"
            client.txtStationId.Text = "SIMTEST" : client.txtSecret.Text = "simsecret123"
            client.btnConnect.PerformClick()
            Const Fields = BindingFlags.NonPublic Or BindingFlags.Instance
            Dim panelHz = Function()
                              Dim panel = GetType(FormRemoteConnect).GetField("_panel", Fields).GetValue(client)
                              Return If(panel Is Nothing, 0L, CLng(GetType(FormRemoteControlV2).GetField("_vfoAHz", Fields).GetValue(panel)))
                          End Function
            Assert.True(Pump(Function() panelHz() > 0 AndAlso panelHz() = controller.FrequencyHz, 30000),
                        $"The operator's rig panel shows {panelHz()} Hz, the simulated rig is on {controller.FrequencyHz} Hz." & vbLf &
                        "Operator:" & vbLf & logOf(client) & vbLf & "Host:" & vbLf & logOf(host))
            Assert.True(Pump(Function() controller.EngineRunning AndAlso controller.OperatorCallsign = "DL2OP", 10000), "The band did not start for the operator.")

            ' The operator's Box link carries his CW text to the station's (virtual) Box.
            Dim opSession = CType(GetType(FormRemoteConnect).GetField("_session", Fields).GetValue(client), ClassRemoteWebRtcSession)
            Assert.True(opSession.SendDl2ccData(Encoding.ASCII.GetBytes("SEND:CQ TEST DL2OP" & vbCrLf)), "The Box link is not open.")
            Assert.True(Pump(Function() controller.TextsKeyed >= 1, 5000), "The CW text did not reach the station.")

            Assert.True(Pump(Function() opSession.AudioLossStats.GetSnapshot().Received >= 25, 10000),
                        $"audio packets counted: {opSession.AudioLossStats.GetSnapshot().Received} (sent {controller.AudioFramesSent})")

            ' The station's contest menu opens the operator's contest picker; his pick switches the station's contest.
            Dim picker As FormRemoteDemoContest = Nothing
            Assert.True(Pump(Function()
                                 picker = Application.OpenForms.OfType(Of FormRemoteDemoContest)().FirstOrDefault()
                                 Return picker IsNot Nothing
                             End Function, 10000), "The operator was offered no contest menu.")
            picker.FlowContests.Controls.OfType(Of RadioButton)().First(Function(r) CStr(r.Tag) = "wpx").Checked = True
            picker.BtnUse.PerformClick()
            Assert.True(Pump(Function() controller.ActiveContestId = "wpx", 5000), "The station hosts " & controller.ActiveContestId & ", not the operator's pick.")
        Finally
            client?.Close()
            simulator.Close()
            Pump(Function() False, 1500)
            host?.Close()
            For Each helper In helpers
                Try
                    helper.Kill()
                Catch
                End Try
            Next
            server.Stop()
            ClassGeneralSettingsStore.UseCustomServers = savedCustom
            For Each entry In saved
                If entry.Value Is Nothing Then File.Delete(entry.Key) Else File.WriteAllText(entry.Key, entry.Value)
            Next
            ClassBackendProfileProvider.InvalidateCache()
        End Try
    End Sub

End Class
