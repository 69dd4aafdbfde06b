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

End Class
