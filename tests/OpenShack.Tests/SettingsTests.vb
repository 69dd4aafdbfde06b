Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports CW1

''' <summary>Start-up, settings and licence jobs.</summary>
Public Class SettingsTests

    ''' <summary>
    ''' With the licence server stand-in running, a code is refused and no licence is held; with it
    ''' stopped, a refresh reports the server unreachable and still holds none.
    ''' </summary>
    <SkippableFact>
    Public Async Function LicenceServerRefusesAndNothingIsUnlocked() As Task
        Skip.IfNot(File.Exists("/usr/bin/socat"), "the licence server stand-in needs socat")
        Dim root = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While root IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(root.FullName, "stubs"))
            root = root.Parent
        End While
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()

        Dim profilePath = ClassBackendProfileProvider.GetUserOverrideProfilePath()
        Dim savedProfile As String = If(File.Exists(profilePath), File.ReadAllText(profilePath), Nothing)
        Dim savedCustom = ClassGeneralSettingsStore.UseCustomServers
        Dim server = Process.Start(New ProcessStartInfo("bash", $"""{Path.Combine(root.FullName, "stubs", "license-server", "server.sh")}"" {port}") With {.UseShellExecute = False})
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(profilePath))
            File.WriteAllText(profilePath, "{""LicenseServerUrl"":""http://127.0.0.1:" & port & "/""}")
            ClassGeneralSettingsStore.UseCustomServers = True
            ClassBackendProfileProvider.InvalidateCache()
            ' The stand-in takes a moment to listen; wait until it accepts (at most 5 s).
            For attempt = 1 To 50
                Try
                    Using probe As New TcpClient("127.0.0.1", port)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            Dim lic = ClassLicenseService.Instance

            Dim result = Await lic.ActivateAsync("CW-ABCD-EFGH-IJKL")
            Assert.False(result.Success)
            Assert.Contains("not valid", result.Message)
            Await lic.RefreshLicensesAsync(Nothing)
            Assert.True(lic.LastRefreshReachedServer)
            Assert.False(lic.HasCW OrElse lic.HasRemote OrElse lic.HasCompetition OrElse lic.IsAdmin OrElse lic.HasCurrentRHC)

            server.Kill()
            server.WaitForExit()
            Await lic.RefreshLicensesAsync(Nothing)
            Assert.False(lic.LastRefreshReachedServer)
            Assert.False(lic.HasCW)
            Assert.Equal("The licence server is unreachable.", (Await lic.ActivateAsync("CW-ABCD-EFGH-IJKL")).Message)
        Finally
            If Not server.HasExited Then server.Kill()
            ClassGeneralSettingsStore.UseCustomServers = savedCustom
            If savedProfile Is Nothing Then File.Delete(profilePath) Else File.WriteAllText(profilePath, savedProfile)
            ClassBackendProfileProvider.InvalidateCache()
        End Try
    End Function

    ''' <summary>
    ''' A value changed in the Settings window and applied is there again after a restart (the
    ''' store's type initializer runs anew); a value of the wrong type in the file costs only that
    ''' setting.
    ''' </summary>
    <Fact>
    Public Sub SettingsWindowValueSurvivesRestart()
        Dim path = ClassGeneralSettingsStore.FilePath
        Dim themePath = IO.Path.Combine(ClassAppDataPaths.GetRoot(), "RemoteControlV2Theme.json")
        Dim saved As String = If(File.Exists(path), File.ReadAllText(path), Nothing)
        Dim savedTheme As String = If(File.Exists(themePath), File.ReadAllText(themePath), Nothing)
        Dim restart As Action = Sub() GetType(ClassGeneralSettingsStore).TypeInitializer.Invoke(Nothing, Nothing)
        Try
            File.WriteAllText(path, "{""TxIaruHstRules"":false}")
            restart()
            Using settings As New FormSettings()
                settings.Show()
                settings.radTxIaruHstRules.Checked = True
                settings.TxtApiModel.Text = "test-model"
                settings.BtnApply.PerformClick()
            End Using
            restart()
            Assert.True(ClassGeneralSettingsStore.TxIaruHstRules)
            Assert.Equal("test-model", ClassGeneralSettingsStore.ChatModel)

            File.WriteAllText(path, "{""RecordingTimeSeconds"":""soon"",""ChatModel"":""other""}")
            restart()
            Assert.Equal(60, ClassGeneralSettingsStore.RecordingTimeSeconds)
            Assert.Equal("other", ClassGeneralSettingsStore.ChatModel)
        Finally
            If saved Is Nothing Then File.Delete(path) Else File.WriteAllText(path, saved)
            If savedTheme Is Nothing Then File.Delete(themePath) Else File.WriteAllText(themePath, savedTheme)
            restart()
        End Try
    End Sub

End Class
