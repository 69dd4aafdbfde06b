Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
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
    Public Sub TestRemoteConnectSettingsLoadPasses()
        SelfTestReport.AssertPassed(TestRemoteConnectSettingsLoad.RunTests())
    End Sub

    <Fact>
    Public Sub TestRemoteConnectLayoutPasses()
        OnUiThreadKeepingContext(AddressOf TestRemoteConnectLayout.RunTests)
    End Sub

    <Fact>
    Public Sub TestSerialKeyingLayoutPasses()
        OnUiThreadKeepingContext(AddressOf TestSerialKeyingLayout.RunTests)
    End Sub

    <Fact>
    Public Sub TestAudioCardLayoutPasses()
        OnUiThreadKeepingContext(AddressOf TestAudioCardLayout.RunTests)
    End Sub

    <Fact>
    Public Sub TestBoxQuickSettingsPasses()
        OnUiThreadKeepingContext(AddressOf TestBoxQuickSettings.RunTests)
    End Sub

    <Fact>
    Public Sub TestBoxBatteryStatusPasses()
        OnUiThreadKeepingContext(AddressOf TestBoxBatteryStatus.RunTests)
    End Sub

    ''' <summary>Box Settings: XMIT pressed again while the first is still on, then RX: the PTT switch,
    ''' off before the first XMIT, is off again.</summary>
    <Fact>
    Public Sub BoxSettingsXmitTwiceThenRxSwitchesPttOff()
        SelfTestReport.OnOwnUiThread(
            Sub()
                Dim members = BindingFlags.Instance Or BindingFlags.NonPublic
                Dim click = Sub(form As FormHardwareSettings, handler As String)
                                GetType(FormHardwareSettings).GetMethod(handler, members).Invoke(form, {Nothing, EventArgs.Empty})
                                SelfTestReport.Pump(Function() False, 400)
                            End Sub
                Dim saved = (ClassGeneralSettingsStore.DoNotUseRENREDEXBox, ClassGeneralSettingsStore.SuspendDiskWritesForTests)
                ClassGeneralSettingsStore.SuspendDiskWritesForTests = True
                ClassGeneralSettingsStore.DoNotUseRENREDEXBox = True
                Try
                    Using form As New FormHardwareSettings() With {.StartPosition = FormStartPosition.Manual, .Location = New Drawing.Point(-4000, -4000)}
                        form.Show()
                        form.swPtt.Checked = False
                        GetType(FormHardwareSettings).GetField("_isConnected", members).SetValue(form, True)
                        form.nudPttDuration.Value = 30
                        click(form, "btnPttApply_Click")
                        click(form, "btnPttApply_Click")
                        click(form, "btnPttRx_Click")
                        Assert.False(form.swPtt.Checked)
                    End Using
                Finally
                    ClassGeneralSettingsStore.DoNotUseRENREDEXBox = saved.Item1
                    ClassGeneralSettingsStore.SuspendDiskWritesForTests = saved.Item2
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub TestCwKeyingRxMutePasses()
        OnUiThreadKeepingContext(AddressOf TestCwKeyingRxMute.RunTests)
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

    ''' <summary>A host and an operator meet over the backend stand-in and the SIPSorcery stand-in; CAT bytes and audio packets reach the operator.</summary>
    <Fact>
    Public Async Function HostAndOperatorExchangeCatBytesAndAudio() As Task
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
            ' 20 ms frames of a 600 Hz tone go out as Opus in RTP; the operator decodes and counts them.
            Dim heard = 0
            AddHandler op.InboundAudioReceived, Sub(pcm, count, rate, channels) Interlocked.Increment(heard)
            Dim frame(1919) As Byte
            For i = 0 To 959
                Dim v = CShort(8000 * Math.Sin(2 * Math.PI * 600 * i / 48000))
                frame(2 * i) = CByte(v And &HFF) : frame(2 * i + 1) = CByte((v >> 8) And &HFF)
            Next
            For i = 1 To 25
                host.SendAudioFrame(frame, 48000, 1)
                Await Task.Delay(20)
            Next
            Await Task.Delay(500)
            Assert.True(op.AudioLossStats.GetSnapshot().Received >= 20, "audio packets counted: " & op.AudioLossStats.GetSnapshot().Received)
            Assert.True(heard >= 20, "audio frames decoded: " & heard)
        Finally
            op.DisconnectAsync().Wait(3000)
            host.DisconnectAsync().Wait(3000)
            opBackend.Dispose()
            hostBackend.Dispose()
            server.Stop()
        End Try
    End Function

    ''' <summary>
    ''' Two Remote Station windows, host and operator, meet over the backend stand-in; the host's
    ''' rig is Hamlib's dummy rig behind rigctld. The operator reads its frequency and tunes it.
    ''' </summary>
    <Fact>
    Public Sub OperatorReadsAndTunesTheHostRig()
        SelfTestReport.OnOwnUiThread(AddressOf OperatorReadsAndTunesTheHostRigOnUiThread)
    End Sub

    Private Sub OperatorReadsAndTunesTheHostRigOnUiThread()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim rig = Process.Start(New ProcessStartInfo("rigctld", "-m 1 -T 127.0.0.1 -t " & port) With {.UseShellExecute = False})
        Try
            WithHostAndOperator(port,
                Sub(host, client, logs)
                    Assert.True(Pump(Function() FormRemoteConnect.GetCurrentVfoHz() > 0, 15000),
                                "The operator never read the rig's frequency." & vbLf & logs())
                    Assert.True(FormRemoteConnect.TryQSY(7025000), "QSY refused.")
                    Assert.True(Pump(Function() FormRemoteConnect.GetCurrentVfoHz() = 7025000, 5000),
                                $"After the QSY the rig reads {FormRemoteConnect.GetCurrentVfoHz()} Hz.")
                End Sub)
        Finally
            Try
                rig.Kill()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' CW text from the operator's Box (the Box service of Keyer and CW Link, on the network Box
    ''' of the hardware settings) goes through both Remote Station windows, relayed from the
    ''' session's start, to the station's virtual Box, which keys it.
    ''' </summary>
    <Fact>
    Public Sub OperatorBoxTextIsKeyedByTheHostBox()
        Dim saved = (ClassGeneralSettingsStore.HardwareConnectThroughNetwork, ClassGeneralSettingsStore.HardwareIPAddress, ClassGeneralSettingsStore.DoNotUseRENREDEXBox)
        ClassGeneralSettingsStore.HardwareConnectThroughNetwork = True
        ClassGeneralSettingsStore.HardwareIPAddress = "127.0.0.1"
        ClassGeneralSettingsStore.DoNotUseRENREDEXBox = False
        Dim deskBox As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, ClassHardware.NETWORK_PORT)
        deskBox.Start()
        Try
            SelfTestReport.OnOwnUiThread(
                Sub()
                    Using stationBox As New ClassSimBox(Function() 25, Nothing)
                        WithHostAndOperator(0,
                            Sub(host, client, logs)
                                Assert.True(Pump(Function() deskBox.Pending(), 20000), "The operator's session did not open his Box." & vbLf & logs())
                                Using link = deskBox.AcceptTcpClient()
                                    Assert.True(host.StartBoxRelay(stationBox, "virtual Box"))
                                    Dim line = Encoding.ASCII.GetBytes("SENDWPM:25:CQ TEST" & vbLf)
                                    Assert.True(Pump(Function()
                                                         link.GetStream().Write(line, 0, line.Length)
                                                         Return Pump(Function() stationBox.TextsKeyed > 0, 300)
                                                     End Function, 20000),
                                                "The station's Box keyed no text." & vbLf & logs())
                                End Using
                            End Sub)
                    End Using
                End Sub)
        Finally
            deskBox.Stop()
            ClassRenredexBoxService.Instance.Disconnect()
            ClassGeneralSettingsStore.HardwareConnectThroughNetwork = saved.Item1
            ClassGeneralSettingsStore.HardwareIPAddress = saved.Item2
            ClassGeneralSettingsStore.DoNotUseRENREDEXBox = saved.Item3
        End Try
    End Sub

    ''' <summary>The station's receive audio (CW keyed at 20 WPM) reaches the operator's Audio Decoder in remote audio mode, which reads it.</summary>
    <Fact>
    Public Sub StationAudioIsDecodedByTheOperatorsAudioDecoder()
        SelfTestReport.OnOwnUiThread(
            Sub()
                WithHostAndOperator(0,
                    Sub(host, client, logs)
                        Dim sessionOf = Function(f As FormRemoteConnect) CType(GetType(FormRemoteConnect).GetField("_session", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), ClassRemoteWebRtcSession)
                        Dim decoder As New FormAudioDecoder()
                        Try
                            decoder.Show()
                            Assert.True(Pump(Function() sessionOf(client)?.IsOneToOneEstablished, 20000), "No session." & vbLf & logs())
                            Assert.True(Pump(Function() decoder.cbRemoteAudio.Visible, 3000), "The decoder offers no remote audio.")
                            decoder.cbRemoteAudio.Checked = True
                            Pump(Function() False, 1200)
                            ' 60 ms units of a 600 Hz tone: TEST TEST, then a second of silence.
                            Dim keyed As New List(Of Boolean)
                            For Each c In "- . ... -   - . ... -"
                                Select Case c
                                    Case "-"c : keyed.AddRange({True, True, True, False})
                                    Case "."c : keyed.AddRange({True, False})
                                    Case Else : keyed.AddRange({False, False})
                                End Select
                            Next
                            keyed.AddRange(Enumerable.Repeat(False, 17))
                            Dim samples = keyed.SelectMany(Function(k) Enumerable.Repeat(k, 2880)).ToArray()
                            Dim hostSession = sessionOf(host)
                            ' Live audio comes at the clock's pace: each 20 ms frame goes out when its time is due.
                            Dim pace = Stopwatch.StartNew()
                            For start = 0 To samples.Length - 960 Step 960
                                Dim frame(1919) As Byte
                                For i = 0 To 959
                                    Dim n = start + i
                                    Dim v = If(samples(n), CShort(9000 * Math.Sin(2 * Math.PI * 600 * n / 48000)), 0S)
                                    frame(2 * i) = CByte(v And &HFF) : frame(2 * i + 1) = CByte((v >> 8) And &HFF)
                                Next
                                hostSession.SendAudioFrame(frame, 48000, 1)
                                Dim due = (start \ 960 + 1) * 20
                                Pump(Function() pace.ElapsedMilliseconds >= due, 1000)
                            Next
                            Assert.True(Pump(Function() decoder.txtDecoded.Text.Contains("TEST TEST"), 8000), "Decoded: '" & decoder.txtDecoded.Text & "'")
                        Finally
                            decoder.Close()
                        End Try
                    End Sub)
            End Sub)
    End Sub

    ''' <summary>An operator who joins a running station, whose KPA500 (its port missing) announced
    ''' its state before he was there, gets the amplifier's aux device window with that state.</summary>
    <Fact>
    Public Sub OperatorWhoJoinsLaterGetsTheStationsAuxDevices()
        SelfTestReport.OnOwnUiThread(
            Sub()
                WithHostAndOperator(0,
                    Sub(host, client, logs)
                        Dim windows = CType(GetType(FormRemoteConnect).GetField("_auxWindows", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(client), Dictionary(Of String, Form))
                        Assert.True(Pump(Function() windows.ContainsKey("AUX_2"), 30000), "The station's aux devices did not start." & vbLf & logs())
                        ' The operator leaves and joins again.
                        client.btnConnect.PerformClick()
                        Pump(Function() False, 1000)
                        client.btnConnect.PerformClick()
                        Assert.True(Pump(Function() windows.ContainsKey("AUX_2"), 20000), "The operator who joined again got no aux device window." & vbLf & logs())
                        Assert.Contains("not found", CType(windows("AUX_2"), FormRemoteConnectAuxDevice).lblLinkFault.Text)
                    End Sub,
                    Sub(host) CObj(GetType(FormRemoteConnect).GetField("_settings", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(host)).ElecraftKpa500 =
                        New Kpa500Config With {.Enabled = True, .ComPort = "/nonexistent/kpa500"})
            End Sub)
    End Sub

    ''' <summary>
    ''' A host and an operator Remote Station window connected over the backend stand-in; the
    ''' host's rigctld port as the host simulator's profile gives it, and what prepareHost sets before
    ''' it connects. The body gets both windows and their logs.
    ''' </summary>
    Private Shared Sub WithHostAndOperator(rigctldPort As Integer, body As Action(Of FormRemoteConnect, FormRemoteConnect, Func(Of String)),
                                           Optional prepareHost As Action(Of FormRemoteConnect) = Nothing)
        Dim server As New OpenShackBackend.BackendServer(0)
        server.Start()
        Dim profilePath = ClassBackendProfileProvider.GetUserOverrideProfilePath()
        Dim savedProfile = If(File.Exists(profilePath), File.ReadAllText(profilePath), Nothing)
        Dim savedCustom = ClassGeneralSettingsStore.UseCustomServers
        Dim stationsPath = ClassRemoteConnectSettingsStore.FilePath
        Dim savedStations = If(File.Exists(stationsPath), File.ReadAllText(stationsPath), Nothing)
        Directory.CreateDirectory(Path.GetDirectoryName(profilePath))
        File.WriteAllText(profilePath, "{""SupabaseUrl"":""http://127.0.0.1:" & server.Port & """,""SupabaseAnonKey"":""anon""}")
        ClassGeneralSettingsStore.UseCustomServers = True
        ClassBackendProfileProvider.InvalidateCache()
        Dim host As New FormRemoteConnect()
        Dim client As New FormRemoteConnect()
        Try
            Pump(Function() False, 700)
            GetType(FormRemoteConnect).GetField("_simulatorProfile", BindingFlags.NonPublic Or BindingFlags.Instance).
                SetValue(host, New SimulatorHostProfile With {.RigctldPort = rigctldPort})
            host.Show()
            host.cmbInstanceRole.SelectedItem = "Host"
            host.txtStationId.Text = "TEST1" : host.txtSecret.Text = "secret123"
            prepareHost?.Invoke(host)
            host.btnConnect.PerformClick()
            Pump(Function() False, 1500)
            client.Show()
            client.txtStationId.Text = "TEST1" : client.txtSecret.Text = "secret123"
            client.btnConnect.PerformClick()
            Dim logOf = Function(f As FormRemoteConnect) CType(GetType(FormRemoteConnect).GetField("txtLog", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), TextBox).Text
            body(host, client, Function() "Operator:" & vbLf & logOf(client) & vbLf & "Host:" & vbLf & logOf(host))
        Finally
            client.Close()
            host.Close()
            Pump(Function() False, 300)
            server.Stop()
            ClassGeneralSettingsStore.UseCustomServers = savedCustom
            If savedProfile Is Nothing Then File.Delete(profilePath) Else File.WriteAllText(profilePath, savedProfile)
            If savedStations Is Nothing Then File.Delete(stationsPath) Else File.WriteAllText(stationsPath, savedStations)
            ClassBackendProfileProvider.InvalidateCache()
        End Try
    End Sub

    ''' <summary>Runs a window self-test on the GUI thread; the module clears the thread's synchronization context, which is given back after it.</summary>
    Private Shared Sub OnUiThreadKeepingContext(run As Func(Of String))
        SelfTestReport.OnOwnUiThread(
            Sub()
                Dim context = SynchronizationContext.Current
                Try
                    SelfTestReport.AssertPassed(run())
                Finally
                    SynchronizationContext.SetSynchronizationContext(context)
                End Try
            End Sub)
    End Sub

End Class
