Imports System.Reflection
Imports System.Windows.Forms
Imports CW1

''' <summary>DX Arena's companion windows: the waterfall, Check Partial and the DX Cluster, behind the CW licence.</summary>
Public Class ArenaCompanionTests

    ''' <summary>DX Arena opened by its card on the home screen, as FormMain opens it (the free
    ''' launches' offer card aside).</summary>
    Private Shared Function OpenArenaFromHome(home As FormMain) As FormContestArena
        GetType(FormMain).GetMethod("ShowHero", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(home, {"CW WORLD"})
        Dim cards = CType(GetType(FormMain).GetField("_featureCards", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(home),
                          List(Of (Item As FormMain.MenuItemDefinition, Card As ClassRemoteControlV2RigButton)))
        cards.Single(Function(c) c.Item.Title = "DX Arena").Item.Open.Invoke()
        Return Application.OpenForms.OfType(Of FormContestArena)().Single(Function(f) Not f.IsDisposed)
    End Function

    Private Shared Function Companion(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) Not f.IsDisposed AndAlso f.Visible)
    End Function

    ''' <summary>A CQ WW run with the VFO: the waterfall gets its rows, Check Partial lists the
    ''' spotted call for a typed part, the cluster window gets the arena's spots, a QSO logged
    ''' through the entry line moves the score; with the licence refused the windows stay closed,
    ''' licensed again they come back where the operator left them.</summary>
    <Fact>
    Public Sub CompanionWindowsFollowARunBehindTheLicence()
        SelfTestReport.OnOwnUiThread(
            Sub()
                Dim priorLicense = FormContestArena.BandLicenseCheck
                Dim priorSettings = ClassContestArenaSettingsStore.Load()
                ' A returning operator: his call is saved, so no welcome comes up.
                ClassContestArenaSettingsStore.Save(New ContestArenaSettings With {.MyCall = "DL1AAA"})
                Using home As New FormMain()
                    Try
                        FormContestArena.BandLicenseCheck = Function() True
                        Dim arena = OpenArenaFromHome(home)
                        arena.CmbStyle.SelectedIndex = arena.CmbStyle.Items.IndexOf(ClassContestDefinition.Builtin("cqww").DisplayName)
                        arena.CmbMode.SelectedIndex = CInt(ContestArenaMode.SingleCalls)
                        arena.ChkVfo.Checked = True
                        For Each switch In {arena.ChkWaterfall, arena.ChkPartial, arena.ChkCluster}
                            Assert.True(switch.Visible AndAlso switch.Enabled, switch.Text)
                            switch.Checked = True
                        Next
                        arena.BtnStartStop.PerformClick()
                        Assert.True(SelfTestReport.Pump(Function() arena.BtnStartStop.CapText = "STOP", 20000), arena.RtbConversation.Text)

                        Dim waterfall = Companion(Of FormContestArenaWaterfall)()
                        Assert.NotNull(waterfall)
                        Dim scope = waterfall.Waterfall
                        Assert.True(SelfTestReport.Pump(Function() Enumerable.Range(0, CInt((scope.SegmentEndHz - scope.SegmentStartHz) \ 10)).Any(Function(cell) scope.SpectrumLevelAt(cell) > 0), 20000))

                        Dim cluster = Companion(Of FormContestArenaCluster)()
                        Assert.NotNull(cluster)
                        Dim spotted = SelfTestReport.PumpFor(Function() cluster.ShownSpots.Select(Function(s) s.DxCall).FirstOrDefault(), 60000)
                        Assert.False(String.IsNullOrEmpty(spotted), cluster.LogText)

                        Dim check = Companion(Of FormContestArenaCheck)()
                        Assert.NotNull(check)
                        arena.TxtCall.Text = spotted.Substring(0, 3)
                        Dim spotsPane = check.CheckView.Panes.Single(Function(p) p.Caption = "SPOTS")
                        Assert.Contains(spotted, spotsPane.Matches.Select(Function(m) m.Callsign))
                        arena.TxtCall.Clear()

                        Dim caller = ArenaWindowJobTests.WorkOneQsoThroughTheEntryLine(arena)
                        Assert.Equal(caller, SelfTestReport.PumpFor(Function() If(arena.DgvLog.Rows.Count > 0, CStr(arena.DgvLog.Rows(0).Cells("ColCall").Value), ""), 40000))
                        Assert.NotEqual("0", arena.SegScore.DisplayText)
                        check.Location = New Drawing.Point(420, 560)
                        arena.Close()

                        ' Refused, the licence keeps the windows closed that the last run left on.
                        FormContestArena.BandLicenseCheck = priorLicense
                        Dim refused = OpenArenaFromHome(home)
                        refused.CmbStyle.SelectedIndex = refused.CmbStyle.Items.IndexOf(ClassContestDefinition.Builtin("cqww").DisplayName)
                        SelfTestReport.Pump(Function() False, 500)
                        Dim switches = {refused.ChkVfo, refused.ChkWaterfall, refused.ChkPartial, refused.ChkCluster}
                        Assert.False(switches.Any(Function(s) s.Enabled OrElse s.Checked), String.Join(" ", switches.Select(Function(s) $"{s.Text}:{s.Enabled}/{s.Checked}")))
                        Assert.Null(Companion(Of FormContestArenaWaterfall)())
                        Assert.Null(Companion(Of FormContestArenaCheck)())
                        Assert.Null(Companion(Of FormContestArenaCluster)())
                        refused.Close()

                        ' Licensed again, the windows come back where the operator left them.
                        FormContestArena.BandLicenseCheck = Function() True
                        OpenArenaFromHome(home)
                        Assert.Equal(New Drawing.Point(420, 560).ToString(), SelfTestReport.PumpFor(Function() Companion(Of FormContestArenaCheck)()?.Location.ToString(), 5000))
                    Finally
                        FormContestArena.BandLicenseCheck = priorLicense
                        For Each arena In Application.OpenForms.OfType(Of FormContestArena)().ToList()
                            arena.Close()
                        Next
                        ClassContestArenaSettingsStore.Save(priorSettings)
                    End Try
                End Using
            End Sub)
    End Sub
End Class
