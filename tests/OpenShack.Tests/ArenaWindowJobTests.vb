Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports CW1

''' <summary>A CQ WW QSO logged through the DX Arena window's own entry path: the rate panel
''' counts it, and the session's run log holds it.</summary>
Public Class ArenaWindowJobTests

    <Fact>
    Public Sub QsoLoggedThroughTheEntryLine()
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
                    Finally
                        arena.Close()
                    End Try
                End Using
            End Sub)
    End Sub

    ''' <summary>One CQ WW QSO through the window's own entry path: F1 calls CQ, the caller's call is
    ''' typed and sent with INSERT, his zone copied, and + logs it; gives the caller's call.</summary>
    Friend Shared Function WorkOneQsoThroughTheEntryLine(arena As FormContestArena) As String
        Assert.True(arena.HandleKeyFromWaterfall(Keys.F1))
        Dim caller = SelfTestReport.PumpFor(Function() Regex.Match(arena.RtbConversation.Text, "([A-Z0-9/]+): \1").Groups(1).Value, 40000)
        Assert.False(String.IsNullOrEmpty(caller), arena.RtbConversation.Text)
        ' The caller's line shows as he starts keying: answer once his call is through.
        Dim calling = Stopwatch.StartNew()
        SelfTestReport.PumpFor(Function() If(calling.ElapsedMilliseconds > 4000, "through", ""), 40000)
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
