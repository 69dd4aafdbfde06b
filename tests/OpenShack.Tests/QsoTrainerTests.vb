Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports CW1

''' <summary>QSO trainer jobs: a QSO with a simulated partner, and the Wavelog QSO upload.</summary>
Public Class QsoTrainerTests

    ''' <summary>A standard QSO the operator runs: the partner calls, asks again for the name the
    ''' operator left out, sends its own exchange once the report is whole, and signs off on TU.</summary>
    <Fact>
    Public Sub PartnerAnswersAskAgainAndSignsOff()
        Dim p As New QsoPersona With {.Callsign = "G4AAA", .OpName = "PETER", .Qth = "BRISTOL", .RstGiven = 579, .PrefersCutNumbers = False}
        Dim op As New ClassQsoSimOperator(ClassQsoContentGenerator.Instance, p, "standard", "DL1AAA", QsoOperatorState.AnsweredCq, Nothing, True)
        Assert.Contains("G4AAA", op.AnswerText())

        Dim fill = op.ReactTo(QsoUserActionKind.HisCallAndExchange, "G4AAA", "NAME", Nothing, Nothing, True, Nothing, Nothing, "599", Nothing, True)
        Assert.True(fill.IsFillRequest)
        Assert.Equal("NAME", op.LastFillElement)
        Assert.Contains("NAME", fill.ResponseText)
        Assert.False(op.HasSentExchange)

        Dim exchange = op.ReactTo(QsoUserActionKind.HisCallAndExchange, "G4AAA", "", Nothing, "OTTO", True, Nothing, Nothing, "599", "ULM", True)
        Assert.False(exchange.IsFillRequest)
        Assert.Contains("PETER", exchange.ResponseText)
        Assert.Contains("BRISTOL", exchange.ResponseText)
        Assert.True(op.HasHeardUserReport AndAlso op.RevealedName AndAlso op.RevealedQth)

        Dim final = op.ReactTo(QsoUserActionKind.Tu, "", "", Nothing, Nothing, False, Nothing, Nothing, Nothing, Nothing, True)
        Assert.True(final.QsoComplete)
        Assert.Contains("DL1AAA", final.ResponseText)
        Assert.Equal(QsoOperatorState.Done, op.State)
    End Sub

    ''' <summary>A wrong call makes the station key its call again; a contest station CQing
    ''' answers the operator's call with its exchange and closes after the operator's.</summary>
    <Fact>
    Public Sub WrongCallAndContestExchange()
        Dim p As New QsoPersona With {.Callsign = "K1ZZ", .CqZone = 5, .CutNumberStyle = 0}
        Dim cqww = ClassContestDefinition.Builtin("cqww")
        Dim caller As New ClassQsoSimOperator(Nothing, p, cqww.Id, "DL1AAA", QsoOperatorState.AnsweredCq, cqww, True)
        Dim again = caller.ReactTo(QsoUserActionKind.HisCallAndExchange, "K1ZX", "", Nothing, Nothing, False, Nothing, Nothing, "599", Nothing, True)
        Assert.Equal("K1ZZ K1ZZ", again.ResponseText)
        Assert.False(caller.HasSentExchange)

        Dim runner As New ClassQsoSimOperator(Nothing, p, cqww.Id, "DL1AAA", QsoOperatorState.Cqing, cqww, True)
        Assert.Contains("K1ZZ", runner.CqText())
        Dim exch = runner.ReactTo(QsoUserActionKind.MyCall, "DL1AAA", "", "DL1AAA", Nothing, False, Nothing, Nothing, Nothing, Nothing, True)
        Assert.Equal("DL1AAA 5NN 5", exch.ResponseText)
        Dim final = runner.ReactTo(QsoUserActionKind.ExchangeOnly, "", "", Nothing, Nothing, False, Nothing, Nothing, "599", Nothing, True)
        Assert.True(final.QsoComplete)
        Assert.StartsWith("TU", final.ResponseText)
    End Sub

    ''' <summary>The QSO Trainer as the program opens it, the DX Arena welcome's QSO TRAINER
    ''' choice: a first QSO (RST only) typed on the window's keys, from CQ to the partner's 73 in
    ''' the log; a wrong call in the exchange makes the partner key its call again.</summary>
    <Fact>
    Public Sub QsoTrainerWindowRunsAQso()
        SelfTestReport.OnOwnUiThread(
            Sub()
                ' The welcome is answered here as the window answers it: the QSO TRAINER choice.
                Dim saved = ClassContestArenaSettingsStore.Load()
                saved.WelcomeDone = True
                ClassContestArenaSettingsStore.Save(saved)
                Using arena As New FormContestArena()
                    arena.Show()
                    arena.ApplyWelcomeChoice("DL1AAA", "OTTO", DxArenaWelcomeChoice.QsoTrainer)
                    ' The partner's over that matches, once it has been played (the RX lamp lit and out again).
                    Dim after = Function(mark As Integer, pattern As String)
                                    Dim played = False
                                    Return SelfTestReport.PumpFor(Function()
                                                       played = played OrElse arena.LedRx.IsLit
                                                       Dim over = Regex.Match(arena.RtbConversation.Text.Substring(mark), pattern).Value
                                                       Return If(played AndAlso Not arena.LedRx.IsLit, over, "")
                                                   End Function, 60000)
                                End Function
                    Try
                        For i = 1 To 16
                            arena.HandleKeyFromWaterfall(Keys.PageUp)
                        Next
                        arena.ChkTx.Checked = True
                        arena.ChkEye.Checked = True
                        Assert.True(arena.HandleKeyFromWaterfall(Keys.F1))
                        Dim partner = Regex.Match(after(0, "(?m)^[·<] ([\w/]*\d[\w/]*)(?: \1)?\r?$"), "[·<] ([\w/]+)").Groups(1).Value
                        Assert.False(partner = "", arena.RtbConversation.Text)

                        Dim mark = arena.RtbConversation.TextLength
                        arena.TxtCall.Text = partner.Substring(0, partner.Length - 1) & If(partner.EndsWith("Q"), "X", "Q")
                        Assert.True(arena.HandleKeyFromWaterfall(Keys.Insert))
                        Assert.NotEqual("", after(mark, "[·<] DE " & partner & " " & partner))

                        mark = arena.RtbConversation.TextLength
                        arena.TxtCall.Text = partner
                        Assert.True(arena.HandleKeyFromWaterfall(Keys.Insert))
                        Dim report = Regex.Match(after(mark, "[·<] .*\b[1-5][1-9N][1-9N]\b"), "\b[1-5][1-9N][1-9N]\b").Value.Replace("N", "9")
                        Assert.False(report = "", arena.RtbConversation.Text)

                        mark = arena.RtbConversation.TextLength
                        arena.TxtRstR.Text = report
                        Assert.True(arena.HandleKeyFromWaterfall(Keys.Add))
                        Assert.NotEqual("", after(mark, "[·<] .*73"))
                        Assert.Equal(1, arena.DgvLog.Rows.Count)
                        Assert.Equal(partner, CStr(arena.DgvLog.Rows(0).Cells("ColCall").Value))
                        Assert.Equal(report, CStr(arena.DgvLog.Rows(0).Cells("ColRstR").Value))
                    Catch ex As Exception
                        Throw New Exception(arena.RtbConversation.Text, ex)
                    Finally
                        arena.Close()
                    End Try
                End Using
            End Sub)
    End Sub

End Class
