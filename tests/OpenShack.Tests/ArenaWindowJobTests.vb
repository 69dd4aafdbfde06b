Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports CW1

''' <summary>A CQ WW QSO logged through the DX Arena window's own entry path: the rate panel
''' counts it, and the session's run log holds it.</summary>
Public Class ArenaWindowJobTests

    <Fact>
    Public Sub QsoLoggedThroughTheEntryLine()
        OnCqWwArena(
            Sub(arena)
                Dim caller = WorkOneQsoThroughTheEntryLine(arena)
                Assert.Equal("1", SelfTestReport.PumpFor(Function() If(arena.DgvLog.Rows.Count > 0, arena.DgvLog.Rows.Count.ToString(), ""), 40000))
                Assert.Equal(caller, CStr(arena.DgvLog.Rows(0).Cells("ColCall").Value))
                Assert.NotEqual("0", arena.SegScore.DisplayText)
                Assert.StartsWith("QSOS 1  ·", SelfTestReport.PumpFor(Function() arena.LblRateQuality.Text, 2000))
                Assert.Equal("LAST 1 MIN  60/H", arena.LblRateShort.Text)
                arena.BtnStartStop.PerformClick()
                Dim logs = New IO.DirectoryInfo(IO.Path.Combine(ClassAppDataPaths.GetRoot(), "Logs")).GetFiles("contest_arena_*.log")
                Dim runLog = IO.File.ReadAllText(logs.OrderBy(Function(f) f.LastWriteTimeUtc).Last().FullName)
                Assert.Contains("=== OpenShack DX Arena Contest Run Log ===", runLog)
                Assert.Contains($"CALL {caller} vs {caller}", runLog)
            End Sub)
    End Sub

    ''' <summary>The first QSO made by hand with Enter (ESM): his call, Enter, the report, Enter while
    ''' the over with his call is still on the air, so nobody is in the QSO yet: it is graded
    ''' against the caller of that call, not logged without truth.</summary>
    <Fact>
    Public Sub QsoLoggedWithEnterBeforeTheCallerAnswers()
        OnCqWwArena(
            Sub(arena)
                Dim enter = Sub(field As TextBox)
                                arena.ActiveControl = field
                                GetType(FormContestArena).GetMethod("ProcessCmdKey", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(arena, {New Message(), Keys.Enter})
                            End Sub
                arena.TxtCall.Text = CallCqAndHearTheCaller(arena)
                enter(arena.TxtCall)
                arena.TxtRstR.Text = "599"
                arena.TxtName.Text = "14"
                enter(arena.TxtRstR)
                Dim check = SelfTestReport.PumpFor(Function() If(arena.DgvLog.Rows.Count > 0, CStr(arena.DgvLog.Rows(0).Cells("ColResult").Value) & "|", ""), 40000)
                Assert.Matches("^(OK|ERR( RST| EXCH)+)\|", check)
            End Sub)
    End Sub

    ''' <summary>In a run the arrow keys in the entry line move RIT the way they point, as the RIT keys do.</summary>
    <Fact>
    Public Sub ArrowUpRaisesRitInARun()
        OnCqWwArena(
            Sub(arena)
                Assert.True(arena.HandleKeyFromWaterfall(Keys.F1))
                arena.ActiveControl = arena.TxtCall
                GetType(FormContestArena).GetMethod("ProcessCmdKey", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(arena, {New Message(), Keys.Up})
                Assert.Equal("10", arena.SegRit.DisplayText)
            End Sub)
    End Sub

    ''' <summary>With the VFO and BANDS on, after a run a frequency typed in CALL and entered moves the
    ''' next run there, as the VFO readout and the waterfall's show, and is not logged as a call.</summary>
    <Fact>
    Public Sub FrequencyTypedInCallAfterARunIsAQsy()
        Dim priorLicense = FormContestArena.BandLicenseCheck
        Dim saved = ClassContestArenaSettingsStore.Load()
        FormContestArena.BandLicenseCheck = Function() True
        Try
            OnCqWwArena(
                Sub(arena)
                    For Each switch In {arena.ChkVfo, arena.ChkBands, arena.ChkWaterfall}
                        switch.Checked = True
                    Next
                    arena.BtnStartStop.PerformClick()
                    Assert.True(SelfTestReport.Pump(Function() arena.BtnStartStop.CapText = "STOP", 20000), arena.RtbConversation.Text)
                    arena.BtnStartStop.PerformClick()
                    Assert.True(SelfTestReport.Pump(Function() arena.BtnStartStop.CapText <> "STOP", 20000))
                    arena.TxtCall.Text = "7025"
                    arena.ActiveControl = arena.TxtCall
                    GetType(FormContestArena).GetMethod("ProcessCmdKey", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(arena, {New Message(), Keys.Enter})
                    Assert.Equal("", arena.TxtCall.Text)
                    Assert.Equal(0, arena.DgvLog.Rows.Count)
                    Dim qsy = ClassArenaVfo.Format(7025000)
                    Assert.Equal(qsy, arena.SegVfo.DisplayText)
                    Dim waterfall = Application.OpenForms.OfType(Of FormContestArenaWaterfall)().First(Function(f) Not f.IsDisposed)
                    Assert.True(SelfTestReport.Pump(Function() waterfall.SegFreq.DisplayText = qsy, 5000), waterfall.SegFreq.DisplayText)
                End Sub)
        Finally
            FormContestArena.BandLicenseCheck = priorLicense
            ClassContestArenaSettingsStore.Save(saved)
        End Try
    End Sub

    ''' <summary>A CQ WW run in single calls, from DL1AAA at a raised speed, in a window of its own.</summary>
    Private Shared Sub OnCqWwArena(body As Action(Of FormContestArena))
        SelfTestReport.OnOwnUiThread(
            Sub()
                Using arena As New FormContestArena()
                    arena.Show()
                    arena.TxtMyCall.Text = "DL1AAA"
                    arena.CmbStyle.SelectedIndex = arena.CmbStyle.Items.IndexOf(ClassContestDefinition.Builtin("cqww").DisplayName)
                    arena.CmbMode.SelectedIndex = CInt(ContestArenaMode.SingleCalls)
                    Try
                        For i = 1 To 20
                            arena.HandleKeyFromWaterfall(Keys.PageUp)
                        Next
                        body(arena)
                    Finally
                        arena.Close()
                    End Try
                End Using
            End Sub)
    End Sub

    ''' <summary>F1 calls CQ; gives the caller's call once it is through.</summary>
    Private Shared Function CallCqAndHearTheCaller(arena As FormContestArena) As String
        Assert.True(arena.HandleKeyFromWaterfall(Keys.F1))
        Dim caller = SelfTestReport.PumpFor(Function() Regex.Match(arena.RtbConversation.Text, "([A-Z0-9/]+): \1").Groups(1).Value, 40000)
        Assert.False(String.IsNullOrEmpty(caller), arena.RtbConversation.Text)
        ' The caller's line shows as he starts keying: answer once his call is through.
        Dim calling = Stopwatch.StartNew()
        SelfTestReport.PumpFor(Function() If(calling.ElapsedMilliseconds > 4000, "through", ""), 40000)
        Return caller
    End Function

    ''' <summary>One CQ WW QSO through the window's own entry path: F1 calls CQ, the caller's call is
    ''' typed and sent with INSERT, his zone copied, and + logs it; gives the caller's call.</summary>
    Friend Shared Function WorkOneQsoThroughTheEntryLine(arena As FormContestArena) As String
        Dim caller = CallCqAndHearTheCaller(arena)
        arena.TxtCall.Text = caller
        Assert.True(arena.HandleKeyFromWaterfall(Keys.Insert))
        Dim zone = SelfTestReport.PumpFor(Function() Regex.Match(arena.RtbConversation.Text, Regex.Escape(caller) & ": .*NN ([0-9ATNOE]+)").Groups(1).Value, 40000)
        Assert.False(String.IsNullOrEmpty(zone), arena.RtbConversation.Text)
        arena.TxtRstR.Text = "599"
        arena.TxtName.Text = zone
        Assert.True(arena.HandleKeyFromWaterfall(Keys.Add))
        Return caller
    End Function

End Class
