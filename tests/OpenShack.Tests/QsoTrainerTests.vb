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

End Class
