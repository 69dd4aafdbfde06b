Imports CW1

''' <summary>The DX Arena pieces of the contest exchange lists and the station set (one Fact a
''' piece, run as <see cref="ArenaRegressionTests"/> runs its own), and the band levels the
''' running pile takes.</summary>
Partial Public Class ArenaRegressionTests

    <Fact>
    Public Sub Piece10()
        RunPiece("10")
    End Sub

    ''' <summary>The window's band-level switches reach the running pile at once: QRM HEAVY alone,
    ''' NOISE HEAVY a weaker pile, and a HEAVY flag on a switched-off effect nothing.</summary>
    <Fact>
    Public Sub BandLevelsReachTheRunningPile()
        Dim contest = ClassContestDefinition.Builtin("cqww")
        Dim engine As New ClassContestArenaEngine()
        engine.StartSession(New ContestArenaSessionConfig With {
            .Contest = contest, .Style = QsoStyleDefinition.FromContest(contest), .MyCall = "DL2CC",
            .Mode = ContestArenaMode.PileUp, .HeadlessAudio = True, .NoiseEnabled = False, .DurationMinutes = 0})
        Try
            Dim live = engine.Pool.Config
            engine.SetQrm(True, True)
            Assert.True(live.QrmEnabled AndAlso live.QrmHeavy AndAlso Not live.QsbHeavy AndAlso Not live.LidsHeavy)
            engine.SetNoiseFloor(True, True)
            Assert.True(live.WeakPile)
            engine.SetLids(False, True)
            Assert.False(live.LidsHeavy)
            engine.SetQrm(True, False)
            Assert.False(live.QrmHeavy)
        Finally
            engine.StopSession()
        End Try
    End Sub

    ''' <summary>The user's over carries his exchange where the contest wants it: a power behind the
    ''' report (K there is the power, after a call the prosign), a state or a DOK also keyed together
    ''' with the report, never a call; the CWT code as the last word. A DX station's power goes
    ''' out cut like any number.</summary>
    <Fact>
    Public Sub ContestOverWordsCarryTheExchange()
        Dim arrlDx = ClassContestDefinition.Builtin("arrldx")
        Dim dxSide As New ContestArenaSessionConfig With {.Contest = arrlDx, .MyCall = "DL5XYZ", .MyPower = "1000"}
        Assert.True({"5NNKW", "K1ZZ 5NN K TU", "NR 1K", "K"}.All(AddressOf dxSide.OverCarriesExchangeWord))
        Assert.False({"K1ZZ K", "5NN", "R"}.Any(AddressOf dxSide.OverCarriesExchangeWord))
        Dim wveSide As New ContestArenaSessionConfig With {.Contest = arrlDx, .MyCall = "K1ZZ", .MyState = ""}
        Assert.True({"TU 5NN DE", "5NNON", "NR OK"}.All(AddressOf wveSide.OverCarriesExchangeWord))
        Assert.False({"DL1AA DE K1ZZ", "5NN XX"}.Any(AddressOf wveSide.OverCarriesExchangeWord))
        Dim wag As New ContestArenaSessionConfig With {.Contest = ClassContestDefinition.Builtin("wag"), .MyCall = "DL5XYZ", .MyDok = ""}
        Assert.True({"5NNB36", "NR Z50"}.All(AddressOf wag.OverCarriesExchangeWord))
        Assert.False({"5NN DK1AB", "5NN 5NN", "QSL"}.Any(AddressOf wag.OverCarriesExchangeWord))
        Dim cwt As New ContestArenaSessionConfig With {.Contest = ClassContestDefinition.Builtin("cwt"), .MyCall = "DL5XYZ", .MyNumber = "1"}
        Assert.True({"FRANK G BK", "DL"}.All(AddressOf cwt.OverCarriesExchangeWord))
        Assert.False({"FRANK VE", "TU DL5XYZ"}.Any(AddressOf cwt.OverCarriesExchangeWord))
        Assert.Equal("5NN 1TT", ClassQsoContentGenerator.ContestExchangeText(
            New QsoPersona With {.Callsign = "DL1AA", .ArrlDxText = "100", .CutNumberStyle = 1, .SendsEnnRst = False}, arrlDx, True))
    End Sub


    ''' <summary>The contests that mix their field draw their callers so: in the WAG a user outside
    ''' Germany hears German stations only, each with its DOK (or NM); in the RSGB 80m CC a user
    ''' outside the UK hears UK and Crown Dependency stations only; the MWC's callers are European.</summary>
    <Fact>
    Public Sub ContestCallersFollowTheContestsMix()
        For Each setup In {("wag", "G4ABC"), ("rsgb80cc", "DL2CC"), ("mwc", "DL2CC")}
            Dim contest = ClassContestDefinition.Builtin(setup.Item1)
            Dim engine As New ClassContestArenaEngine()
            engine.StartSession(New ContestArenaSessionConfig With {
                .Contest = contest, .Style = QsoStyleDefinition.FromContest(contest), .MyCall = setup.Item2,
                .Mode = ContestArenaMode.SingleCalls, .HeadlessAudio = True, .NoiseEnabled = False, .DurationMinutes = 0})
            Try
                Dim callers = Enumerable.Range(0, 200).Select(Function(i) engine.NextPersona()).ToList()
                Select Case setup.Item1
                    Case "wag"
                        Assert.All(callers, Sub(p) Assert.True(ClassDarcDokService.IsGermanCall(p.Callsign) AndAlso p.Dok.Length > 0, p.Callsign))
                    Case "rsgb80cc"
                        Assert.All(callers, Sub(p) Assert.True(ClassContestArenaEngine.IsUkCdCall(p.Callsign), p.Callsign))
                    Case Else
                        Assert.All(callers, Sub(p) Assert.Equal("EU", ClassCtyDat.Instance.Resolve(p.Callsign).Continent))
                End Select
            Finally
                engine.StopSession()
            End Try
        Next
    End Sub

End Class
