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
            Threading.Thread.Sleep(500)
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
    ''' A saved setting is there again after a restart (the store's type initializer runs anew); a
    ''' value of the wrong type in the file costs only that setting.
    ''' </summary>
    <Fact>
    Public Sub SavedSettingSurvivesRestart()
        Dim path = ClassGeneralSettingsStore.FilePath
        Dim saved As String = If(File.Exists(path), File.ReadAllText(path), Nothing)
        Dim restart As Action = Sub() GetType(ClassGeneralSettingsStore).TypeInitializer.Invoke(Nothing, Nothing)
        Try
            ClassGeneralSettingsStore.RecordingTimeSeconds = 77
            ClassGeneralSettingsStore.ChatCallsign = "N0CALL"
            ClassGeneralSettingsStore.Save()
            restart()
            Assert.Equal(77, ClassGeneralSettingsStore.RecordingTimeSeconds)
            Assert.Equal("N0CALL", ClassGeneralSettingsStore.ChatCallsign)

            File.WriteAllText(path, "{""RecordingTimeSeconds"":""soon"",""ChatCallsign"":""N1CALL""}")
            restart()
            Assert.Equal(60, ClassGeneralSettingsStore.RecordingTimeSeconds)
            Assert.Equal("N1CALL", ClassGeneralSettingsStore.ChatCallsign)
        Finally
            If saved Is Nothing Then File.Delete(path) Else File.WriteAllText(path, saved)
            restart()
        End Try
    End Sub

End Class
