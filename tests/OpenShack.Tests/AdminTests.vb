Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports CW1

''' <summary>The Admin window on the backend stand-in of stubs/backend.</summary>
Public Class AdminTests

    ''' <summary>A news item saved in the News tab is read back from the server into the list, also
    ''' by a window opened afterwards.</summary>
    <Fact>
    Public Sub SavedNewsItemIsReadBackInTheList()
        WithAdminWindows(
            Sub(open)
                Dim admin = open()
                Assert.True(Pump(Function() admin.LblSaveNewsStatus.Text.EndsWith("news item(s)"), 10000), admin.LblSaveNewsStatus.Text)
                admin.BtnNewNews.PerformClick()
                admin.TxtNewsTitle.Text = "Contest Saturday"
                admin.TxtNewsBody.Text = "CWT at 13:00 UTC"
                admin.BtnSaveNews.PerformClick()
                Assert.True(Pump(Function() admin.LstNews.Items.Contains("Contest Saturday"), 10000), admin.LblSaveNewsStatus.Text)
                admin.Close()

                Dim again = open()
                Assert.True(Pump(Function() again.LstNews.Items.Contains("Contest Saturday"), 10000), again.LblSaveNewsStatus.Text)
                again.LstNews.SelectedItem = "Contest Saturday"
                Assert.Equal("CWT at 13:00 UTC", again.TxtNewsBody.Text)
                again.Close()
            End Sub)
    End Sub

    ''' <summary>The window asks the server for licence codes and shows its refusal, with no codes;
    ''' an RHC code asked for without valid days runs a year.</summary>
    <Fact>
    Public Sub CodeGenerationIsLeftToTheServer()
        WithAdminWindows(
            Sub(open)
                Dim admin = open()
                admin.tabMain.SelectedTab = admin.tabPageGenerate
                admin.CboLicenseType.SelectedItem = "RHC"
                admin.NudValidDays.Value = 0
                Assert.Equal(365, CInt(admin.GenerateRequest()("valid_days")))
                admin.CboLicenseType.SelectedItem = "CW"
                Assert.Equal(0, CInt(admin.GenerateRequest()("valid_days")))
                admin.BtnGenerate.PerformClick()
                Assert.True(Pump(Function() admin.LblGenerateStatus.Text.StartsWith("Error:"), 10000), admin.LblGenerateStatus.Text)
                Assert.Contains("does not issue licence codes", admin.LblGenerateStatus.Text)
                Assert.Equal("", admin.TxtGeneratedCodes.Text)
                admin.Close()
            End Sub)
    End Sub

    ''' <summary>Runs the body on the GUI thread with the app pointed at a fresh backend stand-in;
    ''' open() shows a new Admin window on its News tab.</summary>
    Private Shared Sub WithAdminWindows(body As Action(Of Func(Of FormAdmin)))
        WithBackendStandIn(
            Sub() body(Function()
                           Dim admin As New FormAdmin()
                           admin.Show()
                           admin.tabMain.SelectedTab = admin.tabPageNews
                           Return admin
                       End Function))
    End Sub

    ''' <summary>Runs the body on the GUI thread with the app pointed at a fresh backend stand-in.</summary>
    Friend Shared Sub WithBackendStandIn(body As Action)
        SelfTestReport.OnOwnUiThread(
            Sub()
                Dim server As New OpenShackBackend.BackendServer(0)
                server.Start()
                Dim profilePath = ClassBackendProfileProvider.GetUserOverrideProfilePath()
                Dim savedProfile = If(File.Exists(profilePath), File.ReadAllText(profilePath), Nothing)
                Dim savedCustom = ClassGeneralSettingsStore.UseCustomServers
                Directory.CreateDirectory(Path.GetDirectoryName(profilePath))
                File.WriteAllText(profilePath, "{""SupabaseUrl"":""http://127.0.0.1:" & server.Port & """,""SupabaseAnonKey"":""anon""}")
                ClassGeneralSettingsStore.UseCustomServers = True
                ClassBackendProfileProvider.InvalidateCache()
                Try
                    body()
                Finally
                    server.Stop()
                    ClassGeneralSettingsStore.UseCustomServers = savedCustom
                    If savedProfile Is Nothing Then File.Delete(profilePath) Else File.WriteAllText(profilePath, savedProfile)
                    ClassBackendProfileProvider.InvalidateCache()
                End Try
            End Sub)
    End Sub

End Class
