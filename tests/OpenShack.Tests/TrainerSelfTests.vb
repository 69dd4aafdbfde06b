Imports CW1

''' <summary>The trainers' first-commit self-test modules.</summary>
Public Class TrainerSelfTests

    <Fact>
    Public Sub AdvancedDrill()
        SelfTestReport.AssertPassed(TestAdvancedDrill.RunTests())
    End Sub

    <Fact>
    Public Sub BalloonAnswerEntry()
        SelfTestReport.AssertPassed(TestBalloonAnswerEntry.RunTests())
    End Sub

    <Fact>
    Public Sub TrainerAdvancement()
        SelfTestReport.AssertPassed(TestTrainerAdvancement.RunTests())
    End Sub

    <Fact>
    Public Sub MorseTrainerProgressSummary()
        SelfTestReport.AssertPassed(TestMorseTrainerProgressSummary.RunTests())
    End Sub

    <Fact>
    Public Sub BeginnerDistribution()
        SelfTestReport.AssertPassed(TestBeginnerDistribution.RunTests())
    End Sub

    <Fact>
    Public Sub LeaderboardRecentRuns()
        SelfTestReport.AssertPassed(TestLeaderboardRecentRuns.RunTests())
    End Sub

    <Fact>
    Public Sub RxGroups()
        SelfTestReport.AssertPassed(TestRxGroups.RunTests())
    End Sub

    <Fact>
    Public Sub TxLiveResultsWindow()
        SelfTestReport.AssertPassed(TestTxLiveResultsWindow.RunTests())
    End Sub

    <Fact>
    Public Sub MorseTrainerGroups()
        SelfTestReport.AssertPassed(TestMorseTrainerGroups.RunTests())
    End Sub

End Class
